Imports System.Collections
Imports System.Collections.Generic

Imports Dart.PowerTCP.Sockets

Public Class ClientsCollection
    Inherits DictionaryBase

    'Add user client to pool
    Public Sub add(ByVal UserID As String, ByVal TCPClient As Dart.PowerTCP.Sockets.Tcp)
        ' A user may hold several connections, so a known user gets the new one appended. The same
        ' client can be added twice.
        If (Me.Dictionary.Contains(UserID)) Then
            Me(UserID).Add(TCPClient)
        Else
            Dim xList As New ArrayList
            xList.Add(TCPClient)
            Me.Dictionary.Add(UserID, xList)
        End If
    End Sub

    'Remove user client from pool
    Public Sub Remove(ByVal UserID As String, ByVal TCPClient As Dart.PowerTCP.Sockets.Tcp)
        If (Me.Dictionary.Contains(UserID)) Then
            ' The last connection is never removed alone. The whole entry goes, so no user keeps
            ' an empty list; an unknown user or a connection not in the list is ignored.
            If Me(UserID).Count > 1 OrElse Not Me(UserID).Contains(TCPClient) Then
                Me(UserID).Remove(TCPClient)
            Else
                Me.Dictionary.Remove(UserID)
            End If
        End If
    End Sub

    'Checking customer in pool
    Public Function Contains(ByVal UserID As String) As Boolean
        Return Me.Dictionary.Contains(UserID)
    End Function

    'Return customer client
    Default Public Property Item(ByVal UserID As String) As ArrayList
        Get
            ' An unknown user gives Nothing, so callers must check before using the list.
            Return CType(Dictionary.Item(UserID), ArrayList)
        End Get
        Set(ByVal Value As ArrayList)
            Dictionary.Item(UserID) = Value
        End Set
    End Property

    'Get all customer key in pool
    Public ReadOnly Property Keys() As ICollection
        Get
            Return Dictionary.Keys
        End Get
    End Property

    'Get all custommer client in pool
    Public ReadOnly Property Values() As ICollection
        Get
            Return Dictionary.Values
        End Get
    End Property

End Class
