Imports System.ComponentModel
Imports System.Text
Imports TNXmlConfig

''' <summary>
''' Holds the agent's client port, server port and server name. New() loads them from Agent.xml
''' beside the executing assembly, SaveConfig writes them back, and ToString and ToObject turn them
''' into and out of a short KEY=value; string.
''' </summary>
<Serializable()> _
Public Class AgentConfig
    Private _ClientPort As Integer
    Private _ServerPort As Integer
    Private _ServerName As String

    ''' <summary>
    ''' Full path of Agent.xml in the executing assembly's folder. Copies share it, so SaveConfig on
    ''' a copy writes the same file.
    ''' </summary>
    Private _ConfigFileName As String

    ''' <summary>
    ''' Besides being the fallbacks, these defaults are the values ToString leaves out.
    ''' </summary>
    Private Const DEFAULTSERVERPORT As Integer = 58501
    Private Const DEFAULTCLIENTPORT As Integer = 58502

#Region "Basic Configs"

    <CategoryAttribute("Communication"), _
    DescriptionAttribute("Client Communication Port Number"), _
    DefaultValue(DEFAULTCLIENTPORT)> _
    Public Property ClientPort() As Integer
        Get
            Return _ClientPort
        End Get
        Set(ByVal Value As Integer)
            _ClientPort = PortOK(Value, _ClientPort)
        End Set

    End Property

    <CategoryAttribute("Communication"), _
    DescriptionAttribute("Server Communication Port Number"), _
    DefaultValue(DEFAULTSERVERPORT)> _
    Public Property ServerPort() As Integer
        Get
            Return _ServerPort
        End Get
        Set(ByVal Value As Integer)
            _ServerPort = PortOK(Value, _ServerPort)
        End Set

    End Property

    <CategoryAttribute("Communication"), _
    DescriptionAttribute("Server Name"), _
    DefaultValue("localhost")> _
    Public Property ServerName() As String
        Get
            Return _ServerName
        End Get
        Set(ByVal Value As String)
            _ServerName = Value
        End Set

    End Property

    ''' <summary>
    ''' Keeps OldValue for any port below 1024 or equal to either current port, so the setters never
    ''' let the two ports collide. For example, with client 58502 and server 58501, setting
    ''' ServerPort to 58502 leaves it at 58501.
    ''' </summary>
    Private Function PortOK(ByVal Value As Integer, ByVal OldValue As Integer) As Integer
        If Value < 1024 Then
            Return OldValue
        ElseIf Value = _ClientPort Then
            Return OldValue
        ElseIf Value = _ServerPort Then
            Return OldValue
        Else
            Return Value
        End If

    End Function

#End Region

    Public Sub New()
        _ConfigFileName = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + "\Agent.xml"
        ' ReadConfig fails only when the file is absent. A file missing some keys still loads,
        ' using the defaults for those keys.
        If ReadConfig() = False Then ResetDefaultValues()

    End Sub

    Public Sub New(ByRef Config As AgentConfig)
        CopyTo(Config)

    End Sub


    Public Function ReadConfig() As Boolean
        Dim ConfigFile As New ConfigInfos(_ConfigFileName)
        If Not ConfigFile.FileExists Then Return False

        With ConfigFile
            ' Val reads the leading number and gives 0 for text like "abc", which the check below
            ' replaces with the default. Ports read here skip PortOK, so they may equal each
            ' other.
            _ClientPort = Val(.GetKeyValue("Agent", "ClientPort", DEFAULTCLIENTPORT.ToString))
            If _ClientPort < 1024 Then _ClientPort = DEFAULTCLIENTPORT

            _ServerPort = Val(.GetKeyValue("Agent", "ServerPort", DEFAULTSERVERPORT.ToString))
            If _ServerPort < 1024 Then _ServerPort = DEFAULTSERVERPORT

            _ServerName = .GetKeyValue("Agent", "ServerName", "localhost")
        End With

        Return True
    End Function

    Public Sub SaveConfig()
        Dim ConfigFile As New ConfigInfos(_ConfigFileName)
        With ConfigFile
            .PutKeyValue("Agent", "ClientPort", _ClientPort.ToString)
            .PutKeyValue("Agent", "ServerPort", _ServerPort.ToString)
            .PutKeyValue("Agent", "ServerName", _ServerName)

            .Dispose()
        End With
    End Sub

    Private Sub CopyTo(ByVal Cfg As AgentConfig)
        Try
            _ClientPort = Cfg.ClientPort
            _ServerPort = Cfg.ServerPort
            _ServerName = Cfg.ServerName
            _ConfigFileName = Cfg._ConfigFileName
        Catch Ex As Exception
            ' Wraps any failure, such as a Nothing Cfg, with the method name.
            Throw New Exception("AgentConfig.CopyTo():" + ControlChars.NewLine + Ex.Message)
        End Try
    End Sub

    Public Sub ResetDefaultValues()
        Try
            _ClientPort = DEFAULTCLIENTPORT
            _ServerPort = DEFAULTSERVERPORT
            _ServerName = "localhost"
        Catch Ex As Exception
            Throw New Exception("Policies.ResetDefaultValues():" + ControlChars.NewLine + Ex.Message)
        End Try
    End Sub

    Public Overrides Function ToString() As String
        Dim X As New StringBuilder

        Try
            ' Only non-default values are written: client 60000 with the other values at default
            ' gives "PORT=60000;". A Nothing server name makes ToLower throw, and the error is
            ' rethrown wrapped.
            If _ClientPort <> DEFAULTCLIENTPORT Then X.Append("PORT=" + _ClientPort.ToString + ";")

            If _ServerPort <> DEFAULTSERVERPORT Then X.Append("MPRT=" + _ServerPort.ToString + ";")

            If _ServerName.ToLower <> "localhost" Then X.Append("SRVR=" + _ServerName + ";")

        Catch Ex As Exception
            Throw New Exception("AgentConfig.ToString():" + ControlChars.NewLine + Ex.Message)

        End Try

        Return X.ToString
    End Function

    Public Sub ToObject(ByVal Codes As String)
        ' Resets first so that keys missing from Codes mean defaults, matching what ToString
        ' leaves out. Codes shorter than four characters, including Nothing, leave only the
        ' defaults.
        ResetDefaultValues()
        If Len(Codes) < 4 Then Exit Sub '<--- Nothing to do

        Dim Line() As String = Codes.ToString.Split(";")
        Dim i As Integer
        Dim Param1() As String
        Dim Param2() As String
        Dim Param4() As String

        Dim Cde As String

        '------ Get values
        For i = 0 To Line.GetLength(0) - 1
            ' The first four characters of each ;-separated segment pick the field, and the text
            ' after the first = is the value. "PORT=60000;SRVR=host1;" gives client 60000, server
            ' 58501 and name host1.
            Cde = Left(Line(i), 4)

            If Cde = "PORT" Then
                Param1 = Line(i).Split("=")
                Try
                    ' A segment without = makes index 1 out of range, and the empty Catch keeps
                    ' the default. Ports set here bypass both PortOK and the 1024 check.
                    _ClientPort = Val(Param1(1))
                Catch
                End Try

            ElseIf Cde = "MPRT" Then
                Param2 = Line(i).Split("=")
                Try
                    _ServerPort = Val(Param2(1))
                Catch
                End Try

            ElseIf Cde = "SRVR" Then
                Param4 = Line(i).Split("=")
                Try
                    _ServerName = Param4(1)
                Catch
                End Try

            End If
        Next i

    End Sub

    Enum MasterServerMode
        StandAlone = 0
        Master = 1
    End Enum
End Class
