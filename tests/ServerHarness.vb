Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Win32
Imports ePigeonUtils
Imports ePigeonUtils.TN.Security
Imports VistaDB

''' <summary>Keeps each line and exception that the server traces.</summary>
Public Class ListTrace
    Implements ITNTrace
    ''' <summary>
    ''' A concurrent queue lets trace calls from any thread add lines while a test reads them.
    ''' </summary>
    Public ReadOnly Lines As New ConcurrentQueue(Of String)

    Public Sub WriteLine(ByVal Msg As String) Implements ITNTrace.WriteLine
        Lines.Enqueue(Msg)
    End Sub

    Public Sub WriteException(ByVal ex As Exception) Implements ITNTrace.WriteException
        Lines.Enqueue(ex.ToString)
    End Sub
End Class

''' <summary>
''' An ePigeonServerClass created as the service creates it, on ports of this machine that the test
''' writes into Server.xml, with a database of its own.
''' </summary>
Public Class ServerRun
    Implements IDisposable

    ''' <summary>
    ''' Server.xml, the database and the flag file all sit beside the assembly that holds
    ''' ServerConfig. Reset deletes them from that folder.
    ''' </summary>
    Public Shared ReadOnly Folder As String = Path.GetDirectoryName(GetType(ServerConfig).Assembly.Location)
    Public Shared ReadOnly DBFile As String = Folder & "\ePigeonServer.vdb"
    Public Shared ReadOnly FlagFile As String = Folder & "\Running.flg"
    Public ReadOnly Trace As New ListTrace
    Public ReadOnly Config As New ServerConfig
    Public Server As ePigeonServer.ePigeonServerClass

    ''' <summary>
    ''' The steps run in this order: clear old state, reset defaults, pick three ports, apply the
    ''' optional Configure, save Server.xml. The optional Prepare then opens the database (creating
    ''' it) to seed rows, and that ServerDB is disposed before the server object is constructed.
    ''' </summary>
    Public Sub New(Optional ByVal Configure As Action(Of ServerConfig) = Nothing, Optional ByVal Prepare As Action(Of ePigeonDB.ServerDB) = Nothing)
        Reset()
        Config.ResetDefaultValues()
        Config.ClientPort = FreePort()
        Config.GenPort = FreePort()
        Config.UDPPort = FreePort()
        If Configure IsNot Nothing Then Configure(Config)
        Config.SaveConfig()
        If Prepare IsNot Nothing Then
            Dim DB As New ePigeonDB.ServerDB
            DB.OpenServerDatabase()
            Prepare(DB)
            DB.Dispose()
        End If
        Server = New ePigeonServer.ePigeonServerClass(Trace)
    End Sub

    ''' <summary>
    ''' Binding to port 0 makes the OS choose an unused port. The listener is stopped right away so
    ''' the server can bind that port.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        FreePort = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
    End Function

    ''' <summary>
    ''' File.Delete does not throw for a missing file, and DeleteValue with False ignores a missing
    ''' value. Reset therefore works whether or not an earlier run left anything behind.
    ''' </summary>
    Private Shared Sub Reset()
        For Each Name In {Folder & "\Server.xml", DBFile, FlagFile}
            File.Delete(Name)
        Next
        Using Key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\ZaldeTec Inc.\ePigeon\Server")
            Key.DeleteValue("DBLocation", False)
            Key.DeleteValue("NewAdmin", False)
        End Using
    End Sub

    ''' <summary>
    ''' On connect the server sends CON and then LVL. Expect discards any other messages that arrive
    ''' before each one.
    ''' </summary>
    Public Function Connect() As TestClient
        Dim Client As New TestClient(Config.ClientPort)
        Client.Expect("CON")
        Client.Expect("LVL")
        Return Client
    End Function

    ''' <summary>Connects and logs a user on from a machine.</summary>
    Public Function Logon(ByVal UserID As String, Optional ByVal MachineID As String = "PC1") As TestClient
        Dim Client As TestClient = Connect()
        ' UntilWatchdog blocks until the server has answered everything sent before it, so the
        ' logon has been handled by the time the client is returned.
        Client.Send("USR", "UID=" & UserID & "|MID=" & MachineID & "|MIP=127.0.0.1|USN=" & UserID.ToUpper & "|LNG=1" & ChrW(2) & "2.0")
        Client.UntilWatchdog()
        Return Client
    End Function

    ''' <summary>A table of the server's database, read now from the file.</summary>
    Public Function Table(ByVal Name As String) As VistaDBTable
        ' Every call builds a new VistaDBDatabase, and Open reads the file at that moment, so the
        ' table reflects whatever the server has already posted.
        Dim Result As New VistaDBTable With {.Database = New VistaDBDatabase(DBFile), .TableName = Name}
        Result.Open()
        Return Result
    End Function

    Public Sub AddAdministrator(ByVal UserID As String)
        Dim Admins As VistaDBTable = Table("tblAdministrators")
        Admins.Insert()
        Admins.PutString("UserID", UserID)
        Admins.PutInt32("Authority", 3)
        Admins.Post()
    End Sub

    Public Function Has(ByVal TableName As String, ByVal Key As String) As Boolean
        ' Find compares the given "Col:'v'" values against the rows and reports whether any row
        ' matches.
        Return Table(TableName).Find(Key, "PrimaryKey")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is disposed before Reset deletes the files and registry values it used.
        Server.Dispose()
        Reset()
    End Sub
End Class

''' <summary>An ePigeon client on a real TCP connection, reading the frames that Encryption writes.</summary>
Public Class TestClient
    Implements IDisposable

    Private ReadOnly Socket As TcpClient
    Private ReadOnly Received As New BlockingCollection(Of String)

    Public Sub New(ByVal Port As Integer)
        Socket = New TcpClient("127.0.0.1", Port)
        ' As a background thread, the reader does not keep the test process alive after the socket
        ' is abandoned.
        Dim Reader As New Thread(AddressOf Read) With {.IsBackground = True}
        Reader.Start()
    End Sub

    ''' <summary>
    ''' Each chunk of received bytes is fed into the Encryption queue. DecryptQ is then called
    ''' repeatedly until it returns an empty string, adding each message it yields. A read of zero
    ''' bytes or any exception ends the loop, and CompleteAdding then tells Expect that no more
    ''' messages will come.
    ''' </summary>
    Private Sub Read()
        Dim Frames As New Encryption
        Dim Buffer(8191) As Byte
        Try
            Do
                Dim Count As Integer = Socket.GetStream.Read(Buffer, 0, Buffer.Length)
                If Count = 0 Then Exit Do
                For I As Integer = 0 To Count - 1
                    Frames.TCPMsgQueue.Enqueue(Buffer(I))
                Next
                Dim Message As String = Frames.DecryptQ
                While Message <> ""
                    Received.Add(Message)
                    Message = Frames.DecryptQ
                End While
            Loop
        Catch
        End Try
        Received.CompleteAdding()
    End Sub

    Public Sub Send(ByVal CMD As String, Optional ByVal Args As String = "", Optional ByVal UserID As String = "", Optional ByVal Agent As String = "")
        ' The frame is laid out as CMD, ChrW(1), Args, then UserID and Agent, with each of the
        ' last three fields ending in ChrW(0). Each frame is encrypted by a new Encryption object.
        Dim Frame As Byte() = New Encryption().Encrypt(CMD & ChrW(1) & Args & ChrW(0) & UserID & ChrW(0) & Agent & ChrW(0))
        Socket.GetStream.Write(Frame, 0, Frame.Length)
    End Sub

    ''' <summary>The next message that begins with CMD, skipping the others; Nothing once the server has closed.</summary>
    Public Function Expect(ByVal CMD As String) As String
        Dim Message As String = Nothing
        Do
            ' The wait is 15 seconds per message. TryTake returns False straight away once the
            ' collection is completed and empty, and in that case the method returns Nothing
            ' rather than timing out.
            If Not Received.TryTake(Message, 15000) Then
                If Received.IsCompleted Then Return Nothing
                Throw New TimeoutException("No " & CMD & " from the server")
            End If
        Loop Until Message.StartsWith(CMD)
        Return Message
    End Function

    ''' <summary>Everything the server sends up to its answer to WDG, which follows all that was asked before.</summary>
    Public Function UntilWatchdog() As List(Of ePigeonXmit.XmitData)
        Send("WDG")
        Dim Messages As New List(Of ePigeonXmit.XmitData)
        Dim Message As String = Nothing
        Do
            ' Every message up to and including the WDG reply is collected; the last one is the
            ' WDG reply itself, which is dropped before returning.
            If Not Received.TryTake(Message, 15000) Then Throw New TimeoutException("No WDG from the server")
            Messages.Add(New ePigeonXmit.XmitData(Message))
        Loop Until Message.StartsWith("WDG")
        Messages.RemoveAt(Messages.Count - 1)
        Return Messages
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Socket.Close()
    End Sub
End Class
