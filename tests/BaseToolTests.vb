Imports System.Data.SqlClient

Public Class BaseToolTests
    ''' <summary>
    ''' xUnit builds a new instance for every Fact, so this constructor runs before each test and
    ''' each test starts from whatever UseDefaults(Nothing) sets up.
    ''' </summary>
    Public Sub New()
        UseDefaults(Nothing)
    End Sub

    <Fact>
    Public Sub ConnectionStringLookupOrder()
        ' The app setting gets a different value from the one asserted. This shows that a
        ' connection-string entry named NamedCn wins over an app setting with the same key.
        SetAppSetting("NamedCn", "Data Source=app-named")
        Assert.Equal("Data Source=named", DBBaseTool.GetConfigCnString("NamedCn"))
        ' AppOnlyCn resolves to "Data Source=app", so a key with no connection-string entry falls
        ' back to the app setting of that name.
        Assert.Equal("Data Source=app", DBBaseTool.GetConfigCnString("AppOnlyCn"))
        ' With no argument, GetConfigCnString takes the key name from the DefCnStrKeyName setting.
        ' Pointing it at AppOnlyCn gives the same result as the explicit lookup above.
        SetAppSetting("DefCnStrKeyName", "AppOnlyCn")
        Assert.Equal("Data Source=app", DBBaseTool.GetConfigCnString())

        ' All four fallbacks for an unknown key are loaded here. The Try removes them one at a
        ' time, highest priority first: SqlDBCn connection string, SqlDBConnStr connection string,
        ' SqlDBConnStr app setting, SqlDBConnStr.ConnectionString app setting.
        SetAppSetting("SqlDBConnStr.ConnectionString", "Data Source=4")
        SetAppSetting("SqlDBConnStr", "Data Source=3")
        SetConnectionString("SqlDBConnStr", "Data Source=2")
        SetConnectionString("SqlDBCn", "Data Source=1")
        Try
            Assert.Equal("Data Source=1", DBBaseTool.GetConfigCnString("Missing"))
            ' Passing Nothing clears the entry, which exposes the next fallback in the chain. Once
            ' all four are gone, the lookup returns Nothing.
            SetConnectionString("SqlDBCn", Nothing)
            Assert.Equal("Data Source=2", DBBaseTool.GetConfigCnString("Missing"))
            SetConnectionString("SqlDBConnStr", Nothing)
            Assert.Equal("Data Source=3", DBBaseTool.GetConfigCnString("Missing"))
            SetAppSetting("SqlDBConnStr", Nothing)
            Assert.Equal("Data Source=4", DBBaseTool.GetConfigCnString("Missing"))
            SetAppSetting("SqlDBConnStr.ConnectionString", Nothing)
            Assert.Null(DBBaseTool.GetConfigCnString("Missing"))
        Finally
            ' Every entry added by this test is cleared even when an assertion fails, so leftover
            ' fallbacks cannot change what later lookups resolve.
            SetAppSetting("NamedCn", Nothing)
            SetConnectionString("SqlDBCn", Nothing)
            SetConnectionString("SqlDBConnStr", Nothing)
            SetAppSetting("SqlDBConnStr", Nothing)
            SetAppSetting("SqlDBConnStr.ConnectionString", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub CommandTimeoutAndXactAbortSettings()
        ' The value found on entry is 45. Both "0" and a removed setting give 30, so 30 is the
        ' fallback.
        Assert.Equal(45, DBBaseTool.GetCommandTimeOut())
        SetAppSetting("CommandTimeout", "0")
        Assert.Equal(30, DBBaseTool.GetCommandTimeOut())
        SetAppSetting("CommandTimeout", Nothing)
        Assert.Equal(30, DBBaseTool.GetCommandTimeOut())
        ' Puts back the 45 seen at the start of the test.
        SetAppSetting("CommandTimeout", "45")

        ' Only the text "1" turns XACT_ABORT on. "true" still reads as False.
        Assert.False(DBBaseTool.GetXACTABORT())
        SetAppSetting("XACT_ABORT", "true")
        Assert.False(DBBaseTool.GetXACTABORT())
        SetAppSetting("XACT_ABORT", "1")
        Assert.True(DBBaseTool.GetXACTABORT())
    End Sub

    <Fact>
    Public Sub SqlLogWritesOneEntryPerCommand()
        ' Deleting the log first leaves only this test's entries, so exact positions can be
        ' checked.
        IO.File.Delete(LogPath)
        ' The connection string carries a password so the log can be checked for masking it as
        ' ***.
        Dim cm As New SqlCommand("Update T Set Name=@parName, Note=@parNote Where ID=@parOldID", New SqlConnection("Data Source=logged;Password=secret"))
        cm.Parameters.Add(DBSQLTool.GetSqlParameter("Name", "abc", SqlDbType.NVarChar))
        cm.Parameters.Add(DBSQLTool.GetSqlParameter("Note", DBNull.Value, SqlDbType.VarChar))
        cm.Parameters.Add(DBSQLTool.GetSqlParameter("OldID", 7, SqlDbType.Int))
        ' With a command, the entry holds the connection string, the parameter count and a
        ' Declare/Set pair per parameter before the SQL text. The text-only overload writes just
        ' the time header, the text and the separator.
        DBBaseTool.WriteToFile(cm.CommandText, cm)
        DBBaseTool.WriteToFile("plain text")

        ' Splitting with StringSplitOptions.None keeps empty pieces. The blank line after each
        ' 60-dash separator therefore counts as an entry.
        Dim lines As String() = IO.File.ReadAllText(LogPath).Split({vbCrLf}, StringSplitOptions.None)
        Assert.StartsWith("--執行時間--  ", lines(0))
        ' NVarChar is declared as NVarChar(6) for "abc" and the DBNull VarChar as VarChar(1). Int
        ' gets no length, and a null value is written as "Null " with a trailing space.
        Assert.Equal({"--連線字串：Data Source=logged;Password=***", "--參數個數：3",
                      "Declare @parName As NVarChar(6)", "Set @parName = 'abc'",
                      "Declare @parNote As VarChar(1)", "Set @parNote = Null ",
                      "Declare @parOldID As Int", "Set @parOldID = 7",
                      cm.CommandText, New String("-"c, 60), ""}, lines.Skip(1).Take(11).ToArray())
        ' The second header is at entry 12, so the first block took exactly 12 entries.
        Assert.StartsWith("--執行時間--  ", lines(12))
        ' Each block ends with dashes, CRLF, CRLF. The final CRLF leaves one more empty piece
        ' after the split, hence two empty strings at the end.
        Assert.Equal({"plain text", New String("-"c, 60), "", ""}, lines.Skip(13).ToArray())

        ' A log that another holds open is started anew.
        Using held As New IO.FileStream(LogPath, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
            ' The file is held with FileShare.None during this call, so WriteToFile cannot open it
            ' for ordinary appending.
            DBBaseTool.WriteToFile("while held", cm)
        End Using
        ' Only the tail is checked: the last block ends with the command text, the dashes and a
        ' blank line.
        Assert.EndsWith(vbCrLf & cm.CommandText & vbCrLf & New String("-"c, 60) & vbCrLf & vbCrLf, IO.File.ReadAllText(LogPath))
    End Sub
End Class
