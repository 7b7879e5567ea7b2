Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports ePigeonUtils
Imports VistaDB
Imports Xunit

Public Class DatabaseTests
    Private Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly FileName As String = Path.Combine(Folder, "Tables.vdb")

    Public Sub New()
        File.Copy(Path.Combine(Folder, "ePigeonServerEmpty.vdb"), FileName, True)
    End Sub

    Private Function OpenTable(ByVal Name As String) As VistaDBTable
        Dim Table As New VistaDBTable With {.Database = New VistaDBDatabase(FileName), .TableName = Name}
        Table.Open()
        Return Table
    End Function

    Private Shared Sub AddRow(ByVal Table As VistaDBTable, ParamArray Values As Object())
        Table.Insert()
        For I As Integer = 0 To Values.Length - 1 Step 2
            Select Case True
                Case TypeOf Values(I + 1) Is Date : Table.PutDateTime(CStr(Values(I)), CDate(Values(I + 1)))
                Case TypeOf Values(I + 1) Is Boolean : Table.PutBoolean(CStr(Values(I)), CBool(Values(I + 1)))
                Case Else : Table.PutString(CStr(Values(I)), CStr(Values(I + 1)))
            End Select
        Next
        Table.Post()
    End Sub

    <Fact>
    Public Sub ServerDB_CreatesTheDatabaseAndRecordsItsLocation()
        Dim LibFolder As String = Path.GetDirectoryName(GetType(ePigeonDB.ServerDB).Assembly.Location)
        Registry.LocalMachine.CreateSubKey("Software\ZaldeTec Inc.\ePigeon\Server").DeleteValue("DBLocation", False)
        File.Delete(LibFolder & "\ePigeonServer.vdb")
        Dim DB As New ePigeonDB.ServerDB
        Dim Traces As New List(Of String)
        AddHandler DB.DBTrace, Sub(Text) Traces.Add(Text)
        Try
            DB.OpenServerDatabase()
            Assert.Equal(LibFolder, TNRegistry.ReadProperty("Server", "DBLocation", ""))
            Assert.True(File.Exists(LibFolder & "\ePigeonServer.vdb"))
            Assert.Contains(Traces, Function(T) T.Contains("creating"))
            Dim Levels As VistaDBTable = DB.OpenVistaTable("tblLevels")
            Assert.Equal(0, Levels.RowCount)
            Assert.ThrowsAny(Of Exception)(Function() DB.OpenVistaTable("tblNone"))
            DB.Dispose()
        Finally
            Registry.LocalMachine.CreateSubKey("Software\ZaldeTec Inc.\ePigeon\Server").DeleteValue("DBLocation", False)
            File.Delete(LibFolder & "\ePigeonServer.vdb")
        End Try
    End Sub

    <Fact>
    Public Sub Find_GoesToTheFirstRowWhoseKeyBeginsWithTheValues()
        Dim Xfr As VistaDBTable = OpenTable("tblMessagesXfr")
        AddRow(Xfr, "MsgID", "m1", "UserID", "u1", "MachineID", "k1")
        AddRow(Xfr, "MsgID", "m1", "UserID", "u2", "MachineID", "k2")
        Assert.True(Xfr.Find("MsgID:'m1';UserID:'u2'", "PrimaryKey"))
        Assert.Equal("k2", Xfr.GetString("MachineID"))
        Assert.False(Xfr.Find("MsgID:'m1';UserID:'u3'", "PrimaryKey"))
        Assert.ThrowsAny(Of Exception)(Sub() AddRow(Xfr, "MsgID", "m1", "UserID", "u1", "MachineID", "k1"))

        Dim Users As VistaDBTable = OpenTable("tblUsers")
        AddRow(Users, "UserID", "joe")
        Assert.True(Users.Find("UserID:'joe'", "PrimaryKey"))
        Assert.Equal("", Users.GetString("UserName"))
        Assert.False(Users.GetBoolean("Connected"))
        Assert.Equal(0, Users.GetInt32("Language"))
        Users.PutString("UserName", "Joe Smith")
        Users.PutInt32("Language", 2)
        Users.Post()
        Dim Again As VistaDBTable = OpenTable("tblUsers")
        Assert.Equal(1, Again.RowCount)
        Assert.Equal("Joe Smith", Again.GetString("UserName"))
        Assert.Equal(2, Again.GetInt32("Language"))
        Again.DeleteCurrentRow()
        Assert.Equal(0, OpenTable("tblUsers").RowCount)
    End Sub

    <Fact>
    Public Sub Filters_SelectAndDeleteTheirRows()
        Dim Receipts As VistaDBTable = OpenTable("tblReceipts2")
        AddRow(Receipts, "ReceiptID", "r1", "OwnerID", "joe", "Xfr", False)
        AddRow(Receipts, "ReceiptID", "r2", "OwnerID", "joe", "Xfr", True)
        AddRow(Receipts, "ReceiptID", "r3", "OwnerID", "ann", "Xfr", False)
        Receipts.ActiveIndex = "XfrKey"
        Assert.True(Receipts.SetFilter("OwnerID:'joe';Xfr:False"))
        Assert.Equal(1, Receipts.RowCount)
        Assert.Equal("r1", Receipts.GetString("ReceiptID"))
        Receipts.ClearFilter()
        Assert.True(Receipts.SetFilter("OwnerID='ann'"))
        Assert.Equal("r3", Receipts.GetString("ReceiptID"))

        Dim Messages As VistaDBTable = OpenTable("tblMessages")
        AddRow(Messages, "MsgID", "old", "Expiration", Date.Today.AddDays(-1), "ToBeDelivered", True)
        AddRow(Messages, "MsgID", "today", "Expiration", Date.Today, "ToBeDelivered", False)
        AddRow(Messages, "MsgID", "new", "Expiration", Date.Today.AddDays(3), "ToBeDelivered", True)
        Messages.SetFilter("ToBeDelivered=True")
        Assert.Equal(2, Messages.RowCount)
        Messages.ClearFilter()
        ' As CleanupMessages writes it.
        Messages.SetFilter("Expiration < '" & Date.Today.ToShortDateString & "'")
        Assert.Equal(1, Messages.RowCount)
        Messages.DeleteAllRows(True)
        Dim Left As VistaDBTable = OpenTable("tblMessages")
        Left.ActiveIndex = "PrimaryKey"
        Dim IDs As New List(Of String)
        While Not Left.EndOfSet
            IDs.Add(Left.GetString("MsgID"))
            Left.Next()
        End While
        Assert.Equal({"new", "today"}, IDs.ToArray)
    End Sub

    <Fact>
    Public Sub Posts_AreSharedAcrossDatabasesAndThreads()
        Dim Writer As VistaDBTable = OpenTable("tblTemplates")
        AddRow(Writer, "MsgID", "t0", "Xmitted", "text")
        Dim Reader As VistaDBTable = OpenTable("tblTemplates")
        Assert.True(Reader.Find("MsgID:'t0'", "PrimaryKey"))
        Assert.Equal("text", Reader.GetMemo("Xmitted"))

        Dim Workers = Enumerable.Range(1, 2).Select(Function(N) New Thread(Sub()
                                                                              Dim Table As VistaDBTable = OpenTable("tblTemplates")
                                                                              For I As Integer = 1 To 15
                                                                                  AddRow(Table, "MsgID", "t" & N & "-" & I)
                                                                              Next
                                                                          End Sub)).ToList
        Workers.ForEach(Sub(T) T.Start())
        Workers.ForEach(Sub(T) T.Join())
        Assert.Equal(31, OpenTable("tblTemplates").RowCount)
    End Sub
End Class
