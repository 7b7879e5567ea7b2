''' <summary>
''' The control characters that separate the parts of a command and of its arguments.
''' </summary>
Public Module XmitHelper
    Public Const vbSoh As String = ChrW(1)
    Public Const vbStx As String = ChrW(2)
    Public Const vbEtx As String = ChrW(3)
End Module
