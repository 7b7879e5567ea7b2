Imports System.Collections
Imports System.Collections.Generic

Imports Dart.PowerTCP.Sockets

Public Class AgentsCollection
    Inherits DictionaryBase

    'Add agent to pool
    Public Sub add(ByVal AgentID As String, ByVal TCPClient As Dart.PowerTCP.Sockets.Tcp)
        ' Each agent has one connection, and adding an AgentID that is already present throws
        ' instead of replacing it.
        Me.Dictionary.Add(AgentID, TCPClient)
    End Sub

    'Remove agent from pool
    Public Sub Remove(ByVal AgentID As String)
        Me.Dictionary.Remove(AgentID)
    End Sub

    'Checking agent in pool
    Public Function Contains(ByVal AgentID As String) As Boolean
        Return Me.Dictionary.Contains(AgentID)
    End Function

    'Return agent client
    Default Public Property Item(ByVal AgentID As String) As Dart.PowerTCP.Sockets.Tcp
        Get
            ' Any error on lookup gives Nothing, as an unknown agent does, so callers must check
            ' for Nothing.
            Try
                Return CType(Dictionary.Item(AgentID), Dart.PowerTCP.Sockets.Tcp)
            Catch
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Dart.PowerTCP.Sockets.Tcp)
            ' Setting replaces the agent's connection, or adds the agent, without error.
            Dictionary.Item(AgentID) = Value
        End Set
    End Property

    'Get all agent key in pool
    Public ReadOnly Property Keys() As ICollection
        Get
            Return Dictionary.Keys
        End Get
    End Property

    'Get all agent value in pool
    Public ReadOnly Property Values() As ICollection
        Get
            Return Dictionary.Values
        End Get
    End Property

End Class
