Imports System.IO
Imports Microsoft.Win32
Imports ePigeonUtils
Imports VistaDB
Imports Xunit

Public Class DatabaseTests
    <Fact>
    Public Sub ServerDB_CreatesTheDatabaseAndRecordsItsLocation()
        Dim LibFolder As String = Path.GetDirectoryName(GetType(ePigeonDB.ServerDB).Assembly.Location)
        ' Deleting the DBLocation registry value and the database file forces OpenServerDatabase
        ' to create both again. DeleteValue with False does not throw when the value is already
        ' absent.
        Registry.LocalMachine.CreateSubKey("Software\ZaldeTec Inc.\ePigeon\Server").DeleteValue("DBLocation", False)
        File.Delete(LibFolder & "\ePigeonServer.vdb")
        Dim DB As New ePigeonDB.ServerDB
        Dim Traces As New List(Of String)
        ' The handler is attached before OpenServerDatabase runs, so the trace that mentions
        ' "creating" is captured.
        AddHandler DB.DBTrace, Sub(Text) Traces.Add(Text)
        Try
            DB.OpenServerDatabase()
            Assert.Equal(LibFolder, TNRegistry.ReadProperty("Server", "DBLocation", ""))
            Assert.True(File.Exists(LibFolder & "\ePigeonServer.vdb"))
            Assert.Contains(Traces, Function(T) T.Contains("creating"))
            ' A newly created database must already contain tblLevels, with no rows.
            Dim Levels As VistaDBTable = DB.OpenVistaTable("tblLevels")
            Assert.Equal(0, Levels.RowCount)
            ' Opening a table that the database lacks must raise an exception; any exception type
            ' passes.
            Assert.ThrowsAny(Of Exception)(Function() DB.OpenVistaTable("tblNone"))
            DB.Dispose()
        Finally
            Registry.LocalMachine.CreateSubKey("Software\ZaldeTec Inc.\ePigeon\Server").DeleteValue("DBLocation", False)
            File.Delete(LibFolder & "\ePigeonServer.vdb")
        End Try
    End Sub
End Class
