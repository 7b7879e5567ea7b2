' Describes the current Windows user: the login name comes from the ANSI GetUserName call during
' construction, lowercased, as UserID, and the DNS host name, uppercased, as MachineID. Each
' instance starts at User authority, which callers change through UserAuthority; the Is checks
' compare against the numeric rank of Authority.
Option Strict On
Option Explicit On 
Public Class UserInfos

    ''' <summary>
    ''' Ordered by rank; the Is properties compare with &gt;=, so renumbering members changes who
    ''' passes.
    ''' </summary>
    Public Enum Authority
        User = 0
        Postmaster = 1
        Packager = 2
        Administrator = 3
    End Enum
    Private _Authority As Authority
    Private Declare Ansi Function GetUserName Lib "advapi32.dll" Alias "GetUserNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    ''' <summary>
    ''' Initializers run before New's body, so the name is read at construction and a failure makes
    ''' New throw.
    ''' </summary>
    Private _UserID As String = GetUserName()
    Private _MachineID As String
    Public UserName As String

    Public Sub New()
        _Authority = Authority.User
        _MachineID = System.Net.Dns.GetHostName.ToUpper
    End Sub
    Private Function GetUserName() As String
        Dim strUser As String = New String(" "c, 25)
        Dim lngLen As Integer

        Try
            lngLen = GetUserName(strUser, 25)
            ' Keeps text before the first null; if none appears in the 25 characters, Left
            ' receives -1 and throws, and the error is rewrapped below.
            Return Microsoft.VisualBasic.Left(strUser, InStr(strUser, Chr(0)) - 1).ToLower
        Catch ex As Exception
            Throw New Exception("UserInfos.GetUserName():" & vbCrLf & ex.Message)
        Finally
            GC.Collect()
        End Try
    End Function
    Public ReadOnly Property UserID() As String
        Get
            Return _UserID
        End Get
    End Property
    Public ReadOnly Property MachineID() As String
        Get
            Return _MachineID
        End Get
    End Property
    Public Property UserAuthority() As Authority
        Get
            Return _Authority
        End Get
        Set(ByVal value As Authority)
            _Authority = value
        End Set
    End Property
    Public ReadOnly Property IsAdministrator() As Boolean
        Get
            If _Authority = Authority.Administrator Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property IsPackager() As Boolean
        Get
            If _Authority >= Authority.Packager Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property IsPostmaster() As Boolean
        Get
            If _Authority >= Authority.Postmaster Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
End Class
