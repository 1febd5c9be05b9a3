' Wraps SqlClient calls so callers can run SQL text or a prepared SqlCommand against SQL Server
' and get back a DataTable, the first DataRow, a scalar, or an affected-row count, with a
' connection opened and closed for them when they pass none. Most public overloads end in a few
' workers: GetDBTableBase, the five-argument GetDBVal and GetDBExec, and their SqlCommand forms.
' These build the command through CreateSqlCommand, hand its text to DBBaseTool.WriteToFile,
' execute it, and release only a connection they created themselves. CheckConnection fills in a
' missing connection, command or transaction for callers that manage their own unit of work.
' UpdateData, InsertData and DeleteData use it to build parameterised statements from parameter
' names, and they commit or roll back when they began the transaction. The connection string,
' command timeout and XACT_ABORT switch are read from DBBaseTool rather than passed in.
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports System.Configuration.ConfigurationManager

''' <summary>
''' Every member is Shared. The only shared field is strXactAbortTxt, which nothing in the class
''' reassigns, so separate calls share a connection or command only when the caller passes the same
''' one.
''' </summary>
Public Class DBSQLTool
    ''' <summary>
    ''' Prefix put in front of Text commands when DBBaseTool.GetXACTABORT() returns True. With SET
    ''' XACT_ABORT ON, SQL Server rolls back the whole transaction on a run-time error instead of
    ''' only the failing statement. It is never added to stored-procedure commands, whose
    ''' CommandText is a procedure name rather than a batch.
    ''' </summary>
    Private Shared strXactAbortTxt As String = " SET XACT_ABORT ON ;" & vbCrLf

#Region "CloseConnection"
    ''' <summary>
    ''' 建立一個新的SQL連線Connection類別
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function NewCn(Optional ByVal parSqlCnName As String = Nothing) As SqlConnection
        Dim strSqlCnString As String = ""

        ' The optional name, Nothing when omitted, goes straight to DBBaseTool.GetConfigCnString,
        ' which chooses the connection string.
        strSqlCnString = DBBaseTool.GetConfigCnString(parSqlCnName)

        ' The connection is returned unopened. Every worker here opens it itself and closes it
        ' through CloseCn only when it created it.
        Return (New SqlConnection(strSqlCnString))
    End Function

    ''' <summary>
    ''' 關閉連線和釋放記憶體
    ''' </summary>
    ''' <param name="parCn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CloseCn(ByRef parCn As SqlConnection) As Boolean
        Try
            ' Releases the connection and sets the caller's variable to Nothing through ByRef, so
            ' a second call with the same variable does nothing and still returns True.
            If Not (parCn Is Nothing) Then
                parCn.Close()
                parCn.Dispose()
                parCn = Nothing
            End If
        Catch e As Exception
            ' An exception from Close or Dispose is swallowed and reported only as False. In that
            ' case the variable is not reset to Nothing.
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' 關閉連線,釋放Command所佔用資源
    ''' </summary>
    ''' <param name="parCn"></param>
    ''' <param name="parCm"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CloseCn(ByRef parCn As SqlConnection, ByRef parCm As SqlCommand) As Boolean
        Try
            ' The command is cancelled and disposed before the connection it runs on is closed, so
            ' nothing on it is left executing when the connection goes.
            If Not (parCm Is Nothing) Then
                parCm.Cancel()
                parCm.Dispose()
                parCm = Nothing
            End If

            If Not (parCn Is Nothing) Then
                parCn.Close()
                parCn.Dispose()
                parCn = Nothing
            End If
        Catch e As Exception
            ' If the command step throws, the connection step is skipped, so the connection can
            ' still be open when False comes back.
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' 關閉連線,釋放Trans所佔用資源
    ''' </summary>
    ''' <param name="parCn"></param>
    ''' <param name="parTrans"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CloseCn(ByRef parCn As SqlConnection, ByRef parTrans As SqlTransaction) As Boolean
        Try
            ' Disposing a SqlTransaction that was neither committed nor rolled back rolls it back.
            ' Callers must Commit before this call if they want the work kept.
            If Not (parTrans Is Nothing) Then
                parTrans.Dispose()
                parTrans = Nothing
            End If

            If Not (parCn Is Nothing) Then
                parCn.Close()
                parCn.Dispose()
                parCn = Nothing
            End If
        Catch e As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' 關閉連線,釋放Command,Trans所佔用資源
    ''' </summary>
    ''' <param name="parCn"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCm"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CloseCn(ByRef parCn As SqlConnection, ByRef parTrans As SqlTransaction, ByRef parCm As SqlCommand) As Boolean
        ' Releases in dependency order: command, then transaction, then connection. Each variable
        ' is set to Nothing after its release, and the first exception ends the sequence with
        ' False.
        Try
            If Not (parCm Is Nothing) Then
                parCm.Cancel()
                parCm.Dispose()
                parCm = Nothing
            End If

            If Not (parTrans Is Nothing) Then
                parTrans.Dispose()
                parTrans = Nothing
            End If

            If Not (parCn Is Nothing) Then
                parCn.Close()
                parCn.Dispose()
                parCn = Nothing
            End If
        Catch e As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' 關閉連線,釋放Command,Trans所佔用資源
    ''' </summary>
    ''' <param name="parCn"></param>
    ''' <param name="parTrans"></param>
    ''' <param name="parCm"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CloseCn(ByRef parCn As SqlConnection, ByRef parCm As SqlCommand, ByRef parTrans As SqlTransaction) As Boolean
        ' Only reorders the arguments for the overload above; the release order stays command,
        ' transaction, connection.
        Return CloseCn(parCn, parTrans, parCm)
    End Function
#End Region

#Region "GetDataTable"
    ''' <summary>
    ''' 取得Table資料
    ''' 請在使用完資料後自行釋放 dt.Dispose() ex: Dim dtTemp As DataTable = GetDBTable(strSql) : dtTemp.Dispose()
    ''' </summary>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Private Shared Function GetDBTableBase(ByVal parSQLTxt As String, ByVal parCommandType As System.Data.CommandType, Optional ByVal Params As System.Data.IDataParameterCollection = Nothing, Optional ByRef parCn As SqlConnection = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing, Optional ByVal parFillWithSchemaFlag As Boolean = False) As DataTable
        Dim SqlCm As SqlCommand = Nothing
        ' The command is built with no connection when parCn is Nothing, and that is what makes
        ' the SqlCommand overload below open and later close its own. Params is converted with
        ' CType to DBBaseTool.ParameterCollection, so it must be Nothing or something that
        ' conversion accepts.
        SqlCm = CreateSqlCommand(parSQLTxt, parCommandType, CType(Params, DBBaseTool.ParameterCollection), SqlCm, parCn, parTrans)

        ' parCn and parTrans are ByRef here but are never assigned, so a connection created
        ' further down does not reach the caller.
        Return GetDBTableBase(SqlCm, parFillWithSchemaFlag)
    End Function

    ''' <summary>
    ''' 取得Table資料
    ''' 請在使用完資料後自行釋放 dt.Dispose() ex: Dim dtTemp As DataTable = GetDBTable(strSql) : dtTemp.Dispose()
    ''' </summary>
    ''' <param name="parSqlCm"></param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Private Shared Function GetDBTableBase(ByRef parSqlCm As SqlCommand, Optional ByVal parFillWithSchemaFlag As Boolean = False) As DataTable
        With parSqlCm
            ' Replaces any timeout the caller put on the command with the configured DBBaseTool
            ' value.
            .CommandTimeout = DBBaseTool.GetCommandTimeOut()
        End With

        Dim blnOpenCnFlag As Boolean = False

        With parSqlCm
            ' blnOpenCnFlag records ownership. Only a connection created here is closed in the
            ' Finally block. A connection that came with the command is opened if needed but left
            ' open for its owner.
            If (.Connection Is Nothing) Then
                .Connection = NewCn()
                blnOpenCnFlag = True
            Else
                blnOpenCnFlag = False
            End If

            ' A caller's connection that arrives closed is opened here and, since it is not owned,
            ' stays open after the query.
            If (.Connection.State <> ConnectionState.Open) Then
                .Connection.Open()
            End If
        End With

        Dim SqlDa As New SqlDataAdapter

        With SqlDa
            ' The adapter reuses the caller's command as its SelectCommand, so the fill runs on
            ' the same connection and transaction.
            .SelectCommand = parSqlCm
            .SelectCommand.Transaction = parSqlCm.Transaction
        End With

        Dim dtTemp As New DataTable

        Try
            ' Logging runs before the query, and any exception from it is swallowed, so a logging
            ' failure never stops the fill.
            DBBaseTool.WriteToFile(SqlDa.SelectCommand.CommandText, SqlDa.SelectCommand)
        Catch ex As Exception

        End Try

        Try
            ' FillSchema first runs a schema-only pass, so the table gets column types, lengths,
            ' AllowDBNull and primary-key information before the rows arrive. This costs an extra
            ' round trip, which the plain GetDBTable overloads avoid.
            If (parFillWithSchemaFlag) Then
                SqlDa.FillSchema(dtTemp, System.Data.SchemaType.Mapped)
            End If

            ' Fill loads the result rows into dtTemp. A query that matches nothing gives a table
            ' with its columns and Rows.Count = 0, not Nothing, which GetDBRowBase relies on.
            SqlDa.Fill(dtTemp)
        Finally
            ' Cleanup runs on both paths, but nothing here catches the exception; it still reaches
            ' the caller after an owned connection is released.
            If (blnOpenCnFlag) Then
                With parSqlCm
                    ' CloseCn takes parSqlCm ByRef. So when the connection was created here, the
                    ' caller's command variable comes back as Nothing from GetDBTable(parSqlCm) and
                    ' GetDBTableWithSchema(parSqlCm), and the command is disposed, also when the
                    ' query fails.
                    CloseCn(.Connection, parSqlCm)
                End With
            End If
        End Try

        ' The caller owns the returned table and should Dispose it. The table holds no open
        ' connection.
        Return dtTemp
    End Function

    ''' <summary>
    ''' 取得Table資料
    ''' 請在使用完資料後自行釋放 dt.Dispose() ex: Dim dtTemp As DataTable = GetDBTable(strSql) : dtTemp.Dispose()
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBTable(ByVal parSQLTxt As String) As DataTable
        ' Each short GetDBTable form fills in Nothing and reaches the four-argument overload,
        ' which fixes CommandType.Text before GetDBTableBase runs.
        Return DBSQLTool.GetDBTable(parSQLTxt, Nothing, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' 取得Table資料
    ''' 請在使用完資料後自行釋放 dt.Dispose() ex: Dim dtTemp As DataTable = GetDBTable(strSql) : dtTemp.Dispose()
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parParams">Sql参数列表</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBTable(ByVal parSQLTxt As String, ByVal parParams As System.Data.IDataParameterCollection) As DataTable
        Return DBSQLTool.GetDBTable(parSQLTxt, parParams, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' 取得Table資料
    ''' 請在使用完資料後自行釋放 dt.Dispose() ex: Dim dtTemp As DataTable = GetDBTable(strSql) : dtTemp.Dispose()
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parCn">Sql连接</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBTable(ByVal parSQLTxt As String, ByRef parCn As SqlConnection) As DataTable
        ' parCn is passed on ByRef, but nothing down the chain assigns it. A Nothing connection
        ' therefore stays Nothing, and the query runs on a temporary connection.
        Return DBSQLTool.GetDBTable(parSQLTxt, Nothing, parCn, Nothing)
    End Function

    ''' <summary>
    ''' 取得Table資料
    ''' 請在使用完資料後自行釋放 dt.Dispose() ex: Dim dtTemp As DataTable = GetDBTable(strSql) : dtTemp.Dispose()
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parParams">Sql参数列表</param>
    ''' <param name="parCn">Sql连接</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBTable(ByVal parSQLTxt As String, ByVal parParams As System.Data.IDataParameterCollection, ByRef parCn As SqlConnection) As DataTable
        Return DBSQLTool.GetDBTable(parSQLTxt, parParams, parCn, Nothing)
    End Function

    ''' <summary>
    ''' (包含有Transaction處理)。
    ''' 取得Table資料
    ''' 請在使用完資料後自行釋放 dt.Dispose() ex: Dim dtTemp As DataTable = GetDBTable(strSql) : dtTemp.Dispose()
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parCommandType">Sql命令类型</param>
    ''' <param name="parParams">Sql参数列表</param>
    ''' <param name="parCn">Sql连接</param>
    ''' <param name="parTrans">Transaction</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBTable(ByVal parSQLTxt As String, ByVal parCommandType As System.Data.CommandType, ByVal parParams As System.Data.IDataParameterCollection, ByRef parCn As SqlConnection, ByRef parTrans As SqlTransaction) As DataTable
        ' When parCn has a pending transaction, parTrans must be that transaction. SqlCommand
        ' refuses to run on a connection with an open transaction unless the command is enlisted
        ' in it.
        Return DBSQLTool.GetDBTableBase(parSQLTxt, parCommandType, parParams, parCn, parTrans)
    End Function

    ''' <summary>
    ''' (包含有Transaction處理)。
    ''' 取得Table資料
    ''' 請在使用完資料後自行釋放 dt.Dispose() ex: Dim dtTemp As DataTable = GetDBTable(strSql) : dtTemp.Dispose()
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parParams">Sql参数列表</param>
    ''' <param name="parCn">Sql连接</param>
    ''' <param name="parTrans">Transaction</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBTable(ByVal parSQLTxt As String, ByVal parParams As System.Data.IDataParameterCollection, ByRef parCn As SqlConnection, ByRef parTrans As SqlTransaction) As DataTable
        Return DBSQLTool.GetDBTable(parSQLTxt, System.Data.CommandType.Text, parParams, parCn, parTrans)
    End Function

    ''' <summary>
    ''' (包含有Transaction處理)。
    ''' 取得Table資料
    ''' 請在使用完資料後自行釋放 dt.Dispose() ex: Dim dtTemp As DataTable = GetDBTable(strSql) : dtTemp.Dispose()
    ''' </summary>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBTable(ByRef parSqlCm As SqlCommand) As DataTable
        ' Unlike the text overloads, this path does not add the XACT_ABORT prefix; the command
        ' text runs exactly as the caller set it.
        Return DBSQLTool.GetDBTableBase(parSqlCm)
    End Function

    ''' <summary>
    ''' 取得Table資料
    ''' 請在使用完資料後自行釋放 dt.Dispose() ex: Dim dtTemp As DataTable = GetDBTable(strSql) : dtTemp.Dispose()
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBTableWithSchema(ByVal parSQLTxt As String) As DataTable
        ' The WithSchema forms differ from GetDBTable only by passing True as the last argument,
        ' which triggers the FillSchema pass.
        Return DBSQLTool.GetDBTableBase(parSQLTxt, System.Data.CommandType.Text, Nothing, Nothing, Nothing, True)
    End Function

    ''' <summary>
    ''' 取得Table資料
    ''' 請在使用完資料後自行釋放 dt.Dispose() ex: Dim dtTemp As DataTable = GetDBTable(strSql) : dtTemp.Dispose()
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parCommandType">Sql命令类型</param>
    ''' <param name="parParams">Sql参数列表</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBTableWithSchema(ByVal parSQLTxt As String, ByVal parCommandType As System.Data.CommandType, ByVal parParams As System.Data.IDataParameterCollection) As DataTable
        Return DBSQLTool.GetDBTableBase(parSQLTxt, parCommandType, parParams, Nothing, Nothing, True)
    End Function

    ''' <summary>
    ''' 取得Table資料
    ''' 請在使用完資料後自行釋放 dt.Dispose() ex: Dim dtTemp As DataTable = GetDBTable(strSql) : dtTemp.Dispose()
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parParams">Sql参数列表</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBTableWithSchema(ByVal parSQLTxt As String, ByVal parParams As System.Data.IDataParameterCollection) As DataTable
        ' Fixes CommandType.Text and goes through the three-argument form, so it never uses a
        ' caller connection or transaction.
        Return DBSQLTool.GetDBTableWithSchema(parSQLTxt, System.Data.CommandType.Text, parParams)
    End Function

    ''' <summary>
    ''' 取得Table資料
    ''' 請在使用完資料後自行釋放 dt.Dispose() ex: Dim dtTemp As DataTable = GetDBTable(strSql) : dtTemp.Dispose()
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parCn">Sql连接</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBTableWithSchema(ByVal parSQLTxt As String, ByRef parCn As SqlConnection) As DataTable
        Return DBSQLTool.GetDBTableBase(parSQLTxt, System.Data.CommandType.Text, Nothing, parCn, Nothing, True)
    End Function

    ''' <summary>
    ''' 取得Table資料
    ''' 請在使用完資料後自行釋放 dt.Dispose() ex: Dim dtTemp As DataTable = GetDBTable(strSql) : dtTemp.Dispose()
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parCommandType">Sql命令类型</param>
    ''' <param name="parParams">Sql参数列表</param>
    ''' <param name="parCn">Sql连接</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBTableWithSchema(ByVal parSQLTxt As String, ByVal parCommandType As System.Data.CommandType, ByVal parParams As System.Data.IDataParameterCollection, ByRef parCn As SqlConnection) As DataTable
        Return DBSQLTool.GetDBTableBase(parSQLTxt, parCommandType, parParams, parCn, Nothing, True)
    End Function

    ''' <summary>
    ''' 取得Table資料
    ''' 請在使用完資料後自行釋放 dt.Dispose() ex: Dim dtTemp As DataTable = GetDBTable(strSql) : dtTemp.Dispose()
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parParams">Sql参数列表</param>
    ''' <param name="parCn">Sql连接</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBTableWithSchema(ByVal parSQLTxt As String, ByVal parParams As System.Data.IDataParameterCollection, ByRef parCn As SqlConnection) As DataTable
        Return DBSQLTool.GetDBTableBase(parSQLTxt, CommandType.Text, parParams, parCn, Nothing, True)
    End Function

    ''' <summary>
    ''' (包含有Transaction處理)。
    ''' 取得Table資料
    ''' 請在使用完資料後自行釋放 dt.Dispose() ex: Dim dtTemp As DataTable = GetDBTable(strSql) : dtTemp.Dispose()
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parCommandType">Sql命令类型</param>
    ''' <param name="parParams">Sql参数列表</param>
    ''' <param name="parCn">Sql连接</param>
    ''' <param name="parTrans">Transaction</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBTableWithSchema(ByVal parSQLTxt As String, ByVal parCommandType As System.Data.CommandType, ByVal parParams As System.Data.IDataParameterCollection, ByRef parCn As SqlConnection, ByRef parTrans As SqlTransaction) As DataTable
        Return DBSQLTool.GetDBTableBase(parSQLTxt, parCommandType, parParams, parCn, parTrans, True)
    End Function

    ''' <summary>
    ''' (包含有Transaction處理)。
    ''' 取得Table資料
    ''' 請在使用完資料後自行釋放 dt.Dispose() ex: Dim dtTemp As DataTable = GetDBTable(strSql) : dtTemp.Dispose()
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parParams">Sql参数列表</param>
    ''' <param name="parCn">Sql连接</param>
    ''' <param name="parTrans">Transaction</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBTableWithSchema(ByVal parSQLTxt As String, ByVal parParams As System.Data.IDataParameterCollection, ByRef parCn As SqlConnection, ByRef parTrans As SqlTransaction) As DataTable
        Return DBSQLTool.GetDBTableBase(parSQLTxt, System.Data.CommandType.Text, parParams, parCn, parTrans, True)
    End Function

    ''' <summary>
    ''' (包含有Transaction處理)。
    ''' 取得Table資料
    ''' 請在使用完資料後自行釋放 dt.Dispose() ex: Dim dtTemp As DataTable = GetDBTable(strSql) : dtTemp.Dispose()
    ''' </summary>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBTableWithSchema(ByRef parSqlCm As SqlCommand) As DataTable
        ' Like GetDBTable(parSqlCm), but the table also carries schema information; the text still
        ' runs without the XACT_ABORT prefix.
        Return DBSQLTool.GetDBTableBase(parSqlCm, True)
    End Function

#End Region

#Region "GetDataRow"
    ''' <summary>
    ''' 取得Row資料
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="Params">Sql參數列</param>
    ''' <param name="parCn">SqlConnection</param>
    ''' <param name="parTrans">SqlTransaction</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBRowBase(ByVal parSQLTxt As String, Optional ByVal Params As System.Data.IDataParameterCollection = Nothing, Optional ByRef parCn As SqlConnection = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing, Optional ByVal parFillWithSchemaFlag As Boolean = False) As DataRow
        Dim dt As DataTable

        ' Both branches call the four-argument table overloads, so the statement always runs as
        ' CommandType.Text. Stored procedures need the SqlCommand form below.
        If (parFillWithSchemaFlag) Then
            dt = GetDBTableWithSchema(parSQLTxt, Params, parCn, parTrans)
        Else
            dt = GetDBTable(parSQLTxt, Params, parCn, parTrans)
        End If

        ' Only the first row is returned; any further rows are loaded and dropped. The row stays
        ' attached to its DataTable through row.Table, so the table is not disposed here. A WHERE
        ' that matches nothing gives Nothing.
        If (Not (dt Is Nothing) AndAlso dt.Rows.Count > 0) Then
            Return (dt.Rows(0))
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' 取得Row資料
    ''' </summary>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBRowBase(ByRef parSqlCm As SqlCommand, Optional ByVal parFillWithSchemaFlag As Boolean = False) As DataRow
        Dim dt As DataTable

        ' The caller's command passes ByRef down to GetDBTableBase. When a connection is made
        ' there, the caller's command variable comes back Nothing from this method too.
        If (parFillWithSchemaFlag) Then
            dt = GetDBTableWithSchema(parSqlCm)
        Else
            dt = GetDBTable(parSqlCm)
        End If

        If (Not (dt Is Nothing) AndAlso dt.Rows.Count > 0) Then
            Return (dt.Rows(0))
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' 取得Row資料
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBRow(ByVal parSQLTxt As String) As DataRow
        ' GetDBRow forms pass False as the schema flag, and GetDBRowWithSchema forms pass True. No
        ' form takes a command type, so text always runs as CommandType.Text.
        Return DBSQLTool.GetDBRowBase(parSQLTxt, Nothing, Nothing, Nothing, False)
    End Function

    ''' <summary>
    ''' 取得Row資料
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parParams">Sql參數列</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBRow(ByVal parSQLTxt As String, ByVal parParams As System.Data.IDataParameterCollection) As DataRow
        Return DBSQLTool.GetDBRowBase(parSQLTxt, parParams, Nothing, Nothing, False)
    End Function

    ''' <summary>
    ''' 取得Row資料
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parCn">SqlConnection</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBRow(ByVal parSQLTxt As String, ByRef parCn As SqlConnection) As DataRow
        Return DBSQLTool.GetDBRowBase(parSQLTxt, Nothing, parCn, Nothing, False)
    End Function

    ''' <summary>
    ''' 取得Row資料
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parParams">Sql參數列</param>
    ''' <param name="parCn">SqlConnection</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBRow(ByVal parSQLTxt As String, ByVal parParams As System.Data.IDataParameterCollection, ByRef parCn As SqlConnection) As DataRow
        Return DBSQLTool.GetDBRowBase(parSQLTxt, parParams, parCn, Nothing, False)
    End Function

    ''' <summary>
    ''' 取得Row資料
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parParams">Sql參數列</param>
    ''' <param name="parCn">SqlConnection</param>
    ''' <param name="parTrans">SqlTransaction</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBRow(ByVal parSQLTxt As String, ByVal parParams As System.Data.IDataParameterCollection, ByRef parCn As SqlConnection, ByRef parTrans As SqlTransaction) As DataRow
        Return DBSQLTool.GetDBRowBase(parSQLTxt, parParams, parCn, parTrans, False)
    End Function

    ''' <summary>
    ''' 取得Row資料
    ''' </summary>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBRow(ByRef parSqlCm As SqlCommand) As DataRow
        Return DBSQLTool.GetDBRowBase(parSqlCm, False)
    End Function

    ''' <summary>
    ''' 取得Row資料
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBRowWithSchema(ByVal parSQLTxt As String) As DataRow
        ' True makes the row's Table carry the keys and column constraints read by FillSchema.
        Return DBSQLTool.GetDBRowBase(parSQLTxt, Nothing, Nothing, Nothing, True)
    End Function

    ''' <summary>
    ''' 取得Row資料
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parParams">Sql參數列</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBRowWithSchema(ByVal parSQLTxt As String, ByVal parParams As System.Data.IDataParameterCollection) As DataRow
        Return DBSQLTool.GetDBRowBase(parSQLTxt, parParams, Nothing, Nothing, True)
    End Function

    ''' <summary>
    ''' 取得Row資料
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parParams">Sql參數列</param>
    ''' <param name="parCn">SqlConnection</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBRowWithSchema(ByVal parSQLTxt As String, ByVal parParams As System.Data.IDataParameterCollection, ByRef parCn As SqlConnection) As DataRow
        Return DBSQLTool.GetDBRowBase(parSQLTxt, parParams, parCn, Nothing, True)
    End Function

    ''' <summary>
    ''' 取得Row資料
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parParams">Sql參數列</param>
    ''' <param name="parCn">SqlConnection</param>
    ''' <param name="parTrans">SqlTransaction</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBRowWithSchema(ByVal parSQLTxt As String, ByVal parParams As System.Data.IDataParameterCollection, ByRef parCn As SqlConnection, ByRef parTrans As SqlTransaction) As DataRow
        Return DBSQLTool.GetDBRowBase(parSQLTxt, parParams, parCn, parTrans, True)
    End Function

    ''' <summary>
    ''' 取得Row資料
    ''' </summary>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBRowWithSchema(ByRef parSqlCm As SqlCommand) As DataRow
        Return DBSQLTool.GetDBRowBase(parSqlCm, True)
    End Function

#End Region

#Region "GetDataValue"
    ''' <summary>
    ''' 取得第一筆資料的第一個欄位資料
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBVal(ByVal parSQLTxt As String) As Object
        ' Each short form fills in Nothing and reaches the four-argument overload, which fixes
        ' CommandType.Text before the worker runs.
        Return DBSQLTool.GetDBVal(parSQLTxt, Nothing, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' 取得第一筆資料的第一個欄位資料
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parParams">Sql參數列</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBVal(ByVal parSQLTxt As String, ByVal parParams As System.Data.IDataParameterCollection) As Object
        Return DBSQLTool.GetDBVal(parSQLTxt, parParams, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' 取得第一筆資料的第一個欄位資料
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parCn">SqlConnection</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBVal(ByVal parSQLTxt As String, ByRef parCn As SqlConnection) As Object
        ' If parCn is Nothing, the worker creates a connection, uses it, and through CloseCn sets
        ' the caller's variable back to Nothing.
        Return DBSQLTool.GetDBVal(parSQLTxt, Nothing, parCn, Nothing)
    End Function

    ''' <summary>
    ''' 取得第一筆資料的第一個欄位資料
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parParams">Sql參數列</param>
    ''' <param name="parCn">SqlConnection</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBVal(ByVal parSQLTxt As String, ByVal parParams As System.Data.IDataParameterCollection, ByRef parCn As SqlConnection) As Object
        Return DBSQLTool.GetDBVal(parSQLTxt, parParams, parCn, Nothing)
    End Function

    ''' <summary>
    ''' 取得第一筆資料的第一個欄位資料
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parCommandType">Sql命令类型</param>
    ''' <param name="Params">Sql參數列</param>
    ''' <param name="parCn">SqlConnection</param>
    ''' <param name="parTrans">SqlTransaction</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBVal(ByVal parSQLTxt As String, ByVal parCommandType As System.Data.CommandType, ByVal Params As System.Data.IDataParameterCollection, ByRef parCn As SqlConnection, ByRef parTrans As SqlTransaction) As Object
        Dim blnOpenCnFlag As Boolean = False

        ' Unlike GetDBTableBase, the connection is settled before the command is built. A
        ' connection made here is written into the caller's ByRef parCn for the duration of the
        ' call.
        If (parCn Is Nothing) Then
            parCn = NewCn()
            blnOpenCnFlag = True
        Else
            blnOpenCnFlag = False
        End If

        ' A caller's closed connection is opened and left open afterwards; only a connection made
        ' here is closed.
        If (parCn.State <> ConnectionState.Open) Then
            parCn.Open()
        End If

        Dim SqlCm As SqlCommand = Nothing
        ' The command comes back already bound to parCn and parTrans, with the configured timeout
        ' and, for Text commands, the XACT_ABORT prefix.
        SqlCm = CreateSqlCommand(parSQLTxt, parCommandType, CType(Params, DBBaseTool.ParameterCollection), SqlCm, parCn, parTrans)

        Try
            ' Any exception from logging is swallowed, so it cannot block the query.
            DBBaseTool.WriteToFile(SqlCm.CommandText, SqlCm)
        Catch ex As Exception

        End Try

        Dim objResult As Object
        Try
            ' ExecuteScalar returns the first column of the first row. It gives Nothing when there
            ' are no rows and DBNull.Value when that column holds NULL, so callers must check for
            ' both.
            objResult = SqlCm.ExecuteScalar
        Finally
            If (blnOpenCnFlag) Then
                ' With an owned connection, CloseCn disposes the command and connection and sets
                ' parCn to Nothing, so the caller's variable is Nothing again after the call. With
                ' a caller's connection, nothing is closed here.
                CloseCn(parCn, SqlCm)
            End If
        End Try

        Return objResult
    End Function

    ''' <summary>
    ''' 取得第一筆資料的第一個欄位資料
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="Params">Sql參數列</param>
    ''' <param name="parCn">SqlConnection</param>
    ''' <param name="parTrans">SqlTransaction</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBVal(ByVal parSQLTxt As String, ByVal Params As System.Data.IDataParameterCollection, ByRef parCn As SqlConnection, ByRef parTrans As SqlTransaction) As Object
        ' Fixes CommandType.Text; this is the overload the short forms above resolve to.
        Return GetDBVal(parSQLTxt, System.Data.CommandType.Text, Params, parCn, parTrans)
    End Function

    ''' <summary>
    ''' 取得第一筆資料的第一個欄位資料
    ''' </summary>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBVal(ByRef parSqlCm As SqlCommand) As Object
        ' Follows the same steps as GetDBTableBase(parSqlCm): the configured timeout replaces the
        ' caller's, and a connection is made only when the command has none.
        With parSqlCm
            .CommandTimeout = DBBaseTool.GetCommandTimeOut()
        End With

        Dim blnOpenCnFlag As Boolean = False
        Dim objResult As Object

        With parSqlCm
            If (.Connection Is Nothing) Then
                .Connection = NewCn()
                blnOpenCnFlag = True
            Else
                blnOpenCnFlag = False
            End If

            If (.Connection.State <> ConnectionState.Open) Then
                .Connection.Open()
            End If

            Try
                ' Unlike the table path, this step changes the caller's own CommandText by
                ' prepending the prefix. Running the same command object through here twice puts
                ' the prefix in front twice; the repeated SET has the same effect. If GetXACTABORT
                ' or WriteToFile throws, the exception is swallowed and the query still runs.
                If (DBBaseTool.GetXACTABORT() AndAlso .CommandType = CommandType.Text) Then
                    .CommandText = strXactAbortTxt & .CommandText
                End If

                DBBaseTool.WriteToFile(.CommandText, parSqlCm)
            Catch ex As Exception

            End Try

            Try
                ' Same result rules as the text overload: Nothing for no rows, DBNull.Value for a
                ' NULL first column.
                objResult = .ExecuteScalar
            Finally
                If (blnOpenCnFlag) Then
                    ' With an owned connection, CloseCn receives parSqlCm ByRef, so the caller's
                    ' command variable ends as Nothing. The scalar was already stored in objResult
                    ' and is still returned.
                    CloseCn(.Connection, parSqlCm)
                End If
            End Try
        End With

        Return objResult
    End Function
#End Region

#Region "ExecNonQuery"
    ''' <summary>
    ''' Only forwards to GetDBExec. The Obsolete attribute makes the compiler warn at each call
    ''' site.
    ''' </summary>
    <Obsolete("本方法請勿再用，未來不會在更新或修正本函數。請改用GetDBExec含數。")> _
    Public Shared Function GetDBExecNonQuery(ByVal parSQLTxt As String, Optional ByVal Params As System.Data.IDataParameterCollection = Nothing, Optional ByRef parCn As SqlConnection = Nothing, Optional ByRef parTrans As SqlTransaction = Nothing) As Integer
        Return GetDBExec(parSQLTxt, Params, parCn, parTrans)
    End Function

    <Obsolete("本方法請勿再用，未來不會在更新或修正本函數。請改用GetDBExec含數。")> _
    Public Shared Function GetDBExecNonQuery(ByRef parSqlCm As SqlCommand) As Integer
        Return GetDBExec(parSqlCm)
    End Function

    ''' <summary>
    ''' 傳回影響資料的筆數。Return数值为int.
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <returns>Affected影響筆數</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBExec(ByVal parSQLTxt As String) As Integer
        ' Each short form fills in Nothing and reaches the four-argument overload, which sets
        ' CommandType.Text.
        Return DBSQLTool.GetDBExec(parSQLTxt, Nothing, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' 傳回影響資料的筆數。Return数值为int.
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parParams">SQL参数列</param>
    ''' <returns>Affected影響筆數</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBExec(ByVal parSQLTxt As String, ByVal parParams As System.Data.IDataParameterCollection) As Integer
        Return DBSQLTool.GetDBExec(parSQLTxt, parParams, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' 傳回影響資料的筆數。Return数值为int.
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parParams">SQL参数列</param>
    ''' <param name="parCn">Sql连接</param>
    ''' <returns>Affected影響筆數</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBExec(ByVal parSQLTxt As String, ByVal parParams As System.Data.IDataParameterCollection, ByRef parCn As SqlConnection) As Integer
        Return DBSQLTool.GetDBExec(parSQLTxt, parParams, parCn, Nothing)
    End Function

    ''' <summary>
    ''' 傳回影響資料的筆數(包含有Transaction處理)。Return数值为int。
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parCommandType">Sql命令类型</param>
    ''' <param name="parParams">SQL参数列</param>
    ''' <param name="parCn">Sql连接</param>
    ''' <param name="parTrans">Transaction</param>
    ''' <returns>Affected影響筆數</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBExec(ByVal parSQLTxt As String, ByVal parCommandType As System.Data.CommandType, ByVal parParams As System.Data.IDataParameterCollection, ByRef parCn As SqlConnection, ByRef parTrans As SqlTransaction) As Integer
        Dim blnOpenCnFlag As Boolean = False

        ' Ownership depends on whether parCn arrived as Nothing. A connection made here is written
        ' into the caller's variable and cleared again by CloseCn.
        If (parCn Is Nothing) Then
            parCn = NewCn()
            blnOpenCnFlag = True
        Else
            blnOpenCnFlag = False
        End If

        If (parCn.State <> ConnectionState.Open) Then
            parCn.Open()
        End If

        Dim SqlCm As SqlCommand = Nothing
        ' The command comes back bound to parCn and parTrans. When parCn already has a pending
        ' transaction, parTrans has to be that transaction or ExecuteNonQuery throws.
        SqlCm = CreateSqlCommand(parSQLTxt, parCommandType, CType(parParams, DBBaseTool.ParameterCollection), SqlCm, parCn, parTrans)

        Try
            DBBaseTool.WriteToFile(SqlCm.CommandText, SqlCm)
        Catch ex As Exception

        End Try

        Dim objResult As Object
        Try
            ' ExecuteNonQuery returns the number of rows affected by INSERT, UPDATE and DELETE
            ' statements and -1 for other statements. For example, an UPDATE touching 3 rows
            ' returns 3.
            objResult = SqlCm.ExecuteNonQuery
        Finally
            If (blnOpenCnFlag) Then
                ' With an owned connection, CloseCn disposes the command and closes the
                ' connection. Otherwise the command is only cancelled, and the caller's connection
                ' and transaction stay open for further work.
                CloseCn(parCn, SqlCm)
            Else
                SqlCm.Cancel()
            End If
        End Try

        ' objResult holds the Integer from ExecuteNonQuery, so CInt only unboxes it.
        Return CInt(objResult)
    End Function

    ''' <summary>
    ''' 傳回影響資料的筆數(包含有Transaction處理)。Return数值为int。
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parParams">SQL参数列</param>
    ''' <param name="parCn">Sql连接</param>
    ''' <param name="parTrans">Transaction</param>
    ''' <returns>Affected影響筆數</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBExec(ByVal parSQLTxt As String, ByVal parParams As System.Data.IDataParameterCollection, ByRef parCn As SqlConnection, ByRef parTrans As SqlTransaction) As Integer
        Return GetDBExec(parSQLTxt, System.Data.CommandType.Text, parParams, parCn, parTrans)
    End Function

    ''' <summary>
    ''' 傳回影響資料的筆數(包含有Transaction處理)。Return数值为int。
    ''' </summary>
    ''' <param name="parSQLTxt">SQL語法</param>
    ''' <param name="parCn">Sql连接</param>
    ''' <param name="parTrans">Transaction</param>
    ''' <returns>Affected影響筆數</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBExec(ByVal parSQLTxt As String, ByRef parCn As SqlConnection, ByRef parTrans As SqlTransaction) As Integer
        ' Nothing is passed for the parameters, which resolves to the four-argument overload with
        ' CommandType.Text. A given parTrans must belong to parCn, and nothing is committed here.
        Return GetDBExec(parSQLTxt, Nothing, parCn, parTrans)
    End Function

    ''' <summary>
    ''' 傳回影響資料的筆數。Return数值为int.
    ''' </summary>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <returns>Affected影響筆數</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDBExec(ByRef parSqlCm As SqlCommand) As Integer
        With parSqlCm
            .CommandTimeout = DBBaseTool.GetCommandTimeOut()
        End With

        Dim blnOpenCnFlag As Boolean = False
        Dim objResult As Object

        ' Same ownership rule as GetDBVal(parSqlCm): a connection is made, and later closed, only
        ' when the command arrives without one.
        With parSqlCm
            If (.Connection Is Nothing) Then
                .Connection = NewCn()
                blnOpenCnFlag = True
            Else
                blnOpenCnFlag = False
            End If

            If (.Connection.State <> ConnectionState.Open) Then
                .Connection.Open()
            End If

            Try
                ' As in GetDBVal(parSqlCm), the prefix is added to the caller's command text
                ' itself, so reusing the command adds it again.
                If (DBBaseTool.GetXACTABORT() AndAlso .CommandType = CommandType.Text) Then
                    .CommandText = strXactAbortTxt & .CommandText
                End If

                DBBaseTool.WriteToFile(.CommandText, parSqlCm)
            Catch ex As Exception

            End Try

            Try
                objResult = .ExecuteNonQuery
            Finally
                If (blnOpenCnFlag) Then
                    ' With an owned connection, the caller's command variable ends as Nothing
                    ' through CloseCn's ByRef parameter. With the caller's connection, the command
                    ' is left as it is; the text overload cancels its command instead.
                    CloseCn(.Connection, parSqlCm)
                End If
            End Try
        End With

        Return CInt(objResult)
    End Function

    ''' <summary>
    ''' 輸出sqlCommand物件
    ''' </summary>
    ''' <param name="parSqlTxt">SQL語法</param>
    ''' <param name="parCommandType">Sql命令类型</param>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <param name="parSqlCn">SqlConnection</param>
    ''' <param name="parSqlTrans">Trans</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateSqlCommand(ByVal parSqlTxt As String, ByVal parCommandType As System.Data.CommandType, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As SqlCommand

        ' Each call returns a new command. The ByRef parSqlCm argument is neither read nor
        ' assigned, so callers use the return value, as the workers above do with SqlCm =
        ' CreateSqlCommand(...).
        Dim SqlCm As New SqlCommand()
        SqlCm.CommandType = parCommandType
        ' The transaction and connection are only attached; nothing is opened. A Nothing
        ' connection is what makes the SqlCommand workers create one.
        SqlCm.Transaction = parSqlTrans
        SqlCm.Connection = parSqlCn
        SqlCm.CommandTimeout = DBBaseTool.GetCommandTimeOut()

        ' For Text commands with the switch on, the text becomes the prefix, the caller's SQL and
        ' a line break. For example, SELECT 1 becomes SET XACT_ABORT ON; CRLF SELECT 1 CRLF.
        ' Stored-procedure and table-direct commands keep their text unchanged because it names an
        ' object.
        If (DBBaseTool.GetXACTABORT() AndAlso SqlCm.CommandType = CommandType.Text) Then
            SqlCm.CommandText = strXactAbortTxt & parSqlTxt & vbCrLf
        Else
            SqlCm.CommandText = parSqlTxt
        End If

        Return SqlCm
    End Function

    ''' <summary>
    ''' 輸出sqlCommand物件
    ''' </summary>
    ''' <param name="parSqlTxt">SQL語法</param>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <param name="parSqlCn">SqlConnection</param>
    ''' <param name="parSqlTrans">Trans</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateSqlCommand(ByVal parSqlTxt As String, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As SqlCommand
        ' Fixes CommandType.Text; this form attaches no parameters.
        Return CreateSqlCommand(parSqlTxt, System.Data.CommandType.Text, parSqlCm, parSqlCn, parSqlTrans)
    End Function

    ''' <summary>
    ''' 輸出sqlCommand物件
    ''' </summary>
    ''' <param name="parSqlTxt">SQL語法</param>
    ''' <param name="parCommandType">Sql命令类型</param>
    ''' <param name="parameters">SQL参数列</param>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <param name="parSqlCn">SqlConnection</param>
    ''' <param name="parSqlTrans">Trans</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateSqlCommand(ByVal parSqlTxt As String, ByVal parCommandType As System.Data.CommandType, ByVal parameters() As System.Data.IDataParameter, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As SqlCommand

        Dim SqlCm As New SqlCommand()

        ' Each parameter object is added as it is, not copied. A SqlParameter can belong to only
        ' one collection at a time, and SqlParameterCollection accepts only SqlParameter entries,
        ' so every array element must be a SqlParameter not held by another command.
        If (Not (parameters Is Nothing)) Then
            For Each p As System.Data.IDataParameter In parameters
                SqlCm.Parameters.Add(p)
            Next
        End If

        SqlCm.CommandType = parCommandType
        SqlCm.Transaction = parSqlTrans
        SqlCm.Connection = parSqlCn
        SqlCm.CommandTimeout = DBBaseTool.GetCommandTimeOut()

        If (DBBaseTool.GetXACTABORT() AndAlso SqlCm.CommandType = CommandType.Text) Then
            ' Unlike the overload without parameters, no line break is appended after the caller's
            ' text.
            SqlCm.CommandText = strXactAbortTxt & parSqlTxt
        Else
            SqlCm.CommandText = parSqlTxt
        End If

        Return SqlCm
    End Function

    ''' <summary>
    ''' 輸出sqlCommand物件
    ''' </summary>
    ''' <param name="parSqlTxt">SQL語法</param>
    ''' <param name="parameters">SQL参数列</param>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <param name="parSqlCn">SqlConnection</param>
    ''' <param name="parSqlTrans">Trans</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateSqlCommand(ByVal parSqlTxt As String, ByVal parameters() As System.Data.IDataParameter, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As SqlCommand
        Return CreateSqlCommand(parSqlTxt, System.Data.CommandType.Text, parameters, parSqlCm, parSqlCn, parSqlTrans)
    End Function

    ''' <summary>
    ''' 輸出sqlCommand物件
    ''' </summary>
    ''' <param name="parSqlTxt">SQL語法</param>
    ''' <param name="parCommandType">Sql命令类型</param>
    ''' <param name="parParams">SQL参数列</param>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <param name="parSqlCn">SqlConnection</param>
    ''' <param name="parSqlTrans">Trans</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateSqlCommand(ByVal parSqlTxt As String, ByVal parCommandType As System.Data.CommandType, ByVal parParams As DBBaseTool.ParameterCollection, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As SqlCommand
        Dim SqlCm As New SqlCommand()

        ' The GetDBTable, GetDBVal and GetDBExec workers reach this form through their CType
        ' conversion. A Nothing collection gives a command without parameters.
        If (Not (parParams Is Nothing)) Then
            For Each p As IDataParameter In parParams
                SqlCm.Parameters.Add(p)
            Next
        End If

        SqlCm.CommandType = parCommandType
        SqlCm.Transaction = parSqlTrans
        SqlCm.Connection = parSqlCn
        SqlCm.CommandTimeout = DBBaseTool.GetCommandTimeOut()

        If (DBBaseTool.GetXACTABORT() AndAlso SqlCm.CommandType = CommandType.Text) Then
            SqlCm.CommandText = strXactAbortTxt & parSqlTxt
        Else
            SqlCm.CommandText = parSqlTxt
        End If

        Return SqlCm
    End Function

    ''' <summary>
    ''' 輸出sqlCommand物件
    ''' </summary>
    ''' <param name="parSqlTxt">SQL語法</param>
    ''' <param name="parParams">SQL参数列</param>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <param name="parSqlCn">SqlConnection</param>
    ''' <param name="parSqlTrans">Trans</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateSqlCommand(ByVal parSqlTxt As String, ByVal parParams As DBBaseTool.ParameterCollection, Optional ByRef parSqlCm As SqlCommand = Nothing, Optional ByRef parSqlCn As SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlTransaction = Nothing) As SqlCommand
        Return CreateSqlCommand(parSqlTxt, System.Data.CommandType.Text, parParams, parSqlCm, parSqlCn, parSqlTrans)
    End Function

    ''' <summary>
    ''' 檢查有否需要建立Sql連線和設定Command物件和Trans物件
    ''' </summary>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <param name="parSqlCn">SqlConnection</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete("請勿再繼續使用本函數，請改呼叫同名稱但以Connect為第一個的函數")> _
    Public Shared Function CheckConnection(ByRef parSqlCm As SqlCommand, ByRef parSqlCn As SqlConnection) As Boolean
        ' The Obsolete forwarders here only reorder arguments so the connection comes first; they
        ' behave exactly like their target overloads.
        Return CheckConnection(parSqlCn, parSqlCm)
    End Function

    ''' <summary>
    ''' 檢查有否需要建立Sql連線和設定Command物件和Trans物件
    ''' </summary>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <param name="parSqlCn">SqlConnection</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete("請勿再繼續使用本函數，請改呼叫同名稱但以Connect為第一個的函數")> _
    Public Shared Function CheckConnection(ByRef parSqlCm As SqlCommand, ByRef parSqlCn As SqlConnection, ByVal parObjParams As DBBaseTool.ParameterCollection, Optional ByVal parSqlTxt As String = Nothing) As Boolean
        Return CheckConnection(parSqlCn, parSqlCm, parObjParams, parSqlTxt)
    End Function

    ''' <summary>
    ''' 檢查有否需要建立Sql連線和設定Command物件和Trans物件
    ''' </summary>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <param name="parSqlTrans">SqlTransaction</param>
    ''' <param name="parSqlCn">SqlConnection</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete("請勿再繼續使用本函數，請改呼叫同名稱但以Connect為第一個的函數")> _
    Public Shared Function CheckConnection(ByRef parSqlCm As SqlCommand, ByRef parSqlTrans As SqlTransaction, ByRef parSqlCn As SqlConnection) As Boolean
        Return CheckConnection(parSqlCn, parSqlTrans, parSqlCm)
    End Function

    ''' <summary>
    ''' 檢查有否需要建立Sql連線和設定Command物件和Trans物件
    ''' </summary>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <param name="parSqlTrans">SqlTransaction</param>
    ''' <param name="parSqlCn">SqlConnection</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete("請勿再繼續使用本函數，請改呼叫同名稱但以Connect為第一個的函數")> _
    Public Shared Function CheckConnection(ByRef parSqlCm As SqlCommand, ByRef parSqlTrans As SqlTransaction, ByRef parSqlCn As SqlConnection, ByVal parObjParams As DBBaseTool.ParameterCollection, Optional ByVal parSqlTxt As String = Nothing) As Boolean
        Return CheckConnection(parSqlCn, parSqlTrans, parSqlCm, parObjParams, parSqlTxt)
    End Function
    ''' <summary>
    ''' 檢查有否需要建立Sql連線和設定Command物件和Trans物件
    ''' </summary>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <param name="parSqlTrans">SqlTransaction</param>
    ''' <param name="parSqlCn">SqlConnection</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete("請勿再繼續使用本函數，請改呼叫同名稱但以Connect為第一個的函數")> _
    Public Shared Function CheckConnection(ByRef parSqlCm As SqlCommand, ByRef parSqlTrans As SqlTransaction, ByRef parSqlCn As SqlConnection, ByVal parObjParameters() As System.Data.IDataParameter, Optional ByVal parSqlTxt As String = Nothing) As Boolean
        Return CheckConnection(parSqlCn, parSqlTrans, parSqlCm, parObjParameters, parSqlTxt)
    End Function
    ''' <summary>
    ''' 檢查有否需要建立Sql連線和設定Command物件和Trans物件
    ''' </summary>
    ''' <param name="parSqlTrans">SqlTransaction</param>
    ''' <param name="parSqlCn">SqlConnection</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete("請勿再繼續使用本函數，請改呼叫同名稱但以Connect為第一個的函數")> _
    Public Shared Function CheckConnection(ByRef parSqlTrans As SqlTransaction, ByRef parSqlCn As SqlConnection) As Boolean
        ' Resolves to the (connection, transaction) overload, which may open a connection and
        ' begin a transaction.
        Return CheckConnection(parSqlCn, parSqlTrans)
    End Function

    ''' <summary>
    ''' 檢查有否需要建立Sql連線
    ''' </summary>
    ''' <param name="parSqlCn">SqlConnection</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckConnection(ByRef parSqlCn As SqlConnection) As Boolean
        Dim blnNewCn As Boolean = False

        ' Creates but never opens. True means the caller now owns an unopened connection and must
        ' open, close and dispose it.
        If (parSqlCn Is Nothing) Then
            parSqlCn = NewCn()
            blnNewCn = True
        End If

        Return blnNewCn
    End Function

    ''' <summary>
    ''' 檢查有否需要建立Sql連線和設定Command物件和Trans物件
    ''' </summary>
    ''' <param name="parSqlCn">SqlConnection</param>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckConnection(ByRef parSqlCn As SqlConnection, ByRef parSqlCm As SqlCommand) As Boolean
        Dim blnNewCn As Boolean = False

        ' A missing connection is first borrowed from the command. A command that already has one
        ' keeps using it, and the result stays False.
        If (parSqlCn Is Nothing AndAlso Not (parSqlCm Is Nothing)) Then
            parSqlCn = parSqlCm.Connection
        End If

        ' Only a freshly made connection sets the flag, telling the caller it owns that
        ' connection.
        If (parSqlCn Is Nothing) Then
            parSqlCn = NewCn()
            blnNewCn = True
        End If

        ' A command is created only when none was passed, and the connection is opened first. A
        ' command that was passed in is not altered, even when a new connection was made for
        ' parSqlCn.
        If (parSqlCm Is Nothing) Then
            If (parSqlCn.State = ConnectionState.Closed) Then
                parSqlCn.Open()
            End If

            parSqlCm = parSqlCn.CreateCommand()
            parSqlCm.CommandType = CommandType.Text
            parSqlCm.Connection = parSqlCn
        End If

        Return blnNewCn
    End Function

    ''' <summary>
    ''' 檢查有否需要建立Sql連線和設定Command物件和Trans物件
    ''' </summary>
    ''' <param name="parSqlCn">SqlConnection</param>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <param name="parObjParams">SqlParameterCollection</param>
    ''' <param name="parSqlTxt">SQL語法</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckConnection(ByRef parSqlCn As SqlConnection, ByRef parSqlCm As SqlCommand, ByVal parObjParams As DBBaseTool.ParameterCollection, Optional ByVal parSqlTxt As String = Nothing) As Boolean
        Dim blnNewCn As Boolean = False

        If (parSqlCn Is Nothing) Then
            blnNewCn = True
            parSqlCn = NewCn()
        End If

        ' Unlike the two-argument form, the connection is not taken from a passed command. A new
        ' connection is opened only when a command is also created here.
        If (parSqlCm Is Nothing) Then
            If (parSqlCn.State = ConnectionState.Closed) Then
                parSqlCn.Open()
            End If

            parSqlCm = parSqlCn.CreateCommand()
            parSqlCm.CommandType = CommandType.Text
            parSqlCm.Connection = parSqlCn
        End If

        ' The <> Nothing test compares strings, and Nothing equals "" in that comparison, so both
        ' an omitted and an empty text leave CommandText unchanged.
        If (parSqlTxt <> Nothing) Then
            parSqlCm.CommandText = parSqlTxt
        End If

        If (Not (parObjParams Is Nothing)) Then
            ' A non-Nothing collection replaces all existing parameters; passing Nothing keeps the
            ' command's current ones.
            parSqlCm.Parameters.Clear()

            For Each p As IDataParameter In parObjParams
                parSqlCm.Parameters.Add(p)
            Next
        End If

        Return blnNewCn
    End Function

    ''' <summary>
    ''' 檢查有否需要建立Sql連線和設定Command物件和Trans物件
    ''' </summary>
    ''' <param name="parSqlCn">SqlConnection</param>
    ''' <param name="parSqlTrans">SqlTransaction</param>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckConnection(ByRef parSqlCn As SqlConnection, ByRef parSqlTrans As SqlTransaction, ByRef parSqlCm As SqlCommand) As Boolean
        Dim blnNewCnFlag As Boolean = False

        ' True comes only from the branch where neither a command nor a transaction was passed: a
        ' new or given connection is opened, a transaction begun, and a command enlisted in it.
        ' UpdateData and the other writers read True as owning the transaction. The other branches
        ' may still open a connection or begin a transaction but return False.
        If (parSqlCm Is Nothing) Then
            If (parSqlTrans Is Nothing) Then
                If (parSqlCn Is Nothing) Then
                    parSqlCn = NewCn()
                End If

                If (parSqlCn.State = ConnectionState.Closed) Then
                    parSqlCn.Open()
                End If

                parSqlCm = parSqlCn.CreateCommand()
                parSqlCm.CommandType = CommandType.Text
                ' BeginTransaction needs an open connection, which the check above ensures. A
                ' connection allows only one pending transaction, so passing a connection that
                ' already has one, without passing that transaction, makes this call throw.
                parSqlTrans = parSqlCn.BeginTransaction()
                parSqlCm.Connection = parSqlCn
                parSqlCm.Transaction = parSqlTrans

                blnNewCnFlag = True
            Else
                ' With a transaction but no command, the command is built on the transaction's own
                ' connection. That connection is handed back in parSqlCn only when parSqlCn was
                ' Nothing.
                parSqlCm = parSqlTrans.Connection.CreateCommand()
                parSqlCm.CommandType = CommandType.Text
                parSqlCm.Connection = parSqlTrans.Connection
                parSqlCm.Transaction = parSqlTrans

                If (parSqlCn Is Nothing) Then
                    parSqlCn = parSqlTrans.Connection
                End If
            End If
        Else
            If (parSqlCn Is Nothing) Then
                ' Given a command but no connection, the connection comes from the transaction
                ' when there is one. Otherwise a new connection is opened with a new transaction.
                If (parSqlTrans Is Nothing) Then
                    parSqlCn = NewCn()
                    parSqlCn.Open()
                    parSqlTrans = parSqlCn.BeginTransaction()
                Else
                    parSqlCn = parSqlTrans.Connection
                End If

                parSqlCm.Connection = parSqlCn
                parSqlCm.Transaction = parSqlTrans
            Else
                If (parSqlTrans Is Nothing) Then
                    ' An existing command's own transaction is reused before a new one is begun.
                    parSqlTrans = parSqlCm.Transaction
                End If

                If (parSqlTrans Is Nothing) Then
                    If (parSqlCn.State = ConnectionState.Closed) Then
                        parSqlCn.Open()
                    End If
                    parSqlTrans = parSqlCn.BeginTransaction()
                End If

                parSqlCm.Connection = parSqlCn
                parSqlCm.Transaction = parSqlTrans
            End If
        End If

        CheckConnection = blnNewCnFlag
    End Function

    ''' <summary>
    ''' 檢查有否需要建立Sql連線和設定Command物件和Trans物件
    ''' </summary>
    ''' <param name="parSqlCn">SqlConnection</param>
    ''' <param name="parSqlTrans">SqlTransaction</param>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <param name="parObjParams">SqlParameterCollection</param>
    ''' <param name="parSqlTxt">SQL語法</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckConnection(ByRef parSqlCn As SqlConnection, ByRef parSqlTrans As SqlTransaction, ByRef parSqlCm As SqlCommand, ByVal parObjParams As DBBaseTool.ParameterCollection, Optional ByVal parSqlTxt As String = Nothing) As Boolean
        Dim blnNewCnFlag As Boolean = False

        ' When no command is given, the command and transaction are set up as in the
        ' three-argument overload. A command that was passed is used as it stands, with no
        ' connection or transaction attached. Text and parameters are then applied as in the
        ' (connection, command, parameters) form.
        If (parSqlCm Is Nothing) Then
            If (parSqlTrans Is Nothing) Then
                If (parSqlCn Is Nothing) Then
                    parSqlCn = NewCn()
                End If

                If (parSqlCn.State = ConnectionState.Closed) Then
                    parSqlCn.Open()
                End If

                parSqlCm = parSqlCn.CreateCommand()
                parSqlCm.CommandType = CommandType.Text
                parSqlTrans = parSqlCn.BeginTransaction()
                parSqlCm.Connection = parSqlCn
                parSqlCm.Transaction = parSqlTrans

                blnNewCnFlag = True
            Else
                parSqlCm = parSqlTrans.Connection.CreateCommand()
                parSqlCm.CommandType = CommandType.Text
                parSqlCm.Connection = parSqlTrans.Connection
                parSqlCm.Transaction = parSqlTrans

                If (parSqlCn Is Nothing) Then
                    parSqlCn = parSqlTrans.Connection
                End If
            End If
        End If

        If (parSqlTxt <> Nothing) Then
            parSqlCm.CommandText = parSqlTxt
        End If


        If (Not (parObjParams Is Nothing)) Then
            parSqlCm.Parameters.Clear()

            For Each p As IDataParameter In parObjParams
                parSqlCm.Parameters.Add(p)
            Next
        End If

        Return blnNewCnFlag
    End Function

    ''' <summary>
    ''' 檢查有否需要建立Sql連線和設定Command物件和Trans物件
    ''' </summary>
    ''' <param name="parSqlCn">SqlConnection</param>
    ''' <param name="parSqlTrans">SqlTransaction</param>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <param name="parObjParameters">SqlParameter 陣列</param>
    ''' <param name="parSqlTxt">SQL語法</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckConnection(ByRef parSqlCn As SqlConnection, ByRef parSqlTrans As SqlTransaction, ByRef parSqlCm As SqlCommand, ByVal parObjParameters() As System.Data.IDataParameter, Optional ByVal parSqlTxt As String = Nothing) As Boolean
        '若是新建立Trans,則傳True
        Dim blnNewCnFlag As Boolean = False

        If (parSqlCm Is Nothing) Then
            If (parSqlTrans Is Nothing) Then
                If (parSqlCn Is Nothing) Then
                    parSqlCn = NewCn()
                End If

                ' This overload also treats a Broken connection as needing Open.
                If (parSqlCn.State = ConnectionState.Closed OrElse parSqlCn.State = ConnectionState.Broken) Then
                    parSqlCn.Open()
                End If

                parSqlCm = parSqlCn.CreateCommand()
                parSqlTrans = parSqlCn.BeginTransaction()

                With parSqlCm
                    .CommandType = CommandType.Text
                    .Connection = parSqlCn
                    .Transaction = parSqlTrans
                End With

                blnNewCnFlag = True
            Else
                ' Unlike the ParameterCollection form, parSqlCn is not filled in from the
                ' transaction here. A caller that passes only a transaction still has parSqlCn
                ' Nothing afterwards.
                parSqlCm = parSqlTrans.Connection.CreateCommand()

                With parSqlCm
                    .CommandType = CommandType.Text
                    .Connection = parSqlTrans.Connection
                    .Transaction = parSqlTrans
                End With
            End If
        End If

        If (parSqlTxt <> Nothing) Then
            parSqlCm.CommandText = parSqlTxt
        End If

        ' A non-Nothing array replaces the command's parameters, so an empty array only clears
        ' them.
        If (Not (parObjParameters Is Nothing)) Then
            parSqlCm.Parameters.Clear()

            For Each p As IDataParameter In parObjParameters
                parSqlCm.Parameters.Add(p)
            Next
        End If

        Return blnNewCnFlag
    End Function

    ''' <summary>
    ''' 檢查有否需要建立Sql連線和設定Command物件和Trans物件
    ''' </summary>
    ''' <param name="parSqlCn">SqlConnection</param>
    ''' <param name="parSqlTrans">SqlTransaction</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CheckConnection(ByRef parSqlCn As SqlConnection, ByRef parSqlTrans As SqlTransaction) As Boolean
        '若是新建立Trans,則傳True
        Dim blnNewCn As Boolean = False

        ' When both are missing, a new connection is opened and a transaction begun on it, and
        ' True tells the caller it owns both.
        If (parSqlCn Is Nothing AndAlso parSqlTrans Is Nothing) Then
            parSqlCn = NewCn()

            If (parSqlCn.State = ConnectionState.Closed OrElse parSqlCn.State = ConnectionState.Broken) Then
                parSqlCn.Open()
            End If

            parSqlTrans = parSqlCn.BeginTransaction()
            blnNewCn = True
        Else
            ' Otherwise the connection comes from the transaction when needed and is opened if
            ' closed or broken. A transaction is begun only when none was passed, and the result
            ' is False even then.
            If (parSqlCn Is Nothing) Then
                parSqlCn = parSqlTrans.Connection
            End If

            If (parSqlCn.State = ConnectionState.Closed OrElse parSqlCn.State = ConnectionState.Broken) Then
                parSqlCn.Open()
            End If

            If (parSqlTrans Is Nothing) Then
                parSqlTrans = parSqlCn.BeginTransaction()
            End If

            blnNewCn = False
        End If

        Return blnNewCn
    End Function

    ''' <summary>
    ''' 檢查有否需要建立Sql連線和設定Command物件和Trans物件
    ''' </summary>
    ''' <param name="parSqlCn">SqlConnection</param>
    ''' <param name="parSqlTrans">SqlTransaction</param>
    ''' <param name="parSqlCm">SqlCommand</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function CheckCn(ByRef parSqlCn As SqlConnection, ByRef parSqlTrans As SqlTransaction, ByRef parSqlCm As SqlCommand) As Boolean
        ' The three-way Nothing test decides ownership. Only when nothing was passed are a
        ' connection, command and transaction all created, and only then is True returned.
        If (parSqlCn Is Nothing AndAlso parSqlCm Is Nothing AndAlso parSqlTrans Is Nothing) Then
            '如果三者全部都不存在則全部重新設定

            parSqlCn = NewCn()

            If (parSqlCn.State = ConnectionState.Closed OrElse parSqlCn.State = ConnectionState.Broken) Then
                parSqlCn.Open()
            End If

            '建立transaction並setto command
            parSqlCm = parSqlCn.CreateCommand()
            parSqlTrans = parSqlCn.BeginTransaction()

            parSqlCm.Transaction = parSqlTrans

            CheckCn = True
        Else
            ' Otherwise a missing connection is looked up on the command first and then on the
            ' transaction. A missing transaction is taken from the command.
            If (parSqlCn Is Nothing) Then
                If (Not (parSqlCm Is Nothing) AndAlso Not (parSqlCm.Connection Is Nothing)) Then
                    parSqlCn = parSqlCm.Connection
                End If

                If (parSqlCn Is Nothing) Then
                    If (Not (parSqlTrans Is Nothing) AndAlso Not (parSqlTrans.Connection Is Nothing)) Then
                        parSqlCn = parSqlTrans.Connection
                    End If
                End If
            End If

            If (parSqlTrans Is Nothing) Then
                If (parSqlCm Is Nothing = False AndAlso Not (parSqlCm.Transaction Is Nothing)) Then
                    parSqlTrans = parSqlCm.Transaction
                End If
            End If

            ' Whatever is still missing is then created in order: a connection (opened if Closed
            ' or Broken), a transaction on it, and a command enlisted in that transaction.
            If (parSqlCn Is Nothing) Then
                parSqlCn = NewCn()
            End If

            If (parSqlCn.State = ConnectionState.Closed OrElse parSqlCn.State = ConnectionState.Broken) Then
                parSqlCn.Open()
            End If

            If (parSqlTrans Is Nothing) Then
                parSqlTrans = parSqlCn.BeginTransaction()
            End If

            ' A command that was passed in keeps its own connection and transaction; neither is
            ' checked against parSqlCn or parSqlTrans.
            If (parSqlCm Is Nothing) Then
                parSqlCm = parSqlCn.CreateCommand()
                parSqlCm.Transaction = parSqlTrans
            End If

            CheckCn = False
        End If
    End Function
#End Region

#Region "Add, Update, Delete"

    ''' <summary>
    '''  更新資料
    '''  GetDBVal(ref parSQLCm)
    ''' </summary>
    ''' <param name="parTableName">Table名稱</param>
    ''' <param name="parObjParams">參數,當中條件的參數名稱前面加上 parOld</param>
    ''' <param name="parSqlCm">SQLCommand,為傳址呼叫,必須傳入變數</param>
    ''' <param name="parSqlCn">SqlConnection,為傳址呼叫,必須傳入變數</param>
    ''' <param name="parSqlTrans">SqlTransaction,為傳址呼叫,必須傳入變數</param>
    ''' <returns>Y/Null</returns>
    Public Shared Function UpdateData(ByVal parTableName As String, _
                        ByVal parObjParams As DBBaseTool.ParameterCollection, _
                        Optional ByRef parSqlCm As SqlCommand = Nothing, _
                        Optional ByRef parSqlCn As SqlConnection = Nothing, _
                        Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                        ) As String

        Dim blnNewTrans As Boolean
        ' When this returns True, this method owns the transaction: it commits or rolls back, and
        ' closes the connection too when it was made here. Otherwise the caller does all of that.
        Dim blnNewCn As Boolean = parSqlCn Is Nothing
        ' Uses the (connection, transaction, command) overload. Afterwards parSqlCm exists and
        ' carries a connection, so GetDBVal below leaves that connection open.
        blnNewTrans = CheckConnection(parSqlCn, parSqlTrans, parSqlCm)

        Dim strWhere As String = ""
        Dim strSetValue As String = ""

        '將參數值建立到command
        For Each p As SqlClient.SqlParameter In parObjParams
            '條件參數
            If (p.ParameterName.IndexOf("@parOld") = 0) Then
                ' Parameters whose names start with @parOld build the WHERE clause; all others
                ' build the SET list. Each column name is the parameter name with that prefix
                ' removed. For example, @parName and @parOldId give Name=@parName and
                ' Id=@parOldId, and several conditions are joined with And. Each item must be a
                ' SqlParameter or the For Each conversion throws.
                If (strWhere <> "") Then strWhere &= " And "
                strWhere &= p.ParameterName.Replace("@parOld", "") & "=" & p.ParameterName
            Else '設定資料
                If (strSetValue <> "") Then strSetValue &= ", "
                ' Table and column names go into the SQL text as they are; only the values travel
                ' as parameters.
                strSetValue &= p.ParameterName.Replace("@par", "") & "=" & p.ParameterName
            End If

            '將參數加入command
            With parSqlCm
                ' Each parameter object is moved into this command's collection, so the same
                ' objects cannot go to a second command while this one holds them.
                .Parameters.Add(p)
            End With
        Next

        Try
            If (strWhere = "") Then
                ' An UPDATE with no @parOld parameter is refused before it runs. The throw passes
                ' through the Catch below, so an owned transaction is rolled back and the
                ' connection released.
                Throw (New Exception("並未指定條件參數。"))
            End If

            '組成sql語法
            Dim strSqlText As String
            ' Example for table Emp with @parName and @parOldId: " Update Emp Set " CRLF
            ' "Name=@parName Where Id=@parOldId".
            strSqlText = " Update " & parTableName & " Set " & vbCrLf _
                        & strSetValue _
                        & " Where " & strWhere


            ' 設定SQL語法及執行類型
            With parSqlCm
                .CommandText = strSqlText
                .CommandType = CommandType.Text
            End With

            Try
                DBBaseTool.WriteToFile(parSqlCm.CommandText, parSqlCm)
            Catch ex As Exception

            End Try
            'Execute SQL
            GetDBVal(parSqlCm)

            ' The statement has already run through GetDBVal, which adds the XACT_ABORT prefix and
            ' discards the scalar result. Commit happens only for a transaction CheckConnection
            ' began; otherwise the caller commits.
            If (blnNewTrans) Then
                parSqlTrans.Commit()
            End If

            ' Success always returns "Y". Failures propagate as exceptions after any rollback, so
            ' callers see no other return value.
            Return "Y"
        Catch e As Exception
            ' rollback transaction
            If (blnNewTrans) Then
                ' Only an owned transaction is rolled back here; a caller's transaction is left
                ' for the caller to roll back.
                parSqlTrans.Rollback()
            End If

            Throw (e)
        Finally
            ' The ByRef variables still point at the disposed command and, when it was made here, the
            ' closed connection. They are not set to Nothing, so callers must not reuse them after
            ' a run this method owned; a connection the caller gave stays open.
            If (blnNewTrans) Then
                ' Close the connection explicitly
                parSqlCm.Dispose()
                ' The connection is closed only when parSqlCn was Nothing on entry. The command is
                ' disposed whenever the transaction was owned.
                If (blnNewCn) Then
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End If
        End Try
    End Function

    ''' <summary>
    '''  新增資料
    '''  GetDBVal(ref parSQLCm)
    ''' </summary>
    ''' <param name="parTableName">Table名稱</param>
    ''' <param name="parObjParams">參數</param>
    ''' <param name="parSqlCm">SQLCommand,為傳址呼叫,必須傳入變數</param>
    ''' <param name="parSqlCn">SqlConnection,為傳址呼叫,必須傳入變數</param>
    ''' <param name="parSqlTrans">SqlTransaction,為傳址呼叫,必須傳入變數</param>
    ''' <returns>Y/Null</returns>
    Public Shared Function InsertData(ByVal parTableName As String, _
                        ByVal parObjParams As DBBaseTool.ParameterCollection, _
                        Optional ByRef parSqlCm As SqlCommand = Nothing, _
                        Optional ByRef parSqlCn As SqlConnection = Nothing, _
                        Optional ByRef parSqlTrans As SqlTransaction = Nothing _
                        ) As String

        Dim blnNewTrans As Boolean

        '''''''' 設定SQL連線
        Dim blnNewCn As Boolean = parSqlCn Is Nothing
        ' Same ownership setup as UpdateData: True from CheckConnection means commit, rollback and
        ' disposal happen here.
        blnNewTrans = CheckConnection(parSqlCn, parSqlTrans, parSqlCm)

        Dim strSetField As String
        Dim strSetValue As String


        strSetValue = ""
        strSetField = ""

        '將參數值建立到command
        For Each p As SqlClient.SqlParameter In parObjParams
            ' Every parameter supplies one column and one value, in collection order; there is no
            ' split into conditions. Example for Emp with @parName and @parAge: " Insert Into  Emp
            ' ( Name, Age )" CRLF " Values (  @parName, @parAge )".
            If (strSetField <> "") Then strSetField &= ", "
            strSetField &= p.ParameterName.Replace("@par", "")

            '設定資料
            If (strSetValue <> "") Then strSetValue &= ", "
            strSetValue &= p.ParameterName

            '將參數加入command
            With parSqlCm
                .Parameters.Add(p)
            End With
        Next

        Dim strSqlText As String
        ' Setup the SQL Text

        strSqlText = " Insert Into  " & parTableName & " ( " _
                    & strSetField & " )  " & vbCrLf _
                    & " Values (  " & strSetValue _
                    & " )"

        ' Setup the Command Object's properties
        With parSqlCm
            ' An empty parameter collection leaves both lists empty. The server then rejects the
            ' statement, and the error goes through the rollback path below.
            .CommandText = strSqlText
            .CommandType = CommandType.Text
        End With

        ' Add Record
        Try
            'Execute SQL
            GetDBVal(parSqlCm)

            ' Commit happens only for an owned transaction; the caller commits its own.
            If (blnNewTrans) Then
                parSqlTrans.Commit()
            End If

            Return "Y"
        Catch e As Exception
            ' rollback transaction
            If (blnNewTrans) Then
                parSqlTrans.Rollback()
                ' The owned-transaction branch rethrows right after rolling back; both branches
                ' end in the same Throw.
                Throw (e)
            End If

            Throw (e)
        Finally
            If (blnNewTrans) Then
                ' Close the connection explicitly
                parSqlCm.Dispose()
                ' As in UpdateData, the connection is closed only when it was created in this
                ' call.
                If (blnNewCn) Then
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End If
        End Try
    End Function

    ''' <summary>
    '''  刪除資料
    '''  GetDBVal(ref parSQLCm)
    ''' </summary>
    ''' <param name="parTableName">Table名稱</param>
    ''' <param name="parObjParams">參數</param>
    ''' <param name="parSqlCm">SQLCommand,為傳址呼叫,必須傳入變數</param>
    ''' <param name="parSqlCn">SqlConnection,為傳址呼叫,必須傳入變數</param>
    ''' <param name="parSqlTrans">SqlTransaction,為傳址呼叫,必須傳入變數</param>
    ''' <returns>Y/Null</returns>
    Public Shared Function DeleteData(ByVal parTableName As String, _
                        ByVal parObjParams As DBBaseTool.ParameterCollection, _
                        Optional ByRef parSqlCm As SqlCommand = Nothing, _
                        Optional ByRef parSqlCn As SqlConnection = Nothing, _
                        Optional ByRef parSqlTrans As SqlTransaction = Nothing) As String

        Dim blnNewTrans As Boolean
        Dim blnNewCn As Boolean = parSqlCn Is Nothing
        ' Ownership rules are the same as in UpdateData.
        blnNewTrans = CheckConnection(parSqlCn, parSqlTrans, parSqlCm)


        Dim strWhere As String = ""
        Dim strDeleteValue As String = ""

        '將參數值建立到command
        For Each p As SqlClient.SqlParameter In parObjParams
            '條件參數
            If (p.ParameterName.IndexOf("@parOld") = 0) Then
                If (strWhere <> "") Then strWhere &= " And "
                ' Only @parOld parameters form the WHERE clause, joined with And. For example,
                ' @parOldId and @parOldType give Id=@parOldId And Type=@parOldType.
                strWhere &= p.ParameterName.Replace("@parOld", "") & "=" & p.ParameterName
            Else '設定資料
                If (strDeleteValue <> "") Then strDeleteValue &= ", "
                ' Parameters without the @parOld prefix are collected into strDeleteValue and
                ' added to the command. strDeleteValue is then replaced by the DELETE text, so
                ' they do not appear in the statement.
                strDeleteValue &= p.ParameterName.Replace("@par", "") & "=" & p.ParameterName
            End If

            '將參數加入command
            With parSqlCm
                .Parameters.Add(p)
            End With
        Next

        Try
            ' Without a condition the delete is refused, so this method cannot remove every row of
            ' a table with an unconditioned DELETE.
            If (strWhere = "") Then
                Throw (New Exception("並未指定條件參數。"))
            End If

            '組成sql語法
            strDeleteValue = " Delete From " & parTableName & " Where " & strWhere

            ' 設定SQL語法及執行類型
            With parSqlCm
                ' Example for table Emp with @parOldId: " Delete From Emp Where Id=@parOldId".
                .CommandText = strDeleteValue
                .CommandType = CommandType.Text
            End With

            'Execute SQL
            GetDBVal(parSqlCm)

            If (blnNewTrans) Then
                parSqlTrans.Commit()
            End If

            Return "Y"
        Catch e As Exception
            ' rollback transaction
            If (blnNewTrans) Then
                parSqlTrans.Rollback()
                Throw (e)
            End If

            Throw (e)
        Finally
            If (blnNewTrans) Then
                parSqlCm.Dispose()
                If (blnNewCn) Then
                    parSqlCn.Close()
                    parSqlCn.Dispose()
                End If
            End If
        End Try
    End Function


    ''' <summary>
    ''' 輸出SqlParameter
    ''' </summary>
    ''' <param name="parParamName">參數名稱,如果未加上@開頭,將自動加上@par文字在參數開頭</param>
    ''' <param name="parParamVal">參數資料值</param>
    ''' <param name="parParamDataType">參數資料類別</param>
    ''' <returns>SqlParameter</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSqlParameter(ByVal parParamName As String, ByVal parParamVal As Object, ByVal parParamDataType As SqlDbType) As SqlClient.SqlParameter
        Dim objP As New SqlClient.SqlParameter()

        With objP
            .SqlDbType = parParamDataType

            ' Names not starting with @ get the @par prefix, matching the convention UpdateData
            ' and DeleteData read. For example, Name becomes @parName and OldId becomes @parOldId,
            ' while @Name is kept as given. An @ anywhere but the first character still counts as
            ' missing.
            If (parParamName.IndexOf("@") <> 0) Then
                parParamName = "@par" & parParamName
            End If

            .ParameterName = parParamName
            ' The value is normalised after SqlDbType is set, because GetSqlParamVal picks the
            ' typed null from that type.
            .Value = GetSqlParamVal(parParamVal, .SqlDbType)
            ' 0 is the default size, under which SqlClient infers the size from the value for
            ' variable-length types.
            .Size = 0
        End With

        Return objP
    End Function

    ''' <summary>
    ''' 輸出SqlParameter
    ''' </summary>
    ''' <param name="parParamName">參數名稱,如果未加上@開頭,將自動加上@par文字在參數開頭</param>
    ''' <param name="parParamVal">參數資料值</param>
    ''' <param name="parParamDataType">參數資料類別</param>
    ''' <returns>SqlParameter</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSqlParameter(ByVal parParamName As String, ByVal parParamVal As Object, ByVal parParamDataType As String) As SqlClient.SqlParameter
        Dim objP As New SqlClient.SqlParameter()

        With objP
            ' The type comes from the case-insensitive name lookup, so an unknown name yields
            ' BigInt.
            .SqlDbType = GetSqlParamDataType(parParamDataType)

            If (parParamName.IndexOf("@") <> 0) Then
                parParamName = "@par" & parParamName
            End If

            .ParameterName = parParamName
            .Value = GetSqlParamVal(parParamVal, .SqlDbType)
            .Size = 0
        End With

        Return objP
    End Function

    ''' <summary>
    ''' 輸出傳入參數的參數類型屬於SqlDbType類型
    ''' </summary>
    ''' <param name="parSqlDataType">文字的資料型態</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSqlParamDataType(ByVal parSqlDataType As String) As SqlDbType
        ' Both sides are lower-cased, so matching ignores case: "nvarchar" and "NVarChar" both
        ' give SqlDbType.NVarChar. Otherwise names must match exactly, without sizes, so
        ' "varchar(50)" is not recognised.
        Select Case LCase(parSqlDataType)
            Case LCase("BigInt")
                Return SqlDbType.BigInt
            Case LCase("Binary")
                Return SqlDbType.Binary
            Case LCase("Bit")
                Return SqlDbType.Bit
            Case LCase("Char")
                Return SqlDbType.Char
            Case LCase("Date")
                Return SqlDbType.Date
            Case LCase("DateTime")
                Return SqlDbType.DateTime
            Case LCase("DateTime2")
                Return SqlDbType.DateTime2
            Case LCase("DateTimeOffset")
                Return SqlDbType.DateTimeOffset
            Case LCase("Decimal")
                Return SqlDbType.Decimal
            Case LCase("Float")
                Return SqlDbType.Float
            Case LCase("Image")
                Return SqlDbType.Image
            Case LCase("Int")
                Return SqlDbType.Int
            Case LCase("Money")
                Return SqlDbType.Money
            Case LCase("NChar")
                Return SqlDbType.NChar
            Case LCase("NText")
                Return SqlDbType.NText
            Case LCase("NVarChar")
                Return SqlDbType.NVarChar
            Case LCase("Real")
                Return SqlDbType.Real
            Case LCase("SmallDateTime")
                Return SqlDbType.SmallDateTime
            Case LCase("SmallInt")
                Return SqlDbType.SmallInt
            Case LCase("SmallMoney")
                Return SqlDbType.SmallMoney
            Case LCase("Structured")
                Return SqlDbType.Structured
            Case LCase("Text")
                Return SqlDbType.Text
            Case LCase("Time")
                Return SqlDbType.Time
            Case LCase("Timestamp")
                Return SqlDbType.Timestamp
            Case LCase("TinyInt")
                Return SqlDbType.TinyInt
            Case LCase("Udt")
                Return SqlDbType.Udt
            Case LCase("UniqueIdentifier")
                Return SqlDbType.UniqueIdentifier
            Case LCase("VarBinary")
                Return SqlDbType.VarBinary
            Case LCase("VarChar")
                Return SqlDbType.VarChar
            Case LCase("Variant")
                Return SqlDbType.Variant
            Case LCase("Xml")
                Return SqlDbType.Xml
            Case Else
                ' Any name not listed, including an empty one, falls back to BigInt.
                Return SqlDbType.BigInt
        End Select
    End Function


    ''' <summary>
    ''' 傳回正確的資料欄位相對應的資料。
    ''' ex:傳入字串 '' 和 null的話, 傳出 DbNull.Value
    ''' 整數 ""  和 " " 和 null 的話, 傳出 SqlInt64.Null /SqlDecimal.Null/SqlInt32.Null
    ''' </summary>
    ''' <param name="parObjVal">資料值</param>
    ''' <param name="parSqlDataType">資料類別</param>
    ''' <returns>object</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSqlParamVal(ByVal parObjVal As Object, ByVal parSqlDataType As SqlDbType) As Object
        ' A value counts as empty when it is Nothing, DBNull or has an empty ToString(); a single
        ' space is not empty. Only then is the type consulted, through its lower-cased enum name,
        ' so SqlDbType.Int gives "int".
        If (parObjVal Is Nothing OrElse IsDBNull(parObjVal) OrElse parObjVal.ToString = "") Then
            ' For the listed numeric types, an empty value becomes a SqlTypes null. A blank form
            ' field sent as Int therefore becomes SqlInt32.Null rather than an empty string.
            Select Case LCase(parSqlDataType.ToString())
                Case LCase("BigInt")
                    Return SqlTypes.SqlInt64.Null
                Case LCase("Float")
                    Return SqlTypes.SqlDecimal.Null
                Case LCase("Int")
                    Return SqlTypes.SqlInt32.Null
                Case LCase("Money")
                    Return SqlTypes.SqlMoney.Null
                Case LCase("Real")
                    Return SqlTypes.SqlDouble.Null
                Case LCase("SmallInt")
                    Return SqlTypes.SqlInt16.Null
                Case LCase("SmallMoney")
                    Return SqlTypes.SqlMoney.Null
                Case LCase("TinyInt")
                    Return SqlTypes.SqlInt16.Null
                Case Else
                    ' Other types get the empty value back unchanged: "" stays "" for NVarChar,
                    ' and Nothing stays Nothing.
                    Return parObjVal
            End Select
        Else
            ' Non-empty values pass through as they are, with no conversion to the target type.
            Return parObjVal
        End If
    End Function

    ''' <summary>
    ''' 輸出資料型態所指定的Parameter大小
    ''' </summary>
    ''' <param name="parSqlDataType">資料類別</param>
    ''' <param name="parSqlDataVal">資料值</param>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSqlParamDataLength(ByVal parSqlDataType As String, ByVal parSqlDataVal As Object) As Integer
        Select Case LCase(parSqlDataType)
            Case LCase("Char"), LCase("NChar"), LCase("NText"), LCase("NVarChar"), LCase("Text"), LCase("VarChar")
                ' Character types report the length of the value's text after trimming, so "  abc
                ' " gives 3. The & "" turns Nothing into an empty string, which gives 0.
                Return Trim(parSqlDataVal & "").Length
            Case Else
                ' Every other type name, including an unknown one, returns -1.
                Return -1
        End Select
    End Function

    ''' <summary>
    ''' 輸出資料型態所指定的Parameter大小
    ''' </summary>
    ''' <param name="parSqlDataType">SqlDbType資料類別</param>
    ''' <param name="parSqlDataVal">資料值</param>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSqlParamDataLength(ByVal parSqlDataType As SqlDbType, ByVal parSqlDataVal As Object) As Integer
        Select Case parSqlDataType
            Case SqlDbType.Char, SqlDbType.NChar, SqlDbType.NText, SqlDbType.NVarChar, SqlDbType.Text, SqlDbType.VarChar
                ' Same rule, keyed by SqlDbType instead of a type name. The count is in
                ' characters, not bytes.
                Return Trim(parSqlDataVal & "").Length
            Case Else
                Return -1
        End Select
    End Function
#End Region

End Class
