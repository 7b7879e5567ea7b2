Imports System.Windows.Forms

''' <summary>
''' Acts on the next dialog that opens, from a timer that runs inside the dialog's own loop.
''' </summary>
Public Module Dialogs
    Public Sub WhenShown(ByVal Act As Action(Of Form))
        Dim Ticker As New Timer With {.Interval = 50}
        AddHandler Ticker.Tick, Sub()
                                    Dim Shown As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(F) F.Visible)
                                    If Shown Is Nothing Then Return
                                    Ticker.Stop()
                                    Ticker.Dispose()
                                    Act(Shown)
                                End Sub
        Ticker.Start()
    End Sub

    Public Function Find(Of T As Control)(ByVal Parent As Control, ByVal Name As String) As T
        Return CType(Parent.Controls.Find(Name, True).Single, T)
    End Function

    Public Sub Click(ByVal Dialog As Form, ByVal Name As String)
        Find(Of Button)(Dialog, Name).PerformClick()
    End Sub
End Module
