' Holds a user's messaging policy settings and moves them between three forms. The settings are
' mostly permission flags, plus a message lifetime in days, a reconnect interval in minutes and a
' comma-separated list of denied link extensions. ResetDefaultValues sets the baseline that every
' other path builds on: ReadProperties overlays signed values from HKEY_LOCAL_MACHINE, and
' ToObject overlays a compact code string. SaveProperties writes each setting with a KeyValidator
' signature, and ToString produces the code string that ToObject parses, listing only settings
' that differ from the baseline. Registry reads and string parsing assign the fields directly, so
' the range checks in the LifeTime and Reconnect setters do not apply to them.
Option Strict On

Imports Microsoft.Win32
Imports System.ComponentModel
Imports TNValidator.TNValidators

''' <summary>
''' Only the parameterless constructor reads the registry; the copying and parsing constructors
''' never touch it.
''' </summary>
Public Class Policies

    ' #### Constructors #### ''''''''''''''''''''''' '
    ''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub New()
        ' Reset must come first: ReadProperties passes each field's current value as the fallback,
        ' so a registry entry that is missing or fails its signature check leaves the built-in
        ' default in place.
        ResetDefaultValues()
        ReadProperties()
    End Sub

    Public Sub New(ByVal Pol As Policies)
        ' Takes every setting from Pol as it stands, whether Pol's values came from the registry
        ' or from a code string.
        CopyTo(Pol)
    End Sub

    Public Sub New(ByVal PolString As String)
        ' ToObject resets to defaults before parsing, so an empty or too short string yields a
        ' default policy set.
        ToObject(PolString)
    End Sub

#Region "Copy, Convertion functions "
    ''''' #### Copy, Convertion functions #### '''''

    Private Sub CopyTo(ByVal Pol As Policies)
        ' Despite its name this fills the current instance from Pol, reading through the public
        ' getters; a Nothing Pol raises NullReferenceException, which is rethrown as a plain
        ' Exception keeping only the message.
        Try
            With Pol
                _CanSendMessages = .CanSendMessages
                _CanCreateRepeating = .CanCreateRepeating
                _CanRequestNotification = .CanRequestNotification
                _UsePigeonGroups = .UsePigeonGroups
                _UseDomainGroups = .UseDomainGroups
                _CanExitClient = .CanExitClient
                _CanModifyDisplayOptions = .CanModifyDisplayOptions
                _CanAdminister = .CanAdminister
                _LifeTime = .LifeTime
                _DeniedExtensions = .DeniedExtensions
                _CanSendToAll = .CanSendToAll
                _CanLinkDocument = .CanLinkDocument
                _CanBroadcast = .CanBroadcast
                _Reconnect = .Reconnect
            End With
        Catch ex As Exception
            Throw New Exception("Policies.CopyTo():" & vbCrLf & ex.Message)
        Finally
            GC.Collect()
        End Try
    End Sub
#End Region

#Region "Properties "
    ''''' #### Properties #### '''''''''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private _CanSendMessages As Boolean
    Private _CanCreateRepeating As Boolean
    Private _CanRequestNotification As Boolean
    Private _UseDomainGroups As Boolean
    Private _UsePigeonGroups As Boolean
    Private _CanExitClient As Boolean
    Private _CanModifyDisplayOptions As Boolean
    Private _CanAdminister As Boolean
    Private _LifeTime As Integer
    Private _DeniedExtensions As String
    Private _CanLinkDocument As Boolean
    Private _CanSendToAll As Boolean
    Private _CanBroadcast As Boolean
    Private _Reconnect As Integer

    ''' <summary>
    ''' The DefaultValue attributes in this region only tell a designer such as PropertyGrid which
    ''' value counts as unchanged; the fields get their starting values from ResetDefaultValues, and
    ''' ToString compares against those.
    ''' </summary>
    <DefaultValue("exe,bat,cmd,vbs")> _
    <Category("Miscellaneous")> _
    <Description("Comma separated denied file extensions for links")> _
    Public Property DeniedExtensions() As String
        Get
            Return _DeniedExtensions
        End Get
        Set(ByVal Value As String)
            _DeniedExtensions = Value
        End Set
    End Property

    <Category("Messages")> _
    <Description("Number of days a message will stay active by default")> _
    <DefaultValue(7)> _
    Public Property LifeTime() As Integer
        Get
            Return _LifeTime
        End Get
        Set(ByVal Value As Integer)
            ' Zero or negative days are ignored silently, keeping the previous value; for example
            ' setting -3 while the value is 7 leaves 7.
            If Value > 0 Then
                _LifeTime = Value
            End If
        End Set
    End Property

    <DefaultValue(True)> _
    <Description("User can create new messages")> _
    <Category("Messages")> _
    Public Property CanSendMessages() As Boolean
        Get
            Return _CanSendMessages
        End Get
        Set(ByVal Value As Boolean)
            _CanSendMessages = Value
        End Set
    End Property

    <Description("User can create repeating messages")> _
    <DefaultValue(True)> _
    <Category("Messages")> _
    Public Property CanCreateRepeating() As Boolean
        Get
            Return _CanCreateRepeating
        End Get
        Set(ByVal Value As Boolean)
            _CanCreateRepeating = Value
        End Set
    End Property

    <Description("User can link their message to a document")> _
          <Category("Messages")> _
          <DefaultValue(True)> _
    Public Property CanLinkDocument() As Boolean
        Get
            Return _CanLinkDocument
        End Get
        Set(ByVal Value As Boolean)
            _CanLinkDocument = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other flags this one starts as False in ResetDefaultValues, so ToString writes
    ''' its code when it is True.
    ''' </summary>
    <DefaultValue(False)> _
    <Category("Messages")> _
    <Description("User can create repeating messages")> _
    Public Property CanSendToAll() As Boolean
        Get
            Return _CanSendToAll
        End Get
        Set(ByVal Value As Boolean)
            _CanSendToAll = Value
        End Set
    End Property

    <Category("Messages")> _
    <Description("In a Master/Agents configuration, user can send a message to every clients connected to any agent")> _
    <DefaultValue(True)> _
    Public Property CanBroadcast() As Boolean
        Get
            Return _CanBroadcast
        End Get
        Set(ByVal Value As Boolean)
            _CanBroadcast = Value
        End Set
    End Property

    <Category("Miscellaneous")> _
    <Description("User can be notified when a user logs in and out")> _
    <DefaultValue(True)> _
    Public Property CanRequestNotification() As Boolean
        Get
            Return _CanRequestNotification
        End Get
        Set(ByVal Value As Boolean)
            _CanRequestNotification = Value
        End Set
    End Property

    <Description("Type of Domain Groups used")> _
    <DefaultValue(True)> _
          <Category("Groups")> _
    Public Property UseDomainGroups() As Boolean
        Get
            Return _UseDomainGroups
        End Get
        Set(ByVal Value As Boolean)
            _UseDomainGroups = Value
        End Set
    End Property

    <Description("User can send messages to Pigeon groups")> _
    <DefaultValue(True)> _
    <Category("Groups")> _
    Public Property UsePigeonGroups() As Boolean
        Get
            Return _UsePigeonGroups
        End Get
        Set(ByVal Value As Boolean)
            _UsePigeonGroups = Value
        End Set
    End Property

    <Category("Miscellaneous")> _
    <DefaultValue(False)> _
    <Description("User can exit the Pigeon Client application")> _
    Public Property CanExitClient() As Boolean
        Get
            Return _CanExitClient
        End Get
        Set(ByVal Value As Boolean)
            _CanExitClient = Value
        End Set
    End Property

    <DefaultValue(60)> _
    <Category("Miscellaneous")> _
    <Description("Number of minutes between each Reconnect wake-up")> _
    Public Property Reconnect() As Integer
        Get
            Return _Reconnect
        End Get
        Set(ByVal Value As Integer)
            ' Accepts -1 through 999 and ignores anything else, so 1000 leaves the old value while
            ' -1 and 0 pass.
            If Value > -2 And Value < 1000 Then
                _Reconnect = Value
            End If
        End Set
    End Property

    <Description("User can modify the display options")> _
    <Category("Miscellaneous")> _
    <DefaultValue(True)> _
    Public Property CanModifyDisplayOptions() As Boolean
        Get
            Return _CanModifyDisplayOptions
        End Get
        Set(ByVal Value As Boolean)
            _CanModifyDisplayOptions = Value
        End Set
    End Property

    <Description("User can administer their messages")> _
    <DefaultValue(True)> _
    <Category("Miscellaneous")> _
    Public Property CanAdminister() As Boolean
        Get
            Return _CanAdminister
        End Get
        Set(ByVal Value As Boolean)
            _CanAdminister = Value
        End Set
    End Property

#End Region

    ''''' #### Registry interface functions #### ''''''
    Private Function SaveProperty(ByRef propName As String, ByRef propValue As String, ByRef validator As KeyValidator) As Boolean
        ' Writes two values under a per-property subkey, creating it if needed; the signed text
        ' joins the property name and the value, the same text ReadProperty checks.
        Dim Key As RegistryKey

        Try
            Key = Registry.LocalMachine.CreateSubKey("Software\ZaldeTec Inc.\ePigeon\Policies\" & propName)
            Key.SetValue("Value", propValue)
            Key.SetValue("Signature", validator.Sign(propName & propValue))
        Finally
            ' Key stays Nothing when CreateSubKey throws, so this check avoids a second exception;
            ' the original one still propagates, and SaveProperties stops at that property with
            ' earlier ones already written.
            If Not Key Is Nothing Then
                Key.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored value only when its signature validates against name plus value;
    ''' otherwise it returns defaultValue, which callers pass as the field's current value.
    ''' </summary>
    Private Function ReadProperty(ByRef propName As String, ByVal defaultValue As String, ByRef validator As KeyValidator) As String
        Dim Key As RegistryKey
        Dim propVerifier As String
        Dim propValue As String

        Try
            ' OpenSubKey returns Nothing for a missing subkey, so the next line throws and the
            ' Catch returns defaultValue.
            Key = Registry.LocalMachine.OpenSubKey("Software\ZaldeTec Inc.\ePigeon\Policies\" & propName, False)
            propValue = CType(Key.GetValue("Value", defaultValue), String)
            propVerifier = CType(Key.GetValue("Signature", defaultValue), String)

            If validator.Validate(propName & propValue, propVerifier) Then
                Return propValue
            Else
                Return defaultValue
            End If
        Catch
            ' Any failure while opening or reading, such as a missing key or denied access, ends
            ' here with the fallback, so one broken entry does not stop ReadProperties.
            Return defaultValue
        Finally
            If Not Key Is Nothing Then
                Key.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' One KeyValidator, initialised once, checks every property. Each field's current value is the
    ''' fallback, so call this after ResetDefaultValues or on an instance whose values should
    ''' survive missing or unsigned entries. It always returns True.
    ''' </summary>
    Public Function ReadProperties() As Boolean
        Dim validator As KeyValidator = New KeyValidator()
        validator.Init()

        ' CBool accepts "True" or "False" in any case and numeric text, and throws
        ' InvalidCastException on other text, which nothing here catches; the lines below instead
        ' compare with "True" exactly, so any other stored text means False.
        _CanSendMessages = CBool(ReadProperty("CanSendMessages", CStr(_CanSendMessages), validator))
        _CanCreateRepeating = (ReadProperty("CanCreateRepeating", _CanCreateRepeating.ToString, validator) = Boolean.TrueString)
        _CanRequestNotification = (ReadProperty("CanRequestNotification", _CanRequestNotification.ToString, validator) = Boolean.TrueString)
        _UseDomainGroups = (ReadProperty("UseDomainGroups", _UseDomainGroups.ToString, validator) = Boolean.TrueString)
        _UsePigeonGroups = (ReadProperty("UsePigeonGroups", _UsePigeonGroups.ToString, validator) = Boolean.TrueString)
        _CanExitClient = (ReadProperty("CanExitClient", _CanExitClient.ToString, validator) = Boolean.TrueString)
        _CanModifyDisplayOptions = (ReadProperty("CanModifyDisplayOptions", _CanModifyDisplayOptions.ToString, validator) = Boolean.TrueString)
        _CanAdminister = (ReadProperty("CanAdminister", _CanAdminister.ToString, validator) = Boolean.TrueString)
        ' Val reads the leading number and gives 0 for text with none, so "14 days" becomes 14;
        ' CInt then rounds half to even, turning 2.5 into 2.
        _LifeTime = CInt(Val(ReadProperty("LifeTime", CStr(_LifeTime), validator)))
        _DeniedExtensions = ReadProperty("DeniedExtensions", _DeniedExtensions, validator)
        _CanLinkDocument = (ReadProperty("CanLinkDocument", _CanLinkDocument.ToString, validator) = Boolean.TrueString)
        _CanSendToAll = (ReadProperty("CanSendToAll", _CanSendToAll.ToString, validator) = Boolean.TrueString)
        _CanBroadcast = (ReadProperty("CanBroadcast", _CanBroadcast.ToString, validator) = Boolean.TrueString)
        _Reconnect = CInt(Val(ReadProperty("Reconnect", CStr(_Reconnect), validator)))

        Return True
    End Function

    ''' <summary>
    ''' Writes all fourteen settings, each with its own signature, as Boolean.ToString text "True"
    ''' or "False", which is exactly what ReadProperties compares against.
    ''' </summary>
    Public Sub SaveProperties()
        Dim validator As KeyValidator = New KeyValidator()
        validator.Init()
        SaveProperty("CanSendMessages", _CanSendMessages.ToString, validator)
        SaveProperty("CanCreateRepeating", _CanCreateRepeating.ToString, validator)
        SaveProperty("CanRequestNotification", _CanRequestNotification.ToString, validator)
        SaveProperty("UseDomainGroups", _UseDomainGroups.ToString, validator)
        SaveProperty("UsePigeonGroups", _UsePigeonGroups.ToString, validator)
        SaveProperty("CanExitClient", _CanExitClient.ToString, validator)
        SaveProperty("CanModifyDisplayOptions", _CanModifyDisplayOptions.ToString, validator)
        SaveProperty("CanAdminister", _CanAdminister.ToString, validator)
        SaveProperty("LifeTime", _LifeTime.ToString, validator)
        SaveProperty("DeniedExtensions", _DeniedExtensions, validator)
        SaveProperty("CanLinkDocument", _CanLinkDocument.ToString, validator)
        SaveProperty("CanSendToAll", _CanSendToAll.ToString, validator)
        SaveProperty("CanBroadcast", _CanBroadcast.ToString, validator)
        SaveProperty("Reconnect", _Reconnect.ToString, validator)
    End Sub

#Region "General Functions "
    ''''' #### General Functions #### ''''''''''''''''''
    ''''''''''''''''''''''''''''''''''''''''''''''''''''

    Public Overrides Function ToString() As String
        ' Builds a semicolon-terminated list of four-letter codes, one per setting that differs
        ' from the ResetDefaultValues baseline; flag codes carry no value, while LFTM, DEXT and
        ' RCON carry one after "=". A fully default set gives "RCON=60;".
        Dim Codes As New System.Text.StringBuilder
        Try
            If Not _CanSendMessages Then Codes.Append("MSGS;")
            If Not _CanCreateRepeating Then Codes.Append("RPTG;")
            If Not _CanRequestNotification Then Codes.Append("NOTE;")
            If Not _UseDomainGroups Then Codes.Append("NTDG;")
            If Not _UsePigeonGroups Then Codes.Append("PIGG;")
            If Not _CanExitClient Then Codes.Append("EXIT;")
            If Not _CanModifyDisplayOptions Then Codes.Append("DSPO;")
            If Not _CanAdminister Then Codes.Append("ADMN;")
            ' Defaults built with ResetDefaultValues and then CanExitClient off and LifeTime 14
            ' give "EXIT;LFTM=14;RCON=60;". RCON is always written, the default of 60 too, so 0
            ' survives a round trip.
            If _LifeTime <> 7 Then Codes.Append("LFTM=" & _LifeTime.ToString & ";")
            ' The list is written raw, so it must not contain ";" or "=" if ToObject is to read
            ' back the same text.
            If _DeniedExtensions <> "exe,bat,cmd,vbs,reg" Then Codes.Append("DEXT=" & _DeniedExtensions & ";")
            If Not _CanLinkDocument Then Codes.Append("LINK;")
            If _CanSendToAll Then Codes.Append("SEND;")
            If Not _CanBroadcast Then Codes.Append("BRDC;")
            Codes.Append("RCON=" & _Reconnect.ToString & ";")
        Catch ex As Exception
            Throw New Exception("Policies.ToString():" & vbCrLf & ex.Message)
        End Try
        Return Codes.ToString
    End Function

    ''' <summary>
    ''' Parses the ToString format: every setting starts from its default and each token changes at
    ''' most one field, so codes may come in any order, unknown tokens are ignored, and a later
    ''' LFTM, DEXT or RCON overrides an earlier one.
    ''' </summary>
    Public Sub ToObject(ByVal Codes As String)
        Dim Policies() As String
        Dim i As Integer
        Dim s1() As String
        Dim s2() As String
        Dim s3() As String

        ResetDefaultValues()

        ' Nothing, empty or shorter text leaves the defaults; RCON is not required, so a string of
        ' flag codes alone is enough.
        If Len(Codes) < 4 Then Exit Sub

        Try
            ' The trailing ";" yields a final empty element, which matches no case below.
            Policies = Codes.ToString.Split(CChar(";"))

            For i = 0 To Policies.GetLength(0) - 1
                ' Only the first four characters are compared, so a token such as "MSGSX" still
                ' counts as MSGS.
                Select Case Left(Policies(i), 4)

                    Case "MSGS" : _CanSendMessages = False
                    Case "RPTG" : _CanCreateRepeating = False
                    Case "NOTE" : _CanRequestNotification = False
                    Case "NTDG" : _UseDomainGroups = False
                    Case "PIGG" : _UsePigeonGroups = False
                    Case "EXIT" : _CanExitClient = False
                    Case "DSPO" : _CanModifyDisplayOptions = False
                    Case "ADMN" : _CanAdminister = False
                    ' A token without "=" throws IndexOutOfRangeException, which the empty Catch
                    ' swallows, keeping the default; "LFTM=abc" yields 0 through Val.
                    Case "LFTM" : Try : s1 = Policies(i).Split(CChar("=")) : _LifeTime = CInt(Val(s1(1))) : Catch : End Try
                    ' Only the text between the first and second "=" is kept, so "DEXT=exe" sets
                    ' "exe" and "DEXT=" sets an empty list.
                    Case "DEXT" : Try : s2 = Policies(i).Split(CChar("=")) : _DeniedExtensions = s2(1) : Catch : End Try
                    Case "LINK" : _CanLinkDocument = False
                    ' SEND switches its setting on, the reverse of the other flag codes, matching
                    ' how ToString writes it.
                    Case "SEND" : _CanSendToAll = True
                    Case "BRDC" : _CanBroadcast = False
                    Case "RCON" : Try : s3 = Policies(i).Split(CChar("=")) : _Reconnect = CInt(Val(s3(1))) : Catch : End Try

                End Select
            Next i
        Catch ex As Exception
            Throw New Exception("Policies.ToObject(" & Codes & "):" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' These values are the baseline that ToString leaves out and that ToObject and ReadProperties
    ''' start from, so changing one changes what every stored code string means; ToString repeats 7
    ''' and the extension list itself, so keep both places in step.
    ''' </summary>
    Public Sub ResetDefaultValues()
        Try
            _CanSendMessages = True
            _CanCreateRepeating = True
            _CanRequestNotification = True
            _UseDomainGroups = True
            _UsePigeonGroups = True
            _CanExitClient = True
            _CanModifyDisplayOptions = True
            _CanAdminister = True
            _LifeTime = 7
            _DeniedExtensions = "exe,bat,cmd,vbs,reg"
            _CanLinkDocument = True
            _CanSendToAll = False
            _CanBroadcast = True
            _Reconnect = 60
        Catch ex As Exception
            Throw New Exception("Policies.ResetDefaultValues():" & vbCrLf & ex.Message)
        End Try
    End Sub
#End Region

End Class
