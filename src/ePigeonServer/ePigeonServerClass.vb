Imports ePigeonDB.ServerDB
Imports ePigeonUtils
Imports Dart.PowerTCP.Sockets
Imports VistaDB
Imports System.IO
Imports System.IO.File
Imports System.Threading
Imports System.Collections
Imports System.Text
Imports ePigeonXmit
Imports System.Reflection
Imports ePigeonDomain

''' <summary>
''' Runs a message server that keeps its state in database tables and talks to clients over
''' encrypted TCP. The constructor opens the database, loads the license, seeds the message levels
''' and caches the level and upgrade-location packets. It then creates the send queue and sender
''' thread, starts the listeners and sends a UDP status to every known machine. Each client
''' connection loops in ClientServer_Connection, decrypting complete messages and dispatching on a
''' three-letter command to handlers that read or write tables and build replies. Replies pass
''' through AddCommandToQueue, which encrypts and routes them, and EnQueue, which copies them onto Q
''' under SyncMe for the single SendData thread to send.
''' </summary>
Public Class ePigeonServerClass
    '

    Sub New(ByRef Trace As ITNTrace)
        ' MyTrace is assigned before anything else because every later step, including the failure
        ' paths, writes to it.
        MyBase.New()
        MyTrace = Trace
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:New - Debug Trace is ON")
        End If

        ' --- Check if in Domain
        Try
            ' An empty name and an exception from the lookup both count as no domain; the result
            ' is only reported to the trace here.
            PrimaryDCName = NetApi.GetPrimaryDCName
            DomainDoesNotExist = (Len(PrimaryDCName) = 0)
        Catch
            DomainDoesNotExist = True
        End Try
        '---
        If DomainDoesNotExist Then
            MyTrace.WriteLine("No Domain controller.")
        Else
            MyTrace.WriteLine("Domain controller is " & PrimaryDCName)
        End If

        '--- Open the database
        Try
            If Config.Trace Then
                MyTrace.WriteLine("ePigeonServer:New - Getting the database")
            End If
            ' If building the database object fails, MyDB stays Nothing, so the OpenServerDatabase
            ' call below throws and is traced as well.
            MyDB = New ePigeonDB.ServerDB
        Catch ex As Exception
            MyTrace.WriteException(ex)
        End Try

        MyTrace.WriteLine("Opening the database...")
        Try
            MyDB.OpenServerDatabase()
            If Config.Trace Then
                MyTrace.WriteLine("ePigeonServer:New - Database succesfully opened")
            End If
        Catch ex As Exception
            ' Trace is the parameter MyTrace was set from, so this writes to the same trace.
            Trace.WriteException(ex)
        End Try

        ' --- Configure the timer for server startup confirmation
        Timer1.Stop()
        ' Timer1 starts out stopped with a 5000 ms interval. Only ServerConfigChanged and
        ' CloseConnections start it, and its tick calls StartServers to bring the listeners back.
        Timer1.Interval = 5000
        '---

        ' --- Get the License
        MyTrace.WriteLine("Getting the license...")
        Try
            ' The license is created from the product major version of the running assembly. Its
            ' Clients value later sizes the thread pool and caps USR logins.
            Registration = New License(FileVersionInfo.GetVersionInfo([Assembly].GetExecutingAssembly.Location).ProductMajorPart)
        Catch ex As Exception
            MyTrace.WriteException(ex)
        End Try

        MyTrace.WriteLine("Registration")
        MyTrace.WriteLine(vbTab & "Code: " & Registration.RegistrationCode)
        MyTrace.WriteLine(vbTab & "Max Clients: " & Registration.Clients.ToString)
        MyTrace.WriteLine(vbTab & "Note: " & Registration.Description)
        '---

        ' --- Set the Thread Pool
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:New - Setting the Thread Pool")
        End If
        ' SetMaxThreads is called only here, so a license changed through SRE does not resize the
        ' pool during this run.
        Devshock.Tool.ThreadPoolManager.SetMaxThreads(Registration.Clients, 250)
        '---

        ' --- Clean the database
        Try
            If Config.Trace Then
                MyTrace.WriteLine("ePigeonServer:New - Cleaning the database")
            End If
            ' Startup cleanup deletes messages and packages whose Expiration is before today,
            ' before any client can request them.
            CleanupMessages(True)
        Catch ex As Exception
            MyTrace.WriteException(ex)
        End Try
        '---

        ' --- Get the general policies
        MyTrace.WriteLine("Getting global policies...")
        Try
            ' GlobalPolicies must be filled before clients connect, because GPR, UPD,
            ' SendPoliciesToUser and GetUserPolicies use it as the default policy string.
            GetGlobalPolicies()
        Catch ex As Exception
            MyTrace.WriteException(ex)
        End Try
        '---

        ' --- Check for the default levels and if they do not exist, create them
        CreateDefaultLevels()
        '---

        ' --- Fill the LevelsToSend
        GetLevelsToSend()
        '---

        ' --- Fill the UpdLocationToSend
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:New - Encrypting UpdLocationToSend")
        End If
        ' The CUL packet is encrypted once here and sent to each new connection when an upgrade
        ' location is configured. ServerConfigChanged rebuilds it when the location changes.
        UpdLocationToSend = Encryptor.Encrypt("CUL" & vbSoh & Config.ClientUpgradeLocation)
        '---

        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:New - Creating transmission queue")
        End If
        ' Q has to exist before the listeners start, because connection handlers enqueue replies
        ' as soon as a client connects.
        Q = New Collections.Queue

        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:New - Creating sender thread")
        End If
        Try
            ' The thread is only created here; EnQueue starts it when the first command is queued.
            SenderThread = New Thread(AddressOf Me.SendData)
        Catch ex As Exception
            MyTrace.WriteException(ex)
        End Try

        ' --- Start the servers
        StartServers()
        '---

        ' --- Check the status flags
        CheckFlags()
        '---

        MyTrace.WriteLine("Ready!")

        ' Tmr fires every 6,000,000 ms, which is 100 minutes, and each tick runs
        ' CleanupMessages(False) on a timer thread.
        Tmr = New System.Timers.Timer(6000000)
        Tmr.Start()

    End Sub
    '*********************************************************************************************************************************************
    Public Sub Dispose()
        MyTrace.WriteLine("Closing.")

        ' The sender thread is aborted before Q is released, so SendData cannot dequeue from a
        ' queue that is gone.
        SenderThread.Abort()

        Q = Nothing
        SenderThread = Nothing

        Try
            ' Each listener is closed in its own Try, because GeneratorServer is Nothing when
            ' generators are disabled and either listener may already be stopped.
            ClientServer.Close()
            ClientServer.Dispose()
        Catch ex As Exception
            MyTrace.WriteException(ex)
        End Try
        Try
            GeneratorServer.Close()
            GeneratorServer.Dispose()
        Catch
        End Try

        MyDB.Dispose()

        Try
            ' Removing Running.flg marks a normal shutdown. At the next start, CheckFlags sends
            ' CON when the file is absent and REC when it was left behind.
            Delete(AppPath & "Running.flg")
        Catch ex As Exception
            MyTrace.WriteException(ex)
        End Try

        MyTrace = Nothing

    End Sub
    '2006-04-12
    Private Sub CheckFlags()
        ' Running.flg is a marker that is created at start and deleted in Dispose, so finding it
        ' at start means the last run did not reach Dispose.
        Dim Status As String
        Dim RunningFlg As String = AppPath & "Running.flg"
        If Not Exists(RunningFlg) Then
            If Config.Trace Then
                MyTrace.WriteLine("ePigeon Server was closed normally")
            End If
            ' The file is created and closed right away; only its existence matters.
            Create(RunningFlg).Close()
            Status = "CON"
        Else
            If Config.Trace Then
                MyTrace.WriteLine("ePigeon Server was not properly closed")
            End If
            Status = "REC"
        End If

        Dim Machines As VistaDBTable
        Dim Sender As New Udp
        ' Every machine row gets the status word as a UDP datagram to its MachineIP on
        ' Config.UDPPort. A send failure for one machine is ignored so the loop still reaches the
        ' rest.
        Machines = MyDB.OpenVistaTable("tblMachines")

        Try
            With Machines
                If .RowCount > 0 Then
                    .First()
                    While Not .EndOfSet
                        Try
                            Sender.Send(Status, .GetString("MachineIP"), Config.UDPPort)
                        Catch
                            ' --- Do nothing
                        End Try
                        .Next()
                    End While
                End If
            End With
        Catch ex As Exception
            MyTrace.WriteException(ex)
        End Try
        ' Closing the table, closing the UDP sender and disposing it each have their own Try, so
        ' one failure does not skip the others.
        Try
            Machines.Close()
        Catch

        End Try
        Try
            Sender.Close()
        Catch

        End Try
        Try
            Sender.Dispose()
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' S1 10216 Creates the default levels
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateDefaultLevels()
        ' Seeds the level table when it is empty, and otherwise only resets the display fields of
        ' the sysEPReply row. GetLevelsToSend runs after this, so the cached packet reflects
        ' whatever ends up in the table.
        Dim Levels As VistaDBTable = MyDB.OpenVistaTable("tblLevels")

        ' An empty table gets six rows: MESSAGE, WARNING, ALERT, ALARM and the two system levels.
        ' MESSAGE is the only one with DefaultLevel True, and ALARM is the only looping one, with
        ' Authority 1. The system levels carry Authority 99.
        If Levels.RowCount() = 0 Then
            MyTrace.WriteLine("Creating default message levels")
            Try
                With Levels
                    ' Each Insert, its field writes and its Post form one row. If a write throws,
                    ' the rows already posted stay and the remaining ones are not created.
                    .Insert()
                    .PutString("LevelName", "MESSAGE")
                    .PutString("Description", "General messages")
                    .PutBoolean("DefaultLevel", True)
                    .PutInt64("BackColor", 32768)
                    .PutInt64("ForeColor", 16777215)
                    .PutInt64("ShadowColor", 0)
                    .PutBoolean("DrawShadow", True)
                    .PutInt32("SoundType", 1)
                    .PutBoolean("Looping", False)
                    .PutInt32("Authority", 0)
                    .Post()
                    .Insert()
                    .PutString("LevelName", "WARNING")
                    .PutString("Description", "Warning messages")
                    .PutBoolean("DefaultLevel", False)
                    .PutInt64("BackColor", 65535)
                    .PutInt64("ForeColor", 0)
                    .PutInt64("ShadowColor", 0)
                    .PutBoolean("DrawShadow", False)
                    .PutInt32("SoundType", 5)
                    .PutBoolean("Looping", False)
                    .PutInt32("Authority", 0)
                    .Post()

                    .Insert()
                    .PutString("LevelName", "ALERT")
                    .PutString("Description", "Alert messages")
                    .PutBoolean("DefaultLevel", False)
                    .PutInt64("BackColor", 128)
                    .PutInt64("ForeColor", 16777215)
                    .PutInt64("ShadowColor", 0)
                    .PutBoolean("DrawShadow", True)
                    .PutInt32("SoundType", 3)
                    .PutBoolean("Looping", False)
                    .PutInt32("Authority", 0)
                    .Post()

                    .Insert()
                    .PutString("LevelName", "ALARM")
                    .PutString("Description", "Alarm messages")
                    .PutBoolean("DefaultLevel", False)
                    .PutInt64("BackColor", 255)
                    .PutInt64("ForeColor", 16777215)
                    .PutInt64("ShadowColor", 0)
                    .PutBoolean("DrawShadow", True)
                    .PutInt32("SoundType", 4)
                    .PutBoolean("Looping", True)
                    .PutInt32("Authority", 1)
                    .Post()

                    .Insert()
                    .PutString("LevelName", "sysEPReply")
                    .PutString("Description", "")
                    .PutBoolean("DefaultLevel", False)
                    .PutInt64("BackColor", 14215660)
                    .PutInt64("ForeColor", 0)
                    .PutInt64("ShadowColor", 0)
                    .PutBoolean("DrawShadow", False)
                    .PutInt32("SoundType", 0)
                    .PutBoolean("Looping", False)
                    .PutInt32("Authority", 99)
                    .Post()

                    .Insert()
                    .PutString("LevelName", "sysEPPackage")
                    .PutString("Description", "")
                    .PutBoolean("DefaultLevel", False)
                    .PutInt64("BackColor", 16777215)
                    .PutInt64("ForeColor", 0)
                    .PutInt64("ShadowColor", 12632256)
                    .PutBoolean("DrawShadow", True)
                    .PutInt32("SoundType", 1)
                    .PutBoolean("Looping", False)
                    .PutInt32("Authority", 99)
                    .Post()

                End With
            Catch ex As Exception
                MyTrace.WriteException(ex)
            End Try
        Else
            Try
                With Levels
                    ' In a populated table only sysEPReply is touched: its colors and shadow flag
                    ' go back to the seeded values, while all other levels keep their saved
                    ' values.
                    If .Find("LevelName:'sysEPReply'", "PrimaryKey") Then
                        .PutInt64("BackColor", 14215660)
                        .PutInt64("ForeColor", 0)
                        .PutInt64("ShadowColor", 0)
                        .PutBoolean("DrawShadow", False)
                        .Post()
                    End If
                End With
            Catch ex As Exception
                MyTrace.WriteException(ex)
            End Try
        End If
        Levels.Close()
    End Sub
    ''' <summary>
    ''' S1 10216 Sets the LevelsToSend
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetLevelsToSend()
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:GetLevelsToSend")
        End If
        Dim Levels As VistaDBTable
        Dim SB As StringBuilder
        Levels = MyDB.OpenVistaTable("tblLevels")
        ' Builds the LVL packet: the header LVL and SOH, then ten fields per level. Each field
        ' ends with ETX except the tenth, which ends with STX. With two levels this gives LVL SOH
        ' a1 ETX … a10 STX b1 ETX … b10 STX, and the final STX is removed below.
        SB = New StringBuilder("LVL" & vbSoh)
        Try
            With Levels
                ' With no rows the loop does not run, and the removal below strips the SOH,
                ' leaving just LVL.
                .First()
                While Not .EndOfSet
                    SB.Append(.GetString("LevelName") & vbEtx)
                    SB.Append(.GetString("Description") & vbEtx)
                    SB.Append(.GetInt64("BackColor").ToString & vbEtx)
                    SB.Append(.GetInt64("ForeColor").ToString & vbEtx)
                    SB.Append(.GetInt64("ShadowColor").ToString & vbEtx)
                    ' Booleans go out as their string form, True or False, which SaveMessageLevels
                    ' later reads back with CBool.
                    SB.Append(.GetBoolean("DrawShadow").ToString & vbEtx)
                    SB.Append(.GetInt32("SoundType").ToString & vbEtx)
                    SB.Append(.GetString("SoundFile") & vbEtx)
                    SB.Append(.GetBoolean("Looping") & vbEtx)
                    SB.Append(.GetInt32("Authority") & vbStx)
                    .Next()
                End While
                ' Drops the separator after the last level, so the packet ends on the last
                ' Authority value.
                SB.Remove(SB.Length - 1, 1)
                ' The encrypted result is cached in LevelsToSend for each new connection and for
                ' the broadcast in SaveMessageLevels. If reading the table throws, the previous
                ' packet stays in place.
                LevelsToSend = Encryptor.Encrypt(SB.ToString)
            End With
        Catch ex As Exception
            MyTrace.WriteException(ex)
        End Try
        Levels.Close()
    End Sub
    ''' <summary>
    ''' Starts the client and generator servers
    ''' </summary>
    ''' <returns>True if successful</returns>
    ''' <remarks></remarks>
    Private Function StartServers() As Boolean
        ' Rebuilds the CON header, then starts whichever listener is not running.
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:StartServers")
        End If

        ' ConData is the first packet every client connection receives.
        ConData = Encryptor.Encrypt("CON" & vbSoh)

        AgentName = Net.Dns.GetHostName

        Try
            ' Reading Active throws when ClientServer is Nothing, as on the first start, so the
            ' Catch also leads to StartClient.
            If ClientServer.Active Then
                MyTrace.WriteLine("Client Server already running.")
            Else
                StartClient()
            End If
        Catch
            StartClient()
        End Try

        Try
            If GeneratorServer.Active Then
                MyTrace.WriteLine("Generators Server already running.")
            Else
                StartGenerator()
            End If
        Catch
            StartGenerator()
        End Try

        ' The result is always True, so Timer1_Elapsed stops the timer after its first tick
        ' whether or not Listen succeeded.
        Return True
    End Function
    ''' <summary>
    ''' Starts the client server
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub StartClient()
        MyTrace.WriteLine("Starting TCP listener for clients")

        ' --- Fire up a service to listen for TCP connections
        Dim Ex As Exception
        Try
            ' Assigning a new object to the WithEvents field moves the Connection handler to it,
            ' so the previous listener no longer raises ClientServer_Connection.
            ClientServer = New Server
            ' A Listen failure is only traced. ClientServer keeps the new object, and nothing
            ' tries again until StartServers runs once more.
            ClientServer.Listen(Config.ClientPort)
            MyTrace.WriteLine("    Listening on port " & Config.ClientPort.ToString)
        Catch Ex
            MyTrace.WriteException(Ex)
        End Try
    End Sub
    ''' <summary>
    ''' Starts the generator server if it is enabled
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub StartGenerator()
        ' GenEnabled works both ways: when set, a new listener opens on GenPort; when cleared, any
        ' existing listener is stopped and the field emptied.
        If Config.GenEnabled Then
            MyTrace.WriteLine("Starting TCP listener for Generators")
            Try
                GeneratorServer = New Server
                GeneratorServer.Listen(Config.GenPort)
                MyTrace.WriteLine("    Listening on port " & Config.GenPort.ToString)
            Catch Ex As Exception
                MyTrace.WriteException(Ex)
            End Try
        Else
            If Not GeneratorServer Is Nothing Then
                MyTrace.WriteLine("Stopping TCP listener for Generators")
                StopServer(GeneratorServer)
                Try
                    ' Setting the WithEvents field to Nothing also detaches
                    ' GeneratorServer_Connection, and it makes GeneratorServer.Active throw in
                    ' StartServers, which leads back here.
                    GeneratorServer = Nothing
                Catch
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Stops the client and generator servers
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub StopServers()
        ' Stops both listeners; StopServer skips one that is Nothing.
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:StopServers")
        End If
        StopServer(ClientServer)
        StopServer(GeneratorServer)
    End Sub
    ''' <summary>
    ''' Stops a server
    ''' </summary>
    ''' <param name="Server">The server to stop</param>
    ''' <remarks></remarks>
    Private Sub StopServer(ByRef Server As Server)
        ' Abort, Close and Dispose share one Try, so if Abort throws the other two are skipped.
        ' The reference is passed ByRef but not cleared, so the caller's field still holds the
        ' stopped object.
        If Not Server Is Nothing Then
            Try
                Server.Abort()
                Server.Close()
                Server.Dispose()
            Catch
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Removes expired messages and packages from the database
    ''' </summary>
    ''' <param name="AtStartup">True if function is called to initialize the DB</param>
    ''' <remarks></remarks>
    Friend Sub CleanupMessages(ByVal AtStartup As Boolean)
        ' --- Deletes expired messages and canceled messages (just in case)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:CleanupMessages")
        End If

        ' Rows in tblMessages and tblPackages whose Expiration is earlier than today are deleted,
        ' so a row expiring today survives until the next day. The date text comes from
        ' ToShortDateString and therefore follows the current culture's short date format.
        Dim tbl As VistaDBTable = MyDB.OpenVistaTable("tblMessages")
        With tbl
            .SetFilter("Expiration < '" & Date.Today.ToShortDateString & "'")
            .DeleteAllRows(True)
            .Close()
        End With
        '---
        Dim pbl As VistaDBTable = MyDB.OpenVistaTable("tblPackages")
        With pbl
            .SetFilter("Expiration < '" & Date.Today.ToShortDateString & "'")
            .DeleteAllRows(True)
            .Close()
        End With
    End Sub
    ''' <summary>
    ''' Gets the general policies from the registry and stores them to a global variable in the form of a string
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub GetGlobalPolicies()
        ' Policies is built with its default constructor and serialized with ToString into
        ' GlobalPolicies. That string is sent by GPR and used wherever a user has no policy row of
        ' its own; the trace lines only log the individual values.
        Dim GlobalPolicy As New Policies
        GlobalPolicies = GlobalPolicy.ToString
        MyTrace.WriteLine(vbTab & "CanAdminister=" & GlobalPolicy.CanAdminister.ToString)
        MyTrace.WriteLine(vbTab & "CanCreateRepeating=" & GlobalPolicy.CanCreateRepeating.ToString)
        MyTrace.WriteLine(vbTab & "CanExitClient=" & GlobalPolicy.CanExitClient.ToString)
        MyTrace.WriteLine(vbTab & "CanLinkDocument=" & GlobalPolicy.CanLinkDocument.ToString)
        MyTrace.WriteLine(vbTab & "CanModifyDisplayOptions=" & GlobalPolicy.CanModifyDisplayOptions.ToString)
        MyTrace.WriteLine(vbTab & "CanRequestNotification=" & GlobalPolicy.CanRequestNotification.ToString)
        MyTrace.WriteLine(vbTab & "CanSendMessages=" & GlobalPolicy.CanSendMessages.ToString)
        MyTrace.WriteLine(vbTab & "CanSendToAll=" & GlobalPolicy.CanSendToAll.ToString)
        MyTrace.WriteLine(vbTab & "DeniedExtensions=" & GlobalPolicy.DeniedExtensions)
        MyTrace.WriteLine(vbTab & "LifeTime=" & GlobalPolicy.LifeTime.ToString)
        MyTrace.WriteLine(vbTab & "CanBroadcast=" & GlobalPolicy.CanBroadcast.ToString)
        MyTrace.WriteLine(vbTab & "UseDomainGroups=" & GlobalPolicy.UseDomainGroups.ToString)
        MyTrace.WriteLine(vbTab & "UsePigeonGroups=" & GlobalPolicy.UsePigeonGroups.ToString)
    End Sub
#Region "Properties"

    ''' <summary>
    ''' One Encryption instance does all outgoing encryption, from the constructor, the connection
    ''' handlers, the timer callbacks and the sender thread.
    ''' </summary>
    Private Encryptor As New ePigeonUtils.TN.Security.Encryption
    Private GlobalPolicies As String
    ''' <summary>
    ''' The encrypted LVL packet built by GetLevelsToSend.
    ''' </summary>
    Private LevelsToSend As Byte()
    ''' <summary>
    ''' The encrypted CUL packet holding the client upgrade location.
    ''' </summary>
    Private UpdLocationToSend As Byte()
    Private MyTrace As ITNTrace
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Members As New ClientsCollection
    ''' <summary>
    ''' Maps an agent name registered with AGN to its Tcp connection; AddCommandToQueue uses it when
    ''' a command names an Agent.
    ''' </summary>
    Private Agents As New AgentsCollection
    ''' <summary>
    ''' Read at construction and overwritten in place by SCU and SCL. ServerConfigChanged compares
    ''' it with a copy taken beforehand.
    ''' </summary>
    Private Config As New ServerConfig
    ''' <summary>
    ''' Restart timer for the listeners; see Timer1_Elapsed.
    ''' </summary>
    Private WithEvents Timer1 As New System.Timers.Timer
    Private Registration As License
    Private tPool As New Devshock.Tool.ThreadPoolManager
    Private PrimaryDCName As String
    Private DomainDoesNotExist As Boolean
    Private AgentName As String
    ''' <summary>
    ''' Holds XmitData copies waiting for SendData; enqueue and dequeue both lock SyncMe.
    ''' </summary>
    Private Q As Collections.Queue
    ''' <summary>
    ''' Lock object that serializes access to Q between EnQueue and SendData.
    ''' </summary>
    Private SyncMe As String = "LockMe"
    Private SenderThread As Thread
    ''' <summary>
    ''' Folder of the running assembly with a trailing backslash, so file names can be appended
    ''' directly.
    ''' </summary>
    Private AppPath As String = Path.GetDirectoryName([Assembly].GetExecutingAssembly.Location) & "\"
    Private ConData As Byte()
    ''' <summary>
    ''' WithEvents so the database's ServerDBError and DBTrace events reach the trace.
    ''' </summary>
    Private WithEvents MyDB As ePigeonDB.ServerDB
    ''' <summary>
    ''' Cleanup timer, created at the end of the constructor.
    ''' </summary>
    Private WithEvents Tmr As System.Timers.Timer
    ''' <summary>
    ''' Public WithEvents listeners; replacing either object moves its Connection handler to the new
    ''' instance.
    ''' </summary>
    Public WithEvents ClientServer As Server
    Public WithEvents GeneratorServer As Server

#End Region

    ''' <summary>
    ''' Runs for the lifetime of one client connection and blocks in its receive loop until the
    ''' socket disconnects. Users holds each RemoteUserInfos identified with USR, keyed by UserID.
    ''' IsThisAgent and sAgent record an AGN registration, and DecryptQ buffers bytes until whole
    ''' messages can be decrypted. The cleanup after the loop uses this state to mark users offline
    ''' and unregister the agent.
    ''' </summary>
    Friend Sub ClientServer_Connection(ByVal sender As [Object], ByVal e As ConnectionEventArgs) Handles ClientServer.Connection
        ' --- Send the header
        e.Tcp.Send(ConData)

        Dim sAgent As String
        Dim Users As Collection
        Dim IP As String

        Try
            ' Without a remote endpoint the handler returns at once, after the CON header has
            ' already been sent.
            IP = e.Tcp.RemoteEndPoint.ToString
        Catch ex As Exception
            Exit Sub
        End Try

        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:ClientServer.Connection - Sending message levels")
        End If

        ' After CON, each client receives the LVL packet, and the CUL packet only when an upgrade
        ' location is configured, before any reply to its own commands.
        e.Tcp.Send(LevelsToSend)
        If Not Config.ClientUpgradeLocation = "" Then
            e.Tcp.Send(UpdLocationToSend)
        End If

        ' A separate Encryption per connection keeps this socket's partial frames in its own
        ' TCPMsgQueue. DecryptQ returns one complete message, or an empty string when no full
        ' message is buffered yet.
        Dim DecryptQ As New ePigeonUtils.TN.Security.Encryption
        Dim IsThisAgent As Boolean = False

        Users = New Collection

        Try
            MyTrace.WriteLine(IP & "(" & Net.Dns.GetHostByAddress(e.Tcp.RemoteEndPoint.Address).HostName & ") connected.")
        Catch
            MyTrace.WriteLine(IP & " (unresolved Host Name) connected.")
        End Try

        ' VB array bounds are upper indexes, so the buffer holds ReceiveBufferSize + 1 bytes.
        Dim ReceiveBuffer As Byte() = New Byte(e.Tcp.ReceiveBufferSize) {}

        While e.Tcp.Connected
            Try
                ' Only the first Count bytes of the segment are valid, and all of them are pushed
                ' byte by byte into the decrypt queue.
                Dim ReceivedBytes As Segment = e.Tcp.Receive(ReceiveBuffer)

                For I As Integer = 0 To ReceivedBytes.Count - 1
                    DecryptQ.TCPMsgQueue.Enqueue(ReceivedBytes.Buffer(I))
                Next

                Dim Message As String = DecryptQ.DecryptQ

                ' One read can carry several messages or only part of one, so this drains every
                ' complete message and leaves any remainder for the next read.
                While Message <> ""
                    ' The parsed message doubles as the reply: handlers overwrite CMD, Args, TCP
                    ' or UserID and queue it. AddCommandToQueue works on a copy, so a case can
                    ' change it again after queuing.
                    Dim reply As XmitData = New XmitData(Message)
                    Dim cmd As String = reply.CMD
                    Dim Args As String = reply.Args

                    If Config.Trace Then
                        MyTrace.WriteLine(cmd)
                    End If

                    Select Case cmd
                        Case "ADA"
                            ' ADA, ADM, GPU, SCU, SRI, SRR, UPD and UPU first require
                            ' IsAdministrator on this connection's identified users. For anyone
                            ' else, Exit Select drops the command without a reply.
                            If Not IsAdministrator(Users) Then Exit Select
                            With reply
                                ' ADA turns the request into AUT with authority 3 for the user
                                ' named in Args. It is addressed by that user's UserID and by the
                                ' agent stored for that user in tblUsers.
                                .CMD = "AUT"
                                .UserID = Args
                                .Args = "3"
                                .Agent = GetAgentForUserID(.UserID)
                            End With
                            AddCommandToQueue(reply)
                        Case "ADM"
                            If Not IsAdministrator(Users) Then Exit Select
                            Authorities(reply)
                        Case "AGN"
                            ' AGN marks this connection as an agent, so it can be removed from
                            ' Agents when the loop ends.
                            IsThisAgent = True
                            sAgent = Args
                            Agents.Add(sAgent, e.Tcp)
                        Case "ALL"
                            System.Diagnostics.Debug.WriteLine("Get all active messages")
                            ' ALL sends authority, policies, groups, messages and packages to this
                            ' connection, in that order. The group step looks the user up in
                            ' Users, so ALL expects a USR for the same UserID on this connection
                            ' first. Without it the lookup throws and the messages and packages
                            ' are not sent.
                            reply.TCP = e.Tcp
                            SendAuthorityToUser(reply)
                            SendPoliciesToUser(reply)
                            SendGroupsToUser(reply, CType(Users(reply.UserID), RemoteUserInfos).MachineID)
                            SendMessagesToUser(reply)
                            SendPackagesToUser(reply)
                        Case "ALM"
                            reply.TCP = e.Tcp
                            SendMessagesToAdmin(reply)
                        ' BYE closes the socket; the outer loop then ends once Connected turns
                        ' False, and the cleanup after the loop runs.
                        Case "BYE"
                            ' --- Just close the link
                            e.Tcp.Close()
                        Case "CMS"
                            ConfirmMessage(reply)
                        ' CPA has an empty case, so it is accepted silently instead of reaching
                        ' the undefined-command trace.
                        Case "CPA"
                        Case "CPK"
                            ConfirmPackage(reply)
                        Case "CRC"
                            ConfirmReceipt(reply)
                        Case "DIS"
                            Dim DisconnUser() As String
                            Dim Infos As New RemoteUserInfos
                            ' DIS arguments are UserID, MachineID and a flag, separated by STX.
                            ' The user and machine are marked disconnected, and only the flag YES
                            ' also removes this connection from Members. Fewer than three fields
                            ' throw, and the Catch at the end of the loop traces it.
                            DisconnUser = Args.Split(vbStx)
                            Infos.UserID = DisconnUser(0)
                            Infos.MachineID = DisconnUser(1)
                            UpdateUserInDB(Infos, "", False)
                            If DisconnUser(2) = "YES" Then
                                Try
                                    Members.Remove(Infos.UserID, e.Tcp)
                                Catch
                                End Try
                            End If
                            MyTrace.WriteLine("User " & Infos.UserID & " disconnected from " & IP)
                        Case "GPR"
                            With reply
                                .TCP = e.Tcp
                                ' GPR replies with GPL carrying the current global policy string.
                                .CMD = "GPL"
                                .Args = GlobalPolicies
                            End With
                            AddCommandToQueue(reply)
                        Case "GPU"
                            If Not IsAdministrator(Users) Then Exit Select
                            ' GPU stores the new global string and persists it through
                            ' Policies.SaveProperties. It then broadcasts POL with it to all
                            ' clients and confirms to the sender with IUS.
                            GlobalPolicies = Args
                            Dim NewPolicy As New Policies(Args)
                            NewPolicy.SaveProperties()
                            SendPoliciesToAllUsers()
                            With reply
                                .TCP = e.Tcp
                                .CMD = "IUS"
                                .Args = "Global policies updated"
                            End With
                            AddCommandToQueue(reply)
                        ' LVL adds or updates levels and rebroadcasts the rebuilt packet; see
                        ' SaveMessageLevels.
                        Case "LVL"
                            ' --- Save the message levels
                            SaveMessageLevels(Args)
                        Case "MAD"
                            ' MAD deletes the machine row named in Args.
                            DeleteServerMachine(Args)
                        Case "MCA"
                            ' MCA and MUN set the listed messages to Disabled or Active and
                            ' broadcast MSC; PCA does the same for packages with PSC.
                            ChangeMessagesStatus(Args, TN.Message.MessageStatus.Disabled)
                        Case "MDE"
                            ' MDE, PDE and PGC are rebroadcast unchanged to all clients.
                            SendCMDToAllClients("MDE", Args)
                        Case "MDU"
                            With reply
                                .TCP = e.Tcp
                                .CMD = "MDU"
                                ' MDU, MTP, PDU and PTP echo Args back with a new unique ID
                                ' appended after STX, and STR does the same under the name STP.
                                ' MID, PID, PTI, RAL, RID and STI answer with an ID alone. Each of
                                ' these replies goes only to this connection.
                                .Args = Args & vbStx & TN.Message.TNMessage.GetUniqueID
                            End With
                            AddCommandToQueue(reply)
                        Case "MID"
                            With reply
                                .TCP = e.Tcp
                                .CMD = "MID"
                                .Args = TN.Message.TNMessage.GetUniqueID
                            End With
                            AddCommandToQueue(reply)
                        Case "MSG"
                            ' MSG stores the message and broadcasts it; MUP stores it without a
                            ' broadcast.
                            SetServerMessage(reply, True)
                        Case "MTP"
                            With reply
                                .TCP = e.Tcp
                                .CMD = "MTP"
                                .Args = Args & vbStx & TN.Message.TNMessage.GetUniqueID
                            End With
                            AddCommandToQueue(reply)
                        Case "MUN"
                            ChangeMessagesStatus(Args, TN.Message.MessageStatus.Active)
                        Case "MUP"
                            SetServerMessage(reply, False)
                        Case "PCA"
                            ChangePackagesStatus(Args, TN.Message.MessageStatus.Disabled)
                        Case "PDE"
                            SendCMDToAllClients("PDE", Args)
                        Case "PDU"
                            With reply
                                .TCP = e.Tcp
                                .CMD = "PDU"
                                .Args = Args & vbStx & TN.Message.TNMessage.GetUniqueID
                            End With
                            AddCommandToQueue(reply)
                        Case "PGC"
                            SendCMDToAllClients("PGC", Args)
                        Case "PID"
                            With reply
                                .TCP = e.Tcp
                                .CMD = "PID"
                                .Args = TN.Message.TNMessage.GetUniqueID
                            End With
                            AddCommandToQueue(reply)
                        Case "PIG"
                            Dim Data() As String
                            Data = Args.Split(vbStx)
                            ' PIG needs five STX-separated fields: group name, description,
                            ' creation date, creator and the comma-separated target users.
                            SetServerPigeon(Data(0), Data(1), Data(2), Data(3), Data(4))
                        Case "PKG"
                            ' PKG stores and broadcasts a package; PUP only stores it.
                            SetServerPackage(reply, True)
                        Case "PTI"
                            With reply
                                .TCP = e.Tcp
                                .CMD = "PTI"
                                .Args = TN.Message.TNMessage.GetUniqueID()
                            End With
                            AddCommandToQueue(reply)
                        Case "PTP"
                            With reply
                                .TCP = e.Tcp
                                .CMD = "PTP"
                                .Args = Args & vbStx & TN.Message.TNMessage.GetUniqueID()
                            End With
                            AddCommandToQueue(reply)
                        Case "PUP"
                            SetServerPackage(reply, False)
                        Case "RAD"
                            reply.TCP = e.Tcp
                            ' RAD, RMA, RPI, RRC, RUS and TMP first queue their data to this
                            ' connection, then queue a terminator: RA_, RM_, RP_, RR_, RU_ or TM_.
                            ' Q is first in, first out with one sender thread, so the terminator
                            ' arrives after the data unless a failed send was requeued at the
                            ' tail.
                            SendAdminsList(reply)
                            With reply
                                .Args = ""
                                .CMD = "RA_"
                            End With
                            AddCommandToQueue(reply)
                        Case "RAL"
                            With reply
                                .TCP = e.Tcp
                                .CMD = "RAL"
                                .Args = TN.Message.TNMessage.GetUniqueID
                            End With
                            AddCommandToQueue(reply)
                        Case "RCP"
                            SetReceipt(reply)
                        Case "RID"
                            With reply
                                .TCP = e.Tcp
                                .CMD = "RID"
                                .Args = TN.Message.TNMessage.GetUniqueID
                            End With
                            AddCommandToQueue(reply)
                        Case "RMA"
                            reply.TCP = e.Tcp
                            SendMachinesToUser(reply)
                            With reply
                                .Args = Args
                                .CMD = "RM_"
                            End With
                            AddCommandToQueue(reply)
                        Case "RPA"
                            ' RPA stores and broadcasts exactly like MSG.
                            SetServerMessage(reply, True)
                        Case "RPI"
                            reply.TCP = e.Tcp
                            SendPigeonGroupsToUser(reply)
                            With reply
                                .Args = Args
                                .CMD = "RP_"
                            End With
                            AddCommandToQueue(reply)
                        Case "RPL"
                            ' RPL stores the message without a broadcast. It then sends MSG with
                            ' the third field, the Xmitted text, only to the user in the fifth
                            ' field; clearing TCP and IP leaves routing to UserID.
                            SetServerMessage(reply, False)
                            Dim Params() As String
                            Params = Args.Split(vbStx)
                            With reply
                                .CMD = "MSG"
                                .Args = Params(2)
                                .UserID = Params(4)
                                .IP = ""
                                .TCP = Nothing
                            End With
                            AddCommandToQueue(reply)
                        Case "RRC"
                            reply.TCP = e.Tcp
                            SendReceiptsToUser(reply)
                            With reply
                                .Args = ""
                                .CMD = "RR_"
                            End With
                            AddCommandToQueue(reply)
                        Case "RUS"
                            reply.TCP = e.Tcp
                            SendUsersToUser(reply)
                            With reply
                                .Args = Args
                                .CMD = "RU_"
                            End With
                            AddCommandToQueue(reply)
                        Case "SCR"
                            With reply
                                .TCP = e.Tcp
                                .CMD = "SCR"
                                ' SCR replies with the serialized server configuration.
                                .Args = Config.ToString
                            End With
                            AddCommandToQueue(reply)
                        Case "SCU"
                            If Not IsAdministrator(Users) Then Exit Select
                            ' The copy is taken before Config is overwritten, so
                            ' ServerConfigChanged can tell which settings changed.
                            Dim OldConfig As New ServerConfig(Config)

                            Config.ToObject(Args)
                            Config.SaveConfig()

                            ServerConfigChanged(OldConfig)
                        Case "SRE"
                            Dim Registry() As String
                            Registry = Args.Split(vbStx)
                            Try
                                ' SRE arguments are the registration code and key. Only a license
                                ' for more than five clients is saved and confirmed: Clients = 5
                                ' saves nothing and sends no reply, while Clients = 20 saves and
                                ' reports 20. An exception is reported back with IUS and its
                                ' message.
                                Registration.ExtractLicense(Registry(0), Registry(1))
                                If Registration.Clients > 5 Then
                                    Registration.SaveLicense()
                                    With reply
                                        .TCP = e.Tcp
                                        .CMD = "IUS"
                                        .Args = "You have successfully registered the product for " & Registration.Clients & " ePigeon Clients."
                                    End With
                                    AddCommandToQueue(reply)
                                    MyTrace.WriteLine("New Registration")
                                    MyTrace.WriteLine(vbTab & "Code: " & Registration.RegistrationCode)
                                    MyTrace.WriteLine(vbTab & "Max Clients: " & Registration.Clients.ToString)
                                End If
                            Catch ex As Exception
                                With reply
                                    .TCP = e.Tcp
                                    .CMD = "IUS"
                                    .Args = "Registration process failed: " & ex.Message
                                End With
                                AddCommandToQueue(reply)
                            End Try
                        Case "SRI"
                            If Not IsAdministrator(Users) Then Exit Select
                            With reply
                                .TCP = e.Tcp
                                .CMD = "IUS"
                                ' SRI reports the registration code, key and client limit as a
                                ' multi-line IUS text.
                                .Args = "Registration name: " & Registration.RegistrationCode & vbCrLf & "Registration key: " & Registration.RegistrationKey & vbCrLf & "Max. Clients: " & Registration.Clients.ToString
                            End With
                            AddCommandToQueue(reply)
                        Case "SRR"
                            If Not IsAdministrator(Users) Then Exit Select
                            With reply
                                .TCP = e.Tcp
                                .CMD = "SRE"
                                ' SRR hands the code and key back in SRE form, separated by STX.
                                .Args = Registration.RegistrationCode & vbStx & Registration.RegistrationKey
                            End With
                            AddCommandToQueue(reply)
                        Case "STI"
                            With reply
                                .TCP = e.Tcp
                                .CMD = "STI"
                                .Args = TN.Message.TNMessage.GetUniqueID()
                            End With
                            AddCommandToQueue(reply)
                        Case "STR"
                            With reply
                                .TCP = e.Tcp
                                .CMD = "STP"
                                .Args = Args & vbStx & TN.Message.TNMessage.GetUniqueID()
                            End With
                            AddCommandToQueue(reply)
                        Case "STP"
                            Dim Tmpl() As String
                            Tmpl = Args.Split(vbStx)
                            ' STP stores a template from its MsgID and Xmitted fields.
                            SetServerTemplate(Tmpl(0), Tmpl(1))
                        Case "TDE"
                            ' TDE deletes the comma-separated template IDs.
                            DeleteServerTemplates(Args)
                        Case "TMP"
                            reply.TCP = e.Tcp
                            SendTemplatesToUser(reply)
                            With reply
                                .Args = Args
                                .CMD = "TM_"
                            End With
                            AddCommandToQueue(reply)
                        Case "UPD"
                            If Not IsAdministrator(Users) Then Exit Select
                            ' UPD resets the user named in Args to the current global policy,
                            ' which AddUserPolicies also sends straight to that user's
                            ' connections. It then queues POL to the same user.
                            AddUserPolicies(Args, GlobalPolicies)
                            With reply
                                .CMD = "POL"
                                .Args = GlobalPolicies
                                .UserID = Args
                            End With
                            AddCommandToQueue(reply)
                        Case "UPR"
                            ' UPR answers with the user ID and its policy string, falling back to
                            ' the global one.
                            Dim Policy As String = GetUserPolicies(Args)
                            With reply
                                .TCP = e.Tcp
                                .CMD = "UPR"
                                .Args = Args & vbStx & Policy
                            End With
                            AddCommandToQueue(reply)
                        Case "UPU"
                            If Not IsAdministrator(Users) Then Exit Select
                            Dim Data() As String
                            Data = Args.Split(vbStx)
                            AddUserPolicies(Data(0), Data(1))
                            With reply
                                .TCP = e.Tcp
                                .CMD = "IUS"
                                .Args = "Policies updated for user " & Data(0)
                            End With
                            AddCommandToQueue(reply)
                        Case "USD"
                            DeleteServerUser(Args)
                        Case "USR"
                            ' The license limit is checked before the user is added. With Clients
                            ' = 10, a USR arriving while Members.Count is 10 still passes, and LIC
                            ' is returned only once the count has gone above 10.
                            If Members.Count > Registration.Clients Then
                                With reply
                                    .TCP = e.Tcp
                                    .CMD = "LIC"
                                End With
                                AddCommandToQueue(reply)
                            Else

                                Dim Infos As New RemoteUserInfos
                                Dim UserSplit() As String
                                ' USR arguments are the serialized RemoteUserInfos and the client
                                ' version, separated by STX.
                                UserSplit = reply.Args.Split(vbStx)
                                Infos.ToObject(UserSplit(0))
                                Infos.PostMaster = False
                                ' Users is keyed by UserID, so a second USR with the same ID on
                                ' this connection throws here and is traced, and the rest of that
                                ' USR is skipped.
                                Users.Add(Infos, Infos.UserID)
                                MyTrace.WriteLine("**** User " & Infos.UserID & " identified on " & Infos.MachineID)
                                ' If adding to Members throws, the pair is removed and added
                                ' again. A failure there is ignored, and the user is still written
                                ' to the database.
                                Try
                                    ' --- Add the user to the pool
                                    Members.Add(Infos.UserID, e.Tcp)
                                Catch
                                    Try
                                        Members.Remove(Infos.UserID, e.Tcp)
                                        Members.Add(Infos.UserID, e.Tcp)
                                    Catch
                                    End Try
                                End Try

                                ' The version from the second field is saved on the machine row
                                ' along with the connected state.
                                UpdateUserInDB(Infos, UserSplit(1), True)

                            End If
                        Case "WDG"

                            ' WDG is echoed back to the sending connection.
                            With reply
                                .TCP = e.Tcp
                                .CMD = "WDG"
                            End With
                            AddCommandToQueue(reply)

                        Case Else
                            MyTrace.WriteLine("ePigeonServer:ClientServer - Undefined command")
                    End Select

                    Message = DecryptQ.DecryptQ

                End While

            Catch ex As Exception
                ' Any failure while reading or handling a message is traced, and the loop
                ' continues for as long as the socket stays connected.
                MyTrace.WriteException(ex)
            End Try

        End While

        Try

            If Config.Trace Then
                MyTrace.WriteLine("ePigeonServer:ClientServer - Closing connection - Updating DB and deleting Members")
            End If

            ' Each user identified on this connection is marked disconnected in the database, and
            ' this connection is removed from Members. A user that already sent DIS is updated
            ' again here.
            For Each User As RemoteUserInfos In Users
                UpdateUserInDB(User, "", False)
                Try
                    Members.Remove(User.UserID, e.Tcp)
                Catch
                End Try
            Next

        Catch
        End Try
        ' Only an agent connection removes its name from Agents.
        If IsThisAgent Then
            If Config.Trace Then
                MyTrace.WriteLine("ePigeonServer:ClientServer - Removing Agent")
            End If
            Try
                Agents.Remove(sAgent)
            Catch
            End Try
        End If
        Try
            e.Tcp.Close()
        Catch
        End Try
        MyTrace.WriteLine(IP & " disconnected")

    End Sub
    '2009-11-25
    Private Sub ServerConfigChanged(ByRef OldConfig As ServerConfig)
        ' Applies the differences between Config and the copy taken before a change.
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:ServerConfigChanged")
        End If
        If Not Config.ClientUpgradeLocation = OldConfig.ClientUpgradeLocation Then
            MyTrace.WriteLine("ePigeonServer:ServerConfigChanged - New UpdateLocation = " & Config.ClientUpgradeLocation)
            ' The cached CUL packet is rebuilt for future connections, and the new location is
            ' broadcast to connected clients.
            UpdLocationToSend = Encryptor.Encrypt("CUL" & vbSoh & Config.ClientUpgradeLocation)
            SendCMDToAllClients("CUL", Config.ClientUpgradeLocation)
        End If
        If Not Config.ClientPort = OldConfig.ClientPort Then
            MyTrace.WriteLine("ePigeonServer:ServerConfigChanged - New Client port = " & Config.ClientPort.ToString)
            ' Clients first get PCL with the new port, then RST. RST is never transmitted:
            ' SendData turns it into CloseConnections, which stops the listener and starts Timer1.
            ' StartClient therefore reopens on the new port about five seconds later.
            SendCMDToAllClients("PCL", Config.ClientPort.ToString)
            SendCMDToAllClients("RST", "")
        End If

        If Not Config.GenEnabled = OldConfig.GenEnabled Or Not Config.GenPort = OldConfig.GenPort Then
            MyTrace.WriteLine("ePigeonServer:ServerConfigChanged - Generator configuration changed")
            ' The generator listener is stopped and Timer1 is started, so StartServers runs after
            ' 5000 ms.
            StopServer(GeneratorServer)
            Timer1.Start()
        End If

    End Sub
    '2009-11-25
#Region "Server Commands"
    ''' <summary>
    ''' Closes all ePigeon client connections
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CloseConnections()
        ' Runs on the sender thread when SendData dequeues RST. It stops the client listener,
        ' empties both routing tables and starts Timer1 to reopen the listener.
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:CloseConnections")
        End If
        StopServer(ClientServer)
        Members.Clear()
        Agents.Clear()
        Timer1.Start()
    End Sub
    ''' <summary>
    ''' Attempts to restart the client and generator servers
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub Timer1_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        ' StartServers always returns True, so this tick is the only one until Timer1 is started
        ' again.
        If StartServers() Then
            Timer1.Stop()
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Sends the authority command to the administrator stored in the registry
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ADA()
        ' Reads the Server NewAdmin registry value. When it is present, AUT with authority 3 goes
        ' straight to that user's current connections, with no database change.
        Dim NewAdmin As String
        NewAdmin = TNRegistry.ReadProperty("Server", "NewAdmin", "")
        If NewAdmin <> "" Then
            SendCommandToUserID("AUT" & vbSoh & "3", NewAdmin)
            MyTrace.WriteLine("    " & NewAdmin & " added.")
        End If
    End Sub

    Public Sub GPU()
        ' Reloads the global policy string only; connected clients are not told here.
        GetGlobalPolicies()
    End Sub

    Public Sub SCL()
        ' Reloads the configuration from storage and applies whatever changed, the same way SCU
        ' does with a received configuration.
        Dim OldConfig As New ServerConfig(Config)
        Config.ReadConfig()
        ServerConfigChanged(OldConfig)
    End Sub

    Friend Sub SendCMDToAllClients(ByVal CMD As String, ByVal Args As String)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SendCMDToAllClients")
        End If
        ' A command with only CMD and Args has no TCP, UserID or Agent, so AddCommandToQueue takes
        ' the broadcast path. SendData then sends it to every connection, except RST, which closes
        ' them instead.
        Dim Command As New XmitData
        With Command
            .CMD = CMD
            .Args = Args
        End With
        AddCommandToQueue(Command)
        Command = Nothing
    End Sub

    Friend Sub SendDeleteMessageToAllUsers(ByVal MsgIDs As String)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SendDeleteMessageToAllUsers")
        End If
        Dim Data As Byte()
        Dim IDs() As String
        Dim ID As String
        Dim Xfr As VistaDBTable
        Dim Infos As RemoteUserInfos
        ' Sends directly, bypassing Q: the MDE packet goes to every current connection. For each
        ' connection, every comma-separated ID is recorded in tblMessagesXfr against the user
        ' stored in the connection's Tag. A failed insert is skipped, a failed send skips that
        ' connection's records, and nothing happens while the client listener is inactive.
        If ClientServer.Active Then
            Data = Encryptor.Encrypt("MDE" & vbSoh & MsgIDs)
            IDs = MsgIDs.Split(","c)
            Xfr = MyDB.OpenVistaTable("tblMessagesXfr")
            For Each Client As Tcp In ClientServer.Connections
                Try
                    Client.Send(Data)
                    Infos = CType(Client.Tag, RemoteUserInfos)
                    For Each ID In IDs
                        With Xfr
                            Try
                                .Insert()
                                .PutString("MsgID", ID)
                                .PutString("UserID", Infos.UserID)
                                .PutString("MachineID", Infos.MachineID)
                                .Post()
                            Catch
                            End Try
                        End With
                    Next
                Catch ex As Exception
                    MyTrace.WriteException(ex)
                End Try
            Next
            Xfr.Close()
        End If
    End Sub

    Friend Sub SendPackageStatusUpdateToAllUsers(ByVal Status As String, ByVal MsgIDs As String)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SendPackageStatusUpdateToAllUsers")
        End If
        Dim Command As New XmitData
        Command.CMD = "PSC"
        Dim IDs() As String
        Dim ID As String
        ' MsgIDs is ETX-separated, as built by ChangePackagesStatus, and each ID becomes its own
        ' PSC with Status STX ID. Reusing one Command object works because AddCommandToQueue
        ' copies it.
        IDs = MsgIDs.Split(vbEtx)
        For Each ID In IDs
            Command.Args = Status & vbStx & ID
            AddCommandToQueue(Command)
        Next
    End Sub

    Friend Sub SendMessageStatusUpdateToAllUsers(ByVal Status As String, ByVal MsgIDs As String)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SendMessageStatusUpdateToAllUsers")
        End If
        Dim Command As New XmitData
        Command.CMD = "MSC"
        Dim IDs() As String
        Dim ID As String
        ' Same as the package variant, sending MSC for messages.
        IDs = MsgIDs.Split(vbEtx)
        For Each ID In IDs
            Command.Args = Status & vbStx & ID
            AddCommandToQueue(Command)
        Next
    End Sub

    Friend Sub SendMessagesToAdmin(ByRef Command As XmitData)
        Dim Count As Integer
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SendMessagesToAdmin")
        End If
        ' Sends the administrator every stored message, then every receipt, then AL_. Messages go
        ' as ALM in batches of ten Xmitted texts joined by STX, so 23 messages give batches of 10,
        ' 10 and 3. Each text is followed by STX, and the Left call drops the last one in each
        ' batch.
        Dim Messages As VistaDBTable = MyDB.OpenVistaTable("tblMessages")
        Command.CMD = "ALM"
        Dim Receipts As VistaDBTable
        Dim SB As New StringBuilder
        Dim Data As String
        Try
            With Messages
                While Not .EndOfSet
                    SB.Append(Messages.GetMemo("Xmitted").Trim & vbStx)
                    Count += 1
                    If Count = 10 Then
                        Count = 0
                        Data = SB.ToString
                        Command.Args = Left(Data, Len(Data) - 1)
                        AddCommandToQueue(Command)
                        SB = New StringBuilder
                    End If
                    .Next()
                End While
                If Count > 0 Then
                    Data = SB.ToString
                    Command.Args = Left(Data, Len(Data) - 1)
                    AddCommandToQueue(Command)
                End If
                .Close()
            End With
        Catch ex As Exception
            MyTrace.WriteException(ex)
        Finally
            Messages.Close()
        End Try

        Receipts = MyDB.OpenVistaTable("tblReceipts2")
        ' Receipts go as ARC in batches of 50, with fields joined by STX and records by ETX. The
        ' 50th record gets no ETX, so a full batch is sent as is, and only a shorter final batch
        ' needs its trailing ETX trimmed. For example, 120 receipts give 50, 50 and 20.
        Command.CMD = "ARC"
        SB = New StringBuilder
        Count = 0
        Try
            With Receipts
                .ActiveIndex = "PrimaryKey"
                If .RowCount > 0 Then
                    While Not Receipts.EndOfSet
                        SB.Append(.GetString("ReceiptID"))
                        SB.Append(vbStx)
                        SB.Append(.GetString("MsgID"))
                        SB.Append(vbStx)
                        SB.Append(.GetString("UserID"))
                        SB.Append(vbStx)
                        SB.Append(.GetString("UserName"))
                        SB.Append(vbStx)
                        SB.Append(.GetString("MachineID"))
                        SB.Append(vbStx)
                        SB.Append(.GetDateTime("ReceiptDate").ToString)
                        Count += 1
                        If Count = 50 Then
                            Count = 0
                            Try
                                Command.Args = SB.ToString
                                AddCommandToQueue(Command)
                            Catch ex As Exception
                                MyTrace.WriteException(ex)
                            End Try
                            SB = New StringBuilder
                        Else
                            SB.Append(vbEtx)
                        End If
                        .Next()
                    End While
                    If Count > 0 Then
                        Data = SB.ToString
                        Command.Args = Left(Data, Len(Data) - 1)
                        AddCommandToQueue(Command)
                    End If
                End If
            End With
        Catch ex As Exception
            MyTrace.WriteException(ex)
        Finally
            Receipts.Close()
        End Try

        Try
            ' AL_ is queued last, after both listings.
            Command.CMD = "AL_"
            Command.Args = ""
            AddCommandToQueue(Command)
        Catch
        End Try
    End Sub

    Friend Sub ConfirmPackage(ByRef Command As XmitData)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:ConfirmPackage")
        End If
        Dim Data() As String
        Dim Xfr As VistaDBTable = MyDB.OpenVistaTable("tblPackagesXfr")
        Data = Command.Args.Split(vbStx)
        ' Args are MsgID STX MachineID, and the sender's UserID completes the key. A row is added
        ' to tblPackagesXfr only when that MsgID, user and machine are not recorded yet, so
        ' repeated confirmations add no duplicates; SendPackagesToUser skips packages that have
        ' such a row.
        If Not Xfr.Find("MsgID:'" & Data(0) & "';UserID:'" & Command.UserID & "';MachineID:'" & Data(1) & "'", "PrimaryKey") Then
            Try
                With Xfr
                    .Insert()
                    .PutString("MsgID", Data(0))
                    .PutString("UserID", Command.UserID)
                    .PutString("MachineID", Data(1))
                    .Post()
                End With
            Catch ex As Exception
                MyTrace.WriteException(ex)
            End Try
        End If
        Xfr.Close()
    End Sub

    Friend Sub ConfirmMessage(ByRef Command As XmitData)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:ConfirmMessage")
        End If
        Dim Data() As String
        Dim Xfr As VistaDBTable = MyDB.OpenVistaTable("tblMessagesXfr")
        Data = Command.Args.Split(vbStx)
        ' Same as ConfirmPackage, recording the delivery in tblMessagesXfr, which
        ' SendMessagesToUser checks.
        If Not Xfr.Find("MsgID:'" & Data(0) & "';UserID:'" & Command.UserID & "';MachineID:'" & Data(1) & "'", "PrimaryKey") Then
            Try
                With Xfr
                    .Insert()
                    .PutString("MsgID", Data(0))
                    .PutString("UserID", Command.UserID)
                    .PutString("MachineID", Data(1))
                    .Post()
                End With
            Catch ex As Exception
                MyTrace.WriteException(ex)
            End Try
        End If
        Xfr.Close()
    End Sub

    Friend Sub SendPackagesToUser(ByRef Command As XmitData)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SendPackagesToUser")
        End If
        Dim Count As Integer
        Dim Packages As VistaDBTable = MyDB.OpenVistaTable("tblPackages")
        Dim SB As New StringBuilder
        Command.CMD = "PKL"
        Dim Xfr As VistaDBTable
        Dim MsgID As String
        Dim Data As String
        With Packages
            ' Only packages with ToBeDelivered True are considered, and one with a tblPackagesXfr
            ' row matching its MsgID and this UserID is skipped. The rest go as PKL in batches of
            ' ten Xmitted texts joined by STX. A full batch has no trailing STX, a shorter last
            ' batch has it trimmed, and zero pending packages queue nothing.
            .SetFilter("ToBeDelivered=True")
            Try
                ' A failure to move to the first row is ignored, and EndOfSet decides whether the
                ' loop runs.
                .First()
            Catch
            End Try
            Xfr = MyDB.OpenVistaTable("tblPackagesXfr")
            While Not .EndOfSet
                MsgID = .GetString("MsgID")
                If Not Xfr.Find("MsgID:'" & MsgID & "';UserID:'" & Command.UserID & "'", "PrimaryKey") Then
                    SB.Append(.GetMemo("Xmitted").Trim)
                    Count += 1
                    If Count = 10 Then
                        Count = 0
                        Command.Args = SB.ToString
                        AddCommandToQueue(Command)
                        SB = New StringBuilder
                    Else
                        SB.Append(vbStx)
                    End If
                End If
                .Next()
            End While
            If Count > 0 Then
                Data = SB.ToString
                Command.Args = Left(Data, Len(Data) - 1)
                AddCommandToQueue(Command)
            End If
            Xfr.Close()
            .Close()
        End With
    End Sub

    Friend Sub SendMessagesToUser(ByRef Command As XmitData)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SendMessagesToUser")
        End If
        Dim Count As Integer
        Dim Messages As VistaDBTable = MyDB.OpenVistaTable("tblMessages")
        Dim SB As New StringBuilder
        Command.CMD = "MSL"
        Dim Xfr As VistaDBTable
        Dim MsgID As String
        Dim Data As String
        With Messages
            ' Same pattern as SendPackagesToUser, using tblMessages, tblMessagesXfr and MSL.
            .SetFilter("ToBeDelivered=True")
            Try
                .First()
            Catch
            End Try
            Xfr = MyDB.OpenVistaTable("tblMessagesXfr")
            While Not .EndOfSet
                MsgID = .GetString("MsgID")
                If Not Xfr.Find("MsgID:'" & MsgID & "';UserID:'" & Command.UserID & "'", "PrimaryKey") Then
                    SB.Append(Messages.GetMemo("Xmitted").Trim)
                    Count += 1
                    If Count = 10 Then
                        Count = 0
                        Command.Args = SB.ToString
                        AddCommandToQueue(Command)
                        SB = New StringBuilder
                    Else
                        SB.Append(vbStx)
                    End If
                End If
                .Next()
            End While
            If Count > 0 Then
                Data = SB.ToString
                Command.Args = Left(Data, Len(Data) - 1)
                AddCommandToQueue(Command)
            End If
            Xfr.Close()
            .Close()
        End With
    End Sub

    Friend Sub SendTemplatesToUser(ByRef Command As XmitData)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SendTemplatesToUser")
        End If
        ' All templates go as TMP in batches of ten Xmitted texts joined by STX, with no delivery
        ' check; the caller follows with TM_.
        Command.CMD = "TMP"
        Dim Count As Integer
        Dim Templates As VistaDBTable
        Dim SB As New StringBuilder
        Templates = MyDB.OpenVistaTable("tblTemplates")
        Try
            Dim Data As String
            With Templates
                While Not .EndOfSet
                    SB.Append(Templates.GetMemo("Xmitted").Trim)
                    Count += 1
                    If Count = 10 Then
                        Count = 0
                        Command.Args = SB.ToString
                        AddCommandToQueue(Command)
                        SB = New StringBuilder
                    Else
                        SB.Append(vbStx)
                    End If
                    .Next()
                End While
                If Count > 0 Then
                    Data = SB.ToString
                    Command.Args = Left(Data, Len(Data) - 1)
                    AddCommandToQueue(Command)
                End If
                .Close()
            End With
        Catch ex As Exception
            MyTrace.WriteException(ex)
        Finally
            Templates.Close()
        End Try
    End Sub

    Friend Sub SendMachinesToUser(ByRef Command As XmitData)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SendMachinesToUser")
        End If
        ' Every machine row goes out as RMA in batches of 50. A record holds MachineID, IP, last
        ' logon, version, user, Connected as 1 or 0 and agent, joined by STX, and records are
        ' joined by ETX. For 120 machines that is 50, 50 and 20 records.
        Command.CMD = "RMA"
        Dim Count As Integer
        Dim SB As StringBuilder
        Dim Machines As VistaDBTable = MyDB.OpenVistaTable("tblMachines")
        SB = New StringBuilder
        Try
            Dim Data As String
            With Machines
                If .RowCount > 0 Then
                    While Not .EndOfSet
                        SB.Append(.GetString("MachineID"))
                        SB.Append(vbStx)
                        SB.Append(.GetString("MachineIP"))
                        SB.Append(vbStx)
                        SB.Append(.GetDateTime("LastLogon").ToString)
                        SB.Append(vbStx)
                        SB.Append(.GetString("Version"))
                        SB.Append(vbStx)
                        SB.Append(.GetString("UserID"))
                        SB.Append(vbStx)
                        SB.Append(IIf(.GetBoolean("Connected"), 1, 0))
                        SB.Append(vbStx)
                        SB.Append(.GetString("Agent"))
                        Count += 1
                        If Count = 50 Then
                            Count = 0
                            Try
                                Command.Args = SB.ToString
                                AddCommandToQueue(Command)
                            Catch ex As Exception
                                MyTrace.WriteException(ex)
                            End Try
                            SB = New StringBuilder
                        Else
                            SB.Append(vbEtx)
                        End If
                        .Next()
                    End While
                    If Count > 0 Then
                        Data = SB.ToString
                        Command.Args = Left(Data, Len(Data) - 1)
                        AddCommandToQueue(Command)
                    End If
                End If
            End With
        Catch ex As Exception
            MyTrace.WriteException(ex)
        Finally
            Machines.Close()
        End Try
    End Sub

    Friend Sub Authorities(ByVal Command As XmitData)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:Authorities")
        End If
        Dim Data() As String
        Dim UserID As String
        Dim Authority As Integer
        Dim Admins As VistaDBTable
        Dim User As String
        Dim Users() As String
        ' Args are a comma-separated user list and an authority number, separated by STX. A
        ' non-numeric authority throws at CInt, and the caller's Catch drops the whole command.
        Data = Command.Args.Split(vbStx)
        Users = Data(0).Split(","c)
        Authority = CInt(Data(1))
        Command.CMD = "AUT"
        Command.Args = Authority.ToString
        Admins = MyDB.OpenVistaTable("tblAdministrators")
        With Admins
            For Each User In Users
                UserID = User.Trim
                ' For each user, an existing row is deleted when the authority is 0 and updated
                ' otherwise. A missing row is inserted only for an authority above 0, with Code
                ' encoded from the name before trimming.
                If .Find("UserID:'" & UserID & "'", "PrimaryKey") Then
                    If Authority = 0 Then
                        .DeleteCurrentRow()
                    Else
                        .PutInt32("Authority", Authority)
                        .Post()
                    End If
                Else
                    If Authority > 0 Then
                        .Insert()
                        .PutString("UserID", UserID)
                        .PutInt32("Authority", Authority)
                        .PutString("Code", TN.Security.Encryption.Encode(User))
                        .Post()
                    End If
                End If
                Command.UserID = UserID
                ' Every listed user receives AUT with the new authority, even one whose row did
                ' not change, such as a missing user set to 0.
                AddCommandToQueue(Command)
            Next
            .Close()
        End With
    End Sub

    Friend Sub SendAdminsList(ByRef Command As XmitData)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SendAdminsList")
        End If
        ' Sends one RAD per administrator row as UserID STX authority, so three admins queue three
        ' commands; the caller then queues RA_.
        Command.CMD = "RAD"
        Dim Admins As VistaDBTable = MyDB.OpenVistaTable("tblAdministrators")
        With Admins
            While Not .EndOfSet
                With Command
                    .Args = Admins.GetString("UserID") & vbStx & Admins.GetInt32("Authority").ToString
                End With
                AddCommandToQueue(Command)
                .Next()
            End While
            .Close()
        End With
    End Sub

    Friend Sub SendPigeonGroupsToUser(ByRef Command As XmitData)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SendPigeonGroupsToUser")
        End If
        ' Sends two listings in batches of 50 joined by ETX. Groups go as RPI with name,
        ' description, creation date and creator, then memberships go as RPU with group name and
        ' UserID.
        Command.CMD = "RPI"
        Dim Count As Integer
        Dim SB As New StringBuilder
        Dim Groups As VistaDBTable = MyDB.OpenVistaTable("tblPigeonGroups")
        Dim GroupUsers As VistaDBTable
        Dim Data As String
        With Groups
            If .RowCount > 0 Then
                While Not .EndOfSet
                    SB.Append(.GetString("GroupName"))
                    SB.Append(vbStx)
                    SB.Append(.GetString("Description"))
                    SB.Append(vbStx)
                    SB.Append(.GetDateTime("DateCreated").ToString)
                    SB.Append(vbStx)
                    SB.Append(.GetString("Creator"))
                    Count += 1
                    If Count = 50 Then
                        Count = 0
                        Try
                            Command.Args = SB.ToString
                            AddCommandToQueue(Command)
                        Catch ex As Exception
                            MyTrace.WriteException(ex)
                        End Try
                        SB = New StringBuilder
                    Else
                        SB.Append(vbEtx)
                    End If
                    .Next()
                End While
                If Count > 0 Then
                    Data = SB.ToString
                    Command.Args = Left(Data, Len(Data) - 1)
                    AddCommandToQueue(Command)
                End If
            End If
            .Close()
        End With

        SB = New StringBuilder
        Count = 0
        Command.CMD = "RPU"
        GroupUsers = MyDB.OpenVistaTable("tblPigeonGroupUsers")
        With GroupUsers
            If .RowCount > 0 Then
                While Not .EndOfSet
                    SB.Append(.GetString("GroupName"))
                    SB.Append(vbStx)
                    SB.Append(.GetString("UserID"))
                    Count += 1
                    If Count = 50 Then
                        Count = 0
                        Try
                            Command.Args = SB.ToString
                            AddCommandToQueue(Command)
                        Catch ex As Exception
                            MyTrace.WriteException(ex)
                        End Try
                        SB = New StringBuilder
                    Else
                        SB.Append(vbEtx)
                    End If
                    .Next()
                End While
                If Count > 0 Then
                    Data = SB.ToString
                    Command.Args = Left(Data, Len(Data) - 1)
                    AddCommandToQueue(Command)
                End If
            End If
            .Close()
        End With
    End Sub

    Friend Sub SendUsersToUser(ByRef Command As XmitData)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SendUsersToUser")
        End If
        ' Every user row goes out as RUS in batches of 50: UserID, name, last logon, machine,
        ' Connected as 1 or 0, and language.
        Command.CMD = "RUS"
        Dim Count As Integer
        Dim SB As StringBuilder
        Dim Users As VistaDBTable = MyDB.OpenVistaTable("tblUsers")
        SB = New StringBuilder
        Try
            Dim Data As String
            With Users
                If .RowCount > 0 Then
                    While Not .EndOfSet
                        SB.Append(.GetString("UserID"))
                        SB.Append(vbStx)
                        SB.Append(.GetString("UserName"))
                        SB.Append(vbStx)
                        SB.Append(.GetDateTime("LastLogon").ToString)
                        SB.Append(vbStx)
                        SB.Append(.GetString("MachineID"))
                        SB.Append(vbStx)
                        SB.Append(IIf(.GetBoolean("Connected"), 1, 0))
                        SB.Append(vbStx)
                        SB.Append(.GetInt32("Language").ToString)
                        Count += 1
                        If Count = 50 Then
                            Count = 0
                            Try
                                Command.Args = SB.ToString
                                AddCommandToQueue(Command)
                            Catch ex As Exception
                                MyTrace.WriteException(ex)
                            End Try
                            SB = New StringBuilder
                        Else
                            SB.Append(vbEtx)
                        End If
                        .Next()
                    End While
                    If Count > 0 Then
                        Data = SB.ToString
                        Command.Args = Left(Data, Len(Data) - 1)
                        AddCommandToQueue(Command)
                    End If
                End If
            End With
        Catch ex As Exception
            MyTrace.WriteException(ex)
        Finally
            Users.Close()
        End Try
    End Sub

    Friend Sub AdminChanged(ByVal Admins As String)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:AdminChanged")
        End If
        Dim Admin As String
        Dim AdminList() As String
        ' Admins is split on SOH. Each listed user found in Members gets ADM followed by NUL on
        ' every one of its connections, sent directly instead of through Q.
        AdminList = Admins.Split(vbSoh)
        If AdminList.GetLength(0) > 0 Then
            For Each Admin In AdminList
                If Members.Contains(Admin) Then
                    For Each Client As Tcp In Members(Admin)
                        Client.Send(Encryptor.Encrypt("ADM" & vbNullChar))
                    Next
                End If
            Next
        End If
    End Sub

    Friend Sub SaveMessageLevels(ByVal LevelsData As String)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SaveMessageLevels")
        End If
        Dim Command As XmitData
        Dim Level As String
        Dim Levels() As String
        Dim LevelsTable As VistaDBTable = MyDB.OpenVistaTable("tblLevels")
        Dim Fields() As String
        ' LevelsData splits into levels on ETX and each level into ten fields on STX, in the order
        ' of the table columns. A new level name is inserted and an existing one updated. Numbers
        ' go through Val, so 12abc gives 12 and an empty field gives 0. DrawShadow and Looping go
        ' through CBool, and a value it cannot convert skips that level with a trace.
        Levels = LevelsData.Split(vbEtx)
        For Each Level In Levels
            Try
                Fields = Level.Split(vbStx)
                With LevelsTable
                    If Not .Find("LevelName:'" & Fields(0) & "'", "PrimaryKey") Then
                        If Config.Trace Then
                            MyTrace.WriteLine("ePigeonServer:SaveMessageLevels - New Level = " & Fields(0))
                        End If
                        .Insert()
                        .PutString("LevelName", Fields(0))
                    Else
                        If Config.Trace Then
                            MyTrace.WriteLine("ePigeonServer:SaveMessageLevels - Update Level = " & Fields(0))
                        End If
                    End If
                    .PutString("Description", Fields(1))
                    .PutInt64("BackColor", CLng(Val(Fields(2))))
                    .PutInt64("ForeColor", CLng(Val(Fields(3))))
                    .PutInt64("ShadowColor", CLng(Val(Fields(4))))
                    .PutBoolean("DrawShadow", CBool(Fields(5)))
                    .PutInt32("SoundType", CInt(Val(Fields(6))))
                    .PutString("SoundFile", Fields(7))
                    .PutBoolean("Looping", CBool(Fields(8)))
                    .PutInt32("Authority", CInt(Val(Fields(9))))
                    .Post()
                End With
            Catch ex As Exception
                MyTrace.WriteException(ex)
            End Try
        Next
        LevelsTable.Close()
        ' The packet is rebuilt from the table and queued already encrypted with no target
        ' connection, so SendData broadcasts the new LVL packet to every connection.
        GetLevelsToSend()
        Command = New XmitData
        Command.Encrypted = LevelsToSend
        EnQueue(Command)
        Command = Nothing
    End Sub

    Friend Function SetServerPackage(ByRef Command As XmitData, ByVal Send2Users As Boolean) As String
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SetServerPackage")
        End If
        Dim Data() As String
        Dim Packages As VistaDBTable
        ' Args are MsgID, expiration and Xmitted, optionally followed by ToBeDelivered, all
        ' separated by STX. The row is created for a new MsgID and overwritten otherwise. An
        ' expiration that CDate cannot read becomes 90 days from now, and with only three fields
        ' ToBeDelivered is True.
        Data = Command.Args.Split(vbStx)
        Packages = MyDB.OpenVistaTable("tblPackages")
        With Packages
            If Not .Find("MsgID:'" & Data(0) & "'", "PrimaryKey") Then
                .Insert()
                .PutString("MsgID", Data(0))
            End If
            Try
                .PutDateTime("Expiration", CDate(Data(1)))
            Catch ex As Exception
                .PutDateTime("Expiration", Date.Now.AddDays(90))
            End Try
            .PutMemo("Xmitted", Data(2))
            If Data.GetUpperBound(0) > 2 Then
                .PutBoolean("ToBeDelivered", CBool(Data(3)))
            Else
                .PutBoolean("ToBeDelivered", True)
            End If
            .Post()
            .Close()
        End With
        ' To broadcast, every routing field is cleared so AddCommandToQueue takes the broadcast
        ' path, and Args shrink to the Xmitted text.
        If Send2Users Then
            With Command
                .CMD = "PKG"
                .Args = Data(2)
                .TCP = Nothing
                .Agent = ""
                .ConnectedThruAgent = False
                .IP = ""
                .UserID = ""
            End With
            AddCommandToQueue(Command)
        End If
    End Function

    Friend Function SetServerMessage(ByRef Command As XmitData, ByVal Send2Users As Boolean) As String
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SetServerMessage")
        End If
        Dim Data() As String
        Dim Messages As VistaDBTable
        ' Same storage rules as SetServerPackage, applied to tblMessages, with the broadcast sent
        ' as MSG.
        Data = Command.Args.Split(vbStx)
        Messages = MyDB.OpenVistaTable("tblMessages")
        With Messages
            If Not .Find("MsgID:'" & Data(0) & "'", "PrimaryKey") Then
                .Insert()
                .PutString("MsgID", Data(0))
            End If
            Try
                .PutDateTime("Expiration", CDate(Data(1)))
            Catch ex As Exception
                .PutDateTime("Expiration", Date.Now.AddDays(90))
            End Try
            .PutMemo("Xmitted", Data(2))
            If Data.GetUpperBound(0) > 2 Then
                .PutBoolean("ToBeDelivered", CBool(Data(3)))
            Else
                .PutBoolean("ToBeDelivered", True)
            End If
            .Post()
            .Close()
        End With
        If Send2Users Then
            With Command
                .CMD = "MSG"
                .Args = Data(2)
                .TCP = Nothing
                .Agent = ""
                .ConnectedThruAgent = False
                .IP = ""
                .UserID = ""
            End With
            AddCommandToQueue(Command)
        End If
    End Function

    Friend Sub ChangePackagesStatus(ByVal IDs As String, ByVal Status As TN.Message.MessageStatus)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:ChangePackagesStatus")
        End If
        Dim IDList() As String
        Dim ID As String
        Dim Packages As VistaDBTable
        Dim Changed As StringBuilder
        Dim Message As TN.Message.TNMessage
        ' IDs are comma-separated and empty entries skipped, so a,,b handles two IDs. A found
        ' package has its serialized form reloaded and given the new status and modification time.
        ' If already expired, it also gets an expiration seven days ahead. Only the Xmitted memo
        ' changes, not the Expiration column, and every non-empty ID, found or not, is listed in
        ' the update.
        IDList = IDs.Split(","c)
        Packages = MyDB.OpenVistaTable("tblPackages")
        Changed = New StringBuilder
        With Packages
            For Each ID In IDList
                If ID <> "" Then
                    Message = New TN.Message.TNMessage
                    If .Find("MsgID:'" & ID & "'", "PrimaryKey") Then
                        Message.ToObject(.GetMemo("Xmitted"))
                        Message.Status = Status
                        Message.ModificationDate = Now
                        If Message.ExpirationDate < Date.Now Then
                            Message.ExpirationDate = Date.Now.AddDays(7)
                        End If
                        .PutMemo("Xmitted", Message.ToString)
                        .Post()
                    End If
                    Changed.Append(ID & vbEtx)
                End If
            Next
            .Close()
        End With
        If Changed.Length > 0 Then
            Changed.Remove(Changed.Length - 1, 1)
            ' The trailing ETX is removed first, and the status goes out as the enum's numeric
            ' value.
            SendPackageStatusUpdateToAllUsers(CInt(Status).ToString, Changed.ToString)
        End If
    End Sub

    Friend Sub ChangeMessagesStatus(ByVal IDs As String, ByVal Status As TN.Message.MessageStatus)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:ChangeMessagesStatus")
        End If
        Dim IDList() As String
        Dim ID As String
        Dim Messages As VistaDBTable
        Dim Changed As StringBuilder
        Dim Message As TN.Message.TNMessage
        ' Same as ChangePackagesStatus for tblMessages, ending in MSC updates.
        IDList = IDs.Split(","c)
        Messages = MyDB.OpenVistaTable("tblMessages")
        Changed = New StringBuilder
        With Messages
            For Each ID In IDList
                If ID <> "" Then
                    Message = New TN.Message.TNMessage
                    If .Find("MsgID:'" & ID & "'", "PrimaryKey") Then
                        Message.ToObject(.GetMemo("Xmitted"))
                        Message.Status = Status
                        Message.ModificationDate = Now
                        If Message.ExpirationDate < Date.Now Then
                            Message.ExpirationDate = Date.Now.AddDays(7)
                        End If
                        .PutMemo("Xmitted", Message.ToString)
                        .Post()
                    End If
                    Changed.Append(ID & vbEtx)
                End If
            Next
            .Close()
        End With
        If Changed.Length > 0 Then
            Changed.Remove(Changed.Length - 1, 1)
            SendMessageStatusUpdateToAllUsers(CInt(Status).ToString, Changed.ToString)
        End If
    End Sub

    Friend Sub ConfirmReceipt(ByRef Command As XmitData)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:ConfirmReceipt")
        End If
        Dim IDs() As String
        Dim ID As String
        Dim Receipts As VistaDBTable = MyDB.OpenVistaTable("tblReceipts2")
        ' Args are receipt IDs separated by STX. Each found receipt gets Xfr True, so
        ' SendReceiptsToUser no longer returns it to its owner; unknown IDs are ignored.
        IDs = Command.Args.Split(vbStx)
        For Each ID In IDs
            With Receipts
                If .Find("ReceiptID:'" & ID & "'", "PrimaryKey") Then
                    Try
                        .PutBoolean("Xfr", True)
                        .Post()
                    Catch ex As Exception
                        MyTrace.WriteException(ex)
                    End Try
                End If
            End With
        Next
        Receipts.Close()
    End Sub

    Friend Sub SetReceipt(ByRef Command As XmitData)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SetReceipt")
        End If
        Dim ReceiptID As String
        Dim Receipts As VistaDBTable
        Dim Data() As String
        ' Args hold seven STX fields: MsgID, UserID, UserName, MachineID, receipt date, owner and
        ' Notify. The receipt gets a new ID and is stored with Xfr False. It is then forwarded as
        ' RCP to the owner's connections, with the new ID put in front of the original Args.
        Data = Command.Args.Split(vbStx)
        Receipts = MyDB.OpenVistaTable("tblReceipts2")
        ReceiptID = TN.Message.TNMessage.GetUniqueID
        With Receipts
            Try
                .Insert()
                .PutString("ReceiptID", ReceiptID)
                .PutString("MsgID", Data(0))
                .PutString("UserID", Data(1))
                .PutString("UserName", Data(2))
                .PutString("MachineID", Data(3))
                .PutDateTime("ReceiptDate", CDate(Data(4)))
                .PutString("OwnerID", Data(5))
                .PutBoolean("Notify", CBool(Data(6)))
                .PutBoolean("Xfr", False)
                .Post()
            Catch ex As Exception
                MyTrace.WriteException(ex)
            End Try
            .Close()
        End With
        Try
            With Command
                .CMD = "RCP"
                .Args = ReceiptID & vbStx & .Args
                .UserID = Data(5)
                .Agent = ""
                .IP = ""
            End With
        Catch ex As Exception
            MyTrace.WriteException(ex)
        End Try
        ' The command is queued even when storing the receipt or rebuilding the command failed.
        AddCommandToQueue(Command)
    End Sub

    Friend Function GetAgentForUserID(ByVal UserID As String) As String
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:GetAgentForUserID")
        End If
        Dim Agent As String
        ' Returns the Agent column for the user, or an empty string when the user is unknown or
        ' the lookup throws.
        Dim Users As VistaDBTable = MyDB.OpenVistaTable("tblUsers")
        With Users
            Try
                If .Find("UserID:'" & UserID & "'", "PrimaryKey") Then
                    Agent = .GetString("Agent")
                Else
                    Agent = ""
                End If
            Catch
                Agent = ""
            End Try
            .Close()
        End With
        Return Agent
    End Function

    Friend Sub SendCommandToUserID(ByVal Command As String, ByVal UserID As String)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SendCommandToUserID")
        End If
        ' Encrypts once and sends directly on each of the user's connections, bypassing Q. An
        ' unknown user or a failed send is ignored without a trace.
        Dim Data As Byte() = Encryptor.Encrypt(Command)
        Dim Clients As ArrayList
        Try
            Clients = Members(UserID)
            If Clients.Count = 0 Then
                Exit Sub
            End If
            For Each Client As Tcp In Clients
                Try
                    Client.Send(Data)
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

    Friend Sub SendReceiptsToUser(ByRef Command As XmitData)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SendReceiptsToUser")
        End If
        Command.CMD = "RCP"
        Dim Count As Integer
        Dim SB As StringBuilder
        Dim Receipts As VistaDBTable = MyDB.OpenVistaTable("tblReceipts2")
        SB = New StringBuilder
        Try
            Dim Data As String
            With Receipts
                ' Lists only receipts owned by the requester that still have Xfr False. They go as
                ' RCP in batches of 50 records, each with six STX fields, joined by ETX;
                ' ConfirmReceipt drops them from later listings.
                .ActiveIndex = "XfrKey"
                .SetFilter("OwnerID:'" & Command.UserID & "';Xfr:False")
                If .RowCount > 0 Then
                    While Not Receipts.EndOfSet
                        SB.Append(.GetString("ReceiptID"))
                        SB.Append(vbStx)
                        SB.Append(.GetString("MsgID"))
                        SB.Append(vbStx)
                        SB.Append(.GetString("UserID"))
                        SB.Append(vbStx)
                        SB.Append(.GetString("UserName"))
                        SB.Append(vbStx)
                        SB.Append(.GetString("MachineID"))
                        SB.Append(vbStx)
                        SB.Append(.GetDateTime("ReceiptDate").ToString)
                        Count += 1
                        If Count = 50 Then
                            Count = 0
                            Try
                                Command.Args = SB.ToString
                                AddCommandToQueue(Command)
                            Catch ex As Exception
                                MyTrace.WriteException(ex)
                            End Try
                            SB = New StringBuilder
                        Else
                            SB.Append(vbEtx)
                        End If
                        .Next()
                    End While
                    If Count > 0 Then
                        Data = SB.ToString
                        Command.Args = Left(Data, Len(Data) - 1)
                        AddCommandToQueue(Command)
                    End If
                End If
            End With
        Catch ex As Exception
            MyTrace.WriteException(ex)
        Finally
            Receipts.Close()
        End Try
    End Sub

    Friend Sub SendGroupsToUser(ByRef Command As XmitData, ByVal MachineID As String)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SendGroupsToUser")
        End If
        Dim GroupUsers As VistaDBTable = MyDB.OpenVistaTable("tblPigeonGroupUsers")
        ' Queues up to two UGR lists: first the groups holding the user's UserID, then those
        ' holding the MachineID, which memberships store in the same UserID column. Each list is
        ' group names joined by STX, and an empty result queues nothing for that part.
        Command.CMD = "UGR"
        Dim UserGroups As StringBuilder
        Dim MachineGroups As StringBuilder
        With GroupUsers
            If .SetFilter("UserID='" & Command.UserID & "'") Then
                If .RowCount > 0 Then
                    UserGroups = New StringBuilder
                    .First()
                    While Not .EndOfSet
                        UserGroups.Append(.GetString("GroupName") & vbStx)
                        .Next()
                    End While
                    Try
                        ' Drops the STX after the last group name.
                        UserGroups.Remove(UserGroups.Length - 1, 1)
                    Catch
                    End Try
                    Try
                        Command.Args = UserGroups.ToString
                        AddCommandToQueue(Command)
                    Catch ex As Exception
                        MyTrace.WriteException(ex)
                    End Try
                End If
            End If
            .ClearFilter()
            If .SetFilter("UserID='" & MachineID & "'") Then
                If .RowCount > 0 Then
                    MachineGroups = New StringBuilder
                    .First()
                    While Not .EndOfSet
                        MachineGroups.Append(.GetString("GroupName") & vbStx)
                        .Next()
                    End While
                    Try
                        MachineGroups.Remove(MachineGroups.Length - 1, 1)
                    Catch
                    End Try
                    Try
                        Command.Args = MachineGroups.ToString
                        AddCommandToQueue(Command)
                    Catch ex As Exception
                        MyTrace.WriteException(ex)
                    End Try
                End If
            End If
            .ClearFilter()
            Try
                .Close()
            Catch
            End Try
        End With
    End Sub

    Friend Sub UpdateUserName(ByRef Infos As RemoteUserInfos, ByVal UserName As String)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:UpdateUserName")
        End If
        ' Changes the stored UserName of an existing user only; an unknown user gets no row.
        Dim Users As VistaDBTable = MyDB.OpenVistaTable("tblUsers")
        With Users
            If Users.Find("UserID:'" & Infos.UserID & "'", "PrimaryKey") Then
                .PutString("UserName", UserName)
                .Post()
            End If
            .Close()
        End With
    End Sub

    Friend Function UpdateUserInDB(ByRef Infos As RemoteUserInfos, ByVal Version As String, ByVal Connected As Boolean) As Boolean
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:UpdateUserInDB")
        End If
        Dim Machines, Users As VistaDBTable
        Dim Success As Boolean = True
        ' Upserts the user and machine rows. On connect, both get LastLogon set to now plus the
        ' current profile, IP, agent and version. On disconnect only Connected becomes False,
        ' though a missing row is still created with just its key. The result is always True.
        Users = MyDB.OpenVistaTable("tblUsers")
        With Users
            If Not Users.Find("UserID:'" & Infos.UserID & "'", "PrimaryKey") Then
                .Insert()
                .PutString("UserID", Infos.UserID)
            End If
            If Connected Then
                .PutString("UserName", Infos.UserName)
                .PutDateTime("LastLogon", Date.Now)
                .PutString("MachineID", Infos.MachineID)
                .PutInt32("Language", Infos.Language)
            End If
            .PutBoolean("Connected", Connected)
            .Post()
            .Close()
        End With
        Machines = MyDB.OpenVistaTable("tblMachines")
        With Machines
            If Not Machines.Find("MachineID:'" & Infos.MachineID & "'", "PrimaryKey") Then
                .Insert()
                .PutString("MachineID", Infos.MachineID)
            End If
            If Connected Then
                .PutDateTime("LastLogon", Date.Now)
                .PutString("MachineIP", Infos.MachineIP)
                .PutString("Agent", Infos.Agent)
                .PutString("Version", Version)
                .PutString("UserID", Infos.UserID)
            End If
            .PutBoolean("Connected", Connected)
            .Post()
            .Close()
        End With
        Return Success
    End Function

    Friend Function SetServerTemplate(ByVal MsgID As String, ByVal Xmitted As String) As Boolean
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SetServerTemplate")
        End If
        ' Upserts the template's Xmitted text under its MsgID.
        Dim Templates As VistaDBTable = MyDB.OpenVistaTable("tblTemplates")
        With Templates
            If Not .Find("MsgID:'" & MsgID & "'", "PrimaryKey") Then
                .Insert()
                .PutString("MsgID", MsgID)
            End If
            .PutMemo("Xmitted", Xmitted)
            .Post()
            .Close()
        End With
    End Function

    Friend Function SetServerPigeon(ByVal GroupName As String, ByVal Description As String, ByVal DateCreated As String, ByVal Creator As String, ByVal Target As String) As Boolean
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SetServerPigeon")
        End If
        Dim UserID As String
        Dim Users() As String
        ' An empty group name does nothing; otherwise PGD with the group name is broadcast first,
        ' whichever branch follows.
        If GroupName <> "" Then
            Dim Groups, GroupUsers As VistaDBTable
            Dim Command As New XmitData
            Command.CMD = "PGD"
            Command.Args = GroupName
            AddCommandToQueue(Command)
            Command = Nothing
            Dim Notify As XmitData
            ' An empty Target deletes the group row; the group's rows in tblPigeonGroupUsers are
            ' not touched here.
            If Target = "" Then
                Groups = MyDB.OpenVistaTable("tblPigeonGroups")
                With Groups
                    If .Find("GroupName:'" & GroupName & "'", "PrimaryKey") Then
                        .DeleteCurrentRow()
                    End If
                    .Close()
                End With
            Else
                Groups = MyDB.OpenVistaTable("tblPigeonGroups")
                With Groups
                    ' Creator and DateCreated are written only when the group is new, while
                    ' Description is always updated. DateCreated goes through Date.Parse, which
                    ' throws on text it cannot read.
                    If Not .Find("GroupName:'" & GroupName & "'", "PrimaryKey") Then
                        .Insert()
                        .PutString("GroupName", GroupName)
                        .PutString("Creator", Creator)
                        .PutDateTime("DateCreated", Date.Parse(DateCreated))
                    End If
                    .PutString("Description", Description)
                    .Post()
                    .Close()
                End With
                ' Each non-empty comma-separated user is inserted as a member and sent UGR with
                ' the group name. A failed insert is traced, and that user is not notified.
                ' Existing members missing from Target are kept.
                Users = Target.Split(","c)
                GroupUsers = MyDB.OpenVistaTable("tblPigeonGroupUsers")
                Notify = New XmitData
                Notify.CMD = "UGR"
                Notify.Args = GroupName
                With GroupUsers
                    For Each UserID In Users
                        If UserID <> "" Then
                            Try
                                .Insert()
                                .PutString("GroupName", GroupName)
                                .PutString("UserID", UserID)
                                .Post()
                                Notify.UserID = UserID
                                AddCommandToQueue(Notify)
                            Catch ex As Exception
                                MyTrace.WriteException(ex)
                            End Try
                        End If
                    Next
                    .Close()
                End With
                Notify = Nothing
            End If
        End If
    End Function

    Friend Function DeleteServerTemplates(ByVal MsgIDs As String) As Boolean
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:DeleteServerTemplates")
        End If
        Dim IDs() As String
        Dim ID As String
        Dim Templates As VistaDBTable
        ' MsgIDs are comma-separated; unknown IDs are skipped.
        IDs = MsgIDs.Split(","c)
        Templates = MyDB.OpenVistaTable("tblTemplates")
        With Templates
            For Each ID In IDs
                If .Find("MsgID:'" & ID & "'", "PrimaryKey") Then
                    .DeleteCurrentRow()
                End If
            Next
            .Close()
        End With
    End Function

    Friend Function DeleteServerMachine(ByVal MachineID As String) As Boolean
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:DeleteServerMachine")
        End If
        Dim Machines As VistaDBTable = MyDB.OpenVistaTable("tblMachines")
        With Machines
            ' Deletes only the machine row; user rows are kept.
            If .Find("MachineID:'" & MachineID & "'", "PrimaryKey") Then
                .DeleteCurrentRow()
            End If
            .Close()
        End With
    End Function

    Friend Function DeleteServerUser(ByVal UserID As String) As Boolean
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:DeleteServerUser")
        End If
        Dim Users As VistaDBTable = MyDB.OpenVistaTable("tblUsers")
        With Users
            ' Deletes only the tblUsers row; policies, administrator rights and group memberships
            ' stay.
            If .Find("UserID:'" & UserID & "'", "PrimaryKey") Then
                .DeleteCurrentRow()
            End If
            .Close()
        End With
    End Function

    Friend Sub AddUserPolicies(ByVal UserID As String, ByVal Policies As String)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:AddUserPolicies")
        End If
        Dim PolicyData As String
        ' Upserts the user's policy string, then pushes POL, NUL and the policies directly to each
        ' of that user's current connections.
        Dim UserPolicies As VistaDBTable = MyDB.OpenVistaTable("tblUserPolicies")
        PolicyData = Policies
        With UserPolicies
            If Not .Find("UserID:'" & UserID & "'", "PrimaryKey") Then
                .Insert()
                .PutString("UserID", UserID)
            End If
            .PutString("PolicyValue", Policies)
            .Post()
        End With
        UserPolicies.Close()
        If Members.Contains(UserID) Then
            For Each Client As Tcp In Members(UserID)
                Client.Send(Encryptor.Encrypt("POL" & vbNullChar & PolicyData))
            Next
        End If
    End Sub

    Friend Sub SendPoliciesToUser(ByRef Command As XmitData)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SendPoliciesToUser")
        End If
        Dim PolicyData As String
        Dim UserPolicies As VistaDBTable = MyDB.OpenVistaTable("tblUserPolicies")
        With UserPolicies
            ' A user-specific row wins over GlobalPolicies, and the result goes out as POL under
            ' the command's existing routing.
            If .Find("UserID:'" & Command.UserID & "'", "PrimaryKey") Then
                PolicyData = .GetString("PolicyValue")
            Else
                PolicyData = GlobalPolicies
            End If
            .Close()
        End With
        Command.Args = PolicyData
        Command.CMD = "POL"
        AddCommandToQueue(Command)
    End Sub

    Friend Sub SendAuthorityToUser(ByRef Command As XmitData)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SendAuthorityToUser")
        End If
        Dim Authority As Integer
        Dim Admins As VistaDBTable = MyDB.OpenVistaTable("tblAdministrators")
        With Admins
            ' A user without an administrators row gets authority 0.
            If .Find("UserID:'" & Command.UserID & "'", "PrimaryKey") Then
                Authority = .GetInt32("Authority")
            Else
                Authority = 0
            End If
            .Close()
        End With
        Command.CMD = "AUT"
        Command.Args = Authority.ToString
        AddCommandToQueue(Command)
    End Sub

    ''' <summary>
    ''' True when a user identified on the connection (USR) is an administrator in tblAdministrators.
    ''' </summary>
    Friend Function IsAdministrator(ByVal Users As Collection) As Boolean
        ' Checks every identified user and returns True if any one matches; an empty collection,
        ' as before any USR, gives False. Quotes in the UserID are doubled for the Find
        ' expression.
        Dim Admins As VistaDBTable = MyDB.OpenVistaTable("tblAdministrators")
        IsAdministrator = False
        With Admins
            For Each User As RemoteUserInfos In Users
                If .Find("UserID:'" & User.UserID.Replace("'", "''") & "'", "PrimaryKey") AndAlso .GetInt32("Authority") = UserInfos.Authority.Administrator Then
                    IsAdministrator = True
                End If
            Next
            .Close()
        End With
    End Function

    Friend Function GetUserPolicies(ByVal UserID As String) As String
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:GetUserPolicies")
        End If
        Dim PolicyData As String
        Dim UserPolicies As VistaDBTable = MyDB.OpenVistaTable("tblUserPolicies")
        With UserPolicies
            ' Same lookup as SendPoliciesToUser, but the result is returned instead of queued.
            If .Find("UserID:'" & UserID & "'", "PrimaryKey") Then
                PolicyData = .GetString("PolicyValue")
            Else
                PolicyData = GlobalPolicies
            End If
            .Close()
        End With
        Return PolicyData
    End Function

    Friend Sub SendPoliciesToAllUsers()
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SendPoliciesToAllUsers")
        End If
        ' Broadcasts the global string to every connection, including users who have a policy row
        ' of their own.
        Dim Command As New XmitData
        Command.Args = GlobalPolicies
        Command.CMD = "POL"
        AddCommandToQueue(Command)
        Command = Nothing
    End Sub

    Friend Sub AddCommandToQueue(ByVal Command As XmitData)
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:AddCommandToQueue - " & Command.CMD & " - " & Command.UserID)
        End If
        Dim Clients As ArrayList
        ' Works on a copy: routing sets .TCP, which must not stick to the caller's command.
        Command = New XmitData(Command)
        With Command
            ' Encrypts once before routing. The payload is CMD, SOH and Args, then UserID, Agent
            ' and IP, each after a NUL. Count is reset because SendData uses it as the retry
            ' counter.
            .Encrypted = Encryptor.Encrypt(.CMD & vbSoh & .Args & vbNullChar & .UserID & vbNullChar & .Agent & vbNullChar & .IP)
            .Count = 0
            ' Routing order: an explicit TCP is used as is. Otherwise a UserID queues one copy per
            ' connection in Members, and an unknown user queues nothing. Otherwise an Agent
            ' resolves to its connection, with a trace if it is missing. With none of these, TCP
            ' stays empty and SendData broadcasts.
            If Not .TCP Is Nothing Then
                EnQueue(Command)
            Else
                If .UserID <> "" Then
                    Clients = Members(.UserID)
                    Try
                        For Each Client As Tcp In Clients
                            Try
                                ' Overwriting TCP for each client is fine, because EnQueue stores
                                ' its own copy every time.
                                .TCP = Client
                                EnQueue(Command)
                            Catch
                            End Try
                        Next
                    Catch
                    End Try
                Else
                    If .Agent <> "" Then
                        .TCP = Agents(.Agent)
                        If .TCP Is Nothing Then
                            MyTrace.WriteLine("ERROR - AddCommandToQueue: Agent " & .Agent & " not found.")
                        Else
                            EnQueue(Command)
                        End If
                    Else
                        EnQueue(Command)
                    End If
                End If
            End If
        End With
        Command = Nothing
    End Sub

    Public Sub EnQueue(ByRef Command As XmitData)
        Dim QueuedCommand As XmitData
        ' Copies the command onto Q under SyncMe, so callers can keep changing their own object.
        SyncLock SyncMe
            If Config.Trace Then
                MyTrace.WriteLine("ePigeonServer:EnQueue")
            End If
            QueuedCommand = New XmitData(Command)
            Q.Enqueue(QueuedCommand)
        End SyncLock
        Try
            ' Start succeeds only the first time. Later calls throw ThreadStateException, which is
            ' ignored, so this starts the single sender thread on first use.
            SenderThread.Start()
        Catch
        End Try
    End Sub

    Private Sub SendData()
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:SendData")
        End If
        Dim Command As XmitData
        Dim Sent As Boolean
        ' Loops for the life of the thread: it drains Q, then sleeps one second before checking
        ' again, so a new command can wait up to a second once Q has emptied.
        Do
            While Q.Count > 0
                Sent = True
                SyncLock SyncMe
                    Command = CType(Q.Dequeue, XmitData)
                End SyncLock
                ' No TCP means a broadcast to every current connection, except RST, which closes
                ' all connections instead.
                If Command.TCP Is Nothing Then
                    If Command.CMD = "RST" Then
                        CloseConnections()
                    Else
                        If Config.Trace Then
                            MyTrace.WriteLine("Send to all: " & Command.CMD)
                        End If
                        For Each Client As Tcp In ClientServer.Connections
                            Try
                                Client.Send(Command.Encrypted)
                            Catch ex As Exception
                                ' A failed send increments Count and requeues a copy at the tail.
                                ' On one connection, failures one to five requeue, and the sixth
                                ' gives Count 6 and is traced and dropped. In a broadcast, each
                                ' failing client in one pass bumps the same Count and requeues
                                ' another copy, and a requeued broadcast goes to every connection
                                ' again.
                                Sent = False
                                Command.Count += 1
                                If Command.Count > 5 Then
                                    MyTrace.WriteException(ex)
                                Else
                                    EnQueue(Command)
                                End If
                            End Try
                        Next
                        If Config.Trace Then
                            MyTrace.WriteLine("Send to all: completed")
                        End If
                    End If
                Else
                    Try
                        Command.TCP.Send(Command.Encrypted)
                    Catch ex As Exception
                        Sent = False
                        Command.Count += 1
                        If Command.Count > 5 Then
                            MyTrace.WriteException(ex)
                        Else
                            EnQueue(Command)
                        End If
                    End Try
                End If
                If Sent Then
                    Command = Nothing
                End If
            End While
            Thread.Sleep(1000)
        Loop
    End Sub

    ''' <summary>
    ''' Database errors are always traced; database trace lines only when Config.Trace is on.
    ''' </summary>
    Private Sub MyDB_ServerDBError(ByVal Description As String) Handles MyDB.ServerDBError
        MyTrace.WriteLine(Description)
    End Sub

    Private Sub MyDB_DBTrace(ByVal Description As String) Handles MyDB.DBTrace
        If Config.Trace Then
            MyTrace.WriteLine(Description)
        End If
    End Sub

    ''' <summary>
    ''' Periodic cleanup runs on a timer thread, at the same time as the connection handlers that
    ''' use the same tables.
    ''' </summary>
    Private Sub Tmr_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Tmr.Elapsed
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:Tmr")
        End If
        ' --- Delete the canceled and expired messages
        CleanupMessages(False)
        '---

    End Sub
    Private Sub GeneratorServer_Connection(ByVal sender As Object, ByVal e As Dart.PowerTCP.Sockets.ConnectionEventArgs) Handles GeneratorServer.Connection
        If Config.Trace Then
            MyTrace.WriteLine("ePigeonServer:GeneratorServer.Connection")
        End If
        ' Handles one request per generator connection: a single Receive, with the segment's text
        ' passed to ProcessUnixMsg and the generator's resolved host name as MachineID, after
        ' which the socket is closed. The result string is not sent back. A failed name lookup
        ' throws before ProcessUnixMsg runs, so that message is only traced.
        Dim IP As String
        Try
            IP = e.Tcp.RemoteEndPoint.ToString
        Catch ex As Exception
            Exit Sub
        End Try
        MyTrace.WriteLine("Remote Generator connected on " & IP)

        Dim ReceiveBuffer As Byte() = New Byte(e.Tcp.ReceiveBufferSize) {}
        Try
            Dim Message As String = e.Tcp.Receive(ReceiveBuffer).ToString
            ProcessUnixMsg(Message, Net.Dns.GetHostByAddress(e.Tcp.RemoteEndPoint.Address.ToString).HostName)
        Catch ex As Exception
            MyTrace.WriteException(ex)
        End Try

        Try
            e.Tcp.Close()
        Catch
        End Try

        MyTrace.WriteLine("Generator disconnected")
    End Sub
    '2010-04-13
    Friend Function ProcessUnixMsg(ByVal MsgString As String, ByVal MachineID As String) As String
        ' --- Message structure ---
        ' Field 1 = Message
        ' Field 2 = Priority
        ' Field 3 = use host my machine (for unix clients only)
        ' Field 4 = Delivery mode (Immediate=I,Repeating=R,Alarm=A)
        ' Field 5 = Target
        ' Field 6 = Command
        ' Field 7 = Start Time (for Alarm only)
        ' Field 8 = Start Date (for Alarm only)
        Dim Data() As String = MsgString.Split("|")
        ' Fields are pipe-separated and at least five are needed; fewer returns the string False.
        ' Only fields 1, 2, 4 and 5 are read. For example, Disk full|2|x|I|user1;user2 gives an
        ' ALERT message with Immediate delivery and the target user1,user2.
        If Data.GetLength(0) < 5 Then
            Return CStr(False)
        End If
        Dim GenMessage As ePigeonUtils.TN.Message.TNMessage
        Dim MsgID As String = ePigeonUtils.TN.Message.TNMessage.GetUniqueID

        GenMessage = New ePigeonUtils.TN.Message.TNMessage
        Try
            With GenMessage
                .MsgID = MsgID
                .Message = Data(0)
                ' Priority accepts a digit or a letter in either case. Anything else, including 0,
                ' maps to MESSAGE; all four names match the seeded levels.
                Select Case Data(1) '                    MsgLevel'/0x02,1,4/'
                    Case "1", "W", "w"
                        .MsgLevel = "WARNING"  '/ = 1/0x31/'
                    Case "2", "A", "a"
                        .MsgLevel = "ALERT"  '/ = 2/0x32/'
                    Case "3", "L", "l"
                        .MsgLevel = "ALARM"  '/ = 3/0x33/'
                    Case Else
                        .MsgLevel = "MESSAGE"  '/ = 0/0x30/'
                End Select
                ' --- Delivery mode
                Select Case Data(3) '/0x02,1,4/'
                    ' Mode 1 or R is Immediate, repeated every minute. Mode 2 or C is Logon, 3 or
                    ' L is Scheduled, and any other value is Immediate.
                    Case "1", "R", "r"
                        .MsgDelivery = ePigeonUtils.TN.Message.Delivery.Immediate  '/ = 1/0x31/'
                        ' --- Add the repeat parameters
                        .RepeatStep = ePigeonUtils.TN.Message.RepeatSteps.repMinute
                        .RepeatValue = 1
                    Case "2", "C", "c"
                        .MsgDelivery = ePigeonUtils.TN.Message.Delivery.Logon  '/ = 2/0x32/'
                    Case "3", "L", "l"
                        .MsgDelivery = ePigeonUtils.TN.Message.Delivery.Scheduled  '/ = 3/0x33/'
                    Case "I", "i"
                        .MsgDelivery = ePigeonUtils.TN.Message.Delivery.Immediate
                    Case Else
                        .MsgDelivery = ePigeonUtils.TN.Message.Delivery.Immediate
                End Select
                .Target = Data(4).Replace(";", ",") '/0x02,1,100/'
                ' The generator's host name fills the author, user and machine fields. The message
                ' expires in seven days, requires a receipt and does not allow replies.
                .Subject = "Remotely generated (" & MachineID & ") on " & Date.Now.ToShortDateString
                .UserID = MachineID
                .UserName = MachineID
                .MachineID = MachineID
                .Agent = ""
                .AllowReply = False
                .CreationDate = Now
                .DeleteAtExpiration = True
                .ExactTime = False
                .ExpirationDate = Date.Now.AddDays(7)
                .ModificationDate = .CreationDate
                .Notify = False
                .ReceiptRequired = True
                .RefID = .MsgID
                .StartDate = Date.Today
                .Status = ePigeonUtils.TN.Message.MessageStatus.Active

            End With
            Dim Sender As New XmitData
            With Sender
                .Agent = ""
                ' Args follow SetServerMessage's layout: MsgID, an expiration seven days ahead and
                ' the serialized message. The message is therefore stored and broadcast as MSG.
                .Args = MsgID & vbStx & DateAdd(DateInterval.Day, 7, Date.Now).ToString & vbStx & GenMessage.ToString
                .CMD = "MSG"
            End With
            SetServerMessage(Sender, True)
        Catch ex As Exception
            MyTrace.WriteException(ex)
            Return "1|" & ex.Message & "|"
        End Try
        ' Success returns 0|MsgID| and a failure returns 1|error text|.
        Return "0|" & MsgID & "|"
    End Function
    '2009-11-25

End Class
