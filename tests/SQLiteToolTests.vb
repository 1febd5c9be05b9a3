Imports System.Data.SQLite

Public Class SQLiteToolTests
    ''' <summary>
    ''' Runs before each test, so every test starts with an empty People table on the SQLite
    ''' configuration.
    ''' </summary>
    Public Sub New()
        UseDefaults("SQLite")
        DBSQLiteTool.GetDBExec("Drop Table If Exists People")
        DBSQLiteTool.GetDBExec("Create Table People (ID integer primary key, Name nvarchar(20), Age int)")
    End Sub

    Private Shared Function Person(id As Integer, name As String) As DBBaseTool.ParameterCollection
        Return Params(DBSQLiteTool.GetSQLiteParameter("ID", id, DbType.Int32), DBSQLiteTool.GetSQLiteParameter("Name", name, "NVarChar"))
    End Function

    <Fact>
    Public Sub QueriesWithoutConnectionUseTheConfiguredDatabase()
        Assert.Equal(1, DBSQLiteTool.GetDBExec("Insert Into People (ID, Name) Values (@parID, @parName)", Person(1, "Ann")))
        DBSQLiteTool.GetDBExec("Insert Into People (ID, Name) Values (2, 'Bob')")
        Dim dt As DataTable = DBSQLiteTool.GetDBTable("Select * From People Where ID >= @parID Order By ID", Params(DBSQLiteTool.GetSQLiteParameter("ID", 1, DbType.Int32)))
        Assert.Equal({"Ann", "Bob"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))))
        Assert.Equal("Bob", DBSQLiteTool.GetDBRow("Select Name From People Where ID = 2")("Name"))
        Assert.Null(DBSQLiteTool.GetDBRow("Select Name From People Where ID = 3"))
        ' Count(*) comes back as a Long from SQLite, hence 2L.
        Assert.Equal(2L, DBSQLiteTool.GetDBVal("Select Count(*) From People"))
    End Sub

    <Fact>
    Public Sub QueriesOnCallersConnectionAndTransaction()
        Dim cn As SQLiteConnection = DBSQLiteTool.NewCn()
        cn.Open()
        Dim trans As SQLiteTransaction = cn.BeginTransaction()
        DBSQLiteTool.GetDBExec("Insert Into People (ID, Name) Values (@parID, @parName)", Person(1, "Ann"), cn, trans)
        Assert.Equal(1L, DBSQLiteTool.GetDBVal("Select Count(*) From People", Nothing, cn, trans))
        Assert.Single(DBSQLiteTool.GetDBTable("Select * From People", Nothing, cn, trans).Rows)
        ' Rollback leaves the caller's connection open; CloseCn afterwards sets cn to Nothing.
        trans.Rollback()
        Assert.Equal(ConnectionState.Open, cn.State)
        Assert.Equal(0L, DBSQLiteTool.GetDBVal("Select Count(*) From People", Nothing, cn))
        DBSQLiteTool.CloseCn(cn)
        Assert.Null(cn)
    End Sub

    <Fact>
    Public Sub QueriesByCommand()
        Dim cm As SQLiteCommand = DBSQLiteTool.CreateSQLiteCommand("Insert Into People (ID, Name) Values (@parID, @parName)", Person(5, "Eve"))
        Assert.Equal(1, DBSQLiteTool.GetDBExec(cm))
        Dim cn As SQLiteConnection = DBSQLiteTool.NewCn("SQLite")
        ' cn is not opened here; GetDBVal opens it and leaves it open, so the test closes it
        ' itself.
        cm = DBSQLiteTool.CreateSQLiteCommand("Select Name From People Where ID = @parID", {DBSQLiteTool.GetSQLiteParameter("ID", 5, DbType.Int32)}, Nothing, cn)
        Assert.Equal("Eve", DBSQLiteTool.GetDBVal(cm))
        Assert.Equal("Eve", DBSQLiteTool.GetDBRow(cm)("Name"))
        Assert.Equal(ConnectionState.Open, cn.State)
        cn.Close()
    End Sub

    <Fact>
    Public Sub WithSchemaTakesColumnTypesAndKeysFirst()
        DBSQLiteTool.InsertData("People", Person(1, "Ann"))
        ' The WithSchema variants load key and column metadata: ID becomes the primary key typed
        ' Long, and Name takes MaxLength 20 from nvarchar(20).
        Dim dt As DataTable = DBSQLiteTool.GetDBTableWithSchema("Select ID, Name From People")
        Assert.Equal("ID", dt.PrimaryKey.Single().ColumnName)
        Assert.Equal(GetType(Long), dt.Columns("ID").DataType)
        Assert.Equal(20, dt.Columns("Name").MaxLength)
        ' The row variant works on a bare command with no connection and keeps the schema on its
        ' Table.
        Dim row As DataRow = DBSQLiteTool.GetDBRowWithSchema(New SQLiteCommand("Select ID, Name From People"))
        Assert.Equal("ID", row.Table.PrimaryKey.Single().ColumnName)
    End Sub

    <Fact>
    Public Sub InsertUpdateDeleteInTheirOwnTransaction()
        Assert.Equal("Y", DBSQLiteTool.InsertData("People", Person(1, "Ann")))
        ' OldID picks the row to update; Name carries the new value.
        Assert.Equal("Y", DBSQLiteTool.UpdateData("People", Params(DBSQLiteTool.GetSQLiteParameter("Name", "Anna", "NVarChar"), DBSQLiteTool.GetSQLiteParameter("OldID", 1, "Int"))))
        Assert.Equal("Anna", DBSQLiteTool.GetDBVal("Select Name From People Where ID = 1"))
        ' A duplicate primary key surfaces as a SQLiteException from InsertData.
        Assert.Throws(Of SQLiteException)(Function() DBSQLiteTool.InsertData("People", Person(1, "Again")))
        Assert.Equal("Y", DBSQLiteTool.DeleteData("People", Params(DBSQLiteTool.GetSQLiteParameter("OldID", 1, "Int"))))
        Assert.Equal(0L, DBSQLiteTool.GetDBVal("Select Count(*) From People"))

        ' On the caller's connection without a transaction: committed, and the connection stays open.
        Dim cn As SQLiteConnection = DBSQLiteTool.NewCn()
        ' cn is passed unopened; the helpers open it, commit each change and leave it open.
        DBSQLiteTool.InsertData("People", Person(2, "Bob"), Nothing, cn)
        DBSQLiteTool.UpdateData("People", Params(DBSQLiteTool.GetSQLiteParameter("Name", "Bo", "NVarChar"), DBSQLiteTool.GetSQLiteParameter("OldID", 2, "Int")), Nothing, cn)
        Assert.Equal(ConnectionState.Open, cn.State)
        Assert.Equal("Bo", DBSQLiteTool.GetDBVal("Select Name From People", Nothing, cn))
        DBSQLiteTool.DeleteData("People", Params(DBSQLiteTool.GetSQLiteParameter("OldID", 2, "Int")), Nothing, cn)
        Assert.Equal(0L, DBSQLiteTool.GetDBVal("Select Count(*) From People", Nothing, cn))
        DBSQLiteTool.CloseCn(cn)
    End Sub

    <Fact>
    Public Sub InsertUpdateDeleteInCallersTransactionAreLeftToTheCaller()
        DBSQLiteTool.InsertData("People", Person(1, "Ann"))
        Dim cn As SQLiteConnection = DBSQLiteTool.NewCn()
        cn.Open()
        Dim trans As SQLiteTransaction = cn.BeginTransaction()
        ' Inside the caller's transaction the helpers commit nothing, so the rollback below
        ' restores the single Ann.
        DBSQLiteTool.InsertData("People", Person(2, "Bob"), Nothing, cn, trans)
        DBSQLiteTool.UpdateData("People", Params(DBSQLiteTool.GetSQLiteParameter("Name", "Anna", "NVarChar"), DBSQLiteTool.GetSQLiteParameter("OldID", 1, "Int")), Nothing, cn, trans)
        DBSQLiteTool.DeleteData("People", Params(DBSQLiteTool.GetSQLiteParameter("OldID", 2, "Int")), Nothing, cn, trans)
        Assert.Equal("Anna", DBSQLiteTool.GetDBVal("Select Group_Concat(Name) From People", Nothing, cn, trans))
        trans.Rollback()
        Assert.Equal("Ann", DBSQLiteTool.GetDBVal("Select Group_Concat(Name) From People", Nothing, cn))
        cn.Close()
    End Sub

    <Fact>
    Public Sub UpdateAndDeleteRefuseWithoutOldKey()
        DBSQLiteTool.InsertData("People", Person(1, "Ann"))
        Dim cn As SQLiteConnection = DBSQLiteTool.NewCn()
        cn.Open()
        Dim trans As SQLiteTransaction = cn.BeginTransaction()
        ' Without an Old-prefixed key both calls throw, and the row stays Ann.
        Assert.Throws(Of Exception)(Function() DBSQLiteTool.UpdateData("People", Params(DBSQLiteTool.GetSQLiteParameter("Name", "Anna", "NVarChar")), Nothing, cn, trans))
        Assert.Throws(Of Exception)(Function() DBSQLiteTool.DeleteData("People", Params(DBSQLiteTool.GetSQLiteParameter("ID", 1, "Int")), Nothing, cn, trans))
        Assert.Equal("Ann", DBSQLiteTool.GetDBVal("Select Name From People", Nothing, cn, trans))
        trans.Rollback()
        cn.Close()
    End Sub

    <Fact>
    Public Sub RefusalWithoutOldKeyEndsItsOwnTransaction()
        ' Here UpdateData began its own transaction; the InsertData that follows succeeds, showing
        ' the refused call ended that transaction instead of leaving it open.
        Assert.Throws(Of Exception)(Function() DBSQLiteTool.UpdateData("People", Params(DBSQLiteTool.GetSQLiteParameter("Name", "Anna", "NVarChar"))))
        Assert.Equal("Y", DBSQLiteTool.InsertData("People", Person(1, "Ann")))
    End Sub

    <Fact>
    Public Sub SqlLogHoldsParameterisedStatementsAndTheEntriesAfterThem()
        IO.File.Delete(LogPath)
        ' The insert is parameterised and the delete is plain text; both must show in the log.
        DBSQLiteTool.InsertData("People", Person(1, "Ann"))
        DBSQLiteTool.GetDBExec("Delete From People")
        Dim log As String = IO.File.ReadAllText(LogPath)
        ' The entry has a header line ending in the parameter count, Declare and Set pairs using
        ' DbType names, then the generated Insert text with its own spacing.
        Assert.Contains(String.Join(vbCrLf, "--參數個數：2", "Declare @parID As Int32", "Set @parID = 1",
                                    "Declare @parName As String(6)", "Set @parName = 'Ann'", " Insert Into  People ( ID, Name )  "), log)
        ' Each entry ends with a line of 60 dashes and a blank line, so the plain Delete is the
        ' last entry written.
        Assert.EndsWith(vbCrLf & "Delete From People" & vbCrLf & New String("-"c, 60) & vbCrLf & vbCrLf, log)
    End Sub

    <Fact>
    Public Sub ParameterHelpers()
        Dim p As SQLiteParameter = DBSQLiteTool.GetSQLiteParameter("Name", "abc", DbType.String)
        Assert.Equal("@parName", p.ParameterName)
        Assert.Equal("abc", p.Value)
        Assert.Equal("@Own", DBSQLiteTool.GetSQLiteParameter("@Own", 1, "Int").ParameterName)
        ' A type name given as text maps to a DbType, NVarChar to String.
        Assert.Equal(DbType.String, DBSQLiteTool.GetSQLiteParameter("Name", "abc", "NVarChar").DbType)
        ' Unknown names fall back to AnsiString, unlike BigInt in the SQL Server tool.
        Assert.Equal({DbType.StringFixedLength, DbType.String, DbType.Int16, DbType.DateTime2, DbType.Int64, DbType.AnsiString},
                     {"NChar", "ntext", "SmallInt", "DateTime2", "BigInt", "Other"}.Select(AddressOf DBSQLiteTool.GetSQLiteParamDataType).ToArray())
        Assert.Equal("", DBSQLiteTool.GetSQLiteParamVal("", DbType.AnsiString))
        ' Lengths count trimmed text, Nothing counts 0, and a non-text type gives -1.
        Assert.Equal(2, DBSQLiteTool.GetSQLiteParamDataLength("NVarChar", "  ab "))
        Assert.Equal(0, DBSQLiteTool.GetSQLiteParamDataLength("Text", Nothing))
        Assert.Equal(-1, DBSQLiteTool.GetSQLiteParamDataLength("Int", 5))
        Assert.Equal(3, DBSQLiteTool.GetSQLiteParamDataLength(SqlDbType.VarChar, "abc"))
    End Sub

    <Fact>
    Public Sub ExecutePagerReturnsOnePageAndTheCount()
        For i As Integer = 1 To 5
            DBSQLiteTool.InsertData("People", Person(i, "P" & i))
        Next
        Dim count As Integer = -1
        ' Both positional ? placeholders take the trailing 0; with both page arguments 2, the five
        ' rows give IDs 3 and 4, and count is filled ByRef from the count query.
        Dim ds As DataSet = DBSQLiteTool.ExecutePager(count, 2, 2, "Select ID From People Where ID > ? Order By ID", "Select Count(*) From People Where ID > ?", 0)
        Assert.Equal({3L, 4L}, ds.Tables("result").Rows.Cast(Of DataRow).Select(Function(r) CLng(r("ID"))))
        Assert.Equal(5, count)
    End Sub

    <Fact>
    Public Sub CheckConnectionBeginsTransactionOnlyWhenNoneGiven()
        Dim cm As SQLiteCommand = Nothing, trans As SQLiteTransaction = Nothing, cn As SQLiteConnection = Nothing
        ' Here the command comes first and the connection last, the reverse of the SQL Server
        ' tool; with no transaction given one is begun, attached to cm, and True returned.
        Assert.True(DBSQLiteTool.CheckConnection(cm, trans, cn, Person(1, "Ann"), "Insert Into People (ID, Name) Values (@parID, @parName)"))
        Assert.Same(trans, cm.Transaction)
        cm.ExecuteNonQuery()
        Dim cm2 As SQLiteCommand = Nothing
        ' A given transaction is attached to the new command and no new one is begun, so the
        ' result is False, on a repeat call too.
        Assert.False(DBSQLiteTool.CheckConnection(cm2, trans, Nothing))
        Assert.Same(trans, cm2.Transaction)
        Assert.False(DBSQLiteTool.CheckConnection(cm2, trans, Nothing))
        trans.Rollback()
        cn.Close()
        ' The rollback undid the insert, so a fresh query counts zero.
        Assert.Equal(0L, DBSQLiteTool.GetDBVal("Select Count(*) From People"))

        Dim cm3 As SQLiteCommand = Nothing, cn3 As SQLiteConnection = Nothing
        ' Without a transaction argument, a command and a connection are created and linked, and
        ' True is returned.
        Assert.True(DBSQLiteTool.CheckConnection(cm3, cn3))
        Assert.Same(cn3, cm3.Connection)
        cm3.CommandText = "Select Count(*) From People"
        Assert.Equal(0L, cm3.ExecuteScalar())
        DBSQLiteTool.CloseCn(cn3)
    End Sub
End Class
