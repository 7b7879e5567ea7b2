Imports Dart.PowerTCP.Sockets

''' <summary>
''' One command between the server and its clients or agents. As text it reads
''' CMD, SOH, Args, NUL, UserID, NUL, Agent, NUL, IP.
''' </summary>
Public Class XmitData
    Public CMD As String = ""
    Public Args As String = ""
    Public UserID As String = ""
    Public Agent As String = ""
    Public IP As String = ""
    Public TCP As Tcp
    Public Encrypted As Byte()
    Public Count As Integer
    Public ConnectedThruAgent As Boolean

    Public Sub New()
    End Sub

    Public Sub New(ByVal Text As String)
        Dim Head As String() = Text.Split(New Char() {CChar(vbSoh)}, 2)
        CMD = Head(0)
        If Head.Length < 2 Then Return
        Dim Parts As String() = Head(1).Split(CChar(vbNullChar))
        Args = Parts(0)
        If Parts.Length > 1 Then UserID = Parts(1)
        If Parts.Length > 2 Then Agent = Parts(2)
        If Parts.Length > 3 Then IP = Parts(3)
    End Sub

    Public Sub New(ByVal Other As XmitData)
        CMD = Other.CMD
        Args = Other.Args
        UserID = Other.UserID
        Agent = Other.Agent
        IP = Other.IP
        TCP = Other.TCP
        Encrypted = Other.Encrypted
        Count = Other.Count
        ConnectedThruAgent = Other.ConnectedThruAgent
    End Sub
End Class
