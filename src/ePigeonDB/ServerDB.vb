Imports System.IO
Imports System.Reflection
Imports ePigeonUtils
Imports VistaDB

''' <summary>
''' The server's database: DBLocation &amp; "\ePigeonServer.vdb", where DBLocation is the registry's
''' "Server"/"DBLocation", by default the program's folder. A missing file is made from the empty
''' database shipped beside this library.
''' </summary>
Public Class ServerDB
    Implements IDisposable

    ''' <summary>
    ''' Raised with the failure text just before the exception is rethrown, so listeners hear of it
    ''' even when the caller does not catch it.
    ''' </summary>
    Public Event ServerDBError(ByVal Description As String)
    Public Event DBTrace(ByVal Description As String)

    Private Database As VistaDBDatabase

    Public Sub OpenServerDatabase()
        Dim AppFolder As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
        ' An empty value counts as unset: the program folder is then used and saved, so later runs
        ' find it in the registry.
        Dim DBLocation As String = TNRegistry.ReadProperty("Server", "DBLocation", "")
        If DBLocation = "" Then
            DBLocation = AppFolder
            TNRegistry.SaveProperty("Server", "DBLocation", DBLocation)
        End If
        Dim FileName As String = DBLocation & "\ePigeonServer.vdb"
        Try
            If Not File.Exists(FileName) Then
                RaiseEvent DBTrace("ServerDB: creating " & FileName)
                ' The empty template must sit beside this assembly; if it is missing the copy
                ' throws and the Catch below reports it.
                File.Copy(Path.Combine(AppFolder, "ePigeonServerEmpty.vdb"), FileName)
            End If
            Database = New VistaDBDatabase(FileName)
            Database.Connect()
        Catch ex As Exception
            RaiseEvent ServerDBError("ServerDB: cannot open " & FileName & " - " & ex.Message)
            ' Rethrows the original exception; Database may then still be Nothing, so
            ' OpenVistaTable must not be called after a failure.
            Throw
        End Try
        RaiseEvent DBTrace("ServerDB: opened " & FileName)
    End Sub

    Public Function OpenVistaTable(ByVal TableName As String) As VistaDBTable
        ' Needs OpenServerDatabase to have succeeded first; the caller receives the opened table
        ' and is responsible for it.
        Dim Table As New VistaDBTable
        Table.Database = Database
        Table.TableName = TableName
        Try
            Table.Open()
        Catch ex As Exception
            RaiseEvent ServerDBError("ServerDB: cannot open " & TableName & " - " & ex.Message)
            Throw
        End Try
        Return Table
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clearing the field afterwards lets Dispose be called more than once without closing
        ' twice.
        If Database IsNot Nothing Then Database.Close()
        Database = Nothing
    End Sub
End Class
