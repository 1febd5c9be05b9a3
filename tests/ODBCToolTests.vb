Imports System.Data.Odbc

Public Class ODBCToolTests
    Public Sub New()
        UseDefaults("Odbc")
        ' Age exists only for the UpdateData test, which sets three columns.
        DBODBCTool.GetDBExec("Drop Table If Exists People")
        DBODBCTool.GetDBExec("Create Table People (ID integer primary key, Name varchar(20), Age int)")
    End Sub

    Private Shared Function Person(id As Integer, name As String) As DBBaseTool.ParameterCollection
        Return Params(DBODBCTool.GetParameter("ID", id, OdbcType.Int), DBODBCTool.GetParameter("Name", name, "VarChar"))
    End Function

    <Fact>
    Public Sub QueriesWithoutConnectionUseTheConfiguredDatabase()
        ' ODBC binds ? placeholders by position, so the ID, Name order of the parameters must
        ' match the SQL.
        Assert.Equal(1, DBODBCTool.GetDBExec("Insert Into People (ID, Name) Values (?, ?)", Person(1, "Ann")))
        DBODBCTool.GetDBExec("Insert Into People (ID, Name) Values (2, 'Bob')")
        Dim dt As DataTable = DBODBCTool.GetDBTable("Select Name From People Where ID >= ? Order By ID", Params(DBODBCTool.GetParameter("ID", 1, OdbcType.Int)))
        Assert.Equal({"Ann", "Bob"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray())
        Assert.Equal("Bob", DBODBCTool.GetDBRow("Select Name From People Where ID = ?", Params(DBODBCTool.GetParameter("ID", 2, "Int")))("Name"))
        ' A query that finds no row gives Nothing rather than an empty DataRow.
        Assert.Null(DBODBCTool.GetDBRow("Select Name From People Where ID = 3"))
        ' CInt makes the check independent of the numeric type the count comes back as.
        Assert.Equal(2, CInt(DBODBCTool.GetDBVal("Select Count(*) From People")))
    End Sub

    <Fact>
    Public Sub QueriesOnCallersConnectionAndTransaction()
        Dim cn As OdbcConnection = DBODBCTool.NewCn("Odbc")
        cn.Open()
        Dim trans As OdbcTransaction = cn.BeginTransaction()
        DBODBCTool.GetDBExec("Insert Into People (ID, Name) Values (?, ?)", Person(1, "Ann"), cn, trans)
        Assert.Equal(1, CInt(DBODBCTool.GetDBVal("Select Count(*) From People", Nothing, cn, trans)))
        Assert.Single(DBODBCTool.GetDBTable("Select * From People", Nothing, cn, trans).Rows)
        trans.Rollback()
        Assert.Equal(ConnectionState.Open, cn.State)
        Assert.Equal(0, CInt(DBODBCTool.GetDBVal("Select Count(*) From People", cn)))
        ' CloseCn returns True and also sets the caller's variable to Nothing.
        Assert.True(DBODBCTool.CloseCn(cn))
        Assert.Null(cn)
    End Sub

    <Fact>
    Public Sub QueriesByCommand()
        Dim cm As OdbcCommand = DBODBCTool.CreateODBCCommand("Insert Into People (ID, Name) Values (?, ?)", Person(5, "Eve"))
        ' GetDBExec(cm) sets the caller's command variable to Nothing after running it.
        Assert.Equal(1, DBODBCTool.GetDBExec(cm))
        Assert.Null(cm)
        Dim cn As OdbcConnection = DBODBCTool.NewCn()
        cm = DBODBCTool.CreateODBCCommand("Select Name From People Where ID = ?", {DBODBCTool.GetParameter("ID", 5, OdbcType.Int)}, Nothing, cn)
        Assert.Equal("Eve", DBODBCTool.GetDBRow(cm)("Name"))
        Assert.Equal("Eve", DBODBCTool.GetDBVal(cm))
        Assert.Equal(ConnectionState.Open, cn.State)
        ' CloseCn(cn, cm) closes the connection and clears the command variable as well.
        Assert.True(DBODBCTool.CloseCn(cn, cm))
        Assert.Null(cm)
    End Sub

    <Fact>
    Public Sub WithSchemaTakesColumnTypesFirst()
        DBODBCTool.InsertData("People", Person(1, "Ann"))
        ' Types are taken before rows are filled: ID becomes Integer and Name gets MaxLength 20
        ' from varchar(20).
        Dim dt As DataTable = DBODBCTool.GetDBTableWithSchema("Select ID, Name From People")
        Assert.Equal(GetType(Integer), dt.Columns("ID").DataType)
        Assert.Equal(20, dt.Columns("Name").MaxLength)
        Assert.Equal("Ann", DBODBCTool.GetDBRowWithSchema("Select Name From People Where ID = ?", Params(DBODBCTool.GetParameter("ID", 1, OdbcType.Int)))("Name"))
    End Sub

    <Fact>
    Public Sub XactAbortPrefixesTextCommands()
        SetAppSetting("XACT_ABORT", "1")
        ' With XACT_ABORT "1", text commands get " SET XACT_ABORT ON ;" and a CRLF in front.
        ' Stored procedures are left unchanged, and "0" adds nothing.
        Assert.Equal(" SET XACT_ABORT ON ;" & vbCrLf & "Select 1", DBODBCTool.CreateODBCCommand("Select 1", Person(1, "Ann")).CommandText)
        Assert.Equal("sp_x", DBODBCTool.CreateODBCCommand("sp_x", CommandType.StoredProcedure, Person(1, "Ann")).CommandText)
        SetAppSetting("XACT_ABORT", "0")
        Assert.Equal("Select 1", DBODBCTool.CreateODBCCommand("Select 1", Person(1, "Ann")).CommandText)
    End Sub

    <Fact>
    Public Sub InsertUpdateDeleteInTheirOwnTransaction()
        Assert.Equal("Y", DBODBCTool.InsertData("People", Person(1, "Ann")))
        DBODBCTool.InsertData("People", Person(2, "Bob"))
        ' OldID may come first. The other parameters, Name and Age, become the columns that are
        ' set.
        Assert.Equal("Y", DBODBCTool.UpdateData("People", Params(DBODBCTool.GetParameter("OldID", 1, "Int"), DBODBCTool.GetParameter("Name", "Anna", "VarChar"), DBODBCTool.GetParameter("Age", 30, "Int"))))
        Dim row As DataRow = DBODBCTool.GetDBRow("Select Name, Age From People Where ID = 1")
        Assert.Equal({"Anna", "30"}, {CStr(row("Name")), CStr(row("Age"))})
        Assert.Throws(Of OdbcException)(Function() DBODBCTool.InsertData("People", Person(1, "Again")))
        ' The extra Name parameter does not stop the delete; the row with OldID 1 goes and only
        ' Bob remains.
        Assert.Equal("Y", DBODBCTool.DeleteData("People", Params(DBODBCTool.GetParameter("Name", "ignored", "VarChar"), DBODBCTool.GetParameter("OldID", 1, "Int"))))
        Assert.Equal("Bob", DBODBCTool.GetDBVal("Select Group_Concat(Name) From People"))

        ' On the caller's connection without a transaction: committed, and the connection stays open.
        Dim cn As OdbcConnection = DBODBCTool.NewCn()
        DBODBCTool.InsertData("People", Person(3, "Cy"), Nothing, cn)
        DBODBCTool.UpdateData("People", Params(DBODBCTool.GetParameter("Name", "Cyd", "VarChar"), DBODBCTool.GetParameter("OldID", 3, "Int")), Nothing, cn)
        DBODBCTool.DeleteData("People", Params(DBODBCTool.GetParameter("OldID", 2, "Int")), Nothing, cn)
        Assert.Equal(ConnectionState.Open, cn.State)
        Assert.Equal("Cyd", DBODBCTool.GetDBVal("Select Group_Concat(Name) From People", cn))
        DBODBCTool.CloseCn(cn)
    End Sub

    <Fact>
    Public Sub InsertUpdateDeleteInCallersTransactionAreLeftToTheCaller()
        DBODBCTool.InsertData("People", Person(1, "Ann"))
        Dim cn As OdbcConnection = Nothing, trans As OdbcTransaction = Nothing
        ' With both Nothing, CheckConnection opens a connection, begins a transaction, and returns
        ' True.
        Assert.True(DBODBCTool.CheckConnection(cn, trans))
        DBODBCTool.InsertData("People", Person(2, "Bob"), Nothing, cn, trans)
        DBODBCTool.UpdateData("People", Params(DBODBCTool.GetParameter("Name", "Anna", "VarChar"), DBODBCTool.GetParameter("OldID", 1, "Int")), Nothing, cn, trans)
        DBODBCTool.DeleteData("People", Params(DBODBCTool.GetParameter("OldID", 2, "Int")), Nothing, cn, trans)
        Assert.Equal("Anna", DBODBCTool.GetDBVal("Select Group_Concat(Name) From People", Nothing, cn, trans))
        ' Without OldID, UpdateData throws exactly Exception. DeleteData does the same with ID in
        ' place of OldID.
        Assert.Throws(Of Exception)(Function() DBODBCTool.UpdateData("People", Params(DBODBCTool.GetParameter("Name", "Bea", "VarChar")), Nothing, cn, trans))
        Assert.Throws(Of Exception)(Function() DBODBCTool.DeleteData("People", Params(DBODBCTool.GetParameter("ID", 1, "Int")), Nothing, cn, trans))
        trans.Rollback()
        Assert.Equal("Ann", DBODBCTool.GetDBVal("Select Group_Concat(Name) From People", cn))
        ' CloseCn takes the transaction too, after the rollback above.
        DBODBCTool.CloseCn(cn, trans)
    End Sub

    <Fact>
    Public Sub ParameterHelpers()
        Dim p As OdbcParameter = DBODBCTool.GetParameter("Name", "abc", OdbcType.NVarChar)
        ' "Name" becomes "@parName", and the value is kept as given.
        Assert.Equal({"@parName", "abc"}, {p.ParameterName, p.Value})
        ' A name that already starts with @ is not prefixed again.
        Assert.Equal("@Own", DBODBCTool.GetParameter("@Own", 1, "Int").ParameterName)
        Assert.Equal(OdbcType.NVarChar, DBODBCTool.GetParameter("Name", "abc", "nvarchar").OdbcType)
        ' Type names match regardless of case. Both "Float" and "Double" map to OdbcType.Double.
        Assert.Equal({OdbcType.Double, OdbcType.Double, OdbcType.SmallInt}, {"Float", "Double", "SMALLINT"}.Select(AddressOf DBODBCTool.GetParamDataType).ToArray())
        ' An empty string for an Int parameter becomes DBNull. A blank string for VarChar, or an
        ' empty one with no type, is kept as is.
        Assert.Equal(DBNull.Value, DBODBCTool.GetParameter("Age", "", OdbcType.Int).Value)
        Assert.Equal(" ", DBODBCTool.GetParamVal(" ", OdbcType.VarChar))
        Assert.Equal("", DBODBCTool.GetParamVal("", Nothing))
        ' An unknown type name keeps the empty string rather than turning it into DBNull.
        Assert.Equal("", DBODBCTool.GetParameter("Note", "", "unknown").Value)
        ' Character lengths are measured after trimming, so "  ab " counts as 2. Int has no length
        ' and gives -1.
        Assert.Equal(2, DBODBCTool.GetParamDataLength("NVarChar", "  ab "))
        Assert.Equal(-1, DBODBCTool.GetParamDataLength("Int", 5))
        Assert.Equal(3, DBODBCTool.GetParamDataLength(OdbcType.VarChar, "abc"))
    End Sub

    <Fact>
    Public Sub CheckConnectionTakesWhatTheCallerHas()
        Dim cn As OdbcConnection = Nothing, cm As OdbcCommand = Nothing
        ' With both Nothing, a connection and a command are made and returns True. Given that
        ' command, a second call returns False and hands back its connection.
        Assert.True(DBODBCTool.CheckConnection(cn, cm))
        Assert.Same(cn, cm.Connection)
        Dim cn2 As OdbcConnection = Nothing
        Assert.False(DBODBCTool.CheckConnection(cn2, cm))
        Assert.Same(cn, cn2)
        Dim trans As OdbcTransaction = Nothing, cm3 As OdbcCommand = Nothing
        ' With a connection but no transaction, a transaction is begun, the command gets the text
        ' and parameters, and the call returns True.
        Assert.True(DBODBCTool.CheckConnection(cn, trans, cm3, Person(1, "Ann"), "Insert Into People (ID, Name) Values (?, ?)"))
        Assert.Same(trans, cm3.Transaction)
        Assert.Equal(1, cm3.ExecuteNonQuery())
        Dim cm4 As OdbcCommand = Nothing
        ' Given only a transaction, the new command is bound to it and the call returns False.
        Assert.False(DBODBCTool.CheckConnection(Nothing, trans, cm4))
        Assert.Same(trans, cm4.Transaction)
        trans.Rollback()
        ' CloseCn(cn, trans, cm) closes everything passed in; the rolled-back insert leaves the
        ' count at 0.
        Assert.True(DBODBCTool.CloseCn(cn, trans, cm))
        Assert.Equal(0, CInt(DBODBCTool.GetDBVal("Select Count(*) From People")))

        ' A command alone, or with a closed connection: the connection is opened for the transaction begun here.
        For Each given As OdbcConnection In {Nothing, DBODBCTool.NewCn()}
            ' The command holds only text. The loop tries it once with no connection and once with
            ' a closed one.
            Dim cn5 As OdbcConnection = given, trans5 As OdbcTransaction = Nothing, cm5 As New OdbcCommand("Select Count(*) From People")
            ' Given a command, CheckConnection returns False even though it begins the transaction
            ' itself.
            Assert.False(DBODBCTool.CheckConnection(cn5, trans5, cm5))
            Assert.Equal(0, CInt(cm5.ExecuteScalar()))
            ' CloseCn returns True for the connection and transaction made here.
            Assert.True(DBODBCTool.CloseCn(cn5, trans5, cm5))
        Next
    End Sub
End Class
