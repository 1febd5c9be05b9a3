' Runs SQL against SQL Server, OLE DB, Oracle or MySQL through the common DbConnection and
' DbCommand types. NewCn picks the provider from the DBType app setting and the connection string
' from a chain of configuration keys. Each query helper comes as a text form (SQL, optional
' parameters, connection and transaction) and a command form. Both forms open a connection when
' none is given, close it afterwards and leave a caller's connection open. GetDataAdapter and
' GetDBCommand map the concrete connection class to the matching adapter or command. UpdateData,
' InsertData and DeleteData get a command and transaction from CheckConnection, build SQL from
' parameter names, and commit, roll back and clean up only what they began.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Data.Common
Imports System.Data.OracleClient
Imports System.Web
Imports System.Web.Security
Imports MySql.Data.MySqlClient

''' <summary>
''' All members are Shared and the class keeps no fields, so every connection, command and
''' transaction comes from a call's arguments or is made within that call.
''' </summary>
Public Class DBComTools

#Region "必備Common設定函數"


    ''' <summary>
    ''' 新增一個connection(會判斷web.config DBCnStr屬性來建立connection)
    ''' </summary>
    ''' <param name="parDBAppSettingName">自定義的DB appSetting索引名稱( 例如：TestDBCnStr 表示從 <add key="TestDBCnStr" value="xxxxx" /> 取值 </param>
    Public Shared Function NewCn(Optional ByVal parDBAppSettingName As String = Nothing) As DbConnection


        ' The connection is built from two settings: the connection string, searched for below,
        ' and the provider, read from DBType at the end.
        Dim vDBCnStr As String = ""


        Dim vDBType As String

        ' 優先從自定義的index搜尋
        If (parDBAppSettingName <> Nothing) Then
            Try

                ' ConnectionStrings returns Nothing for an unknown name, so reading
                ' .ConnectionString throws; the empty Catch turns that into "not found" and the
                ' search goes on.
                vDBCnStr = ConfigurationManager.ConnectionStrings(parDBAppSettingName).ConnectionString

            Catch ex As Exception

            End Try
            ' A connection-string entry that exists but is empty also falls through to the app
            ' setting of the same name.
            If (vDBCnStr = Nothing) Then
                Try

                    vDBCnStr = ConfigurationManager.AppSettings(parDBAppSettingName)

                Catch ex As Exception

                End Try
            End If
        End If




        ' The fallback keys are tried in a fixed order and the first non-empty value wins:
        ' connection strings SqlDBCn then SqlDBConnStr, then app settings SqlDBConnStr,
        ' SqlDBConnStr.ConnectionString and DBCnStr. A custom name that finds nothing still falls
        ' through to them.
        If (vDBCnStr = Nothing) Then
            Try

                vDBCnStr = ConfigurationManager.ConnectionStrings("SqlDBCn").ConnectionString

            Catch ex As Exception

            End Try
        End If


        If (vDBCnStr = Nothing) Then
            Try

                vDBCnStr = ConfigurationManager.ConnectionStrings("SqlDBConnStr").ConnectionString

            Catch ex As Exception

            End Try
        End If


        If (vDBCnStr = Nothing) Then
            Try

                vDBCnStr = ConfigurationManager.AppSettings("SqlDBConnStr")

            Catch ex As Exception

            End Try
        End If
        If (vDBCnStr = Nothing) Then
            Try

                vDBCnStr = ConfigurationManager.AppSettings("SqlDBConnStr.ConnectionString")

            Catch ex As Exception

            End Try
        End If

        Try
            If (vDBCnStr = Nothing) Then
                vDBCnStr = ConfigurationManager.AppSettings("DBCnStr")
            End If
        Catch ex As Exception

        End Try



        ' Appending "" turns a missing DBType into an empty string, so LCase and Select Case still
        ' work; an empty or unrecognised value reaches Case Else.
        vDBType = ConfigurationManager.AppSettings("DBType") & ""

        ' The match ignores case: DBType "MYSQL" becomes "mysql", equals LCase("MySql"), and a
        ' MySqlConnection is returned.
        Select Case LCase(vDBType)
            Case LCase("MSSql")
                Return New SqlConnection(vDBCnStr)

            Case LCase("OleDb")
                Return New OleDb.OleDbConnection(vDBCnStr)

            Case LCase("Oracle")
                Return New OracleConnection(vDBCnStr)

            Case LCase("ADO")
                Return New SqlConnection(vDBCnStr)

            Case LCase("MySql")
                Return New MySqlConnection(vDBCnStr)

            Case Else
                Return New SqlConnection(vDBCnStr)
        End Select


    End Function



    ''' <summary>
    ''' Releases a connection and, through ByRef, sets the caller's variable to Nothing. Returns
    ''' False when Close or Dispose throws, and True otherwise, including when parCn is already
    ''' Nothing.
    ''' </summary>
    Public Shared Function CloseCn(ByRef parCn As DbConnection) As Boolean

        Try

            If parCn IsNot Nothing Then
                parCn.Dispose()
                parCn.Close()
                parCn = Nothing
            End If

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function


#End Region


#Region "DataTable"

    ''' <summary>
    ''' Fills a DataTable from SQL text. When parCn is Nothing, a connection from NewCn is used and
    ''' closed in the Finally even if Fill throws. CloseCn then writes Nothing back into the
    ''' caller's variable. A caller's connection is used as given, and parTrans is attached
    ''' unchanged.
    ''' </summary>
    Public Shared Function GetDBTable(ByVal parSQLTxt As String, Optional ByVal Params As DBBaseTool.ParameterCollection = Nothing, Optional ByRef parCn As DbConnection = Nothing, Optional ByRef parTrans As DbTransaction = Nothing) As DataTable


        Dim vIsNewCn As Boolean

        If (parCn Is Nothing) Then
            parCn = NewCn()
            vIsNewCn = True
        Else
            vIsNewCn = False
        End If

        Dim vObjDt As New DataTable
        Dim vObjDa As DbDataAdapter
        Dim vSqlDbType As String

        ' The adapter class must match the connection class; GetDataAdapter throws for any
        ' connection class it does not know.
        vObjDa = GetDataAdapter(parCn, parSQLTxt)

        With vObjDa
            With .SelectCommand
                .CommandText = parSQLTxt
                .Connection = parCn
                .Transaction = parTrans
                ' Parameters are moved into this command's collection as they are. The MySql
                ' branch types each item as MySqlParameter, so a parameter of another type raises
                ' an InvalidCastException there.
                If Params IsNot Nothing Then
                    vSqlDbType = ConfigurationManager.AppSettings("DBType") & ""
                    Select Case LCase(vSqlDbType)
                        ' A missing DBType and ADO give a SqlConnection too (NewCn).
                        Case LCase("MSSql"), LCase("ADO"), ""
                            ' With SqlClient a parameter object can belong to only one command's
                            ' collection at a time, so adding one still held by another command
                            ' raises an ArgumentException.
                            For Each vCrObjPar As DbParameter In Params
                                .Parameters.Add(vCrObjPar)
                            Next
                        Case LCase("OleDb")
                            For Each vCrObjPar As DbParameter In Params
                                .Parameters.Add(vCrObjPar)
                            Next
                        Case LCase("Oracle")
                            For Each vCrObjPar As DbParameter In Params
                                .Parameters.Add(vCrObjPar)
                            Next
                        Case LCase("ADO")

                        Case LCase("MySql")
                            For Each vCrObjPar As MySqlParameter In Params
                                .Parameters.Add(vCrObjPar)
                            Next
                        Case Else
                            ' Any other DBType gives a SqlConnection (NewCn).
                            For Each vCrObjPar As DbParameter In Params
                                .Parameters.Add(vCrObjPar)
                            Next

                    End Select

                End If
            End With



            ' Any exception from DBBaseTool.WriteToFile is swallowed, so that call never stops the
            ' query.
            Try
                DBBaseTool.WriteToFile(.SelectCommand.CommandText, .SelectCommand)
            Catch ex As Exception

            End Try

            ' Fill closes only connections it opened itself, so a caller's closed connection
            ' opened here stays open after the call.
            If parCn.State = ConnectionState.Closed Then
                parCn.Open()
            End If

            Try
                .Fill(vObjDt)
            Finally
                If vIsNewCn Then CloseCn(parCn)
            End Try

        End With

        Return vObjDt

    End Function

    ''' <summary>
    ''' Fills a DataTable from a prepared command, keeping its text, parameters and transaction. A
    ''' command without a connection gets one from NewCn, which is closed afterwards. Because VB
    ''' writes a property passed ByRef back, parCm.Connection is Nothing when this returns.
    ''' </summary>
    Public Shared Function GetDBTable(ByRef parCm As DbCommand) As DataTable
        Dim vObjDa As DbDataAdapter
        Dim vIsNewCn As Boolean
        Dim vDt As DataTable
        With parCm
            If .Connection Is Nothing Then
                .Connection = NewCn()
                vIsNewCn = True
            Else
                vIsNewCn = False
            End If

            If .Connection.State <> ConnectionState.Open Then .Connection.Open()

            ' No text is passed because SelectCommand is replaced by parCm just below.
            vObjDa = GetDataAdapter(.Connection, Nothing)

            With vObjDa
                .SelectCommand = parCm

                .SelectCommand.Transaction = parCm.Transaction

                vDt = New DataTable

                Try

                    DBBaseTool.WriteToFile(.SelectCommand.CommandText, .SelectCommand)

                Catch ex As Exception

                End Try
                Try
                    .Fill(vDt)
                Finally
                    If vIsNewCn Then CloseCn(parCm.Connection)
                End Try

            End With

        End With

        Return vDt
    End Function

#End Region


#Region "DataRow"

    ''' <summary>
    ''' Handles the connection like the text form of GetDBTable, but adds every item as a
    ''' DbParameter whatever DBType says. Only the first row of the filled table is returned, and a
    ''' query with no rows gives Nothing. The whole result set is still read into the table.
    ''' </summary>
    Public Shared Function GetDBRow(ByVal parSQLTxt As String, Optional ByVal Params As DBBaseTool.ParameterCollection = Nothing, Optional ByRef parCn As DbConnection = Nothing, Optional ByRef parTrans As DbTransaction = Nothing) As DataRow

        Dim vIsNewCn As Boolean

        If (parCn Is Nothing) Then
            parCn = NewCn()
            vIsNewCn = True
        Else
            vIsNewCn = False
        End If


        Dim vObjDt As New DataTable
        Dim vObjDa As DbDataAdapter

        vObjDa = GetDataAdapter(parCn, parSQLTxt)

        With vObjDa
            With .SelectCommand
                .CommandText = parSQLTxt
                .Connection = parCn
                .Transaction = parTrans
                If Params IsNot Nothing Then
                    For Each vCrObjPar As DbParameter In Params
                        .Parameters.Add(vCrObjPar)
                    Next
                End If
            End With
            Try

                DBBaseTool.WriteToFile(.SelectCommand.CommandText, .SelectCommand)

            Catch ex As Exception

            End Try
            If parCn.State = ConnectionState.Closed Then
                parCn.Open()
            End If

            Try
                .Fill(vObjDt)
            Finally
                If vIsNewCn Then CloseCn(parCn)
            End Try

        End With

        ' For a query returning three rows, Rows.Count is 3 and row 0 is returned; that row stays
        ' attached to its DataTable.
        If (vObjDt.Rows.Count > 0) Then
            Return vObjDt.Rows(0)
        Else
            Return Nothing
        End If

    End Function


    ''' <summary>
    ''' Command form of GetDBRow. As with the command form of GetDBTable, a connection created here
    ''' is closed and parCm.Connection is written back as Nothing. Returns row 0, or Nothing when
    ''' there are no rows.
    ''' </summary>
    Public Shared Function GetDBRow(ByRef parCm As DbCommand) As DataRow
        Dim vObjDa As DbDataAdapter
        Dim vIsNewCn As Boolean
        Dim vDt As DataTable
        With parCm
            If .Connection Is Nothing Then
                .Connection = NewCn()
                vIsNewCn = True
            Else
                vIsNewCn = False
            End If

            If .Connection.State <> ConnectionState.Open Then .Connection.Open()

            vObjDa = GetDataAdapter(.Connection, Nothing)

            With vObjDa
                .SelectCommand = parCm

                .SelectCommand.Transaction = parCm.Transaction

                vDt = New DataTable

                Try

                    DBBaseTool.WriteToFile(.SelectCommand.CommandText, .SelectCommand)

                Catch ex As Exception

                End Try
                Try
                    .Fill(vDt)
                Finally
                    If vIsNewCn Then CloseCn(parCm.Connection)
                End Try

            End With

        End With
        If (vDt.Rows.Count > 0) Then
            Return vDt.Rows(0)
        Else
            Return Nothing
        End If

    End Function

#End Region

#Region "DataScalar"

    ''' <summary>
    ''' Runs ExecuteScalar, which returns the first column of the first row: Nothing when there are
    ''' no rows, DBNull.Value when that cell is null. A connection created here is closed and the
    ''' local command disposed afterwards. With a caller's connection, that connection stays open
    ''' and the command is not disposed.
    ''' </summary>
    Public Shared Function GetDBVal(ByVal parSQLTxt As String, Optional ByVal Params As DBBaseTool.ParameterCollection = Nothing, Optional ByRef parCn As DbConnection = Nothing, Optional ByRef parTrans As DbTransaction = Nothing) As Object


        Dim vIsNewCn As Boolean

        If (parCn Is Nothing) Then
            parCn = NewCn()
            vIsNewCn = True
        Else
            vIsNewCn = False
        End If

        ' The connection is opened before the command runs, because ExecuteScalar, unlike Fill,
        ' does not open a closed connection itself.
        If parCn.State <> ConnectionState.Open Then
            parCn.Open()
        End If

        ' GetDBCommand only picks the provider's command class; the command is bound to the
        ' connection on the lines that follow.
        Dim vObjCm As DbCommand = GetDBCommand(parCn)
        With vObjCm
            .CommandText = parSQLTxt
            .Connection = parCn
            .Transaction = parTrans

            If Params IsNot Nothing Then
                For Each vCrObjPar As DbParameter In Params
                    .Parameters.Add(vCrObjPar)
                Next
            End If
        End With


        Try

            DBBaseTool.WriteToFile(vObjCm.CommandText, vObjCm)


        Catch ex As Exception

        End Try

        Dim vCrObj As Object
        Try
            vCrObj = vObjCm.ExecuteScalar()
        Finally
            If vIsNewCn Then
                CloseCn(parCn)
                vObjCm.Dispose()
            End If
        End Try

        Return vCrObj


    End Function

    ''' <summary>
    ''' When the command had no connection, both the new connection and parCm itself are disposed
    ''' afterwards, so the caller cannot reuse that command. When it already had a connection,
    ''' nothing is closed. UpdateData, InsertData and DeleteData run their SQL through this
    ''' overload.
    ''' </summary>
    Public Shared Function GetDBVal(ByRef parCm As DbCommand) As Object
        Dim vIsNewCn As Boolean
        Dim vCrObj As Object

        With parCm
            If .Connection Is Nothing Then
                .Connection = NewCn()
                vIsNewCn = True
            Else
                vIsNewCn = False
            End If

            If .Connection.State <> ConnectionState.Open Then .Connection.Open()

            Try

                DBBaseTool.WriteToFile(.CommandText, parCm)


            Catch ex As Exception

            End Try

            Try
                vCrObj = .ExecuteScalar()
            Finally
                If vIsNewCn Then
                    CloseCn(parCm.Connection)
                    parCm.Dispose()
                End If
            End Try

        End With

        Return vCrObj
    End Function
#End Region

#Region "執行"

    ''' <summary>
    ''' Runs ExecuteNonQuery and returns its count of affected rows. Opening, parameters and cleanup
    ''' follow the text form of GetDBVal.
    ''' </summary>
    Public Shared Function GetDBExec(ByVal parSQLTxt As String, Optional ByVal Params As DBBaseTool.ParameterCollection = Nothing, Optional ByRef parCn As DbConnection = Nothing, Optional ByRef parTrans As DbTransaction = Nothing) As Integer

        Dim vIsNewCn As Boolean
        Dim vCrObj As Object

        If (parCn Is Nothing) Then
            parCn = NewCn()
            vIsNewCn = True
        Else
            vIsNewCn = False
        End If

        If parCn.State <> ConnectionState.Open Then
            parCn.Open()
        End If

        Dim vObjCm As DbCommand = GetDBCommand(parCn)
        With vObjCm
            .CommandText = parSQLTxt
            .Connection = parCn
            .Transaction = parTrans
        End With
        If Params IsNot Nothing Then
            For Each vObjParam As DbParameter In Params
                vObjCm.Parameters.Add(vObjParam)
            Next
        End If

        Try

            DBBaseTool.WriteToFile(vObjCm.CommandText, vObjCm)


        Catch ex As Exception

        End Try

        Try
            vCrObj = vObjCm.ExecuteNonQuery()
        Finally
            If vIsNewCn Then
                CloseCn(parCn)
                vObjCm.Dispose()
            End If
        End Try

        ' vCrObj holds the boxed Integer from ExecuteNonQuery, and CInt unboxes it.
        Return CInt(vCrObj)
    End Function

    ''' <summary>
    ''' Command form of GetDBExec. Like the command form of GetDBVal, it disposes parCm when it had
    ''' to create the connection.
    ''' </summary>
    Public Shared Function GetDBExecNonQuery(ByRef parCm As DbCommand) As Integer
        Dim vIsNewCn As Boolean
        Dim vCrObj As Object
        With parCm
            If .Connection Is Nothing Then
                .Connection = NewCn()
                vIsNewCn = True
            Else
                vIsNewCn = False
            End If

            If .Connection.State <> ConnectionState.Open Then .Connection.Open()

            Try

                DBBaseTool.WriteToFile(.CommandText, parCm)


            Catch ex As Exception


            End Try

            Try
                vCrObj = .ExecuteNonQuery()
            Finally
                If vIsNewCn Then
                    CloseCn(parCm.Connection)
                    parCm.Dispose()
                End If
            End Try

        End With

        Return CInt(vCrObj)
    End Function

#End Region

#Region "原Sql Tools"

    ''' <summary>
    ''' Builds, but does not run, a text command of the provider matching parCn, holding the given
    ''' parameters and bound to parCn and parTrans. parCn must be set, because GetDBCommand throws
    ''' when no TypeOf test matches Nothing. The connection is not opened here.
    ''' </summary>
    Public Shared Function CreateSqlCommand(ByVal parSql As String, ByVal parameters As IDataParameter(), Optional ByRef parCm As DbCommand = Nothing, Optional ByRef parCn As DbConnection = Nothing, Optional ByRef parTrans As DbTransaction = Nothing) As DbCommand

            Dim vObjCm As DbCommand = GetDBCommand(parCn)

            If (parameters IsNot Nothing) Then
                For Each vCrPar As IDataParameter In parameters
                    vObjCm.Parameters.Add(vCrPar)
                Next
            End If

            With vObjCm
                .CommandText = parSql
                .CommandType = Data.CommandType.Text
                .Transaction = parTrans
                .Connection = parCn
            End With

            Return vObjCm

        End Function

        ''' <summary>
        ''' Same as the array form, but takes the parameters from a DBBaseTool.ParameterCollection.
        ''' </summary>
        Public Shared Function CreateSqlCommand(ByVal parSql As String, ByVal parParams As DBBaseTool.ParameterCollection, Optional ByRef parCm As DbCommand = Nothing, Optional ByRef parCn As DbConnection = Nothing, Optional ByRef parTrans As DbTransaction = Nothing) As DbCommand

            Dim vObjCm As DbCommand = GetDBCommand(parCn)


            If (parParams IsNot Nothing) Then
                For Each vCrPar As IDataParameter In parParams
                    vObjCm.Parameters.Add(vCrPar)
                Next
            End If

            With vObjCm
                .CommandText = parSql
                .CommandType = Data.CommandType.Text
                .Transaction = parTrans
                .Connection = parCn
            End With

            Return vObjCm

        End Function

    ''' <summary>
    ''' When parCm is Nothing, creates a connection if needed, opens it when closed and creates a
    ''' text command on it; a command already given is left untouched. Returns True only when it
    ''' created the command. This overload never starts a transaction.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parCm As DbCommand, ByRef parCn As DbConnection) As Boolean

        Dim vIsNewTrans As Boolean = False

        If parCm Is Nothing Then
            If parCn Is Nothing Then parCn = NewCn()
            If parCn.State = ConnectionState.Closed Then parCn.Open()
            parCm = parCn.CreateCommand()
            parCm.CommandType = CommandType.Text
            parCm.Connection = parCn
            vIsNewTrans = True
        End If

        Return vIsNewTrans

    End Function

    ''' <summary>
    ''' Covers three cases. With no command and no transaction, it opens or creates the connection,
    ''' begins a transaction and binds a new command to it, returning True so the caller commits or
    ''' rolls back. With a transaction but no command, it builds the command on that transaction's
    ''' connection and returns False. A given command leaves everything untouched and returns False.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parCm As DbCommand, ByRef parTrans As DbTransaction, ByRef parCn As DbConnection) As Boolean

        Dim vIsNewTrans As Boolean = False

        If parCm Is Nothing Then
            If parTrans Is Nothing Then
                If parCn Is Nothing Then parCn = NewCn()
                If parCn.State = ConnectionState.Closed Then parCn.Open()
                parCm = parCn.CreateCommand()
                parCm.CommandType = CommandType.Text
                parTrans = parCn.BeginTransaction()
                parCm.Connection = parCn
                parCm.Transaction = parTrans
                vIsNewTrans = True
            Else
                ''若通過parTrans 抓Connection建立命令模式時，可不判斷Connection 狀態。
                parCm = parTrans.Connection.CreateCommand()
                parCm.CommandType = CommandType.Text
                parCm.Connection = parTrans.Connection
                parCm.Transaction = parTrans
            End If
        Else

        End If

        Return vIsNewTrans

    End Function

    ''' <summary>
    ''' Handles the same three cases as the overload above. It then sets CommandText when parSqlTxt
    ''' is not empty. When a collection is given, it clears the command's parameters and adds these
    ''' instead, so a reused command carries only this call's parameters.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parCm As DbCommand, ByRef parTrans As DbTransaction, ByRef parCn As DbConnection, ByVal parObjParams As DBBaseTool.ParameterCollection, Optional ByVal parSqlTxt As String = Nothing) As Boolean

        Dim vIsNewTrans As Boolean = False

        If parCm Is Nothing Then
            If parTrans Is Nothing Then
                If parCn Is Nothing Then parCn = NewCn()
                If parCn.State = ConnectionState.Closed Then parCn.Open()
                parCm = parCn.CreateCommand()
                parCm.CommandType = CommandType.Text
                parTrans = parCn.BeginTransaction()
                parCm.Connection = parCn
                parCm.Transaction = parTrans
                vIsNewTrans = True
            Else
                parCm = parTrans.Connection.CreateCommand()
                parCm.CommandType = CommandType.Text
                parCm.Connection = parTrans.Connection
                parCm.Transaction = parTrans
            End If
        Else

        End If

        ' An empty parSqlTxt compares equal to Nothing in VB, so it also keeps the command's
        ' existing text.
        If parSqlTxt <> Nothing Then
            parCm.CommandText = parSqlTxt
        End If

        If parObjParams IsNot Nothing Then
            parCm.Parameters.Clear()
            For Each vCrPar As IDataParameter In parObjParams
                parCm.Parameters.Add(vCrPar)
            Next
        End If


        Return vIsNewTrans

    End Function

    ''' <summary>
    ''' Same as the overload above, but takes the parameters as an IDataParameter array.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parCm As DbCommand, ByRef parTrans As DbTransaction, ByRef parCn As DbConnection, ByVal parObjParameters As IDataParameter(), Optional ByVal parSqlTxt As String = Nothing) As Boolean

        Dim vIsNewTrans As Boolean = False

        If parCm Is Nothing Then
            If parTrans Is Nothing Then
                If parCn Is Nothing Then parCn = NewCn()
                If parCn.State = ConnectionState.Closed Then parCn.Open()
                parCm = parCn.CreateCommand()
                parTrans = parCn.BeginTransaction()
                With parCm
                    .CommandType = CommandType.Text
                    .Connection = parCn
                    .Transaction = parTrans
                End With

                vIsNewTrans = True
            Else
                parCm = parTrans.Connection.CreateCommand()
                With parCm
                    .CommandType = CommandType.Text
                    .Connection = parTrans.Connection
                    .Transaction = parTrans
                End With
            End If
        Else

        End If

        If parSqlTxt <> Nothing Then
            parCm.CommandText = parSqlTxt
        End If

        If parObjParameters IsNot Nothing Then
            parCm.Parameters.Clear()
            For Each vCrPar As IDataParameter In parObjParameters
                parCm.Parameters.Add(vCrPar)
            Next
        End If


        Return vIsNewTrans

    End Function

#End Region

#Region "N98側提供 - 更新、新增、刪除、指令"

    ''' <summary>
    ''' 更新資料數據
    ''' </summary>
    ''' <param name="parTableName">目標表格名稱</param>
    ''' <param name="parObjParams">--------------------------------------------------------------------------------------
    ''' !!!注意!!!</param>
    ''' <returns>'Y'=成功</returns>
    Public Shared Function UpdateData(ByVal parTableName As String, ByVal parObjParams As DBBaseTool.ParameterCollection, Optional ByRef parCm As DbCommand = Nothing, Optional ByRef parCn As DbConnection = Nothing, Optional ByRef parTrans As DbTransaction = Nothing) As String

        ' The returned flag is the sign that this call owns the transaction. It drives the commit,
        ' rollback and cleanup below, so a command or transaction supplied by the caller is never
        ' committed or closed here, and a connection supplied by the caller stays open.
        Dim blnNewCn As Boolean = parCn Is Nothing
        Dim vIsNewTrans As Boolean = CheckConnection(parCm, parTrans, parCn)

        ' The SQL is built from parameter names. A name starting with "@parOld" becomes a Where
        ' key with that prefix removed; any other name has "@par" removed and becomes a Set
        ' column. For example, @parName and @parOldID on table T give " Update T Set ", a line
        ' break, then "Name=@parName Where ID=@parOldID". Each parameter is appended after any
        ' parCm already holds.
        Dim vColumnInfo As String = ""
        Dim vColumnValue As String = ""
        Dim vWhereInfo As String = ""
        For Each vCrParam As DbParameter In parObjParams
            ' IndexOf = 0 means the prefix must start the name; a name with "@parOld" elsewhere is
            ' treated as a Set column.
            If vCrParam.ParameterName.IndexOf("@parOld") = 0 Then
                If vWhereInfo <> "" Then

                    vWhereInfo += " And "
                End If

                ''!!!VALMEVAN Server端特殊參數格式設定(增加"@parOld"前綴，標示為Key Column)
                vWhereInfo += vCrParam.ParameterName.Replace("@parOld", "") & "=" & vCrParam.ParameterName
            Else

                If vColumnValue <> "" Then

                    vColumnValue += ", "
                End If

                ' Items after the first are joined with ", ": adding @parQty to the example gives
                ' "Name=@parName, Qty=@parQty".
                vColumnValue += vCrParam.ParameterName.Replace("@par", "") & "=" & vCrParam.ParameterName
            End If


            parCm.Parameters.Add(vCrParam)
        Next

        Try
            ''!!!VALMEVAN Server端，數據表進行更新必順要含有keyColumn才能更新數據
            If vWhereInfo = "" Then
                ' The exception goes through the Catch below, which rolls back only a transaction
                ' this call began and then rethrows. Parameters already added stay on parCm.
                Throw New Exception("並未指定條件參數。")
            End If

            Dim vSqlTxt As String = " Update " _
                                  & parTableName & " Set " & vbCrLf _
                                  & vColumnValue _
                                  & " Where " & vWhereInfo

            With parCm
                .CommandText = vSqlTxt
                .CommandType = CommandType.Text
            End With

            ' Runs through the command form of GetDBVal. parCm already has a connection from
            ' CheckConnection or the caller, so GetDBVal neither closes it nor disposes parCm. The
            ' affected-row count is not read, so an update that matches no row still returns "Y".
            GetDBVal(parCm)
            If vIsNewTrans Then
                parTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            ' Every failure reaches the caller as an exception, so "Y" is the only value ever
            ' returned.
            If vIsNewTrans Then
                parTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            If vIsNewTrans Then
                parCm.Dispose()
                ' blnNewCn matters only inside this branch. With a caller's command or transaction
                ' and no parCn, blnNewCn is True, yet nothing is closed, since that connection
                ' belongs to the caller.
                If blnNewCn Then
                    parCn.Close()
                    parCn.Dispose()
                End If
            End If
        End Try

    End Function


    ''' <summary>
    ''' 新增資料數據
    ''' </summary>
    ''' <param name="parTableName">目標表格名稱</param>
    ''' <param name="parObjParams">--------------------------------------------------------------------------------------
    ''' !!!注意!!!</param>
    ''' <returns>'Y'=成功</returns>
    Public Shared Function InsertData(ByVal parTableName As String, ByVal parObjParams As DBBaseTool.ParameterCollection, Optional ByRef parCm As DbCommand = Nothing, Optional ByRef parCn As DbConnection = Nothing, Optional ByRef parTrans As DbTransaction = Nothing) As String

        ' Uses the same ownership handling as UpdateData: CheckConnection's result decides commit,
        ' rollback and cleanup, and the connection is closed only if parCn came in as Nothing.
        Dim blnNewCn As Boolean = parCn Is Nothing
        Dim vIsNewTrans As Boolean = CheckConnection(parCm, parTrans, parCn)

        Dim vColumnInfo As String = ""
        Dim vColumnValue As String = ""
        ' Every parameter, in collection order, becomes both a column (its name with "@par"
        ' removed) and a value placeholder. For example, @parID and @parName on table T give "
        ' Insert Into  T ( ID, Name )  ", a line break, then " Values (  @parID, @parName )". No
        ' key is required, and an empty collection yields empty column and value lists.
        For Each vCrParam As DbParameter In parObjParams
            If vColumnInfo <> "" Then
                vColumnInfo += ", "
            End If

            vColumnInfo += vCrParam.ParameterName.Replace("@par", "")

            If vColumnValue <> "" Then
                vColumnValue += ", "
            End If

            ''!!!VALMEVAN Server端特殊參數格式設定
            vColumnValue += vCrParam.ParameterName
            parCm.Parameters.Add(vCrParam)

        Next

        Dim vSqlTxt As String = " Insert Into  " _
                              & parTableName & " ( " & vColumnInfo & " )  " & vbCrLf _
                              & " Values (  " & vColumnValue & " )"

        With parCm
            .CommandText = vSqlTxt
            .CommandType = CommandType.Text
        End With

        Try
            ' Runs with ExecuteScalar through GetDBVal; any value it returns is ignored.
            GetDBVal(parCm)

            If vIsNewTrans Then
                parTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If vIsNewTrans Then
                parTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            If vIsNewTrans Then
                parCm.Dispose()
                If blnNewCn Then
                    parCn.Close()
                    parCn.Dispose()
                End If
            End If
        End Try

    End Function

    Public Shared Function DeleteData(ByVal parTableName As String, ByVal parObjParams As DBBaseTool.ParameterCollection, Optional ByRef parCm As DbCommand = Nothing, Optional ByRef parCn As DbConnection = Nothing, Optional ByRef parTrans As DbTransaction = Nothing) As String


        ' Uses the same ownership and cleanup handling as UpdateData.
        Dim blnNewCn As Boolean = parCn Is Nothing
        Dim vIsNewTrans As Boolean = CheckConnection(parCm, parTrans, parCn)

        Dim vColumnInfo As String = ""
        Dim vWhereInfo As String = ""
        ' Only "@parOld" names shape the statement. For example, @parOldID on table T gives "
        ' Delete From T Where ID=@parOldID", and keys @parOldA and @parOldB give "A=@parOldA And
        ' B=@parOldB". Every parameter, key or not, is still appended to parCm.
        For Each vCrParam As DbParameter In parObjParams
            If vCrParam.ParameterName.IndexOf("@parOld") = 0 Then
                If vWhereInfo <> "" Then
                    vWhereInfo += " And "
                End If
                ''!!!VALMEVAN Server端特殊參數格式設定(增加"@parOld"前綴，標示為Key Column)
                vWhereInfo += vCrParam.ParameterName.Replace("@parOld", "") & "=" & vCrParam.ParameterName
            Else
                If vColumnInfo <> "" Then
                    vColumnInfo += ", "
                End If

                vColumnInfo += vCrParam.ParameterName.Replace("@par", "") & "=" & vCrParam.ParameterName
            End If


            parCm.Parameters.Add(vCrParam)

        Next

        Try
            ''!!!VALMEVAN Server端，數據表進行更新必順要含有keyColumn才能更新數據
            If vWhereInfo = "" Then
                ' Refusing an empty key list means a Delete with no Where clause is never built or
                ' run.
                Throw New Exception("並未指定條件參數。")
            End If

            Dim vSqlTxt As String = " Delete From " & parTableName & " Where " & vWhereInfo

            With parCm
                .CommandText = vSqlTxt
                .CommandType = CommandType.Text
            End With

            GetDBVal(parCm)
            If vIsNewTrans Then
                parTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If vIsNewTrans Then
                parTrans.Rollback()
                Throw ex
            Else
                Throw ex
            End If
        Finally
            If vIsNewTrans Then
                parCm.Dispose()
                If blnNewCn Then
                    parCn.Close()
                    parCn.Dispose()
                End If
            End If
        End Try

    End Function

#End Region


#Region "Common 最佳化函數"

    ''' <summary>
    ''' Maps the concrete connection class to the matching adapter, built with parSqlTxt as its
    ''' select text and parCn as its connection. It covers the four classes NewCn can return; any
    ''' other class, or Nothing, raises an exception.
    ''' </summary>
    Private Shared Function GetDataAdapter(ByRef parCn As DbConnection, Optional ByVal parSqlTxt As String = Nothing) As DbDataAdapter

        If TypeOf parCn Is SqlConnection Then
            Return New SqlDataAdapter(parSqlTxt, DirectCast(parCn, SqlConnection))
        ElseIf TypeOf parCn Is OleDb.OleDbConnection Then
            Return New OleDb.OleDbDataAdapter(parSqlTxt, DirectCast(parCn, OleDb.OleDbConnection))
        ElseIf TypeOf parCn Is OracleConnection Then
            Return New OracleDataAdapter(parSqlTxt, DirectCast(parCn, OracleConnection))
        ElseIf TypeOf parCn Is MySqlConnection Then
            Return New MySqlDataAdapter(parSqlTxt, DirectCast(parCn, MySqlConnection))
        Else
            Throw New Exception("無法取得DbDataAdapter類型")
        End If

    End Function

    ''' <summary>
    ''' Returns a command of the provider matching parCn, not yet bound to a connection; callers set
    ''' Connection, Transaction and text. Raises an exception for an unknown class or Nothing, as
    ''' GetDataAdapter does.
    ''' </summary>
    Private Shared Function GetDBCommand(ByRef parCn As DbConnection) As DbCommand

        If TypeOf parCn Is SqlConnection Then
            Return New SqlCommand
        ElseIf TypeOf parCn Is OleDb.OleDbConnection Then
            Return New OleDb.OleDbCommand
        ElseIf TypeOf parCn Is OracleConnection Then
            Return New OracleCommand
        ElseIf TypeOf parCn Is MySqlConnection Then
            Return New MySqlCommand
        Else
            Throw New Exception("無法取得DbDataAdapter類型")
        End If

    End Function

#End Region


End Class
