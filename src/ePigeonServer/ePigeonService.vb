Imports System.ServiceProcess
Imports ePigeonUtils

''' <summary>
''' The "ePigeonServer" service: it runs ePigeonServerClass and hands it the configuration tool's
''' commands 201 (new administrator), 202 (policies) and 203 (server configuration).
''' </summary>
Public Class ePigeonService
    Inherits ServiceBase

    Private Server As ePigeonServerClass

    Shared Sub Main()
        ServiceBase.Run(New ePigeonService)
    End Sub

    Public Sub New()
        ServiceName = "ePigeonServer"
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Server = New ePigeonServerClass(New ConsoleTrace)
    End Sub

    Protected Overrides Sub OnStop()
        Server.Dispose()
    End Sub

    Protected Overrides Sub OnCustomCommand(ByVal command As Integer)
        Select Case command
            Case 201 : Server.ADA()
            Case 202 : Server.GPU()
            Case 203 : Server.SCL()
        End Select
    End Sub

    ''' <summary>Writes each line and each exception to standard output.</summary>
    Private Class ConsoleTrace
        Implements ITNTrace

        Public Sub WriteLine(ByVal Msg As String) Implements ITNTrace.WriteLine
            Console.WriteLine(Msg)
        End Sub

        Public Sub WriteException(ByVal ex As Exception) Implements ITNTrace.WriteException
            Console.WriteLine(ex.ToString)
        End Sub
    End Class
End Class
