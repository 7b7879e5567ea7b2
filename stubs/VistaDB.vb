' Stand-in for VistaDB (a third-party embedded database that can't be had here). A database is one
' file: a System.Data.DataSet written as XML with its schema. A table's "PrimaryKey" index is its
' primary key; DataView's RowFilter and Sort do the filtering and ordering. Every change is written
' to the file under a lock before Post or a delete returns, and Open reads the file, so threads and
' processes sharing a file see each other's rows.
Imports System.Data
Imports System.Linq
Imports System.IO
Imports System.Text.RegularExpressions

Namespace VistaDB
    Public Class VistaDBDatabase
        Friend ReadOnly FileName As String

        ''' <summary>The database named by the program's configuration, appSettings key VistaDB.DataSource.</summary>
        Public Sub New()
            Me.New(System.Configuration.ConfigurationManager.AppSettings("VistaDB.DataSource"))
        End Sub

        Public Sub New(ByVal FileName As String)
            If Not String.IsNullOrEmpty(FileName) AndAlso Not Path.IsPathRooted(FileName) Then
                FileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, FileName)
            End If
            Me.FileName = FileName
        End Sub

        Public Sub Connect()
            ' In this stub, connecting only checks that the file exists and opens nothing, whereas
            ' VistaDB's Connect opens the database.
            If String.IsNullOrEmpty(FileName) OrElse Not File.Exists(FileName) Then
                Throw New FileNotFoundException("Database not found: " & FileName, FileName)
            End If
        End Sub

        ''' <summary>
        ''' Does nothing in this stub, because the file is only read and written inside each call,
        ''' whereas VistaDB's Close closes the open database.
        ''' </summary>
        Public Sub Close()
        End Sub

        ''' <summary>Runs Work while this process and any other hold no lock on the file.</summary>
        Friend Function Locked(Of T)(ByVal Work As Func(Of T)) As T
            SyncLock String.Intern(Path.GetFullPath(FileName))
                Dim LockName As String = FileName & ".lock"
                Dim Started As Date = Date.Now
                Dim LockFile As FileStream = Nothing
                Do
                    Try
                        LockFile = New FileStream(LockName, FileMode.CreateNew, FileAccess.Write, FileShare.None, 1, FileOptions.DeleteOnClose)
                    Catch ex As IOException
                        ' A lock left by a process that died is taken over after ten seconds.
                        If (Date.Now - Started).TotalSeconds > 10 Then
                            Try
                                File.Delete(LockName)
                            Catch
                            End Try
                            Started = Date.Now
                        End If
                        Threading.Thread.Sleep(5)
                    End Try
                Loop While LockFile Is Nothing
                Try
                    Return Work()
                Finally
                    ' Closing deletes the lock file (DeleteOnClose); deleting it again could remove
                    ' a lock that another process has taken since.
                    LockFile.Close()
                End Try
            End SyncLock
        End Function

        Friend Function Load() As DataSet
            Dim Data As New DataSet
            Using Stream As New FileStream(FileName, FileMode.Open, FileAccess.Read)
                Data.ReadXml(Stream, XmlReadMode.ReadSchema)
            End Using
            Return Data
        End Function

        Friend Sub Save(ByVal Data As DataSet)
            Dim TempName As String = FileName & ".tmp"
            Using Stream As New FileStream(TempName, FileMode.Create, FileAccess.Write)
                Data.WriteXml(Stream, XmlWriteMode.WriteSchema)
            End Using
            If File.Exists(FileName) Then
                File.Replace(TempName, FileName, Nothing)
            Else
                File.Move(TempName, FileName)
            End If
        End Sub
    End Class

    Public Class VistaDBTable
        Public Database As VistaDBDatabase
        Public TableName As String

        Private Table As DataTable
        Private View As DataView
        Private Position As Integer
        Private Filter As String = ""
        Private Sort As String = ""
        ' The row being inserted (Insert) or changed (Find), with the values put since.
        Private Inserting As Boolean
        Private EditKey As Object()
        Private Changes As New Dictionary(Of String, Object)

        Public Sub Open()
            Table = Database.Locked(Function() Database.Load()).Tables(TableName)
            If Table Is Nothing Then Throw New DataException("Table not found: " & TableName)
            Refresh()
        End Sub

        Public Sub Close()
            Table = Nothing
            View = Nothing
        End Sub

        Private Sub Refresh()
            View = New DataView(Table, Filter, Sort, DataViewRowState.CurrentRows)
            Position = 0
            Changes.Clear()
            Inserting = False
            EditKey = Nothing
        End Sub

        Public Function RowCount() As Integer
            Return View.Count
        End Function

        Public Sub First()
            Position = 0
        End Sub

        Public Sub [Next]()
            Position += 1
        End Sub

        Public Function EndOfSet() As Boolean
            Return Position >= View.Count
        End Function

        ''' <summary>Orders the rows by the index named; "PrimaryKey" is the table's key, other names keep the order.</summary>
        Public Property ActiveIndex() As String
            Get
                Return _ActiveIndex
            End Get
            Set(ByVal Value As String)
                _ActiveIndex = Value
                ' In this stub, only "PrimaryKey" changes the sort and any other name leaves the
                ' current order, whereas VistaDB orders the rows by whichever index is named.
                If Value = "PrimaryKey" Then
                    Sort = String.Join(",", Array.ConvertAll(Table.PrimaryKey, Function(C) C.ColumnName))
                    View.Sort = Sort
                End If
                Position = 0
            End Set
        End Property
        Private _ActiveIndex As String = ""

        ''' <summary>"Col:'v';Col2:False" or a DataView expression such as "Expiration &lt; '1/2/2026'".</summary>
        Public Function SetFilter(ByVal Expression As String) As Boolean
            Filter = ToExpression(Expression)
            View.RowFilter = Filter
            Position = 0
            Return True
        End Function

        Public Sub ClearFilter()
            Filter = ""
            View.RowFilter = ""
            Position = 0
        End Sub

        Private Function ToExpression(ByVal Expression As String) As String
            If Regex.IsMatch(Expression, "^\s*\w+:") Then
                Dim Parts As New List(Of String)
                For Each Pair In ParsePairs(Expression)
                    Parts.Add("[" & Pair.Key & "] = " & If(TypeOf Pair.Value Is String, "'" & CStr(Pair.Value).Replace("'", "''") & "'", Pair.Value.ToString))
                Next
                Return String.Join(" AND ", Parts)
            End If
            ' A date written as text is compared as a date: 'text' beside a DateTime column becomes #date#.
            Return Regex.Replace(Expression, "(\w+)\s*(<=|>=|<>|=|<|>)\s*'([^']*)'",
                Function(M As Match)
                    Dim Column As DataColumn = Table.Columns(M.Groups(1).Value)
                    Dim Value As Date
                    If Column IsNot Nothing AndAlso Column.DataType Is GetType(Date) AndAlso Date.TryParse(M.Groups(3).Value, Value) Then
                        Return M.Groups(1).Value & " " & M.Groups(2).Value & " #" & Value.ToString("MM/dd/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "#"
                    End If
                    Return M.Value
                End Function)
        End Function

        Private Shared Function ParsePairs(ByVal Expression As String) As List(Of KeyValuePair(Of String, Object))
            Dim Pairs As New List(Of KeyValuePair(Of String, Object))
            For Each M As Match In Regex.Matches(Expression, "(\w+):(?:'((?:[^']|'')*)'|([^;]*))")
                If M.Groups(2).Success Then
                    Pairs.Add(New KeyValuePair(Of String, Object)(M.Groups(1).Value, M.Groups(2).Value.Replace("''", "'")))
                Else
                    Pairs.Add(New KeyValuePair(Of String, Object)(M.Groups(1).Value, Boolean.Parse(M.Groups(3).Value.Trim)))
                End If
            Next
            Return Pairs
        End Function

        ''' <summary>Goes to the first row whose key begins with the values given, as in "Col:'v';Col2:'w'".</summary>
        Public Function Find(ByVal KeyValues As String, ByVal IndexName As String) As Boolean
            Dim Pairs = ParsePairs(KeyValues)
            Changes.Clear()
            Inserting = False
            EditKey = Nothing
            ' In this stub, IndexName is ignored: the rows are scanned in the view's current
            ' order, and the given columns are compared as trimmed text, whereas VistaDB searches
            ' the index named.
            For I As Integer = 0 To View.Count - 1
                Dim Row As DataRow = View(I).Row
                If Pairs.TrueForAll(Function(P) String.Equals(Convert.ToString(Row(P.Key)).TrimEnd, Convert.ToString(P.Value).TrimEnd, StringComparison.Ordinal)) Then
                    Position = I
                    EditKey = KeyOf(Row)
                    Return True
                End If
            Next
            Position = View.Count
            Return False
        End Function

        Private Function KeyOf(ByVal Row As DataRow) As Object()
            Return Array.ConvertAll(Table.PrimaryKey, Function(C) Row(C))
        End Function

        Public Sub Insert()
            Changes.Clear()
            Inserting = True
            EditKey = Nothing
        End Sub

        ''' <summary>Writes the row inserted or found, with the values put since, to the file.</summary>
        Public Sub Post()
            If Not Inserting And EditKey Is Nothing Then
                If EndOfSet() Then Throw New DataException("No current row in " & TableName)
                EditKey = KeyOf(View(Position).Row)
            End If
            Dim WasInserting As Boolean = Inserting
            Dim Key As Object() = EditKey
            Dim Values As New Dictionary(Of String, Object)(Changes)
            Dim NewKey As Object() = Nothing
            Table = Database.Locked(Function()
                                        Dim Data As DataSet = Database.Load()
                                        Dim Fresh As DataTable = Data.Tables(TableName)
                                        Dim Row As DataRow
                                        If WasInserting Then
                                            Row = Fresh.NewRow()
                                        Else
                                            Row = Fresh.Rows.Find(Key)
                                            If Row Is Nothing Then Throw New DataException("Row no longer in " & TableName)
                                        End If
                                        For Each Value In Values
                                            Row(Value.Key) = Value.Value
                                        Next
                                        If WasInserting Then Fresh.Rows.Add(Row)
                                        Database.Save(Data)
                                        NewKey = Array.ConvertAll(Fresh.PrimaryKey, Function(C) Row(C))
                                        Return Fresh
                                    End Function)
            Refresh()
            MoveToKey(NewKey)
        End Sub

        Private Sub MoveToKey(ByVal Key As Object())
            For I As Integer = 0 To View.Count - 1
                If KeyOf(View(I).Row).SequenceEqual(Key) Then
                    Position = I
                    Return
                End If
            Next
        End Sub

        Public Sub DeleteCurrentRow()
            Dim Key As Object() = KeyOf(View(Position).Row)
            Dim Here As Integer = Position
            Table = Database.Locked(Function()
                                        Dim Data As DataSet = Database.Load()
                                        Dim Fresh As DataTable = Data.Tables(TableName)
                                        Dim Row As DataRow = Fresh.Rows.Find(Key)
                                        If Row IsNot Nothing Then Row.Delete()
                                        Data.AcceptChanges()
                                        Database.Save(Data)
                                        Return Fresh
                                    End Function)
            Refresh()
            Position = Here
        End Sub

        ''' <summary>Deletes every row that the filter shows.</summary>
        Public Sub DeleteAllRows(Optional ByVal Confirm As Boolean = True)
            Dim RowFilter As String = Filter
            Table = Database.Locked(Function()
                                        Dim Data As DataSet = Database.Load()
                                        Dim Fresh As DataTable = Data.Tables(TableName)
                                        For Each Row As DataRow In Fresh.Select(RowFilter)
                                            Row.Delete()
                                        Next
                                        Data.AcceptChanges()
                                        Database.Save(Data)
                                        Return Fresh
                                    End Function)
            Refresh()
        End Sub

        Private Function GetValue(ByVal Column As String) As Object
            If Changes.ContainsKey(Column) Then Return Changes(Column)
            If Inserting OrElse EndOfSet() Then Return DBNull.Value
            Return View(Position).Row(Column)
        End Function

        Private Sub PutValue(ByVal Column As String, ByVal Value As Object)
            If Not Table.Columns.Contains(Column) Then Throw New DataException("Column not found: " & TableName & "." & Column)
            Changes(Column) = Value
        End Sub

        Public Function GetString(ByVal Column As String) As String
            Dim Value As Object = GetValue(Column)
            Return If(IsDBNull(Value), "", CStr(Value))
        End Function

        Public Function GetMemo(ByVal Column As String) As String
            Return GetString(Column)
        End Function

        Public Function GetBoolean(ByVal Column As String) As Boolean
            Dim Value As Object = GetValue(Column)
            Return If(IsDBNull(Value), False, CBool(Value))
        End Function

        Public Function GetInt32(ByVal Column As String) As Integer
            Dim Value As Object = GetValue(Column)
            Return If(IsDBNull(Value), 0, CInt(Value))
        End Function

        Public Function GetInt64(ByVal Column As String) As Long
            Dim Value As Object = GetValue(Column)
            Return If(IsDBNull(Value), 0L, CLng(Value))
        End Function

        Public Function GetDateTime(ByVal Column As String) As Date
            Dim Value As Object = GetValue(Column)
            Return If(IsDBNull(Value), Date.MinValue, CDate(Value))
        End Function

        Public Sub PutString(ByVal Column As String, ByVal Value As String)
            PutValue(Column, If(Value, ""))
        End Sub

        Public Sub PutMemo(ByVal Column As String, ByVal Value As String)
            PutValue(Column, If(Value, ""))
        End Sub

        Public Sub PutBoolean(ByVal Column As String, ByVal Value As Boolean)
            PutValue(Column, Value)
        End Sub

        Public Sub PutInt32(ByVal Column As String, ByVal Value As Integer)
            PutValue(Column, Value)
        End Sub

        Public Sub PutInt64(ByVal Column As String, ByVal Value As Long)
            PutValue(Column, Value)
        End Sub

        Public Sub PutDateTime(ByVal Column As String, ByVal Value As Date)
            PutValue(Column, Value)
        End Sub
    End Class
End Namespace
