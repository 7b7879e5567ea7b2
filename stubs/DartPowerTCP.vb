' Stand-in for Dart.PowerTCP.Sockets (a third-party socket library that can't be had here), over
' System.Net.Sockets: a TCP listener that hands each connection to its Connection event on a thread
' of its own, the connections themselves, and a UDP sender.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace Dart.PowerTCP.Sockets
    Public Class Segment
        Public ReadOnly Buffer As Byte()
        Public ReadOnly Count As Integer

        Public Sub New(ByVal Buffer As Byte(), ByVal Count As Integer)
            Me.Buffer = Buffer
            Me.Count = Count
        End Sub

        ''' <summary>The bytes received, as text.</summary>
        Public Overrides Function ToString() As String
            Return System.Text.Encoding.UTF8.GetString(Buffer, 0, Count)
        End Function
    End Class

    Public Class Tcp
        Private ReadOnly Socket As Socket
        Private _Connected As Boolean = True
        Public Tag As Object

        Public Sub New(ByVal Socket As Socket)
            Me.Socket = Socket
        End Sub

        ''' <summary>False once the peer has closed the connection or the link has failed.</summary>
        Public ReadOnly Property Connected() As Boolean
            Get
                Return _Connected
            End Get
        End Property

        Public ReadOnly Property RemoteEndPoint() As IPEndPoint
            Get
                Return CType(Socket.RemoteEndPoint, IPEndPoint)
            End Get
        End Property

        Public ReadOnly Property ReceiveBufferSize() As Integer
            Get
                Return Socket.ReceiveBufferSize
            End Get
        End Property

        Public Sub Send(ByVal Data As Byte())
            SyncLock Me
                Try
                    Socket.Send(Data)
                Catch
                    _Connected = False
                    Throw
                End Try
            End SyncLock
        End Sub

        ''' <summary>Waits for bytes; a Segment of none means that the peer has closed.</summary>
        Public Function Receive(ByVal Buffer As Byte()) As Segment
            Dim Count As Integer
            Try
                Count = Socket.Receive(Buffer)
            Catch
                _Connected = False
                Throw
            End Try
            If Count = 0 Then _Connected = False
            Return New Segment(Buffer, Count)
        End Function

        Public Sub Close()
            _Connected = False
            Try
                Socket.Shutdown(SocketShutdown.Both)
            Catch
            End Try
            Socket.Close()
        End Sub
    End Class

    Public Class ConnectionEventArgs
        Inherits EventArgs
        Public ReadOnly Tcp As Tcp

        Public Sub New(ByVal Tcp As Tcp)
            Me.Tcp = Tcp
        End Sub
    End Class

    Public Class Server
        Implements IDisposable

        Public Event Connection(ByVal sender As Object, ByVal e As ConnectionEventArgs)

        Private Listener As TcpListener
        Private ReadOnly Clients As New List(Of Tcp)

        Public ReadOnly Property Active() As Boolean
            Get
                Return Listener IsNot Nothing
            End Get
        End Property

        ''' <summary>A copy of the open connections, safe to walk while clients come and go.</summary>
        Public ReadOnly Property Connections() As Tcp()
            Get
                SyncLock Clients
                    Return Clients.ToArray
                End SyncLock
            End Get
        End Property

        ''' <summary>Listens on every interface and accepts connections until Close.</summary>
        Public Sub Listen(ByVal Port As Integer)
            Listener = New TcpListener(IPAddress.Any, Port)
            Listener.Start()
            Dim Acceptor As New Thread(AddressOf Accept)
            Acceptor.IsBackground = True
            Acceptor.Start(Listener)
        End Sub

        Private Sub Accept(ByVal State As Object)
            Dim MyListener As TcpListener = CType(State, TcpListener)
            Do
                Dim Client As Tcp
                Try
                    Client = New Tcp(MyListener.AcceptSocket())
                Catch
                    Return
                End Try
                SyncLock Clients
                    Clients.Add(Client)
                End SyncLock
                Dim Handler As New Thread(Sub() Serve(Client))
                Handler.IsBackground = True
                Handler.Start()
            Loop
        End Sub

        Private Sub Serve(ByVal Client As Tcp)
            Try
                RaiseEvent Connection(Me, New ConnectionEventArgs(Client))
            Catch
                ' A handler's failure ends its connection, not the program.
            Finally
                SyncLock Clients
                    Clients.Remove(Client)
                End SyncLock
            End Try
        End Sub

        ''' <summary>Closes every open connection.</summary>
        Public Sub Abort()
            For Each Client As Tcp In Connections
                Try
                    Client.Close()
                Catch
                End Try
            Next
        End Sub

        ''' <summary>Stops listening.</summary>
        Public Sub Close()
            If Listener IsNot Nothing Then Listener.Stop()
            Listener = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
            Abort()
        End Sub
    End Class

    Public Class Udp
        Implements IDisposable

        Private ReadOnly Client As New UdpClient

        Public Sub Send(ByVal Text As String, ByVal Host As String, ByVal Port As Integer)
            Dim Data As Byte() = System.Text.Encoding.UTF8.GetBytes(Text)
            Client.Send(Data, Data.Length, Host, Port)
        End Sub

        Public Sub Close()
            Client.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Client.Close()
        End Sub
    End Class
End Namespace
