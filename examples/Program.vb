''' <summary>
''' Uses MyDBTools as a calling program does: the database and the SQL log come from App.config.
''' </summary>
Module Program
    Sub Main()
        ' Dropping the table first lets the program run again on one database; the plain Create
        ' Table below fails where the table already exists.
        DBSQLiteTool.GetDBExec("Drop Table If Exists Customer")
        DBSQLiteTool.GetDBExec("Create Table Customer (ID integer primary key, Name nvarchar(40), City nvarchar(40))")

        ' Each customer is a string array of ID, Name and City, so the ID reaches its Int
        ' parameter as text, such as "1".
        For Each customer In {({"1", "Ann", "Oslo"}), ({"2", "Bob", "Rome"})}
            Dim row As New DBBaseTool.ParameterCollection
            row.Add(DBSQLiteTool.GetSQLiteParameter("ID", customer(0), "Int"))
            row.Add(DBSQLiteTool.GetSQLiteParameter("Name", customer(1), "NVarChar"))
            row.Add(DBSQLiteTool.GetSQLiteParameter("City", customer(2), "NVarChar"))
            DBSQLiteTool.InsertData("Customer", row)
        Next

        Dim change As New DBBaseTool.ParameterCollection
        change.Add(DBSQLiteTool.GetSQLiteParameter("City", "Paris", "NVarChar"))
        change.Add(DBSQLiteTool.GetSQLiteParameter("OldID", 2, "Int"))
        DBSQLiteTool.UpdateData("Customer", change)

        ' Order By ID prints Ann's row before Bob's.
        For Each r As DataRow In DBSQLiteTool.GetDBTable("Select ID, Name, City From Customer Order By ID").Rows
            Console.WriteLine("{0} {1} {2}", r("ID"), r("Name"), r("City"))
        Next
    End Sub
End Module
