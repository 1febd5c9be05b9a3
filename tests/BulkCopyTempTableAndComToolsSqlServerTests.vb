Imports System.Collections.Specialized
Imports System.Data.Common
Imports System.Data.SqlClient

Public Class SqlBulkCopyAndTempTableTests
    Public Sub New()
        ' Each Fact gets a freshly created, empty Bulk table on the SqlServer connection.
        UseDefaults("SqlServer")
        DBSQLTool.GetDBExec("Drop Table If Exists Bulk")
        ' The table has a Note column that Rows() lacks. Note stays null unless a mapping fills
        ' it.
        DBSQLTool.GetDBExec("Create Table Bulk (ID int primary key, Name nvarchar(20), Price decimal(10,2), Day datetime, Note nvarchar(20))")
    End Sub

    ''' <summary>
    ''' Four columns for a five-column table. The third row's Price is DBNull, to check that nulls
    ''' survive the copy.
    ''' </summary>
    Private Shared Function Rows() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("ID", GetType(Integer))
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Price", GetType(Decimal))
        dt.Columns.Add("Day", GetType(Date))
        dt.Rows.Add(1, "Ann", 1.5D, New Date(2024, 1, 2))
        dt.Rows.Add(2, "Bob", 2.25D, New Date(2024, 1, 3))
        dt.Rows.Add(3, "Cy", DBNull.Value, New Date(2024, 1, 4))
        Return dt
    End Function

    ''' <summary>
    ''' Renders a table as rows joined by ";" and values joined by ",". Dates are shown as
    ''' yyyy-MM-dd and nulls as empty text through v &amp; "". For example, row 3 becomes
    ''' "3,Cy,,2024-01-04,": the null Price and null Note give empty fields.
    ''' </summary>
    Private Shared Function Contents(table As String, Optional cn As SqlConnection = Nothing, Optional trans As SqlTransaction = Nothing) As String
        ' Ordering by the first column makes the string stable between runs.
        Dim dt As DataTable = DBSQLTool.GetDBTable("Select * From " & table & " Order By 1", Nothing, cn, trans)
        Return String.Join(";", dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(",", r.ItemArray.Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd"), CStr(v & ""))))))
    End Function

    <Fact>
    Public Sub BulkCopyByColumnNameOnCallersConnectionAndOnItsOwn()
        Dim cn As SqlConnection = DBSQLTool.NewCn()
        cn.Open()
        ' The caller's open connection is used and must still be open afterwards.
        DBSqlBulkCopy.InsertData(Rows(), "Bulk", cn)
        Assert.Equal(ConnectionState.Open, cn.State)
        ' decimal(10,2) shows 1.5 as 1.50. The trailing comma on each row is the unmapped Note
        ' column.
        Assert.Equal("1,Ann,1.50,2024-01-02,;2,Bob,2.25,2024-01-03,;3,Cy,,2024-01-04,", Contents("Bulk", cn))
        DBSQLTool.GetDBExec("Delete From Bulk", Nothing, cn)
        cn.Close()

        ' With a Nothing connection, InsertData works on a connection of its own, and the caller's
        ' variable is still Nothing afterwards.
        Dim none As SqlConnection = Nothing
        DBSqlBulkCopy.InsertData(Rows(), "Bulk", none)
        Assert.Null(none)
        Assert.Equal(3, DBSQLTool.GetDBVal("Select Count(*) From Bulk"))
    End Sub

    <Fact>
    Public Sub BulkCopyByMappingCopiesOnlyTheListedColumns()
        ' Each pair maps a source column to a target column. Name is written into Note, so the
        ' table's Name, Price and Day stay empty.
        Dim mapping As New NameValueCollection From {{"ID", "ID"}, {"Name", "Note"}}
        DBSqlBulkCopy.InsertData(Rows(), "Bulk", mapping)
        Assert.Equal("1,,,,Ann;2,,,,Bob;3,,,,Cy", Contents("Bulk"))
        ' Repeating IDs 1 to 3 breaks the primary key. The count stays at 3, so no row of the
        ' failed copy remained.
        Assert.Throws(Of SqlException)(Sub() DBSqlBulkCopy.InsertData(Rows(), "Bulk", mapping))
        Assert.Equal(3, DBSQLTool.GetDBVal("Select Count(*) From Bulk"))
    End Sub

    <Fact>
    Public Sub TempTableFromAQueryAndDropped()
        DBSqlBulkCopy.InsertData(Rows(), "Bulk")
        ' No name is given, so the result is ##MyTmpDT_ plus 21 digits. With True and the sort
        ' "Name Desc", a leading number column is added: ID >= 2 gives Cy then Bob, numbered 1 and
        ' 2.
        Dim name As String = DBCreateTempDT.GetSqlTempDTName("Select ID, Name From Bulk Where ID >= @parID", Nothing, True, "Name Desc",
                                                             Params(DBSQLTool.GetSqlParameter("ID", 2, "Int")))
        Assert.Matches("^##MyTmpDT_\d{21}$", name)
        Assert.Equal("1,3,Cy;2,2,Bob", Contents(name))
        DBCreateTempDT.DropSqlTempTable(name)
        ' After the drop, reading the table throws.
        Assert.Throws(Of SqlException)(Function() Contents(name))

        Dim cn As SqlConnection = DBSQLTool.NewCn()
        cn.Open()
        Dim trans As SqlTransaction = cn.BeginTransaction()
        ' With "#Mine" the name starts with "#Mine_" and no number column is added (False). A
        ' single-# table lives only in this session, so Contents must get cn and trans.
        name = DBCreateTempDT.GetSqlTempDTName("Select Name, ID From Bulk", "#Mine", False, Nothing, Nothing, cn, trans)
        Assert.StartsWith("#Mine_", name)
        Assert.Equal("Ann,1;Bob,2;Cy,3", Contents(name, cn, trans))
        DBCreateTempDT.DropSqlTempTable(name, cn, trans)
        trans.Commit()
        ' After the commit the drop stands, and the table is gone on the same connection.
        Assert.Throws(Of SqlException)(Function() Contents(name, cn))
        cn.Close()
    End Sub

    <Fact>
    Public Sub WithSchemaTakesTheTargetsColumnTypesBeforeTheRows()
        DBSqlBulkCopy.InsertData(Rows(), "Bulk")
        ' The column types come from the target table, so Note is String even though every value
        ' is null. ID > 1 leaves two rows.
        Dim dt As DataTable = DBSQLTool.GetDBTableWithSchema("Select * From Bulk Where ID > @parID", Params(DBSQLTool.GetSqlParameter("ID", 1, "Int")))
        Assert.Equal({GetType(Integer), GetType(String), GetType(Decimal), GetType(Date), GetType(String)}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.DataType).ToArray())
        Assert.Equal(2, dt.Rows.Count)
        Dim cn As SqlConnection = DBSQLTool.NewCn()
        ' cn is passed unopened. Both calls still query through it, and the test closes it at the
        ' end.
        Assert.Equal(GetType(Decimal), DBSQLTool.GetDBRowWithSchema("Select Price From Bulk", Nothing, cn).Table.Columns(0).DataType)
        Assert.Equal(3, DBSQLTool.GetDBVal("Select Count(*) From Bulk", cn))
        cn.Close()
    End Sub
End Class

Public Class ComToolsSqlServerTests
    Public Sub New()
        UseDefaults(Nothing)
        ' SqlDBCn is the first fallback for an unknown key, so pointing it at the SqlServer string
        ' makes DBComTools query SQL Server.
        SetConnectionString("SqlDBCn", ConfigurationManager.ConnectionStrings("SqlServer").ConnectionString)
        DBComTools.GetDBExec("Drop Table If Exists People")
        DBComTools.GetDBExec("Create Table People (ID int primary key, Name nvarchar(20))")
    End Sub

    <Fact>
    Public Sub QueriesByTextAndByCommand()
        Dim cn As DbConnection = DBComTools.NewCn()
        ' With no DBType setting, NewCn returns a SqlConnection.
        Assert.IsType(Of SqlConnection)(cn)
        Assert.Equal(1, DBComTools.GetDBExec("Insert Into People (ID, Name) Values (@parID, @parName)", SQLToolTests.Person(1, "Ann")))
        DBComTools.GetDBExec("Insert Into People (ID, Name) Values (@parID, @parName)", SQLToolTests.Person(2, "Bob"), cn)
        ' The unopened connection from NewCn was opened by GetDBExec and left open for the caller.
        Assert.Equal(ConnectionState.Open, cn.State)
        Dim dt As DataTable = DBComTools.GetDBTable("Select Name From People Where ID >= @parID Order By ID", Params(DBSQLTool.GetSqlParameter("ID", 2, "Int")))
        Assert.Equal({"Bob"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray())
        Assert.Equal("Ann", DBComTools.GetDBRow("Select Name From People Where ID = @parID", Params(DBSQLTool.GetSqlParameter("ID", 1, "Int")))("Name"))
        Assert.Equal("Bob", DBComTools.GetDBVal("Select Name From People Where ID = @parID", Params(DBSQLTool.GetSqlParameter("ID", 2, "Int")), cn))
        ' CreateSqlCommand accepts a parameter array or a ParameterCollection. The CType(Nothing,
        ' ...) below picks the overload when there are no parameters.
        Dim cm As DbCommand = DBComTools.CreateSqlCommand("Update People Set Name = 'Anna' Where ID = @parID", {DBSQLTool.GetSqlParameter("ID", 1, "Int")}, Nothing, cn)
        Assert.Equal(1, DBComTools.GetDBExecNonQuery(cm))
        cm = DBComTools.CreateSqlCommand("Select Name From People Order By ID", CType(Nothing, DBBaseTool.ParameterCollection), Nothing, cn)
        Assert.Equal("Anna", DBComTools.GetDBVal(cm))
        Assert.Equal("Anna", DBComTools.GetDBRow(cm)("Name"))
        Assert.Equal(2, DBComTools.GetDBTable(cm).Rows.Count)
        Assert.True(DBComTools.CloseCn(cn))
    End Sub

    <Fact>
    Public Sub UnknownDBTypeQueriesSqlServerWithItsParameters()
        ' A DBType of "Sql2019" still sends the calls to SQL Server with @par parameters.
        SetAppSetting("DBType", "Sql2019")
        DBComTools.InsertData("People", SQLToolTests.Person(1, "Ann"))
        DBComTools.InsertData("People", SQLToolTests.Person(2, "Bob"))
        Dim dt As DataTable = DBComTools.GetDBTable("Select Name From People Where ID > @parID", Params(DBSQLTool.GetSqlParameter("ID", 1, "Int")))
        Assert.Equal({"Bob"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray())
    End Sub

    <Fact>
    Public Sub InsertUpdateDeleteOwnAndCallersTransaction()
        Assert.Equal("Y", DBComTools.InsertData("People", SQLToolTests.Person(1, "Ann")))
        Assert.Equal("Y", DBComTools.UpdateData("People", Params(DBSQLTool.GetSqlParameter("Name", "Anna", "NVarChar"), DBSQLTool.GetSqlParameter("OldID", 1, "Int"))))
        Assert.Throws(Of SqlException)(Function() DBComTools.InsertData("People", SQLToolTests.Person(1, "Again")))
        Assert.Equal("Anna", DBComTools.GetDBVal("Select Group_Concat(Name) From People"))

        Dim cm As DbCommand = Nothing, trans As DbTransaction = Nothing, cn As DbConnection = Nothing
        ' With command, transaction and connection all Nothing, CheckConnection builds all three,
        ' binds the insert text and parameters, and returns True.
        Assert.True(DBComTools.CheckConnection(cm, trans, cn, SQLToolTests.Person(2, "Bob"), "Insert Into People (ID, Name) Values (@parID, @parName)"))
        cm.ExecuteNonQuery()
        Dim cm2 As DbCommand = Nothing
        DBComTools.DeleteData("People", Params(DBSQLTool.GetSqlParameter("OldID", 1, "Int")), cm2, cn, trans)
        ' cm2 is set back to Nothing so the next call starts without the command this one left in
        ' it.
        cm2 = Nothing
        ' A key named ID instead of OldID raises an exception of exactly type Exception, since
        ' Assert.Throws matches the exact type.
        Assert.Throws(Of Exception)(Function() DBComTools.DeleteData("People", Params(DBSQLTool.GetSqlParameter("ID", 2, "Int")), cm2, cn, trans))
        Assert.Equal("Bob", DBComTools.GetDBVal("Select Group_Concat(Name) From People", Nothing, cn, trans))
        ' Rolling back undoes both the insert of Bob and the delete of Anna.
        trans.Rollback()
        Assert.Equal("Anna", DBComTools.GetDBVal("Select Group_Concat(Name) From People", Nothing, cn))
        cn.Close()
    End Sub
End Class
