Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports ePigeonUtils
Imports ePigeonUtils.TN.Math
Imports ePigeonUtils.TN.Message
Imports ePigeonUtils.TN.Security
Imports Xunit

Public Class UtilsTests
    ''' <summary>
    ''' Server.xml and Agent.xml live beside the library assembly, so tests delete them there to
    ''' start from defaults.
    ''' </summary>
    Private Shared ReadOnly LibFolder As String = Path.GetDirectoryName(GetType(ServerConfig).Assembly.Location)

    <Fact>
    Public Sub ServerConfig_SavesReadsAndConvertsCodes()
        ' With no file present, the defaults apply, such as 58502 for the client port.
        File.Delete(LibFolder & "\Server.xml")
        Dim Config As New ServerConfig
        Assert.Equal(58502, Config.ClientPort)
        Config.ClientPort = 60000
        Config.ClientUpgradeLocation = "/srv/upgrade"
        Config.Trace = True
        Config.GenEnabled = True
        Config.GenPort = 3200
        Config.SaveConfig()
        Dim Read As New ServerConfig
        Assert.Equal(60000, Read.ClientPort)
        Assert.Equal(58502, Read.UDPPort)
        Assert.Equal("/srv/upgrade", Read.ClientUpgradeLocation)
        Assert.True(Read.Trace)
        Assert.True(Read.GenEnabled)
        Assert.Equal(3200, Read.GenPort)

        ' ToObject reads the codes PORT, UDPP, TRCE, GENE and GENP, and ToString writes them back
        ' in that order.
        Read.ToObject("PORT=58502;UDPP=58502;TRCE;GENE;GENP=3200;")
        Assert.Equal("PORT=58502;UDPP=58502;TRCE;GENE;GENP=3200;", Read.ToString)
        ' A code missing from the text resets its setting. Without GENE the generator is disabled
        ' and GENP is no longer written.
        Read.ToObject("PORT=58502;")
        Assert.False(Read.GenEnabled)
        Assert.Equal("PORT=58502;UDPP=58502;", Read.ToString)
        ' The copy keeps Read's settings, and saving it rewrites the file that a new instance
        ' reads.
        Dim Copy As New ServerConfig(Read)
        Copy.ClientUpgradeLocation = "/srv/copy"
        Copy.SaveConfig()
        Assert.Equal("/srv/copy", New ServerConfig().ClientUpgradeLocation)
        File.Delete(LibFolder & "\Server.xml")
    End Sub

    <Fact>
    Public Sub ServerConfig_PortOKKeepsTheOldPort()
        Dim Config As New ServerConfig
        ' Port 80 is refused and 58502 stays. GenPort 58502, equal to the client port, is refused
        ' and 3101 stays, while 4000 is accepted.
        Config.ResetDefaultValues()
        Config.ClientPort = 80
        Assert.Equal(58502, Config.ClientPort)
        Config.GenPort = 58502
        Assert.Equal(3101, Config.GenPort)
        Config.GenPort = 4000
        Assert.Equal(4000, Config.GenPort)
    End Sub

    <Fact>
    Public Sub ServerConfig_ReadConfigFallsBackPerKey()
        ' The ClientPort of 12 in the file falls back to 58502 on its own, GenPort 5000 is kept,
        ' and absent keys take their defaults.
        File.WriteAllText(LibFolder & "\Server.xml", "<Configuration><Server><ClientPort>12</ClientPort><GenPort>5000</GenPort></Server></Configuration>")
        Dim Config As New ServerConfig
        Assert.Equal(58502, Config.ClientPort)
        Assert.Equal(58502, Config.UDPPort)
        Assert.Equal(5000, Config.GenPort)
        Assert.False(Config.Trace)
        File.Delete(LibFolder & "\Server.xml")
    End Sub

    <Fact>
    Public Sub AgentConfig_SavesReadsAndConvertsCodes()
        File.Delete(LibFolder & "\Agent.xml")
        Dim Config As New AgentConfig
        ' Without a file, ToString is empty. After saving, the codes are PORT for the client port,
        ' MPRT for the server port and SRVR for the server name.
        Assert.Equal("", Config.ToString)
        Config.ServerName = "master"
        Config.ServerPort = 40000
        Config.ClientPort = 40001
        Config.SaveConfig()
        Dim Read As New AgentConfig
        Assert.Equal("PORT=40001;MPRT=40000;SRVR=master;", Read.ToString)
        ' ToObject without PORT resets ClientPort to 58502. Assigning 58502 to ServerPort is
        ' refused, so 41000 stays.
        Read.ToObject("MPRT=41000;SRVR=other;")
        Assert.Equal(58502, Read.ClientPort)
        Assert.Equal(41000, Read.ServerPort)
        Assert.Equal("other", Read.ServerName)
        Read.ServerPort = 58502
        Assert.Equal(41000, Read.ServerPort)
        Dim Copy As New AgentConfig(Read)
        Copy.SaveConfig()
        Assert.Equal("other", New AgentConfig().ServerName)
        File.Delete(LibFolder & "\Agent.xml")
    End Sub

    <Fact>
    Public Sub Policies_SignedInRegistryAndTamperingGivesDefault()
        Dim Pol As New Policies("")
        Pol.LifeTime = 14
        Pol.CanExitClient = False
        Pol.DeniedExtensions = "exe"
        Pol.SaveProperties()
        Dim Read As New Policies
        Assert.Equal(14, Read.LifeTime)
        Assert.False(Read.CanExitClient)
        Assert.Equal("exe", Read.DeniedExtensions)

        ' Changing one value straight in the registry, outside SaveProperties, makes the read give
        ' the default LifeTime 7. The last line restores saved policies.
        Using Key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\ZaldeTec Inc.\ePigeon\Policies\LifeTime")
            Key.SetValue("Value", "30")
        End Using
        Assert.Equal(7, New Policies().LifeTime)
        Call New Policies("").SaveProperties()
    End Sub

    <Fact>
    Public Sub Policies_CodesRoundTrip()
        ' EXIT makes CanExitClient False, SEND makes CanSendToAll True, and CanSendMessages stays
        ' True. ToString writes the codes in a fixed order (EXIT, LFTM, DEXT, SEND, RCON) whatever
        ' the input order, adds RCON=60 by default, and keeps RCON=0 through a round trip.
        Dim Pol As New Policies("EXIT;LFTM=14;SEND;DEXT=exe,bat;RCON=30;")
        Assert.False(Pol.CanExitClient)
        Assert.True(Pol.CanSendToAll)
        Assert.Equal(14, Pol.LifeTime)
        Assert.Equal("exe,bat", Pol.DeniedExtensions)
        Assert.Equal(30, Pol.Reconnect)
        Assert.True(Pol.CanSendMessages)
        Assert.Equal("EXIT;LFTM=14;DEXT=exe,bat;SEND;RCON=30;", Pol.ToString)
        Assert.Equal("RCON=60;", New Policies("").ToString)
        Assert.Equal(0, New Policies(New Policies("RCON=0;").ToString).Reconnect)
    End Sub

    <Fact>
    Public Sub TNMessage_RoundTripsThroughItsText()
        ' Every property set here survives ToString and parsing. Subject follows the message text
        ' and UserName follows UserID, and changing the text makes IsIdentical false.
        Dim Msg As New TNMessage("0000-AAAA-BBBB", "Hello there", "ALERT")
        Msg.AllowReply = True
        Msg.ReceiptRequired = False
        Msg.DeleteAtExpiration = False
        Msg.RepeatValue = 5
        Msg.RepeatStep = RepeatSteps.repHour
        Msg.MsgDelivery = Delivery.Scheduled
        Msg.Status = MessageStatus.Expired
        Msg.UserID = "joe"
        Msg.Target = "ann,bob"
        Msg.StartDate = New Date(2026, 3, 4)
        Msg.ExpirationDate = New Date(2026, 5, 6, 7, 8, 9)
        Msg.CreationDate = New Date(2026, 1, 2, 3, 4, 5)
        Msg.ModificationDate = New Date(2026, 1, 3, 3, 4, 5)
        Dim Text As String = Msg.ToString
        Dim Copy As New TNMessage(Text)
        Assert.True(CBool(Copy.IsIdentical(Text)))
        Assert.True(CBool(Msg.IsIdentical(Text)))
        Assert.Equal("Hello there", Copy.Subject)
        Assert.Equal("joe", Copy.UserName)
        Assert.True(Copy.AllowReply)
        Assert.False(Copy.ReceiptRequired)
        Assert.Equal(New Date(2026, 5, 6, 7, 8, 9), Copy.ExpirationDate)
        Assert.Equal(New Date(2026, 1, 3, 3, 4, 5), Copy.ModificationDate)
        Assert.Equal(RepeatSteps.repHour, Copy.RepeatStep)
        Copy.Message = "changed"
        Assert.False(CBool(Copy.IsIdentical(Text)))
        Dim Fresh As New TNMessage("0000-AAAA-CCCC", "Created now")
        Assert.True(CBool(Fresh.IsIdentical(Fresh.ToString)))
    End Sub

    <Fact>
    Public Sub TNMessage_UniqueIDsAndMsgID()
        ' IDs are three groups of four digits or capitals, and the 2 ms pause separates the two
        ' calls in time. GetMsgID returns the field after the first STX, "ID1" here.
        Dim First As String = TNMessage.GetUniqueID
        Threading.Thread.Sleep(2)
        Dim Second As String = TNMessage.GetUniqueID
        Assert.Matches("^[0-9A-Z]{4}-[0-9A-Z]{4}-[0-9A-Z]{4}$", First)
        Assert.NotEqual(First, Second)
        Assert.Equal("ID1", TNMessage.GetMsgID("MSG" & ChrW(2) & "ID1" & ChrW(2) & "x" & ChrW(1) & "more"))
    End Sub

    <Fact>
    Public Sub Conversion_WritesAndReadsBases()
        ' 255 in base 2 is eight ones, and 1295 = 35 × 36 + 35 is "ZZ" in base 36. Lowercase is
        ' accepted, and base 31 round-trips. "Z" is digit 35, as base 36 shows, too big for base
        ' 31, so Any2Dec throws.
        Assert.Equal("11111111", Dec2Any(255, 2))
        Assert.Equal("ZZ", Dec2Any(1295, 36))
        Assert.Equal("0", Dec2Any(0, 31))
        Assert.Equal(1295L, Any2Dec("zz", 36))
        Assert.Equal(123456789L, Any2Dec(Dec2Any(123456789, 31), 31))
        Assert.StartsWith("Conversion.Any2Dec():", Assert.Throws(Of Exception)(Function() Any2Dec("Z", 31)).Message)
    End Sub

    <Fact>
    Public Sub Encryption_FramesSurviveSplitReads()
        Dim Enc As New Encryption
        ' A frame decrypts back, non-ASCII text too. Two frames are then fed in pieces of 3 bytes,
        ' 6 bytes and the rest. DecryptQ returns "" until a whole frame is queued, and after each
        ' piece the loop drains every complete frame, giving both messages in order.
        Dim Frame As Byte() = Enc.Encrypt("CMD" & ChrW(1) & "args")
        Assert.Equal("CMD" & ChrW(1) & "args", Enc.Decrypt(Frame))
        Assert.Equal("Café", Enc.Decrypt(Enc.Encrypt("Café")))
        Dim Stream As Byte() = Frame.Concat(Enc.Encrypt("WDG")).ToArray
        Dim Reader As New Encryption
        Dim Got As New List(Of String)
        For Each Piece In {Stream.Take(3), Stream.Skip(3).Take(6), Stream.Skip(9)}
            For Each B As Byte In Piece
                Reader.TCPMsgQueue.Enqueue(B)
            Next
            Dim Message As String = Reader.DecryptQ
            While Message <> ""
                Got.Add(Message)
                Message = Reader.DecryptQ
            End While
        Next
        Assert.Equal({"CMD" & ChrW(1) & "args", "WDG"}, Got.ToArray)
        Dim Garbage As New Encryption
        ' Six bytes that form no frame give "" and leave the queue empty.
        For Each B As Byte In New Byte() {1, 2, 3, 4, 5, 6}
            Garbage.TCPMsgQueue.Enqueue(B)
        Next
        Assert.Equal("", Garbage.DecryptQ)
        Assert.Equal(0, Garbage.TCPMsgQueue.Count)
    End Sub

    <Fact>
    Public Sub Encryption_EncodeAndHash()
        ' "ab": (97 + 98) * 97 + 8765 * 97 = 869120, written in base 18.
        Assert.Equal(Dec2Any(869120, 18), Encryption.Encode("ab"))
        Assert.Equal(869120L, Any2Dec(Encryption.Encode("ab"), 18))
        ' The hash has length 16, repeats for the same input and differs after a one-letter
        ' change.
        Assert.Equal(16, Encryption.GetMD5Hash("abc").Length)
        Assert.Equal(Encryption.GetMD5Hash("abc"), Encryption.GetMD5Hash("abc"))
        Assert.NotEqual(Encryption.GetMD5Hash("abc"), Encryption.GetMD5Hash("abd"))
    End Sub

    <Fact>
    Public Sub TNRegistry_SavesAndReads()
        ' SaveProperty returns True, and a missing value or a missing key both yield the given
        ' default.
        Assert.True(TNRegistry.SaveProperty("Tests", "Value", "42"))
        Assert.Equal("42", TNRegistry.ReadProperty("Tests", "Value", "none"))
        Assert.Equal("none", TNRegistry.ReadProperty("Tests", "Absent", "none"))
        Assert.Equal("none", TNRegistry.ReadProperty("NoSuchKey", "Value", "none"))
    End Sub
End Class
