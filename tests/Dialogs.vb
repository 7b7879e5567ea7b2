Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Acts on the windows that open, from a timer that runs inside their own loops.
''' </summary>
Public Module Dialogs
    ''' <summary>
    ''' Runs a test's body on a window thread of its own, as a program's Main does: a program that
    ''' ends through Application.Exit leaves its thread unable to show windows again.
    ''' </summary>
    Public Sub OnUIThread(ByVal Body As Action)
        Dim Failure As ExceptionDispatchInfo = Nothing
        Dim Runner As New Thread(Sub()
                                     Try
                                         Body()
                                     Catch ex As Exception
                                         Failure = ExceptionDispatchInfo.Capture(ex)
                                     End Try
                                 End Sub)
        Runner.SetApartmentState(ApartmentState.STA)
        Runner.Start()
        Runner.Join()
        If Failure IsNot Nothing Then Failure.Throw()
    End Sub

    ''' <summary>
    ''' Runs each step on the next window that shows, in order; a step may open the next window
    ''' itself. The timer returned stops once the last step has run.
    ''' </summary>
    Public Function WhenShown(ByVal ParamArray Steps As Action(Of Form)()) As System.Windows.Forms.Timer
        Dim Handled As New HashSet(Of Form)
        Dim Index As Integer = 0
        Dim Ticker As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler Ticker.Tick, Sub()
                                    If Index = Steps.Length Then Return
                                    Dim Shown As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(F) F.Visible AndAlso Not F.IsDisposed AndAlso Not Handled.Contains(F))
                                    If Shown Is Nothing Then Return
                                    Handled.Add(Shown)
                                    Index += 1
                                    If Index = Steps.Length Then Ticker.Stop()
                                    ' Run from the window's queue, not inside the tick, so that a step may open a dialog
                                    ' whose own loop the timer ticks in.
                                    Dim NextStep As Action(Of Form) = Steps(Index - 1)
                                    Shown.BeginInvoke(New Action(Sub() NextStep(Shown)))
                                End Sub
        Ticker.Start()
        Return Ticker
    End Function

    Public Function Find(Of T As Control)(ByVal Parent As Control, ByVal Name As String) As T
        Return CType(Parent.Controls.Find(Name, True).Single, T)
    End Function

    Public Sub Click(ByVal Dialog As Form, ByVal Name As String)
        Find(Of Button)(Dialog, Name).PerformClick()
    End Sub
End Module
