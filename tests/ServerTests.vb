Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports ePigeonUtils
Imports ePigeonUtils.TN.Message
Imports Xunit

Public Class ServerTests
    ''' <summary>
    ''' STX separates the fields of a message's arguments and ETX separates the fields inside one of
    ''' them, such as one level in the LVL list. ChrW(1) sits between the command and its arguments
    ''' in a raw message, as the CON and CUL asserts show.
    ''' </summary>
    Private Shared ReadOnly STX As String = ChrW(2)
    Private Shared ReadOnly ETX As String = ChrW(3)

    ''' <summary>
    ''' Keeps only the command names, in the order they arrived, so a whole exchange can be compared
    ''' as one array.
    ''' </summary>
    Private Shared Function Cmds(ByVal Messages As List(Of ePigeonXmit.XmitData)) As String()
        Return Messages.Select(Function(M) M.CMD).ToArray
    End Function

    ''' <summary>
    ''' Parses a raw message string as XmitData and keeps its arguments, dropping the command.
    ''' </summary>
    Private Shared Function ArgsOf(ByVal Message As String) As String
        Return New ePigeonXmit.XmitData(Message).Args
    End Function

    ''' <summary>
    ''' Tries a TCP connect to the loopback port every 250 ms, and an opened connection proves
    ''' something is listening. After 15 seconds the When filter turns false, so the connect
    ''' exception is no longer caught and fails the test instead of looping forever.
    ''' </summary>
    Private Shared Sub WaitListening(ByVal Port As Integer)
        Dim Deadline As Date = Date.Now.AddSeconds(15)
        Do
            Try
                Using Probe As New TcpClient("127.0.0.1", Port)
                    Return
                End Using
            Catch When Date.Now < Deadline
                Threading.Thread.Sleep(250)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Builds the arguments that MSG, MUP, RPA, PKG and PUP take: the ID, an expiration a week
    ''' ahead and the serialized TNMessage, joined by STX.
    ''' </summary>
    Private Shared Function NewMessage(ByVal ID As String, ByVal Text As String) As String
        Return ID & STX & Date.Now.AddDays(7).ToString & STX & New TNMessage(ID, Text).ToString
    End Function

    <Fact>
    Public Sub StartAndStop()
        ' Port 0 lets the system pick a free UDP port on loopback, and the server is then told to
        ' send its start and restart datagrams there.
        Dim Datagram As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
        ' Without a timeout, Receive would block forever if no datagram came; with it, the test
        ' fails after 10 seconds.
        Datagram.Client.ReceiveTimeout = 10000
        Dim Port As Integer = CType(Datagram.Client.LocalEndPoint, IPEndPoint).Port
        ' Seeds the database before the server starts: a message that expired two days ago, one
        ' that expires in two days, and a machine on loopback. Start-up purging and the UDP notice
        ' are checked against these rows.
        Dim Prepare = Sub(DB As ePigeonDB.ServerDB)
                          Dim Messages = DB.OpenVistaTable("tblMessages")
                          For Each Row In {("old", -2), ("current", 2)}
                              Messages.Insert()
                              Messages.PutString("MsgID", Row.Item1)
                              Messages.PutDateTime("Expiration", Date.Today.AddDays(Row.Item2))
                              Messages.Post()
                          Next
                          Dim Machines = DB.OpenVistaTable("tblMachines")
                          Machines.Insert()
                          Machines.PutString("MachineID", "PC1")
                          Machines.PutString("MachineIP", "127.0.0.1")
                          Machines.Post()
                      End Sub
        Using Run As New ServerRun(Sub(C) C.UDPPort = Port, Prepare)
            ' A fresh database receives six default levels, ALARM among them.
            Assert.Equal(6, Run.Table("tblLevels").RowCount)
            Assert.True(Run.Has("tblLevels", "LevelName:'ALARM'"))
            Assert.Contains(vbTab & "Code: Evaluation", Run.Trace.Lines)
            Assert.Contains(vbTab & "Max Clients: 5", Run.Trace.Lines)
            ' The expired row is gone once the server is up and the unexpired one stays, so
            ' start-up drops messages past their expiration.
            Assert.False(Run.Has("tblMessages", "MsgID:'old'"))
            Assert.True(Run.Has("tblMessages", "MsgID:'current'"))
            ' The flag file exists while a server runs, and disposing the server removes it.
            Assert.True(File.Exists(ServerRun.FlagFile))
            Dim From As New IPEndPoint(IPAddress.Any, 0)
            ' The server announces its start with a CON datagram to the configured UDP port.
            Assert.Equal("CON", Text.Encoding.ASCII.GetString(Datagram.Receive(From)))
            Run.Connect().Dispose()
            Run.Server.Dispose()
            Assert.False(File.Exists(ServerRun.FlagFile))
            ' A flag left behind means the server was not closed properly.
            File.Create(ServerRun.FlagFile).Close()
            ' The new server finds the hand-made flag at start-up and announces REC rather than
            ' CON.
            Run.Server = New ePigeonServer.ePigeonServerClass(Run.Trace)
            Assert.Equal("REC", Text.Encoding.ASCII.GetString(Datagram.Receive(From)))
        End Using
        Datagram.Close()
    End Sub

    <Fact>
    Public Sub Connecting_SendsLevelsAndUpgradeLocation()
        ' A new connection first gets CON with empty arguments, then the level list, then the
        ' upgrade location from the configuration.
        Using Run As New ServerRun(Sub(C) C.ClientUpgradeLocation = "/srv/upgrade")
            Dim Client As New TestClient(Run.Config.ClientPort)
            Assert.Equal("CON" & ChrW(1), Client.Expect("CON"))
            Dim Levels As String = Client.Expect("LVL")
            ' Each level is one STX field of the LVL arguments, and its own fields are
            ' ETX-separated: name, description, then a number (32768 for MESSAGE). Six fields
            ' means the six default levels.
            Assert.Contains("MESSAGE" & ETX & "General messages" & ETX & "32768", Levels)
            Assert.Equal(6, Levels.Split(CChar(STX)).Length)
            Assert.Equal("CUL" & ChrW(1) & "/srv/upgrade", Client.Expect("CUL"))
        End Using
    End Sub

    <Fact>
    Public Sub LogonAndLogoff_AreRecordedAndLimitedByTheLicence()
        Using Run As New ServerRun
            Dim Joe As TestClient = Run.Logon("joe", "PC1")
            ' Logon stores the user as connected, with the name upper-cased and language 1, and
            ' records the machine's IP and client version "2.0".
            Dim Users = Run.Table("tblUsers")
            Assert.True(Users.Find("UserID:'joe'", "PrimaryKey"))
            Assert.True(Users.GetBoolean("Connected"))
            Assert.Equal("JOE", Users.GetString("UserName"))
            Assert.Equal(1, Users.GetInt32("Language"))
            Dim Machines = Run.Table("tblMachines")
            Assert.True(Machines.Find("MachineID:'PC1'", "PrimaryKey"))
            Assert.Equal("127.0.0.1", Machines.GetString("MachineIP"))
            Assert.Equal("2.0", Machines.GetString("Version"))

            ' Removing a connection twice leaves the user's other connection in place.
            Dim Second As TestClient = Run.Logon("joe", "PC9")
            Second.Send("DIS", "joe" & STX & "PC9" & STX & "YES")
            Second.Send("DIS", "joe" & STX & "PC9" & STX & "YES")
            ' The reply to joe is sent over the PC9 socket after both DIS requests, and it still
            ' arrives on Joe's PC1 connection.
            Second.Send("RPL", "M9" & STX & Date.Now.AddDays(7).ToString & STX & "still there" & STX & "True" & STX & "joe")
            Second.UntilWatchdog()
            Assert.Equal("still there", ArgsOf(Joe.Expect("MSG")))

            ' Five more USR records are sent through Joe's connection. The next one, u7, is
            ' answered with LIC alone and is not stored.
            For Each Name In {"u2", "u3", "u4", "u5", "u6"}
                Joe.Send("USR", "UID=" & Name & "|MID=PC1|MIP=127.0.0.1|USN=x|LNG=0" & STX & "2.0")
            Next
            Joe.Send("USR", "UID=u7|MID=PC1|MIP=127.0.0.1|USN=x|LNG=0" & STX & "2.0")
            Assert.Equal({"LIC"}, Cmds(Joe.UntilWatchdog()))
            Assert.False(Run.Has("tblUsers", "UserID:'u7'"))

            ' An explicit DIS with YES marks joe as no longer connected.
            Joe.Send("DIS", "joe" & STX & "PC1" & STX & "YES")
            Joe.UntilWatchdog()
            Users = Run.Table("tblUsers")
            Users.Find("UserID:'joe'", "PrimaryKey")
            Assert.False(Users.GetBoolean("Connected"))

            ' Ann's socket is closed without DIS, so the server notices only later. The table is
            ' polled every 100 ms for up to 10 seconds before the user and machine flags are
            ' checked.
            Dim Ann As TestClient = Run.Logon("ann", "PC2")
            Ann.Dispose()
            Dim Deadline As Date = Date.Now.AddSeconds(10)
            Do
                Threading.Thread.Sleep(100)
                Users = Run.Table("tblUsers")
                Users.Find("UserID:'ann'", "PrimaryKey")
            Loop While Users.GetBoolean("Connected") And Date.Now < Deadline
            Assert.False(Users.GetBoolean("Connected"))
            Machines = Run.Table("tblMachines")
            Machines.Find("MachineID:'PC2'", "PrimaryKey")
            Assert.False(Machines.GetBoolean("Connected"))
        End Using
    End Sub

    <Fact>
    Public Sub All_SendsWhatTheUserNeedsUntilConfirmed()
        Using Run As New ServerRun
            Dim Joe As TestClient = Run.Logon("joe", "PC1")
            ' PIG creates group Team with its description, date, "ann" and the member list
            ' "joe,PC1". Together with the message and the package, it makes up what ALL must
            ' return.
            Joe.Send("PIG", "Team" & STX & "The team" & STX & Date.Today.ToString & STX & "ann" & STX & "joe,PC1")
            Joe.Send("MSG", NewMessage("M1", "Hello"))
            Joe.Send("PKG", NewMessage("P1", "Package"))
            Joe.UntilWatchdog()

            ' The third Send argument names the user. ALL answers with the authority ("0", since
            ' joe is no administrator), the current policies, one UGR per group entry (two, both
            ' Team), then the unconfirmed messages and packages.
            Joe.Send("ALL", "", "joe")
            Dim All = Joe.UntilWatchdog()
            Assert.Equal({"AUT", "POL", "UGR", "UGR", "MSL", "PKL"}, Cmds(All))
            Assert.Equal("0", All(0).Args)
            Assert.Equal(New Policies().ToString, All(1).Args)
            Assert.Equal({"Team", "Team"}, {All(2).Args, All(3).Args})
            Assert.Contains("Hello", All(4).Args)

            ' Once M1 and P1 are confirmed for PC1, ALL no longer includes MSL and PKL.
            Joe.Send("CMS", "M1" & STX & "PC1", "joe")
            Joe.Send("CPK", "P1" & STX & "PC1", "joe")
            Joe.UntilWatchdog()
            Joe.Send("ALL", "", "joe")
            Assert.Equal({"AUT", "POL", "UGR", "UGR"}, Cmds(Joe.UntilWatchdog()))
        End Using
    End Sub

    <Fact>
    Public Sub Messages_AreStoredRelayedAndChanged()
        Using Run As New ServerRun
            Dim Joe As TestClient = Run.Logon("joe")
            Dim Ann As TestClient = Run.Logon("ann", "PC2")
            ' The three sends give Ann two MSG, and MUP stores M2 in tblMessages.
            Joe.Send("MSG", NewMessage("M1", "First"))
            Joe.Send("MUP", NewMessage("M2", "Second"))
            Joe.Send("RPA", NewMessage("M3", "Third"))
            Joe.UntilWatchdog()
            Assert.Equal({"MSG", "MSG"}, Cmds(Ann.UntilWatchdog()))
            Assert.True(Run.Has("tblMessages", "MsgID:'M2'"))

            ' RPL arguments are ID, expiration, text, a flag and the target user. Ann receives one
            ' MSG whose arguments are just the text.
            Joe.Send("RPL", "M4" & STX & Date.Now.AddDays(7).ToString & STX & "the reply" & STX & "True" & STX & "ann")
            Joe.UntilWatchdog()
            Dim Reply = Ann.UntilWatchdog()
            Assert.Equal("MSG", Reply.Single.CMD)
            Assert.Equal("the reply", Reply.Single.Args)

            ' MCA takes a comma list and answers one MSC per ID, with status 0 before the ID. The
            ' stored M1 then holds status Disabled, and MUN answers status 1 for it.
            Joe.Send("MCA", "M1,M2")
            Dim Status = Joe.UntilWatchdog()
            Assert.Equal({"MSC", "MSC"}, Cmds(Status))
            Assert.Equal("0" & STX & "M1", Status(0).Args)
            Dim Stored = Run.Table("tblMessages")
            Stored.Find("MsgID:'M1'", "PrimaryKey")
            Assert.Equal(MessageStatus.Disabled, New TNMessage(Stored.GetMemo("Xmitted")).Status)
            Joe.Send("MUN", "M1")
            Assert.Equal("1" & STX & "M1", Joe.UntilWatchdog().Single.Args)

            ' MDE relays the same comma list to the other client.
            Joe.Send("MDE", "M1,M2")
            Assert.Equal("M1,M2", ArgsOf(Ann.Expect("MDE")))

            ' After this receipt, Joe's connection holds the MDE broadcast from the previous step
            ' and then RCP.
            Joe.Send("RCP", "M1" & STX & "ann" & STX & "Ann" & STX & "PC2" & STX & Date.Now.ToString & STX & "joe" & STX & "True")
            Assert.Equal({"MDE", "RCP"}, Cmds(Joe.UntilWatchdog()))
            ' ALM answers with a message entry of four STX fields, then a receipt starting with
            ' its own ID followed by M1 and ann, and ends with AL_.
            Joe.Send("ALM")
            Dim Admin = Joe.UntilWatchdog()
            Assert.Equal({"ALM", "ARC", "AL_"}, Cmds(Admin))
            Assert.Equal(4, Admin(0).Args.Split(CChar(STX)).Length)
            Assert.StartsWith(Admin(1).Args.Split(CChar(STX))(0) & STX & "M1" & STX & "ann", Admin(1).Args)
        End Using
    End Sub

    <Fact>
    Public Sub Packages_AreStoredRelayedAndChanged()
        Using Run As New ServerRun
            Dim Joe As TestClient = Run.Logon("joe")
            Dim Ann As TestClient = Run.Logon("ann", "PC2")
            ' PKG is relayed to Ann, while PUP is only stored.
            Joe.Send("PKG", NewMessage("P1", "First"))
            Joe.Send("PUP", NewMessage("P2", "Second"))
            Joe.UntilWatchdog()
            Assert.Equal({"PKG"}, Cmds(Ann.UntilWatchdog()))
            Assert.True(Run.Has("tblPackages", "MsgID:'P2'"))
            ' CPK records a transfer row keyed by package, user and machine.
            Ann.Send("CPK", "P1" & STX & "PC2", "ann")
            Ann.UntilWatchdog()
            Assert.True(Run.Has("tblPackagesXfr", "MsgID:'P1';UserID:'ann';MachineID:'PC2'"))
            ' PCA sends Ann PSC with status 0 and the ID, and PDE is relayed to her.
            Joe.Send("PCA", "P1")
            Assert.Equal("0" & STX & "P1", ArgsOf(Ann.Expect("PSC")))
            Joe.Send("PDE", "P1")
            Assert.NotNull(Ann.Expect("PDE"))
        End Using
    End Sub

    <Fact>
    Public Sub IDs_AreNewOnEachRequest()
        Using Run As New ServerRun
            Dim Client As TestClient = Run.Connect()
            ' The six requests without arguments each get a new ID made of three four-character
            ' groups. The five with an argument echo it before a new ID, and STR is answered as
            ' STP.
            For Each CMD In {"MID", "RID", "PID", "STI", "PTI", "RAL"}
                Client.Send(CMD)
            Next
            For Each CMD In {"MDU", "MTP", "PDU", "PTP", "STR"}
                Client.Send(CMD, "old")
            Next
            Dim Answers = Client.UntilWatchdog()
            Assert.Equal({"MID", "RID", "PID", "STI", "PTI", "RAL", "MDU", "MTP", "PDU", "PTP", "STP"}, Cmds(Answers))
            Assert.All(Answers.Take(6), Sub(A) Assert.Matches("^\w{4}-\w{4}-\w{4}$", A.Args))
            Assert.All(Answers.Skip(6), Sub(A) Assert.Matches("^old" & STX & "\w{4}-\w{4}-\w{4}$", A.Args))
        End Using
    End Sub

    <Fact>
    Public Sub TemplatesGroupsUsersMachinesAdministratorsAndReceipts()
        Using Run As New ServerRun
            Run.AddAdministrator("joe")
            Dim Joe As TestClient = Run.Logon("joe")
            Dim Ann As TestClient = Run.Logon("ann", "PC2")
            ' STP stores template T1, and TMP lists templates ending with TM_. After TDE, TM_
            ' alone remains.
            Joe.Send("STP", "T1" & STX & "template text")
            Joe.Send("TMP", "x")
            Assert.Equal({"TMP", "TM_"}, Cmds(Joe.UntilWatchdog()))
            Joe.Send("TDE", "T1")
            Joe.Send("TMP", "x")
            Assert.Equal({"TM_"}, Cmds(Joe.UntilWatchdog()))

            ' Every listing ends with a command whose last letter is an underscore, sent even when
            ' the list is empty. PIG sends PGD and UGR to both joe and ann.
            Joe.Send("PIG", "Team" & STX & "The team" & STX & Date.Today.ToString & STX & "joe" & STX & "ann,joe")
            Joe.Send("RPI", "x")
            Assert.Equal({"PGD", "UGR", "RPI", "RPU", "RP_"}, Cmds(Joe.UntilWatchdog()))
            Assert.Equal({"PGD", "UGR"}, Cmds(Ann.UntilWatchdog()))
            Joe.Send("PGC", "Team")
            Assert.NotNull(Ann.Expect("PGC"))

            ' Joe's replies begin with the PGC broadcast from the previous step, before RUS and
            ' RU_.
            Joe.Send("RUS", "x")
            Dim Users = Joe.UntilWatchdog()
            Assert.Equal({"PGC", "RUS", "RU_"}, Cmds(Users))
            Assert.Equal(2, Users(1).Args.Split(CChar(ETX)).Length)
            ' USD and MAD delete the user row and the machine row.
            Joe.Send("USD", "ann")
            Joe.Send("RMA", "x")
            Assert.Equal({"RMA", "RM_"}, Cmds(Joe.UntilWatchdog()))
            Assert.False(Run.Has("tblUsers", "UserID:'ann'"))
            Joe.Send("MAD", "PC2")
            Joe.UntilWatchdog()
            Assert.False(Run.Has("tblMachines", "MachineID:'PC2'"))

            ' ADM takes a comma list of users and an authority. Each named user receives AUT, and
            ' RAD then lists the two administrators.
            Joe.Send("ADM", "ann, joe" & STX & "3")
            Joe.Send("RAD")
            Assert.Equal({"AUT", "RAD", "RAD", "RA_"}, Cmds(Joe.UntilWatchdog()))
            Assert.Equal({"AUT"}, Cmds(Ann.UntilWatchdog()))
            ' Authority 0 sends ann AUT "0" and removes her from tblAdministrators.
            Joe.Send("ADM", "ann" & STX & "0")
            Joe.UntilWatchdog()
            Assert.Equal("0", Ann.UntilWatchdog().Single.Args)
            Assert.False(Run.Has("tblAdministrators", "UserID:'ann'"))
            ' Only an administrator grants authority.
            Ann.Send("ADM", "ann" & STX & "3")
            ' Neither request from ann gets a reply or changes the table.
            Ann.Send("ADA", "ann")
            Assert.Empty(Ann.UntilWatchdog())
            Assert.False(Run.Has("tblAdministrators", "UserID:'ann'"))
            ' ADA from an administrator sends ann AUT with authority 3.
            Joe.Send("ADA", "ann")
            Joe.UntilWatchdog()
            Assert.Equal("3", Ann.UntilWatchdog().Single.Args)
            ' Server.ADA also acts on the NewAdmin registry value and sends that user AUT 3.
            TNRegistry.SaveProperty("Server", "NewAdmin", "ann")
            Run.Server.ADA()
            Assert.Equal("AUT" & ChrW(1) & "3", Ann.Expect("AUT"))

            ' Joe receives the receipt prefixed with the receipt ID that RRC also lists. After CRC
            ' confirms it, RRC returns only RR_.
            Ann.Send("RCP", "M1" & STX & "ann" & STX & "Ann" & STX & "PC2" & STX & Date.Now.ToString & STX & "joe" & STX & "True")
            Ann.UntilWatchdog()
            Dim Receipt As String = Joe.Expect("RCP")
            Joe.Send("RRC", "", "joe")
            Dim Receipts = Joe.UntilWatchdog()
            Assert.Equal({"RCP", "RR_"}, Cmds(Receipts))
            Dim ReceiptID As String = Receipts(0).Args.Split(CChar(STX))(0)
            Assert.StartsWith("RCP" & ChrW(1) & ReceiptID & STX & "M1", Receipt)
            Joe.Send("CRC", ReceiptID)
            Joe.Send("RRC", "", "joe")
            Assert.Equal({"RR_"}, Cmds(Joe.UntilWatchdog()))
        End Using
    End Sub

    <Fact>
    Public Sub Policies_AreGlobalOrPerUser()
        Using Run As New ServerRun
            Try
                Run.AddAdministrator("joe")
                Dim Joe As TestClient = Run.Logon("joe")
                Dim Ann As TestClient = Run.Logon("ann")
                ' GPU from a non-administrator gets no reply.
                Ann.Send("GPU", "MSGS;")
                Assert.Empty(Ann.UntilWatchdog())
                ' GPR returns the stored policies, which are "RCON=60;" at this point.
                Joe.Send("GPR")
                Assert.Equal("RCON=60;", Joe.UntilWatchdog().Single.Args)
                ' GPU answers POL and IUS, and the saved policies read back with LifeTime 3.
                Joe.Send("GPU", "EXIT;LFTM=3;")
                Assert.Equal({"POL", "IUS"}, Cmds(Joe.UntilWatchdog()))
                Assert.Equal(3, New Policies().LifeTime)

                ' UPU stores per-user policies, and UPR's second reply carries the user and that
                ' text.
                Joe.Send("UPU", "ann" & STX & "MSGS;")
                Joe.Send("UPR", "ann")
                Dim PerUser = Joe.UntilWatchdog()
                Assert.Equal("ann" & STX & "MSGS;", PerUser(1).Args)
                Joe.Send("UPD", "joe")
                Dim Updated = Joe.UntilWatchdog()
                Assert.Equal({"POL" & ChrW(0) & "EXIT;LFTM=3;", "POL"}, Cmds(Updated))
                ' The second reply to UPD carries the global policies.
                Assert.Equal("EXIT;LFTM=3;", Updated(1).Args)

                ' Policies saved straight to the registry show in GPR only after Server.GPU
                ' reloads them, here with the default reconnect appended.
                Call New Policies("LFTM=9;").SaveProperties()
                Run.Server.GPU()
                Joe.Send("GPR")
                Assert.Equal("LFTM=9;RCON=60;", Joe.UntilWatchdog().Single.Args)
            Finally
                ' Resets the registry policies so later tests start from the same state.
                Call New Policies("").SaveProperties()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Levels_AreSavedAndSentToAll()
        Using Run As New ServerRun
            Dim Joe As TestClient = Run.Connect()
            Dim Ann As TestClient = Run.Connect()
            ' LVL takes ten STX fields. Ann, another connection, receives the new level, and it is
            ' stored with its sound file, making seven rows with the six defaults.
            Joe.Send("LVL", String.Join(STX, {"URGENT", "Urgent", "255", "0", "0", "True", "2", "bell.wav", "False", "1"}))
            Assert.Contains("URGENT" & ETX & "Urgent" & ETX & "255", Ann.Expect("LVL"))
            Dim Levels = Run.Table("tblLevels")
            Assert.True(Levels.Find("LevelName:'URGENT'", "PrimaryKey"))
            Assert.Equal("bell.wav", Levels.GetString("SoundFile"))
            Assert.Equal(7, Levels.RowCount)
        End Using
    End Sub

    <Fact>
    Public Sub ServerConfiguration_IsReadSavedAndApplied()
        Using Run As New ServerRun(Sub(C) C.GenEnabled = True)
            Run.AddAdministrator("joe")
            Dim Joe As TestClient = Run.Logon("joe")
            Dim Ann As TestClient = Run.Logon("ann")
            ' SCU from a non-administrator leaves the saved configuration unchanged.
            Ann.Send("SCU", Run.Config.ToString & "CLOC=/srv/ann;")
            Ann.UntilWatchdog()
            Assert.Equal("", New ServerConfig().ClientUpgradeLocation)
            ' SCR returns the configuration in its code form.
            Joe.Send("SCR")
            Assert.Equal(Run.Config.ToString, Joe.UntilWatchdog().Single.Args)
            ' SCU with a changed upgrade location and generator port sends CUL, saves Server.xml
            ' and makes the server listen on the new port.
            Dim NewGenPort As Integer = ServerRun.FreePort()
            Dim Changed As New ServerConfig
            Changed.ClientUpgradeLocation = "/srv/new"
            Changed.GenPort = NewGenPort
            Joe.Send("SCU", Changed.ToString)
            Assert.Equal("/srv/new", ArgsOf(Joe.Expect("CUL")))
            Assert.Equal("/srv/new", New ServerConfig().ClientUpgradeLocation)
            WaitListening(NewGenPort)

            ' A client port saved directly takes effect through Server.SCL. Clients get PCL with
            ' the new port, and their connection is then closed, so Expect returns Nothing.
            Dim Port As Integer = ServerRun.FreePort()
            Changed.ClientPort = Port
            Changed.SaveConfig()
            Run.Server.SCL()
            Assert.Equal(Port.ToString, ArgsOf(Joe.Expect("PCL")))
            Assert.Null(Joe.Expect("RST"))
            WaitListening(Port)
        End Using
    End Sub

    <Fact>
    Public Sub Registration_RefusesABadKey()
        Using Run As New ServerRun
            Run.AddAdministrator("joe")
            Dim Joe As TestClient = Run.Logon("joe")
            Dim Ann As TestClient = Run.Logon("ann")
            ' Registration requests from a non-administrator get no reply.
            Ann.Send("SRI")
            Ann.Send("SRR")
            Assert.Empty(Ann.UntilWatchdog())
            ' A bad key is answered with a failure text. The info still reports five clients, and
            ' SRR answers with SRE starting with FreeWare.
            Joe.Send("SRE", "EP1-BAD-KEY" & STX & "Someone")
            Assert.StartsWith("Registration process failed: ", Joe.UntilWatchdog().Single.Args)
            Joe.Send("SRI")
            Assert.Contains("Max. Clients: 5", Joe.UntilWatchdog().Single.Args)
            Joe.Send("SRR")
            Dim Answer = Joe.UntilWatchdog().Single
            Assert.Equal("SRE", Answer.CMD)
            Assert.StartsWith("FreeWare" & STX, Answer.Args)
        End Using
    End Sub

    <Fact>
    Public Sub Agents_ReceiveWhatIsAddressedToThem()
        Using Run As New ServerRun
            Dim Agent As TestClient = Run.Connect()
            Dim Joe As TestClient = Run.Connect()
            ' AGN registers the connection as agent AG1. An RPL with an empty target user,
            ' addressed to AG1 by the last Send argument, reaches only that agent, with Agent set.
            Agent.Send("AGN", "AG1")
            Agent.UntilWatchdog()
            Joe.Send("RPL", "M1" & STX & Date.Now.AddDays(1).ToString & STX & "to the agent" & STX & "True" & STX & "", "", "AG1")
            Assert.Empty(Joe.UntilWatchdog())
            Dim Received = Agent.UntilWatchdog().Single
            Assert.Equal("MSG", Received.CMD)
            Assert.Equal("to the agent", Received.Args)
            Assert.Equal("AG1", Received.Agent)
        End Using
    End Sub

    <Fact>
    Public Sub WatchdogAndBye()
        Using Run As New ServerRun
            Dim Client As TestClient = Run.Connect()
            ' A fresh connection receives nothing before the watchdog. After BYE the server closes
            ' the connection, so Expect returns Nothing.
            Assert.Empty(Client.UntilWatchdog())
            Client.Send("BYE")
            Assert.Null(Client.Expect("anything"))
        End Using
    End Sub

    <Fact>
    Public Sub RemoteGenerator_MessageReachesEveryClient()
        Using Run As New ServerRun(Sub(C) C.GenEnabled = True)
            Dim Joe As TestClient = Run.Connect()
            ' The generator port takes one pipe-separated line: text, a number, host, a letter and
            ' semicolon-separated targets. Here the number 2 arrives as level ALERT, the targets
            ' become a comma list, and the message is stored once.
            Using Generator As New TcpClient("127.0.0.1", Run.Config.GenPort)
                Dim Line As Byte() = Text.Encoding.ASCII.GetBytes("Disk full|2|host|I|joe;ann")
                Generator.GetStream.Write(Line, 0, Line.Length)
                Dim Received As New TNMessage(New ePigeonXmit.XmitData(Joe.Expect("MSG")).Args)
                Assert.Equal("Disk full", Received.Message)
                Assert.Equal("ALERT", Received.MsgLevel)
                Assert.Equal("joe,ann", Received.Target)
                Assert.Equal(1, Run.Table("tblMessages").RowCount)
            End Using
            ' A line with letter R yields a message repeating with value 1 and a minute step,
            ' stored under its own ID.
            Using Generator As New TcpClient("127.0.0.1", Run.Config.GenPort)
                Dim Line As Byte() = Text.Encoding.ASCII.GetBytes("Backup late|0|host|R|joe")
                Generator.GetStream.Write(Line, 0, Line.Length)
                Dim Received As New TNMessage(New ePigeonXmit.XmitData(Joe.Expect("MSG")).Args)
                Assert.Equal(1, Received.RepeatValue)
                Assert.Equal(RepeatSteps.repMinute, Received.RepeatStep)
                Assert.True(Run.Has("tblMessages", "MsgID:'" & Received.MsgID & "'"))
            End Using
        End Using
    End Sub
End Class
