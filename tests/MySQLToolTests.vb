Imports System.Data.Common
Imports MySql.Data.MySqlClient

Public Class MySQLToolTests
    Public Sub New()
        UseDefaults("MySql")
        ' Each Fact starts with an empty InnoDB table. The engine supports transactions, which the
        ' rollback tests need.
        DBMySQLTool.GetDBExec("Drop Table If Exists People")
        DBMySQLTool.GetDBExec("Create Table People (ID int primary key, Name varchar(20)) Engine=InnoDB")
    End Sub

    Friend Shared Function Person(id As Integer, name As String) As DBBaseTool.ParameterCollection
        Return Params(New MySqlParameter("@parID", id), New MySqlParameter("@parName", name))
    End Function

    <Fact>
    Public Sub QueriesWithoutConnectionUseTheConfiguredDatabase()
        ' "MySql" selects the configured connection. Database is read from the connection string
        ' without opening it.
        Dim cn As MySqlConnection = DBMySQLTool.NewCn("MySql")
        Assert.Equal("mydbtools", cn.Database)
        ' GetDBExec returns the affected row count, 1 for a single insert.
        Assert.Equal(1, DBMySQLTool.GetDBExec("Insert Into People (ID, Name) Values (@parID, @parName)", Person(1, "Ann")))
        DBMySQLTool.GetDBExec("Insert Into People (ID, Name) Values (2, 'Bob')")
        Dim dt As DataTable = DBMySQLTool.GetDBTable("Select Name From People Where ID >= @parID Order By ID", Params(New MySqlParameter("@parID", 1)))
        Assert.Equal({"Ann", "Bob"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray())
        ' MySQL returns Count(*) as a 64-bit integer, hence 2L.
        Assert.Equal(2L, DBMySQLTool.GetDbVal("Select Count(*) From People"))
    End Sub

    <Fact>
    Public Sub QueriesOnCallersConnectionAndTransaction()
        Dim cn As MySqlConnection = DBMySQLTool.NewCn()
        cn.Open()
        Dim trans As MySqlTransaction = cn.BeginTransaction()
        DBMySQLTool.GetDBExec("Insert Into People (ID, Name) Values (@parID, @parName)", Person(1, "Ann"), cn, trans)
        ' Inside the caller's transaction the uncommitted row is visible to the count and the
        ' table query.
        Assert.Equal(1L, DBMySQLTool.GetDbVal("Select Count(*) From People", Nothing, cn, trans))
        Assert.Single(DBMySQLTool.GetDBTable("Select * From People", Nothing, cn, trans).Rows)
        ' After the rollback the connection stays open and the count drops back to 0.
        trans.Rollback()
        Assert.Equal(ConnectionState.Open, cn.State)
        Assert.Equal(0L, DBMySQLTool.GetDbVal("Select Count(*) From People", Nothing, cn))
        ' CloseCn returns True after closing the caller's connection.
        Assert.True(DBMySQLTool.CloseCn(cn))
    End Sub

    <Fact>
    Public Sub QueriesByCommand()
        ' The command is created without a connection. GetDBExec(cm) still runs it against the
        ' configured database.
        Dim cm As MySqlCommand = DBMySQLTool.CreateCommand("Insert Into People (ID, Name) Values (@parID, @parName)", Person(5, "Eve"))
        Assert.Equal(1, DBMySQLTool.GetDBExec(cm))
        Dim cn As MySqlConnection = DBMySQLTool.NewCn()
        ' cm carries the caller's unopened connection. After the command-based calls it is open,
        ' so they open a given connection and leave it that way.
        cm = DBMySQLTool.CreateCommand("Select Name From People Where ID = @parID", {New MySqlParameter("@parID", 5)}, Nothing, cn)
        Assert.Equal("Eve", DBMySQLTool.GetDbVal(cm))
        Assert.Equal("Eve", DBMySQLTool.GetDBTable(cm).Rows(0)("Name"))
        Assert.Equal(ConnectionState.Open, cn.State)
        cn.Close()
    End Sub

    <Fact>
    Public Sub FailedQueriesCloseTheConnectionTheyMade()
        Dim cn As MySqlConnection = Nothing
        ' With cn Nothing the method makes its own connection. After the failure the caller's
        ' variable is still Nothing, so no half-open connection is handed back.
        Assert.Throws(Of MySqlException)(Function() DBMySQLTool.GetDbVal("Select Nope From People", Nothing, cn))
        Assert.Null(cn)
        Assert.Throws(Of MySqlException)(Function() DBMySQLTool.GetDBExec("Update People Set Nope = 1", Nothing, cn))
        Assert.Null(cn)
        ' Each command-based overload runs a failing query on a command without a connection.
        ' Afterwards cm.Connection is Nothing again, so the connection it added is taken off.
        For Each run As Func(Of MySqlCommand, Object) In {Function(c) DBMySQLTool.GetDBTable(c), Function(c) DBMySQLTool.GetDbVal(c), Function(c) DBMySQLTool.GetDBExec(c)}
            ' A new command each round means every overload starts without a connection.
            Dim cm As New MySqlCommand("Select Nope From People")
            Assert.Throws(Of MySqlException)(Function() run(cm))
            Assert.Null(cm.Connection)
        Next
    End Sub

    <Fact>
    Public Sub CheckConnectionBeginsTransactionOnlyWhenGivenNeither()
        Dim cm As MySqlCommand = Nothing, trans As MySqlTransaction = Nothing, cn As MySqlConnection = Nothing
        ' With everything Nothing, CheckConnection builds a connection, begins a transaction,
        ' binds the command to it, and returns True.
        Assert.True(DBMySQLTool.CheckConnection(cm, trans, cn, Person(1, "Ann"), "Insert Into People (ID, Name) Values (@parID, @parName)"))
        Assert.Same(trans, cm.Transaction)
        Assert.Equal(1, cm.ExecuteNonQuery())
        ' Given an existing command it returns False and replaces the parameters. The same insert
        ' text then adds Bob with ID 2.
        Assert.False(DBMySQLTool.CheckConnection(cm, trans, cn, Person(2, "Bob")))
        Assert.Equal(1, cm.ExecuteNonQuery())
        Dim cm2 As MySqlCommand = Nothing
        ' Only a transaction is given, so the new command takes its connection and sees the
        ' uncommitted Bob.
        Assert.False(DBMySQLTool.CheckConnection(cm2, trans, Nothing, {New MySqlParameter("@parID", 2)}, "Select Name From People Where ID = @parID"))
        Assert.Equal("Bob", cm2.ExecuteScalar())
        ' The rollback removes both rows. A fresh connection then counts 0.
        trans.Rollback()
        cn.Close()
        Assert.Equal(0L, DBMySQLTool.GetDbVal("Select Count(*) From People"))
    End Sub
End Class

Public Class ComToolsMySqlTests
    Public Sub New()
        UseDefaults(Nothing)
        ' DBType "MySql" sends DBComTools to MySqlClient, and SqlDBCn holds the MySQL connection
        ' string.
        SetAppSetting("DBType", "MySql")
        SetConnectionString("SqlDBCn", ConfigurationManager.ConnectionStrings("MySql").ConnectionString)
        DBComTools.GetDBExec("Drop Table If Exists People")
        DBComTools.GetDBExec("Create Table People (ID int primary key, Name varchar(20)) Engine=InnoDB")
    End Sub

    <Fact>
    Public Sub QueriesByTextAndByCommand()
        Dim cn As DbConnection = DBComTools.NewCn()
        Assert.IsType(Of MySqlConnection)(cn)
        Assert.Equal(1, DBComTools.GetDBExec("Insert Into People (ID, Name) Values (@parID, @parName)", MySQLToolTests.Person(1, "Ann")))
        DBComTools.GetDBExec("Insert Into People (ID, Name) Values (2, 'Bob')", Nothing, cn)
        ' The insert on the caller's unopened connection leaves it open.
        Assert.Equal(ConnectionState.Open, cn.State)
        Dim dt As DataTable = DBComTools.GetDBTable("Select Name From People Where ID >= @parID Order By ID", Params(New MySqlParameter("@parID", 1)))
        Assert.Equal({"Ann", "Bob"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray())
        Assert.Equal("Bob", DBComTools.GetDBRow("Select Name From People Where ID = @parID", Params(New MySqlParameter("@parID", 2)))("Name"))
        Assert.Equal(2L, DBComTools.GetDBVal("Select Count(*) From People", Nothing, cn))
        ' A ParameterCollection and a plain array both work with CreateSqlCommand.
        Dim cm As DbCommand = DBComTools.CreateSqlCommand("Select Name From People Where ID = @parID", Params(New MySqlParameter("@parID", 1)), Nothing, cn)
        Assert.Equal("Ann", DBComTools.GetDBRow(cm)("Name"))
        cm = DBComTools.CreateSqlCommand("Update People Set Name = 'Anna' Where ID = @parID", {New MySqlParameter("@parID", 1)}, Nothing, cn)
        Assert.Equal(1, DBComTools.GetDBExecNonQuery(cm))
        ' The CType(Nothing, ...) picks the ParameterCollection overload when there are no
        ' parameters.
        Assert.Equal("Anna", DBComTools.GetDBVal(DBComTools.CreateSqlCommand("Select Name From People Where ID = 1", CType(Nothing, DBBaseTool.ParameterCollection), Nothing, cn)))
        Assert.Equal(2, DBComTools.GetDBTable(DBComTools.CreateSqlCommand("Select * From People", CType(Nothing, DBBaseTool.ParameterCollection), Nothing, cn)).Rows.Count)
        Assert.True(DBComTools.CloseCn(cn))
    End Sub

    <Fact>
    Public Sub InsertUpdateDeleteInTheirOwnTransaction()
        ' Without a caller's transaction, InsertData, UpdateData and DeleteData each return "Y"
        ' once their own work is done.
        Assert.Equal("Y", DBComTools.InsertData("People", MySQLToolTests.Person(1, "Ann")))
        ' @parOldID selects the row to change and @parName supplies the new value.
        Assert.Equal("Y", DBComTools.UpdateData("People", Params(New MySqlParameter("@parName", "Anna"), New MySqlParameter("@parOldID", 1))))
        Assert.Equal("Anna", DBComTools.GetDBVal("Select Name From People Where ID = 1"))
        ' The duplicate key throws MySqlException, and the row updated above is still there to
        ' delete.
        Assert.Throws(Of MySqlException)(Function() DBComTools.InsertData("People", MySQLToolTests.Person(1, "Again")))
        Assert.Equal("Y", DBComTools.DeleteData("People", Params(New MySqlParameter("@parOldID", 1))))
        Assert.Equal(0L, DBComTools.GetDBVal("Select Count(*) From People"))

        ' On the caller's connection without a transaction: committed, and the connection stays open.
        Dim cn As DbConnection = DBComTools.NewCn()
        ' Nothing for the command lets InsertData build one on the caller's connection.
        DBComTools.InsertData("People", MySQLToolTests.Person(2, "Bob"), Nothing, cn)
        DBComTools.UpdateData("People", Params(New MySqlParameter("@parName", "Bo"), New MySqlParameter("@parOldID", 2)), Nothing, cn)
        Assert.Equal(ConnectionState.Open, cn.State)
        Assert.Equal("Bo", DBComTools.GetDBVal("Select Name From People", Nothing, cn))
        DBComTools.DeleteData("People", Params(New MySqlParameter("@parOldID", 2)), Nothing, cn)
        Assert.Equal(0L, DBComTools.GetDBVal("Select Count(*) From People", Nothing, cn))
        DBComTools.CloseCn(cn)
    End Sub

    <Fact>
    Public Sub FailedQueriesCloseTheConnectionTheyMade()
        Dim cn As DbConnection = Nothing
        ' Each text-based overload fails and leaves the caller's connection variable Nothing.
        Assert.Throws(Of MySqlException)(Function() DBComTools.GetDBTable("Select Nope From People", Nothing, cn))
        Assert.Null(cn)
        Assert.Throws(Of MySqlException)(Function() DBComTools.GetDBRow("Select Nope From People", Nothing, cn))
        Assert.Null(cn)
        Assert.Throws(Of MySqlException)(Function() DBComTools.GetDBVal("Select Nope From People", Nothing, cn))
        Assert.Null(cn)
        Assert.Throws(Of MySqlException)(Function() DBComTools.GetDBExec("Update People Set Nope = 1", Nothing, cn))
        Assert.Null(cn)
        ' The same check for the four command-based overloads: the failed command ends with no
        ' connection attached.
        For Each run As Func(Of DbCommand, Object) In {Function(c) DBComTools.GetDBTable(c), Function(c) DBComTools.GetDBRow(c), Function(c) DBComTools.GetDBVal(c), Function(c) DBComTools.GetDBExecNonQuery(c)}
            Dim cm As DbCommand = New MySqlCommand("Select Nope From People")
            Assert.Throws(Of MySqlException)(Function() run(cm))
            Assert.Null(cm.Connection)
        Next
    End Sub

    <Fact>
    Public Sub InsertUpdateDeleteInCallersTransactionAreLeftToTheCaller()
        DBComTools.InsertData("People", MySQLToolTests.Person(1, "Ann"))
        Dim cm As DbCommand = Nothing, trans As DbTransaction = Nothing, cn As DbConnection = Nothing
        ' CheckConnection with nothing but empty variables begins a transaction on a new
        ' connection.
        Assert.True(DBComTools.CheckConnection(cm, trans, cn))
        Dim cm2 As DbCommand = Nothing
        ' Inside the caller's transaction InsertData does not commit; the rollback below undoes
        ' it.
        DBComTools.InsertData("People", MySQLToolTests.Person(2, "Bob"), cm2, cn, trans)
        cm2 = Nothing
        DBComTools.UpdateData("People", Params(New MySqlParameter("@parName", "Anna"), New MySqlParameter("@parOldID", 1)), cm2, cn, trans)
        cm2 = Nothing
        DBComTools.DeleteData("People", Params(New MySqlParameter("@parOldID", 2)), cm2, cn, trans)
        ' Bob was inserted then deleted and Ann renamed, so only "Anna" remains inside the
        ' transaction.
        Assert.Equal("Anna", DBComTools.GetDBVal("Select Group_Concat(Name) From People", Nothing, cn, trans))
        cm2 = Nothing
        ' Without @parOldID, UpdateData throws an exception of exactly type Exception. DeleteData
        ' does the same when given @parID instead.
        Assert.Throws(Of Exception)(Function() DBComTools.UpdateData("People", Params(New MySqlParameter("@parName", "Bea")), cm2, cn, trans))
        cm2 = Nothing
        Assert.Throws(Of Exception)(Function() DBComTools.DeleteData("People", Params(New MySqlParameter("@parID", 1)), cm2, cn, trans))
        ' Rolling back restores the row as it was committed: "Ann".
        trans.Rollback()
        Assert.Equal("Ann", DBComTools.GetDBVal("Select Group_Concat(Name) From People", Nothing, cn))
        cn.Close()
    End Sub
End Class
