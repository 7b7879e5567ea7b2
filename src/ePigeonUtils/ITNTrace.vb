''' <summary>
''' Contract for a trace sink that records text lines and exceptions.
''' </summary>
Public Interface ITNTrace
    Sub WriteLine(ByVal Msg As String)
    Sub WriteException(ByVal ex As Exception)
End Interface
