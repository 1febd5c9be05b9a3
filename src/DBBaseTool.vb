' Appends executed SQL commands to a text log and reads the database settings the data tools use
' from the application configuration. Each WriteToFile overload first asks GetSQLTxtPath for the
' log path, which also deletes an oversized log, and writes nothing when that path is empty.
' Otherwise it appends one entry: the time, the connection string masked by GetLogCnString, a
' Declare and Set pair per parameter value, the command text, and a dashed separator.
' GetCommandTimeOut, GetXACTABORT and GetConfigCnString turn app settings into values with
' fallbacks. ParameterCollection is a list of provider parameters that can be looked up by name.
Imports System
Imports System.Configuration
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq
Imports System.Web

''' <summary>
''' Every member is Shared, so no instance state is kept; the log file is the state shared between
''' calls, and each call opens and closes it on its own.
''' </summary>
Public Class DBBaseTool

    ''' <summary>
    ''' Appends a plain entry holding the current time, parText and the separator. Nothing is
    ''' written when there is no log path or parText is Nothing or empty, because VB treats an empty
    ''' string as equal to Nothing in the &lt;&gt; test.
    ''' </summary>
    Public Shared Sub WriteToFile(ByVal parText As String)
        Dim sw As StreamWriter
        Dim vSQLTxtPath As String = GetSQLTxtPath()
        sw = Nothing

        If Len(vSQLTxtPath & "") = 0 Then
            Exit Sub
        End If


        Try

            If vSQLTxtPath <> Nothing AndAlso parText <> Nothing Then
                sw = New StreamWriter(vSQLTxtPath, True)
                sw.Write("--執行時間--  " & Date.Now.ToString)
                sw.Write(vbCrLf)
                sw.Write(parText & vbCrLf)

                sw.Write("------------------------------------------------------------" & vbCrLf & vbCrLf)
                sw.Close()
            End If
        Catch ex As Exception
            ' Any failure opening or writing the file is rethrown, so logging errors from this
            ' overload reach the caller.
            Throw ex
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Logs a SqlCommand as a script that can be pasted into a query window, with each parameter
    ''' turned into a Declare and a Set before the command text. parText is written only when
    ''' parSqlCm is Nothing, but it must still be non-empty for anything to be written. This
    ''' overload swallows every exception, so a logging failure never reaches the caller.
    ''' </summary>
    Public Shared Sub WriteToFile(ByVal parText As String, ByVal parSqlCm As SqlCommand)
        Dim sw As StreamWriter
        Dim vSQLTxtPath As String = GetSQLTxtPath()
        sw = Nothing

        Try

            ' No separate empty-path check is needed here because an empty path compares equal to
            ' Nothing and skips the whole entry.
            If vSQLTxtPath <> Nothing AndAlso parText <> Nothing Then
                ' If opening for append fails, the file is deleted and opened once more as a new
                ' file; a second failure falls through to the outer Catch.
                Try
                    sw = New StreamWriter(vSQLTxtPath, True)
                Catch ex As Exception
                    If sw IsNot Nothing Then
                        sw.Close()
                        sw.Dispose()
                    End If
                    File.Delete(vSQLTxtPath)
                    sw = New StreamWriter(vSQLTxtPath, True)
                End Try

                sw.Write("--執行時間--  " & Date.Now.ToString)
                sw.Write(vbCrLf)
                If Not parSqlCm Is Nothing Then
                    ' The connection string passes through GetLogCnString so password values are
                    ' masked before they reach the log.
                    sw.Write("--連線字串：" & GetLogCnString(parSqlCm.Connection) & vbCrLf)
                    Dim vSQLText As String = parSqlCm.CommandText
                    If parSqlCm.Parameters.Count > 0 Then
                        Dim vSpLen As Integer
                        ' The count written is Parameters.Count, which includes parameters skipped
                        ' below for a Nothing value, so it can exceed the number of Declare lines.
                        sw.Write("--參數個數：" & parSqlCm.Parameters.Count & vbCrLf)
                        For Each vParam As SqlParameter In parSqlCm.Parameters
                            If vParam.Value Is Nothing Then
                                Continue For
                            End If
                            ' The provider type name is lowercased and matched against string and
                            ' date type names; every other type takes the unquoted branch.
                            Select Case LCase(vParam.SqlDbType.ToString)
                                Case "nvarchar", "varchar", "text", "ntext", "nchar", "char"
                                    ' The declared length is twice the character count of the
                                    ' value, with a floor of 1. For example, "abc" gives
                                    ' NVarChar(6) and an empty string gives NVarChar(1), so the
                                    ' Declare never has a zero length.
                                    vSpLen = Len(vParam.Value.ToString) * 2
                                    If vSpLen = 0 Then
                                        vSpLen = 1
                                    End If
                                    sw.Write("Declare " & vParam.ParameterName & " As " & vParam.SqlDbType.ToString & "(" & vSpLen & ")" & vbCrLf)
                                    ' DBNull is written as an unquoted Null rather than as the
                                    ' empty text that DBNull.Value.ToString would give.
                                    If vParam.Value Is DBNull.Value Then
                                        sw.Write("Set " & vParam.ParameterName & " = Null " & vbCrLf)
                                    Else
                                        sw.Write("Set " & vParam.ParameterName & " = '" & vParam.Value.ToString & "'" & vbCrLf)
                                    End If

                                Case "datetime", "smalldatetime"
                                    sw.Write("Declare " & vParam.ParameterName & " As " & vParam.SqlDbType.ToString & vbCrLf)
                                    Try
                                        If vParam.Value Is DBNull.Value Then
                                            sw.Write("Set " & vParam.ParameterName & " = Null " & vbCrLf)
                                        Else
                                            ' Dates are reparsed from their text and written in
                                            ' the yyyy/MM/dd HH:mm:ss pattern; if CDate cannot
                                            ' parse the text, the Catch writes the raw text in
                                            ' quotes instead.
                                            sw.Write("Set " & vParam.ParameterName & " = '" & Format(CDate(vParam.Value.ToString), "yyyy/MM/dd HH:mm:ss") & "'" & vbCrLf)
                                        End If
                                    Catch ex As Exception
                                        sw.Write("Set " & vParam.ParameterName & " = '" & vParam.Value.ToString & "'" & vbCrLf)
                                    End Try

                                Case Else
                                    sw.Write("Declare " & vParam.ParameterName & " As " & vParam.SqlDbType.ToString & vbCrLf)
                                    ' Other types are written without quotes, using ToString. For
                                    ' example, an Int value of 5 gives Set @id = 5.
                                    sw.Write("Set " & vParam.ParameterName & " = " & vParam.Value.ToString & vbCrLf)
                            End Select

                        Next
                    End If

                    ' The command text follows the Declare and Set lines so the entry reads top to
                    ' bottom as one batch.
                    sw.Write(vSQLText & vbCrLf)
                Else
                    sw.Write(parText & vbCrLf)
                End If

                sw.Write("------------------------------------------------------------" & vbCrLf & vbCrLf)
                sw.Close()
            End If



        Catch ex As Exception
            ' The writer is closed to release the file handle, and the exception is dropped.
            If sw IsNot Nothing Then sw.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Writes the same entry layout for an OleDbCommand, with types taken from OleDbType names.
    ''' There is no separate Null case here, so a DBNull value goes through ToString like any other
    ''' value, and exceptions are rethrown after the writer is closed.
    ''' </summary>
    Public Shared Sub WriteToFile(ByVal parText As String, ByVal parOleCm As OleDbCommand)
        Dim sw As StreamWriter
        Dim vSQLTxtPath As String = GetSQLTxtPath()
        sw = Nothing

        ' Len(path & "") is 0 for both Nothing and an empty path, so when logging is not
        ' configured the method returns before the Try.
        If Len(vSQLTxtPath & "") = 0 Then
            Exit Sub
        End If


        Try

            If vSQLTxtPath <> Nothing AndAlso parText <> Nothing Then
                sw = New StreamWriter(vSQLTxtPath, True)
                sw.Write("--執行時間--  " & Date.Now.ToString)
                sw.Write(vbCrLf)
                If Not parOleCm Is Nothing Then
                    sw.Write("--連線字串：" & GetLogCnString(parOleCm.Connection) & vbCrLf)
                    Dim vSQLText As String = parOleCm.CommandText
                    If parOleCm.Parameters.Count > 0 Then
                        Dim vSpLen As Integer
                        sw.Write("--參數個數：" & parOleCm.Parameters.Count & vbCrLf)
                        For Each vParam As OleDbParameter In parOleCm.Parameters
                            ' A parameter whose Value is Nothing gets no Declare or Set line at
                            ' all.
                            If vParam.Value Is Nothing Then
                                Continue For
                            End If
                            Select Case LCase(vParam.OleDbType.ToString)
                                Case "nvarchar", "varchar", "text", "ntext", "nchar", "char"
                                    vSpLen = Len(vParam.Value.ToString) * 2
                                    If vSpLen = 0 Then
                                        vSpLen = 1
                                    End If
                                    sw.Write("Declare " & vParam.ParameterName & " As " & vParam.OleDbType.ToString & "(" & vSpLen & ")" & vbCrLf)
                                    sw.Write("Set " & vParam.ParameterName & " = '" & vParam.Value.ToString & "'" & vbCrLf)
                                Case "datetime", "smalldatetime"
                                    sw.Write("Declare " & vParam.ParameterName & " As " & vParam.OleDbType.ToString & vbCrLf)
                                    Try
                                        sw.Write("Set " & vParam.ParameterName & " = '" & Format(CDate(vParam.Value.ToString), "yyyy/MM/dd HH:mm:ss") & "'" & vbCrLf)
                                    Catch ex As Exception
                                        sw.Write("Set " & vParam.ParameterName & " = '" & vParam.Value.ToString & "'" & vbCrLf)
                                    End Try

                                Case Else
                                    sw.Write("Declare " & vParam.ParameterName & " As " & vParam.OleDbType.ToString & vbCrLf)
                                    sw.Write("Set " & vParam.ParameterName & " = " & vParam.Value.ToString & vbCrLf)
                            End Select

                        Next
                    End If

                    sw.Write(vSQLText & vbCrLf)
                Else
                    sw.Write(parText & vbCrLf)
                End If
                sw.Write("------------------------------------------------------------" & vbCrLf & vbCrLf)
                sw.Close()
            End If

        Catch ex As Exception
            ' Closing before the rethrow releases the file so that a later call can open it again.
            If sw IsNot Nothing Then sw.Close()
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Writes the same layout for a MySqlCommand, with the type taken from MySqlDbType; exceptions
    ''' are rethrown after the writer is closed.
    ''' </summary>
    Public Shared Sub WriteToFile(ByVal parText As String, ByVal parMySqlCm As MySql.Data.MySqlClient.MySqlCommand)
        Dim sw As StreamWriter
        Dim vSQLTxtPath As String = GetSQLTxtPath()
        sw = Nothing

        If Len(vSQLTxtPath & "") = 0 Then
            Exit Sub
        End If


        Try

            If vSQLTxtPath <> Nothing AndAlso parText <> Nothing Then
                sw = New StreamWriter(vSQLTxtPath, True)
                sw.Write("--執行時間--  " & Date.Now.ToString)
                sw.Write(vbCrLf)
                If parMySqlCm IsNot Nothing Then
                    sw.Write("--連線字串：" & GetLogCnString(parMySqlCm.Connection) & vbCrLf)
                    Dim vSQLText As String = parMySqlCm.CommandText
                    If parMySqlCm.Parameters.Count > 0 Then
                        Dim vSpLen As Integer
                        sw.Write("--參數個數：" & parMySqlCm.Parameters.Count & vbCrLf)
                        For Each vParam As MySql.Data.MySqlClient.MySqlParameter In parMySqlCm.Parameters
                            If vParam.Value Is Nothing Then
                                Continue For
                            End If
                            Select Case LCase(vParam.MySqlDbType.ToString)
                                Case "nvarchar", "varchar", "text", "ntext", "nchar", "char"
                                    vSpLen = Len(vParam.Value.ToString) * 2
                                    If vSpLen = 0 Then
                                        vSpLen = 1
                                    End If
                                    sw.Write("Declare " & vParam.ParameterName & " As " & vParam.MySqlDbType.ToString & "(" & vSpLen & ")" & vbCrLf)
                                    sw.Write("Set " & vParam.ParameterName & " = '" & vParam.Value.ToString & "'" & vbCrLf)
                                Case "datetime", "smalldatetime"
                                    sw.Write("Declare " & vParam.ParameterName & " As " & vParam.MySqlDbType.ToString & vbCrLf)
                                    Try
                                        sw.Write("Set " & vParam.ParameterName & " = '" & Format(CDate(vParam.Value.ToString), "yyyy/MM/dd HH:mm:ss") & "'" & vbCrLf)
                                    Catch ex As Exception
                                        sw.Write("Set " & vParam.ParameterName & " = '" & vParam.Value.ToString & "'" & vbCrLf)
                                    End Try
                                Case Else
                                    sw.Write("Declare " & vParam.ParameterName & " As " & vParam.MySqlDbType.ToString & vbCrLf)
                                    sw.Write("Set " & vParam.ParameterName & " = " & vParam.Value.ToString & vbCrLf)
                            End Select

                        Next
                    End If

                    sw.Write(vSQLText & vbCrLf)
                Else
                    sw.Write(parText & vbCrLf)
                End If
                sw.Write("------------------------------------------------------------" & vbCrLf & vbCrLf)
                sw.Close()
            End If

        Catch ex As Exception
            If sw IsNot Nothing Then sw.Close()
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Writes the same layout for an OdbcCommand, with the type taken from OdbcType; exceptions are
    ''' rethrown after the writer is closed.
    ''' </summary>
    Public Shared Sub WriteToFile(ByVal parText As String, ByVal parODBCCm As Odbc.OdbcCommand)
        Dim sw As StreamWriter
        Dim vSQLTxtPath As String = GetSQLTxtPath()
        sw = Nothing

        If Len(vSQLTxtPath & "") = 0 Then
            Exit Sub
        End If


        Try

            If vSQLTxtPath <> Nothing AndAlso parText <> Nothing Then
                sw = New StreamWriter(vSQLTxtPath, True)
                sw.Write("--執行時間--  " & Date.Now.ToString)
                sw.Write(vbCrLf)
                If Not parODBCCm Is Nothing Then
                    sw.Write("--連線字串：" & GetLogCnString(parODBCCm.Connection) & vbCrLf)
                    Dim vSQLText As String = parODBCCm.CommandText
                    If parODBCCm.Parameters.Count > 0 Then
                        Dim vSpLen As Integer
                        sw.Write("--參數個數：" & parODBCCm.Parameters.Count & vbCrLf)
                        For Each vParam As Odbc.OdbcParameter In parODBCCm.Parameters
                            If vParam.Value Is Nothing Then
                                Continue For
                            End If
                            Select Case LCase(vParam.OdbcType.ToString)
                                Case "nvarchar", "varchar", "text", "ntext", "nchar", "char"
                                    vSpLen = Len(vParam.Value.ToString) * 2
                                    If vSpLen = 0 Then
                                        vSpLen = 1
                                    End If
                                    sw.Write("Declare " & vParam.ParameterName & " As " & vParam.OdbcType.ToString & "(" & vSpLen & ")" & vbCrLf)
                                    sw.Write("Set " & vParam.ParameterName & " = '" & vParam.Value.ToString & "'" & vbCrLf)
                                Case "datetime", "smalldatetime"
                                    sw.Write("Declare " & vParam.ParameterName & " As " & vParam.OdbcType.ToString & vbCrLf)
                                    Try
                                        sw.Write("Set " & vParam.ParameterName & " = '" & Format(CDate(vParam.Value.ToString), "yyyy/MM/dd HH:mm:ss") & "'" & vbCrLf)
                                    Catch ex As Exception
                                        sw.Write("Set " & vParam.ParameterName & " = '" & vParam.Value.ToString & "'" & vbCrLf)
                                    End Try

                                Case Else
                                    sw.Write("Declare " & vParam.ParameterName & " As " & vParam.OdbcType.ToString & vbCrLf)
                                    sw.Write("Set " & vParam.ParameterName & " = " & vParam.Value.ToString & vbCrLf)
                            End Select

                        Next
                    End If

                    sw.Write(vSQLText & vbCrLf)
                Else
                    sw.Write(parText & vbCrLf)
                End If
                sw.Write("------------------------------------------------------------" & vbCrLf & vbCrLf)
                sw.Close()
            End If

        Catch ex As Exception
            If sw IsNot Nothing Then sw.Close()
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Same layout for a provider-neutral command: a SqlParameter is typed by its SqlDbType, a
    ''' parameter of any other provider by its DbType.
    ''' </summary>
    Public Shared Sub WriteToFile(ByVal parText As String, ByRef parCm As Common.DbCommand)
        Dim sw As StreamWriter
        Dim vSQLTxtPath As String = GetSQLTxtPath()
        sw = Nothing

        If Len(vSQLTxtPath & "") = 0 Then
            Exit Sub
        End If


        Try

            If vSQLTxtPath <> Nothing AndAlso parText <> Nothing Then
                sw = New StreamWriter(vSQLTxtPath, True)
                sw.Write("--執行時間--  " & Date.Now.ToString)
                sw.Write(vbCrLf)
                If Not parCm Is Nothing Then
                    sw.Write("--連線字串：" & GetLogCnString(parCm.Connection) & vbCrLf)
                    Dim vSQLText As String = parCm.CommandText
                    If parCm.Parameters.Count > 0 Then
                        Dim vSpLen As Integer
                        sw.Write("--參數個數：" & parCm.Parameters.Count & vbCrLf)
                        For Each vParam As Common.DbParameter In parCm.Parameters
                            If vParam.Value Is Nothing Then
                                Continue For
                            End If
                            ' A SqlParameter keeps its SQL Server type name, while other
                            ' parameters use DbType names such as String or AnsiString, which is
                            ' why the string case below also lists those names.
                            Dim vTypeName As String = If(TypeOf vParam Is SqlParameter, CType(vParam, SqlParameter).SqlDbType.ToString, vParam.DbType.ToString)
                            Select Case LCase(vTypeName)
                                Case "nvarchar", "varchar", "text", "ntext", "nchar", "char", "string", "ansistring", "stringfixedlength", "ansistringfixedlength"
                                    vSpLen = Len(vParam.Value.ToString) * 2
                                    If vSpLen = 0 Then
                                        vSpLen = 1
                                    End If
                                    sw.Write("Declare " & vParam.ParameterName & " As " & vTypeName & "(" & vSpLen & ")" & vbCrLf)
                                    sw.Write("Set " & vParam.ParameterName & " = '" & vParam.Value.ToString & "'" & vbCrLf)
                                Case "datetime", "smalldatetime"
                                    sw.Write("Declare " & vParam.ParameterName & " As " & vTypeName & vbCrLf)
                                    Try
                                        sw.Write("Set " & vParam.ParameterName & " = '" & Format(CDate(vParam.Value.ToString), "yyyy/MM/dd HH:mm:ss") & "'" & vbCrLf)
                                    Catch ex As Exception
                                        sw.Write("Set " & vParam.ParameterName & " = '" & vParam.Value.ToString & "'" & vbCrLf)
                                    End Try

                                Case Else
                                    sw.Write("Declare " & vParam.ParameterName & " As " & vTypeName & vbCrLf)
                                    sw.Write("Set " & vParam.ParameterName & " = " & vParam.Value.ToString & vbCrLf)
                            End Select

                        Next
                    End If

                    sw.Write(vSQLText & vbCrLf)
                Else
                    sw.Write(parText & vbCrLf)
                End If
                sw.Write("------------------------------------------------------------" & vbCrLf & vbCrLf)
                sw.Close()
            End If

        Catch ex As Exception
            If sw IsNot Nothing Then sw.Close()
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' The connection string as the log shows it, each Password or Pwd value written as ***; empty
    ''' for no connection.
    ''' </summary>
    Private Shared Function GetLogCnString(ByVal parCn As IDbConnection) As String
        If parCn Is Nothing Then Return ""
        ' Group 1 keeps the key and equals sign, and the value alternatives take a quoted value
        ' whole, so a semicolon inside quotes does not end the match early. For example,
        ' Server=s;Pwd='a;b';User=u becomes Server=s;Pwd=***;User=u. Appending "" turns a Nothing
        ' connection string into an empty one.
        Return Text.RegularExpressions.Regex.Replace(parCn.ConnectionString & "", "((?:^|;)\s*(?:password|pwd)\s*=)\s*('[^']*'|""[^""]*""|[^;]*)", "$1***", Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Resolves the log path from the SQLTxtFile app setting and returns an empty string when
    ''' logging is off or the path cannot be resolved. Every WriteToFile calls it first, so the size
    ''' check below runs before each entry is written.
    ''' </summary>
    Private Shared Function GetSQLTxtPath() As String
        Dim vSQLTxtPath As String = ""

        Dim vSQLTxtPathStr As String = ConfigurationManager.AppSettings("SQLTxtFile")
        If Len(vSQLTxtPathStr & "") <> 0 Then
            Try
                ' Server.MapPath resolves the setting during a web request. Outside a request
                ' HttpContext.Current is Nothing, and the resulting exception leaves the path
                ' empty for the fallback below.
                vSQLTxtPath = System.Web.HttpContext.Current.Server.MapPath(vSQLTxtPathStr)
            Catch ex As Exception
                vSQLTxtPath = ""
            End Try

            If vSQLTxtPath = "" Then
                Try

                    ' The fallback only handles settings containing ~. Every ~ is removed, slashes
                    ' become backslashes, a leading backslash is dropped, and the rest is joined
                    ' to the current directory. For example, ~/Log/sql.txt with C:\App as the
                    ' current directory gives C:\App\Log\sql.txt, while a setting without ~ leaves
                    ' the path empty and turns logging off.
                    If vSQLTxtPathStr.IndexOf("~") >= 0 Then
                        vSQLTxtPath = Directory.GetCurrentDirectory()
                        If Right(vSQLTxtPath, 1) <> "\" Then
                            vSQLTxtPath = vSQLTxtPath & "\"
                        End If
                        vSQLTxtPathStr = vSQLTxtPathStr.Replace("~", "").Replace("/", "\")
                        If Left(vSQLTxtPathStr, 1) = "\" Then
                            vSQLTxtPathStr = Right(vSQLTxtPathStr, Len(vSQLTxtPathStr) - 1)
                        End If
                        vSQLTxtPath = vSQLTxtPath & vSQLTxtPathStr
                    End If
                Catch ex As Exception
                    vSQLTxtPath = ""
                End Try
            End If

            If vSQLTxtPath <> "" Then
                Dim vFI As New FileInfo(vSQLTxtPath)
                ' Length / 1024000 is a floating division, so a file over 2,048,000 bytes is
                ' deleted and the next write starts a new file; a file of exactly 2,048,000 bytes
                ' is kept.
                If vFI.Exists AndAlso vFI.Length / 1024000 > 2 Then
                    vFI.Delete()
                End If
            End If

        End If

        Return vSQLTxtPath
    End Function

    ''' <summary>
    ''' Reads CommandTimeout with Val, which takes the leading number: "45" gives 45, while a
    ''' missing or non-numeric setting gives 0 and is replaced by 30. A value too large for Integer
    ''' makes CInt throw, which also yields 30, and negative numbers are returned unchanged.
    ''' </summary>
    Public Shared Function GetCommandTimeOut() As Integer
        Dim vResult As Integer = 30
        Try
            vResult = CInt(Val(ConfigurationManager.AppSettings("CommandTimeout") & ""))
            If vResult = 0 Then
                vResult = 30
            End If
        Catch ex As Exception
            vResult = 30
        End Try
        Return vResult
    End Function

    ''' <summary>
    ''' Only the exact text 1 turns the setting on; a missing setting, True or any other text gives
    ''' False.
    ''' </summary>
    Public Shared Function GetXACTABORT() As Boolean
        Dim vResultText As String = ""
        vResultText = ConfigurationManager.AppSettings("XACT_ABORT")


        If vResultText = "1" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Looks up a connection string through a chain of fallbacks and returns the first value found,
    ''' or Nothing when none is configured. Without a name, the DefCnStrKeyName setting supplies
    ''' one, which is tried first as a connection string entry and then as an app setting. After
    ''' that come the fixed keys SqlDBCn and SqlDBConnStr, then the app settings SqlDBConnStr and
    ''' SqlDBConnStr.ConnectionString.
    ''' </summary>
    Public Shared Function GetConfigCnString(Optional ByVal parSqlCnName As String = Nothing) As String
        Dim vResultText As String = ""

        If Len(parSqlCnName & "") = 0 Then
            Dim vDefCnStrKeyName As String = ConfigurationManager.AppSettings("DefCnStrKeyName")
            If Len(vDefCnStrKeyName & "") <> 0 Then
                parSqlCnName = vDefCnStrKeyName
            End If
        End If
        If parSqlCnName <> Nothing Then
            Try
                ' ConnectionStrings returns Nothing for an unknown name, so reading
                ' ConnectionString throws and the empty Catch moves on to the next source.
                vResultText = ConfigurationManager.ConnectionStrings(parSqlCnName).ConnectionString
            Catch ex As Exception
            End Try

            ' Each later test uses = Nothing, which is also true for an empty string, so an empty
            ' entry is skipped just like a missing one.
            If vResultText = Nothing Then
                Try
                    vResultText = ConfigurationManager.AppSettings(parSqlCnName)
                Catch ex As Exception
                End Try
            End If

        End If


        If vResultText = Nothing Then
            Try
                vResultText = ConfigurationManager.ConnectionStrings("SqlDBCn").ConnectionString
            Catch ex As Exception
            End Try
        End If
        If vResultText = Nothing Then
            Try
                vResultText = ConfigurationManager.ConnectionStrings("SqlDBConnStr").ConnectionString
            Catch ex As Exception
            End Try
        End If
        If vResultText = Nothing Then
            Try
                vResultText = ConfigurationManager.AppSettings("SqlDBConnStr")
            Catch ex As Exception
            End Try
        End If
        If vResultText = Nothing Then
            vResultText = System.Configuration.ConfigurationManager.AppSettings().Item("SqlDBConnStr.ConnectionString")
        End If
        Return vResultText
    End Function

    ''' <summary>
    ''' The provider parameters (SqlParameter, MySqlParameter, SQLiteParameter, OdbcParameter,
    ''' OleDbParameter) that a caller fills with Add and hands to the tools.
    ''' </summary>
    Public Class ParameterCollection
        Inherits System.Collections.ArrayList
        Implements IDataParameterCollection

        ''' <summary>
        ''' Name lookup goes through IndexOf. An unknown name gives -1, and the ArrayList indexer
        ''' then throws ArgumentOutOfRangeException for both get and set.
        ''' </summary>
        Default Public Overloads Property Item(ByVal parameterName As String) As Object Implements IDataParameterCollection.Item
            Get
                Return Me(IndexOf(parameterName))
            End Get
            Set(ByVal value As Object)
                Me(IndexOf(parameterName)) = value
            End Set
        End Property

        ''' <summary>
        ''' Returns True when IndexOf finds a match, so it follows the same name comparison.
        ''' </summary>
        Public Overloads Function Contains(ByVal parameterName As String) As Boolean Implements IDataParameterCollection.Contains
            Return IndexOf(parameterName) >= 0
        End Function

        ''' <summary>
        ''' Scans in order and returns the first element whose ParameterName equals the name, so
        ''' with duplicate names the earlier one wins. Every element must implement IDataParameter,
        ''' or the cast throws InvalidCastException.
        ''' </summary>
        Public Overloads Function IndexOf(ByVal parameterName As String) As Integer Implements IDataParameterCollection.IndexOf
            For i As Integer = 0 To Count - 1
                If CType(Me(i), IDataParameter).ParameterName = parameterName Then Return i
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Removes by name through the Integer RemoveAt of ArrayList; an unknown name gives -1,
        ''' which throws.
        ''' </summary>
        Public Overloads Sub RemoveAt(ByVal parameterName As String) Implements IDataParameterCollection.RemoveAt
            RemoveAt(IndexOf(parameterName))
        End Sub
    End Class

End Class
