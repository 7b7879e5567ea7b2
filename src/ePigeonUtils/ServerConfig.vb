' Holds the server's settings (client TCP port, UDP port, client upgrade location, trace flag, and
' the remote generator port and enabled flag) and moves them between three forms: an XML file read
' and written through ConfigInfos, a compact semicolon-separated code string, and the public
' properties. The ComponentModel attributes give property grids a category, description and
' default for each property. The parameterless constructor loads Server.xml from the executing
' assembly's folder and falls back to built-in defaults when that file is absent. ToString and
' ToObject form a pair, and ToObject resets every field before parsing, so a token that is left
' out means the default value.
Imports TNXmlConfig

<Serializable()> _
Public Class ServerConfig

    ''' <summary>
    ''' These fields back the properties. ReadConfig, CopyTo, ResetDefaultValues and ToObject assign
    ''' them directly, so only the ClientPort and GenPort setters run the PortOK check.
    ''' </summary>
    Dim _ClientPort As Integer
    Dim _UDPPort As Integer
    Dim _GenPort As Integer
    Dim _ClientUpgradeLocation As String
    Dim _Trace As Boolean
    Dim _GenEnabled As Boolean


    <System.ComponentModel.Category("Communication")> _
    <System.ComponentModel.Description("TCP Client/Agent Communication Port Number")> _
      <System.ComponentModel.DefaultValue(DEFAULTCLIENTPORT)> _
    Public Property ClientPort() As Integer
        Get
            ClientPort = _ClientPort
        End Get
        Set(ByVal Value As Integer)
            ' A rejected value is dropped without an error and the old port stays. For example,
            ' setting 80 keeps the previous ClientPort.
            _ClientPort = PortOK(Value, _ClientPort)
        End Set
    End Property

    <System.ComponentModel.Category("Communication")> _
<System.ComponentModel.Description("UDP Client Communication Port Number")> _
  <System.ComponentModel.DefaultValue(DEFAULTCLIENTPORT)> _
Public Property UDPPort() As Integer
        Get
            UDPPort = _UDPPort
        End Get
        Set(ByVal Value As Integer)
            ' Unlike the other two ports, no range or conflict check applies here, so any integer
            ' is stored.
            _UDPPort = Value
        End Set
    End Property

    <System.ComponentModel.Category("Operation Mode")> _
 <System.ComponentModel.Description("Location for the Client Upgrade files")> _
 <System.ComponentModel.DefaultValue("")> _
 Public Property ClientUpgradeLocation() As String
        Get
            ClientUpgradeLocation = _ClientUpgradeLocation
        End Get
        Set(ByVal Value As String)
            _ClientUpgradeLocation = Value
        End Set
    End Property

    <System.ComponentModel.Category("Operation Mode")> _
  <System.ComponentModel.Description("Debug tracing ON/OFF")> _
  <System.ComponentModel.DefaultValue(False)> _
  Public Property Trace() As Boolean
        Get
            Trace = _Trace
        End Get
        Set(ByVal Value As Boolean)
            _Trace = Value
        End Set
    End Property

    <System.ComponentModel.Category("Remote Generators")> _
<System.ComponentModel.Description("Remote Generators Communication Port Number")> _
  <System.ComponentModel.DefaultValue(DEFAULTGENPORT)> _
 Public Property GenPort() As Integer
        Get
            GenPort = _GenPort
        End Get
        Set(ByVal Value As Integer)
            ' Same rule as ClientPort. With ClientPort at 58502, setting GenPort to 58502 leaves
            ' GenPort unchanged.
            _GenPort = PortOK(Value, _GenPort)
        End Set
    End Property

    <System.ComponentModel.Category("Remote Generators")> _
   <System.ComponentModel.Description("Remote Generators Enabled ON/OFF")> _
   <System.ComponentModel.DefaultValue(False)> _
   Public Property GenEnabled() As Boolean
        Get
            GenEnabled = _GenEnabled
        End Get
        Set(ByVal Value As Boolean)
            _GenEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns OldValue when Value is below 1024 or equals the current ClientPort or GenPort, and
    ''' returns Value otherwise. For example, with ports 58502 and 3101, an input of 4000 returns
    ''' 4000 and an input of 58502 returns the old value.
    ''' </summary>
    Private Function PortOK(ByVal Value As Integer, ByVal OldValue As Integer) As Integer
        If (Value < 1024) Then Return OldValue
        If (Value = _ClientPort) Then Return OldValue
        If (Value = _GenPort) Then Return OldValue
        Return Value
    End Function

    Public Sub New()
        MyBase.New()
        ' The file name is fixed as Server.xml in the assembly's directory. SaveConfig writes back
        ' to this same path.
        _ConfigFileName = System.IO.Path.GetDirectoryName( _
   System.Reflection.Assembly.GetExecutingAssembly().Location) & "\Server.xml"
        ' ReadConfig returns False only when the file is missing, and it then leaves the fields at
        ' zero or Nothing, so defaults must be applied.
        If Not ReadConfig() Then
            ResetDefaultValues()
        End If
    End Sub

    ''' <summary>
    ''' Produces an independent copy that also shares the source's file path, so SaveConfig on the
    ''' copy writes the same file.
    ''' </summary>
    Public Sub New(ByRef Config As ServerConfig)
        MyBase.New()
        CopyTo(Config)
    End Sub

    Private _ConfigFileName As String

    Private Const DEFAULTAGENTPORT As Integer = 58501
    Private Const DEFAULTCLIENTPORT As Integer = 58502
    Private Const DEFAULTGENPORT As Integer = 3101

    ''' <summary>
    ''' Returns True whenever the file exists. Any missing key takes its default, and ports below
    ''' 1024 are replaced.
    ''' </summary>
    Public Function ReadConfig() As Boolean
        Dim ConfigFile As ConfigInfos = _
  New ConfigInfos(_ConfigFileName)
        If Not ConfigFile.FileExists Then Return False
        With ConfigFile
            ' Val reads only leading digits, so a non-numeric entry such as "abc" gives 0. The
            ' 1024 check below then restores 58502.
            _ClientPort = Val(.GetKeyValue("Server", "ClientPort", DEFAULTCLIENTPORT.ToString))
            If (_ClientPort < 1024) Then
                _ClientPort = DEFAULTCLIENTPORT
            End If
            ' When the key is missing, the UDP port defaults to the ClientPort just read. An
            ' out-of-range value falls back to 58502, not to ClientPort.
            _UDPPort = Val(.GetKeyValue("Server", "UDPPort", _ClientPort.ToString))
            If (_UDPPort < 1024) Then
                _UDPPort = DEFAULTCLIENTPORT
            End If
            _ClientUpgradeLocation = .GetKeyValue("Server", "ClientUpgradeLocation", "")
            ' Any stored text other than "0", such as "1" or "yes", turns tracing on.
            _Trace = IIf(.GetKeyValue("Server", "Trace", "0") = "0", False, True)
            ' Only the 1024 floor is enforced here. A GenPort equal to ClientPort is accepted,
            ' unlike in the property setter.
            _GenPort = Val(.GetKeyValue("Server", "GenPort", DEFAULTGENPORT.ToString))
            If (_GenPort < 1024) Then
                _GenPort = DEFAULTGENPORT
            End If
            _GenEnabled = IIf(.GetKeyValue("Server", "GenEnabled", "0") = "0", False, True)
        End With
        Return True
    End Function

    Public Sub SaveConfig()
        Dim ConfigFile As ConfigInfos = New ConfigInfos(_ConfigFileName)
        With ConfigFile
            .PutKeyValue("Server", "ClientPort", _ClientPort.ToString)
            .PutKeyValue("Server", "UDPPort", _UDPPort.ToString)
            .PutKeyValue("Server", "ClientUpgradeLocation", _ClientUpgradeLocation)
            ' Booleans are stored as "1" or "0" to match the "0" test in ReadConfig.
            .PutKeyValue("Server", "Trace", IIf(_Trace, "1", "0"))
            .PutKeyValue("Server", "GenPort", _GenPort.ToString)
            .PutKeyValue("Server", "GenEnabled", IIf(_GenEnabled, "1", "0"))
            .Dispose()
        End With
    End Sub

    ''' <summary>
    ''' Reads through the property getters, which do not validate. Any failure, such as a Nothing
    ''' Cfg, is rethrown as a plain Exception whose message starts with the method name.
    ''' </summary>
    Private Sub CopyTo(ByVal Cfg As ServerConfig)
        Try
            _ClientPort = Cfg.ClientPort
            _UDPPort = Cfg.UDPPort
            _ClientUpgradeLocation = Cfg.ClientUpgradeLocation
            _Trace = Cfg.Trace
            _GenPort = Cfg.GenPort
            _GenEnabled = Cfg.GenEnabled
            _ConfigFileName = Cfg._ConfigFileName
        Catch Ex As Exception
            Throw New Exception("ServerConfig.CopyTo():" & vbCrLf & Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves _ConfigFileName untouched, so a later SaveConfig still targets the same file.
    ''' </summary>
    Public Sub ResetDefaultValues()
        Try
            _ClientPort = DEFAULTCLIENTPORT
            _UDPPort = DEFAULTCLIENTPORT
            _ClientUpgradeLocation = ""
            _Trace = False
            _GenPort = DEFAULTGENPORT
            _GenEnabled = False
        Catch Ex As Exception
            Throw New Exception("Policies.ResetDefaultValues():" & vbCrLf & Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Empty and false values are omitted. GENP appears only when generators are enabled and the
    ''' port is not the default: enabled with port 4000 gives
    ''' "PORT=58502;UDPP=58502;GENE;GENP=4000;".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim Buff As System.Text.StringBuilder = New System.Text.StringBuilder
        Try
            Buff.Append("PORT=" & _ClientPort.ToString & ";")
            Buff.Append("UDPP=" & _UDPPort.ToString & ";")
            If (_ClientUpgradeLocation.Length > 0) Then
                Buff.Append("CLOC=" & _ClientUpgradeLocation & ";")
            End If
            If (_Trace) Then Buff.Append("TRCE;")
            If (_GenEnabled) Then
                Buff.Append("GENE;")
                If (_GenPort <> DEFAULTGENPORT) Then
                    Buff.Append("GENP=" & _GenPort.ToString & ";")
                End If
            End If
        Catch Ex As Exception
            Throw New Exception("ServerConfig.ToString():" & vbCrLf & Ex.Message)
        End Try
        ToString = Buff.ToString
    End Function

    Public Sub ToObject(ByVal Codes As String)
        Dim Token As String
        Dim ObjProps, ParProps As String()
        Dim I As Integer
        Dim ParName As String
        Dim LenCodes As Integer
        ' Resetting first makes every absent token mean its default. Input shorter than 4
        ' characters therefore yields pure defaults.
        ResetDefaultValues()
        LenCodes = Len(Codes)
        If (LenCodes < 4) Then
            Return
        End If
        ' The trailing ";" produces an empty last token, which matches no prefix and is ignored,
        ' as are unknown prefixes.
        ObjProps = Codes.ToString.Split(";"c)
        For I = 0 To ObjProps.GetLength(0) - 1
            Token = ObjProps(I)
            ' The first four characters choose the field. Left returns the whole token when it is
            ' shorter.
            ParName = Microsoft.VisualBasic.Left(Token, 4)
            If (ParName = "CLOC") Then
                ParProps = Token.Split("="c)
                ' The Try covers a token with no "=", such as "CLOC" alone, where ParProps(1) does
                ' not exist and the default is kept.
                Try
                    _ClientUpgradeLocation = ParProps(1)
                Catch
                End Try
            ElseIf (ParName = "PORT") Then
                ParProps = Token.Split("="c)
                Try
                    ' Values are stored without the PortOK check or the 1024 floor. Val turns
                    ' "12ab" into 12.
                    _ClientPort = Val(ParProps(1))
                Catch
                End Try
            ElseIf (ParName = "UDPP") Then
                ParProps = Token.Split("="c)
                Try
                    _UDPPort = Val(ParProps(1))
                Catch
                End Try
            ElseIf (ParName = "TRCE") Then
                _Trace = True
            ElseIf (ParName = "GENE") Then
                _GenEnabled = True
            ElseIf (ParName = "GENP") Then
                ParProps = Token.Split("="c)
                Try
                    _GenPort = Val(ParProps(1))
                Catch
                End Try

            End If
        Next
    End Sub


End Class
