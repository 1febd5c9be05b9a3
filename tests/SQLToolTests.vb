Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Public Class SQLToolTests
    ''' <summary>
    ''' xUnit creates a new instance for every test, so this runs before each one and every test
    ''' starts with an empty People table on the SqlServer configuration.
    ''' </summary>
    Public Sub New()
        UseDefaults("SqlServer")
        DBSQLTool.GetDBExec("Drop Table If Exists People")
        DBSQLTool.GetDBExec("Create Table People (ID int primary key, Name nvarchar(20), Age int)")
    End Sub

    Friend Shared Function Person(id As Integer, name As String) As DBBaseTool.ParameterCollection
        Return Params(DBSQLTool.GetSqlParameter("ID", id, SqlDbType.Int), DBSQLTool.GetSqlParameter("Name", name, "NVarChar"))
    End Function

    ''' <summary>
    ''' Returns the names comma-joined in ID order, or "" for an empty table via Coalesce; pass cn
    ''' and trans to read rows that a pending transaction has written.
    ''' </summary>
    Private Shared Function Names(Optional cn As SqlConnection = Nothing, Optional trans As SqlTransaction = Nothing) As String
        Return CStr(DBSQLTool.GetDBVal("Select Coalesce(Group_Concat(Name), '') From (Select Name From People Order By ID)", Nothing, cn, trans))
    End Function

    <Fact>
    Public Sub NewCnByNameAndByDefaultAndCloseCn()
        ' Given a name, NewCn uses that configured connection string unchanged; with none, it
        ' falls back to the default one, whose database is mydbtools.
        Dim cn As SqlConnection = DBSQLTool.NewCn("SqlServer")
        Assert.Equal(ConfigurationManager.ConnectionStrings("SqlServer").ConnectionString, cn.ConnectionString)
        cn = DBSQLTool.NewCn()
        cn.Open()
        Assert.Equal("mydbtools", cn.Database)
        ' CloseCn returns True and sets the caller's variable to Nothing, so cn cannot be reused
        ' afterwards.
        Assert.True(DBSQLTool.CloseCn(cn))
        Assert.Null(cn)

        cn = DBSQLTool.NewCn()
        cn.Open()
        Dim trans As SqlTransaction = cn.BeginTransaction()
        Dim cm As SqlCommand = DBSQLTool.CreateSqlCommand("Insert Into People (ID, Name) Values (1, 'Ann')", Nothing, cn, trans)
        cm.ExecuteNonQuery()
        ' The insert ran inside trans and was never committed; after CloseCn every reference is
        ' Nothing and Names() finds the table still empty, so closing discards the pending work.
        Assert.True(DBSQLTool.CloseCn(cn, trans, cm))
        Assert.Equal({Nothing, Nothing, Nothing}, New Object() {cn, trans, cm})
        Assert.Equal("", Names())
    End Sub

    <Fact>
    Public Sub QueriesWithoutConnectionUseTheConfiguredServer()
        ' With no connection argument each helper opens its own from the configuration; GetDBExec
        ' returns the affected row count, 1 here.
        Assert.Equal(1, DBSQLTool.GetDBExec("Insert Into People (ID, Name) Values (@parID, @parName)", Person(1, "Ann")))
        DBSQLTool.GetDBExec("Insert Into People (ID, Name) Values (2, 'Bob')")
        Dim dt As DataTable = DBSQLTool.GetDBTable("Select ID, Name From People Where ID >= @parID Order By ID", Params(DBSQLTool.GetSqlParameter("ID", 1, SqlDbType.Int)))
        Assert.Equal({"Ann", "Bob"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray())
        Assert.Equal(GetType(Integer), dt.Columns("ID").DataType)
        ' The type can also be given by name, "Int" here, in place of a SqlDbType value.
        Assert.Equal("Bob", DBSQLTool.GetDBRow("Select Name From People Where ID = @parID", Params(DBSQLTool.GetSqlParameter("ID", 2, "Int")))("Name"))
        ' A query that matches no row gives Nothing rather than an empty row.
        Assert.Null(DBSQLTool.GetDBRow("Select Name From People Where ID = 3"))
        Assert.Equal(2, DBSQLTool.GetDBVal("Select Count(*) From People"))
        ' Age is set on both rows, so the affected count is 2.
        Assert.Equal(2, DBSQLTool.GetDBExecNonQuery("Update People Set Age = @parAge", Params(DBSQLTool.GetSqlParameter("Age", 30, "Int"))))
    End Sub

    <Fact>
    Public Sub QueriesOnCallersConnectionAndTransaction()
        Dim cn As SqlConnection = DBSQLTool.NewCn()
        cn.Open()
        Dim trans As SqlTransaction = cn.BeginTransaction()
        Assert.Equal(1, DBSQLTool.GetDBExec("Insert Into People (ID, Name) Values (@parID, @parName)", Person(1, "Ann"), cn, trans))
        Assert.Equal(1, DBSQLTool.GetDBVal("Select Count(*) From People", Nothing, cn, trans))
        ' This GetDBTable overload takes a CommandType ahead of the parameters.
        Assert.Single(DBSQLTool.GetDBTable("Select * From People", CommandType.Text, Nothing, cn, trans).Rows)
        Assert.Equal("Ann", DBSQLTool.GetDBRow("Select Name From People", Nothing, cn, trans)("Name"))
        ' Rolling back undoes the insert but leaves the caller's connection open, so the helpers
        ' neither commit nor close what they were handed.
        trans.Rollback()
        Assert.Equal(ConnectionState.Open, cn.State)
        ' This overload takes the connection as its second argument, with no parameters.
        Assert.Equal(0, DBSQLTool.GetDBVal("Select Count(*) From People", cn))
        DBSQLTool.CloseCn(cn)
    End Sub

    <Fact>
    Public Sub QueriesByCommand()
        ' The command has no connection; GetDBExec supplies one from the configuration.
        Dim cm As SqlCommand = DBSQLTool.CreateSqlCommand("Insert Into People (ID, Name) Values (@parID, @parName)", Person(5, "Eve"))
        Assert.Equal(1, DBSQLTool.GetDBExec(cm))
        Dim cn As SqlConnection = DBSQLTool.NewCn()
        ' cn is never opened here; the helpers open it on first use and, as the State check below
        ' shows, leave it open for the caller.
        cm = DBSQLTool.CreateSqlCommand("Select Name From People Where ID = @parID", {DBSQLTool.GetSqlParameter("ID", 5, SqlDbType.Int)}, Nothing, cn)
        Assert.Equal("Eve", DBSQLTool.GetDBVal(cm))
        Assert.Equal("Eve", DBSQLTool.GetDBRow(cm)("Name"))
        Assert.Single(DBSQLTool.GetDBTable(cm).Rows)
        Assert.Equal(ConnectionState.Open, cn.State)
        ' Closing with the command also sets cm to Nothing.
        Assert.True(DBSQLTool.CloseCn(cn, cm))
        Assert.Null(cm)
    End Sub

    <Fact>
    Public Sub XactAbortPrefixesTextCommandsThatStillRun()
        ' With XACT_ABORT set to "1", text commands gain a leading " SET XACT_ABORT ON ;" line,
        ' while stored procedure names are left as they are.
        SetAppSetting("XACT_ABORT", "1")
        Assert.StartsWith(" SET XACT_ABORT ON ;" & vbCrLf & "Select", DBSQLTool.CreateSqlCommand("Select 1", CType(Nothing, DBBaseTool.ParameterCollection)).CommandText)
        Assert.Equal("sp_who", DBSQLTool.CreateSqlCommand("sp_who", CommandType.StoredProcedure, CType(Nothing, DBBaseTool.ParameterCollection)).CommandText)
        ' The prefixed text still executes normally: the insert and the read-back both succeed.
        Assert.Equal(1, DBSQLTool.GetDBExec("Insert Into People (ID, Name) Values (@parID, @parName)", Person(1, "Ann")))
        Assert.Equal("Ann", DBSQLTool.GetDBVal("Select Name From People Where ID = 1"))
    End Sub

    <Fact>
    Public Sub InsertUpdateDeleteInTheirOwnTransaction()
        ' InsertData returns "Y" on success and, without a caller's connection, its change is
        ' committed.
        Assert.Equal("Y", DBSQLTool.InsertData("People", Person(1, "Ann")))
        DBSQLTool.InsertData("People", Person(2, "Bob"))
        ' Parameters named with Old, like OldID, pick the row to change; the rest are new values,
        ' and "" for an Int column is stored as NULL, as the checks below show.
        Assert.Equal("Y", DBSQLTool.UpdateData("People", Params(DBSQLTool.GetSqlParameter("Name", "Anna", "NVarChar"), DBSQLTool.GetSqlParameter("Age", "", "Int"), DBSQLTool.GetSqlParameter("OldID", 1, "Int"))))
        Assert.Equal("Anna,Bob", Names())
        Assert.Equal(DBNull.Value, DBSQLTool.GetDBVal("Select Age From People Where ID = 1"))
        ' The duplicate ID makes the database raise the error, and InsertData lets the
        ' SqlException through.
        Dim ex As SqlException = Assert.Throws(Of SqlException)(Function() DBSQLTool.InsertData("People", Person(1, "Again")))
        Assert.Contains("UNIQUE", ex.Message)
        Assert.Equal("Y", DBSQLTool.DeleteData("People", Params(DBSQLTool.GetSqlParameter("OldID", 1, "Int"))))
        Assert.Equal("Bob", Names())

        ' On the caller's connection without a transaction: committed, and the connection stays open.
        Dim cn As SqlConnection = DBSQLTool.NewCn()
        ' cn is passed closed; InsertData opens it and leaves it open.
        Assert.Equal("Y", DBSQLTool.InsertData("People", Person(3, "Cy"), Nothing, cn))
        Assert.Equal(ConnectionState.Open, cn.State)
        DBSQLTool.UpdateData("People", Params(DBSQLTool.GetSqlParameter("Name", "Cyd", "NVarChar"), DBSQLTool.GetSqlParameter("OldID", 3, "Int")), Nothing, cn)
        DBSQLTool.DeleteData("People", Params(DBSQLTool.GetSqlParameter("OldID", 2, "Int")), Nothing, cn)
        Assert.Equal("Cyd", Names(cn))
        DBSQLTool.CloseCn(cn)
        ' A fresh connection still sees Cyd after cn is closed, so the changes made without a
        ' transaction were committed.
        Assert.Equal("Cyd", Names())
    End Sub

    <Fact>
    Public Sub FailedQueriesCloseTheConnectionTheyMade()
        ' cn is passed ByRef as Nothing; staying Nothing after each failure shows the connection
        ' made inside was closed and not handed back.
        Dim cn As SqlConnection = Nothing
        Assert.Throws(Of SqlException)(Function() DBSQLTool.GetDBVal("Select Nope From People", Nothing, cn, Nothing))
        Assert.Null(cn)
        Assert.Throws(Of SqlException)(Function() DBSQLTool.GetDBExec("Update People Set Nope = 1", Nothing, cn, Nothing))
        Assert.Null(cn)
        ' The command overloads behave alike: a connection created for the command is closed after
        ' the failure, and a command whose Connection is still Nothing counts as closed.
        For Each run As Func(Of SqlCommand, Object) In {Function(c) DBSQLTool.GetDBTable(c), Function(c) DBSQLTool.GetDBVal(c), Function(c) DBSQLTool.GetDBExec(c)}
            Dim cm As New SqlCommand("Select Nope From People")
            Assert.Throws(Of SqlException)(Function() run(cm))
            Assert.Equal(ConnectionState.Closed, If(cm.Connection?.State, ConnectionState.Closed))
        Next
    End Sub

    <Fact>
    Public Sub InsertUpdateDeleteInCallersTransactionAreLeftToTheCaller()
        DBSQLTool.InsertData("People", Person(1, "Ann"))
        Dim cn As SqlConnection = Nothing, trans As SqlTransaction = Nothing
        ' With both Nothing, CheckConnection creates and opens a connection, begins a transaction
        ' on it and returns True.
        Assert.True(DBSQLTool.CheckConnection(cn, trans))
        DBSQLTool.InsertData("People", Person(2, "Bob"), Nothing, cn, trans)
        DBSQLTool.UpdateData("People", Params(DBSQLTool.GetSqlParameter("Name", "Anna", "NVarChar"), DBSQLTool.GetSqlParameter("OldID", 1, "Int")), Nothing, cn, trans)
        Assert.Equal("Anna,Bob", Names(cn, trans))
        DBSQLTool.DeleteData("People", Params(DBSQLTool.GetSqlParameter("OldID", 2, "Int")), Nothing, cn, trans)
        ' Without an Old-prefixed key, UpdateData and DeleteData throw instead of touching every
        ' row; Names then shows Anna unchanged.
        Assert.Throws(Of Exception)(Function() DBSQLTool.UpdateData("People", Params(DBSQLTool.GetSqlParameter("Name", "Bea", "NVarChar")), Nothing, cn, trans))
        Assert.Throws(Of Exception)(Function() DBSQLTool.DeleteData("People", Params(DBSQLTool.GetSqlParameter("ID", 1, "Int")), Nothing, cn, trans))
        Assert.Equal("Anna", Names(cn, trans))
        ' The rollback undoes the helpers' work and leaves the committed Ann, so nothing done
        ' inside the caller's transaction was committed by them.
        trans.Rollback()
        Assert.Equal("Ann", Names(cn))
        DBSQLTool.CloseCn(cn)
    End Sub

    <Fact>
    Public Sub ParameterHelpers()
        Dim p As SqlParameter = DBSQLTool.GetSqlParameter("Name", "abc", SqlDbType.NVarChar)
        ' Names without "@" get the "@par" prefix; one starting with "@" is kept as given.
        Assert.Equal({"@parName", "abc"}, {p.ParameterName, p.Value})
        Assert.Equal("@Own", DBSQLTool.GetSqlParameter("@Own", 1, "Int").ParameterName)
        ' Type names match regardless of case, and an unknown name falls back to BigInt.
        Assert.Equal({SqlDbType.NVarChar, SqlDbType.Float, SqlDbType.Decimal, SqlDbType.UniqueIdentifier, SqlDbType.BigInt},
                     {"nvarchar", "Float", "decimal", "UNIQUEIDENTIFIER", "unknown"}.Select(AddressOf DBSQLTool.GetSqlParamDataType).ToArray())
        ' An empty string for Int and DBNull for TinyInt become typed SQL nulls, SqlInt32 and
        ' SqlInt16; "" stays "" for NVarChar, and " " passes through even for Int.
        Assert.True(CType(DBSQLTool.GetSqlParamVal("", SqlDbType.Int), SqlInt32).IsNull)
        Assert.True(CType(DBSQLTool.GetSqlParamVal(DBNull.Value, SqlDbType.TinyInt), SqlInt16).IsNull)
        Assert.Equal("", DBSQLTool.GetSqlParamVal("", SqlDbType.NVarChar))
        Assert.Equal(" ", DBSQLTool.GetSqlParamVal(" ", SqlDbType.Int))
        ' Text length is counted after trimming, so "  ab " gives 2; a non-text type gives -1.
        Assert.Equal(2, DBSQLTool.GetSqlParamDataLength("NVarChar", "  ab "))
        Assert.Equal(-1, DBSQLTool.GetSqlParamDataLength("Int", 5))
        Assert.Equal(3, DBSQLTool.GetSqlParamDataLength(SqlDbType.Char, "abc"))
    End Sub

    <Fact>
    Public Sub EveryParameterTypeGoesInAndComesBack()
        DBSQLTool.GetDBExec("Drop Table If Exists Typed")
        ' One column per supported type; 5000000000 exceeds the Int32 range so BigInt is
        ' exercised, and the accented and CJK strings cover varchar, nvarchar, text and ntext
        ' round-trips.
        DBSQLTool.GetDBExec("Create Table Typed (ID bigint primary key, I int, S smallint, T tinyint, B bit, F float, R real, D decimal(10,2), M money, " &
                            "DT datetime, DA date, C char(3), VC varchar(10), NC nchar(3), NVC nvarchar(10), TX text, NTX ntext, VB varbinary(10), G uniqueidentifier)")
        Dim g As Guid = Guid.NewGuid()
        Dim values As New DBBaseTool.ParameterCollection From {
            DBSQLTool.GetSqlParameter("ID", 5000000000L, "BigInt"), DBSQLTool.GetSqlParameter("I", -7, "Int"), DBSQLTool.GetSqlParameter("S", 300, "SmallInt"),
            DBSQLTool.GetSqlParameter("T", 200, "TinyInt"), DBSQLTool.GetSqlParameter("B", True, "Bit"), DBSQLTool.GetSqlParameter("F", 2.5, "Float"),
            DBSQLTool.GetSqlParameter("R", 1.5F, "Real"), DBSQLTool.GetSqlParameter("D", 12.34D, "Decimal"), DBSQLTool.GetSqlParameter("M", 9.99D, "Money"),
            DBSQLTool.GetSqlParameter("DT", New Date(2024, 5, 6, 7, 8, 9), "DateTime"), DBSQLTool.GetSqlParameter("DA", New Date(2024, 5, 6), "Date"),
            DBSQLTool.GetSqlParameter("C", "abc", "Char"), DBSQLTool.GetSqlParameter("VC", "héllo", "VarChar"), DBSQLTool.GetSqlParameter("NC", "xyz", "NChar"),
            DBSQLTool.GetSqlParameter("NVC", "日本", "NVarChar"), DBSQLTool.GetSqlParameter("TX", "long", "Text"), DBSQLTool.GetSqlParameter("NTX", "長い", "NText"),
            DBSQLTool.GetSqlParameter("VB", New Byte() {1, 2, 3}, "VarBinary"), DBSQLTool.GetSqlParameter("G", g, "UniqueIdentifier")}
        DBSQLTool.InsertData("Typed", values)
        Dim row As DataRow = DBSQLTool.GetDBRow("Select * From Typed")
        ' ItemArray follows the Create Table column order, so each value must come back with its
        ' .NET type, such as Short for smallint and Byte for tinyint.
        Assert.Equal(New Object() {5000000000L, -7, CShort(300), CByte(200), True, 2.5, 1.5, 12.34D, 9.99D, New Date(2024, 5, 6, 7, 8, 9), New Date(2024, 5, 6),
                                   "abc", "héllo", "xyz", "日本", "long", "長い", New Byte() {1, 2, 3}, g}, row.ItemArray)

        ' Empty strings for numeric types and DBNull values are all stored as NULL.
        DBSQLTool.InsertData("Typed", Params(DBSQLTool.GetSqlParameter("ID", 1, "BigInt"), DBSQLTool.GetSqlParameter("I", "", "Int"), DBSQLTool.GetSqlParameter("M", "", "Money"), DBSQLTool.GetSqlParameter("F", "", "Float"),
                                             DBSQLTool.GetSqlParameter("NVC", DBNull.Value, "NVarChar"), DBSQLTool.GetSqlParameter("DT", DBNull.Value, "DateTime")))
        row = DBSQLTool.GetDBRow("Select I, M, F, NVC, DT From Typed Where ID = 1")
        Assert.True(row.ItemArray.All(Function(v) IsDBNull(v)))
    End Sub

    <Fact>
    Public Sub CheckConnectionOverloads()
        Dim cn As SqlConnection = Nothing, trans As SqlTransaction = Nothing, cm As SqlCommand = Nothing
        ' This overload also builds cm from the text and parameters and attaches the transaction
        ' it began.
        Assert.True(DBSQLTool.CheckConnection(cn, trans, cm, Person(1, "Ann"), "Insert Into People (ID, Name) Values (@parID, @parName)"))
        Assert.Same(trans, cm.Transaction)
        cm.ExecuteNonQuery()
        Dim cm2 As SqlCommand = Nothing
        ' With no connection but a transaction given, cm2 runs on that transaction and sees the
        ' uncommitted Ann; no transaction is begun, and False is returned.
        Assert.False(DBSQLTool.CheckConnection(Nothing, trans, cm2, {DBSQLTool.GetSqlParameter("ID", 1, "Int")}, "Select Name From People Where ID = @parID"))
        Assert.Equal("Ann", cm2.ExecuteScalar())
        Assert.False(DBSQLTool.CheckConnection(cn, trans, cm2, Person(2, "Bob"), "Insert Into People (ID, Name) Values (@parID, @parName)"))
        cm2.ExecuteNonQuery()
        trans.Commit()
        Dim cn2 As SqlConnection = Nothing, cm3 As SqlCommand = Nothing
        ' Without a transaction argument a new connection is created but left closed.
        Assert.True(DBSQLTool.CheckConnection(cn2))
        Assert.Equal(ConnectionState.Closed, cn2.State)
        ' With the connection already there the result is False, yet cm3 can execute, so the
        ' connection is open by then; the count 2 reflects the commit above.
        Assert.False(DBSQLTool.CheckConnection(cn2, cm3))
        cm3.CommandText = "Select Count(*) From People"
        Assert.Equal(2, cm3.ExecuteScalar())
        DBSQLTool.CloseCn(cn2, cm3)
        DBSQLTool.CloseCn(cn, cm)

        ' A command alone, or with a closed connection: the connection is opened for the transaction begun here.
        For Each given As SqlConnection In {Nothing, DBSQLTool.NewCn()}
            Dim cn4 As SqlConnection = given, trans4 As SqlTransaction = Nothing, cm4 As New SqlCommand("Select Count(*) From People")
            Assert.False(DBSQLTool.CheckConnection(cn4, trans4, cm4))
            Assert.Equal(2, cm4.ExecuteScalar())
            trans4.Rollback()
            DBSQLTool.CloseCn(cn4, cm4)
        Next
    End Sub

    <Fact>
    Public Sub QueriesAreWrittenToTheSqlLog()
        ' The log is cleared first so the file holds only this query's entry.
        IO.File.Delete(LogPath)
        DBSQLTool.GetDBVal("Select Name From People Where ID = @parID", Params(DBSQLTool.GetSqlParameter("ID", 3, "Int")))
        Dim log As String = IO.File.ReadAllText(LogPath)
        ' An entry has a header line ending in the parameter count, a Declare and Set per
        ' parameter with its SQL type and value, then the statement.
        Assert.Contains("--參數個數：1" & vbCrLf & "Declare @parID As Int" & vbCrLf & "Set @parID = 3" & vbCrLf & "Select Name From People Where ID = @parID" & vbCrLf, log)
    End Sub
End Class
