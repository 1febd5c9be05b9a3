' Provides shared ODBC helpers that build commands, return tables, single rows or scalar values,
' run non-queries, and generate single-table insert, update and delete statements from a parameter
' collection. Most public overloads only fill in defaults and funnel into GetDBTableBase, GetDBVal
' or GetDBExec. Each of these opens a connection from DBBaseTool's configured string when none is
' given, logs the command text through DBBaseTool.WriteToFile, executes, and closes only a
' connection it created itself. The CheckConnection overloads prepare a connection, command and
' transaction together, and their Boolean result tells InsertData, UpdateData and DeleteData
' whether to commit, roll back and clean up. Parameters are named with an "@par" prefix that those
' data routines strip to get column names.
Imports System.Data.Odbc

Public Class DBODBCTool
    ''' <summary>
    ''' Prefix added to CommandType.Text commands whenever DBBaseTool.GetXACTABORT returns True. On
    ''' SQL Server, SET XACT_ABORT ON makes a run-time error abort the statement batch and roll back
    ''' the open transaction. The trailing CrLf puts the caller's SQL on its own line, so " SELECT
    ''' 1" becomes the prefix line followed by "SELECT 1".
    ''' </summary>
    Private Shared strXactAbortTxt As String = " SET XACT_ABORT ON ;" & ControlChars.CrLf

    ''' <summary>
    ''' Returns a new, unopened connection whose string comes from DBBaseTool.GetConfigCnString.
    ''' With no name given, Nothing is passed through to that lookup. Every caller in this class
    ''' opens the connection itself after checking its State.
    ''' </summary>
    Overloads Public Shared Function NewCn(Optional ByVal parCnName As String = Nothing) As OdbcConnection
        Dim strCn As String = ""
        strCn = DBBaseTool.GetConfigCnString(parCnName)
        Return New OdbcConnection(strCn)
    End Function

    '關閉與清除連接
    Overloads Public Shared Function CloseCn(ByRef parCn As OdbcConnection) As Boolean
        ' A Nothing connection counts as success. Any exception from Close or Dispose is swallowed
        ' and reported as False. Because the argument is ByRef, the caller's variable is set to
        ' Nothing, so a later "Is Nothing" test on it opens a fresh connection.
        Try
            If Not parCn Is Nothing Then
                parCn.Close()
                parCn.Dispose()
                parCn = Nothing
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    '關閉與清除連接
    Overloads Public Shared Function CloseCn(ByRef parCn As OdbcConnection, ByRef parCm As OdbcCommand) As Boolean
        ' The command is cancelled and disposed while its connection is still open, and only then
        ' is the connection closed. Both ByRef variables end as Nothing. Any failure stops the
        ' remaining steps and returns False.
        Try
            If Not parCm Is Nothing Then
                parCm.Cancel()
                parCm.Dispose()
                parCm = Nothing
            End If
            If Not parCn Is Nothing Then
                parCn.Close()
                parCn.Dispose()
                parCn = Nothing
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    '關閉與清除連接
    Overloads Public Shared Function CloseCn(ByRef parCn As OdbcConnection, ByRef parTrans As OdbcTransaction) As Boolean
        Try
            ' The transaction is only disposed here. This method itself neither commits nor rolls
            ' back, so a caller that wants its work kept must call Commit before this.
            If Not parTrans Is Nothing Then
                parTrans.Dispose()
                parTrans = Nothing
            End If
            If Not parCn Is Nothing Then
                parCn.Close()
                parCn.Dispose()
                parCn = Nothing
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    '關閉與清除連接
    Overloads Public Shared Function CloseCn(ByRef parCn As OdbcConnection, ByRef parTrans As OdbcTransaction, ByRef parCm As OdbcCommand) As Boolean
        ' Teardown runs in dependency order: command, then transaction, then connection. An
        ' exception at any step skips the later steps and returns False. An object that was
        ' already Nothing is simply skipped.
        Try
            If Not parCm Is Nothing Then
                parCm.Cancel()
                parCm.Dispose()
                parCm = Nothing
            End If

            If Not parTrans Is Nothing Then
                parTrans.Dispose()
                parTrans = Nothing
            End If

            If Not parCn Is Nothing Then
                parCn.Close()
                parCn.Dispose()
                parCn = Nothing
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    '關閉與清除連接
    Overloads Public Shared Function CloseCn(ByRef parCn As OdbcConnection, ByRef parCm As OdbcCommand, ByRef parTrans As OdbcTransaction) As Boolean
        ' Same teardown as the overload above, with the command and the transaction taking their
        ' positions swapped in the argument list.
        Return CloseCn(parCn, parTrans, parCm)
    End Function

#Region "GetDBTable相關函式"
    Private Overloads Shared Function GetDBTableBase(ByVal parSQLTxt As String, ByVal parCommandType As CommandType, Optional ByVal Params As IDataParameterCollection = Nothing, Optional ByRef parCn As OdbcConnection = Nothing, Optional ByRef parTrans As OdbcTransaction = Nothing, Optional ByVal parFillWithSchemaFlag As Boolean = False) As DataTable
        Dim parCm As OdbcCommand = Nothing
        ' A fresh command is built with the caller's SQL, command type, connection and
        ' transaction, then handed to the command overload. parCn is only attached to the command
        ' and is not written back. So when the caller passed Nothing, their variable stays Nothing
        ' even though a connection is opened and closed internally.
        parCm = CreateODBCCommand(parSQLTxt, parCommandType, Params, parCm, parCn, parTrans)
        Return GetDBTableBase(parCm, parFillWithSchemaFlag)
    End Function

    ''' <summary>
    ''' Sets the configured timeout, then uses the command's own connection. When it has none, a new
    ''' one is created and flagged, so it is closed again in Finally. A connection the command
    ''' already had is opened if it is not Open and is left open afterwards. On this path the
    ''' XACT_ABORT prefix is never added, because only CreateODBCCommand adds it.
    ''' </summary>
    Private Overloads Shared Function GetDBTableBase(ByRef parCm As OdbcCommand, Optional ByVal parFillWithSchemaFlag As Boolean = False) As DataTable
        With parCm
            .CommandTimeout = DBBaseTool.GetCommandTimeOut()
            Dim blnOpenNewCnFlag As Boolean = False '是否為新開啟連線
            If .Connection Is Nothing Then
                .Connection = NewCn()
                blnOpenNewCnFlag = True
            End If
            If .Connection.State <> ConnectionState.Open Then
                .Connection.Open()
            End If

            ' The adapter reuses the caller's command as its SelectCommand, so parameters,
            ' transaction and timeout all come from that command.
            Dim sqlda As New OdbcDataAdapter
            Try
                With sqlda
                    .SelectCommand = parCm
                    .SelectCommand.Transaction = parCm.Transaction
                    Dim dtb As New DataTable

                    Try
                        ' Logging errors are swallowed, so a failing log write never stops the
                        ' query.
                        DBBaseTool.WriteToFile(.SelectCommand.CommandText, .SelectCommand)
                    Catch ex As Exception

                    End Try

                    If parFillWithSchemaFlag Then
                        ' With the flag set, FillSchema(Mapped) first loads column types, lengths,
                        ' nullability and the primary key from the result's metadata. Rows
                        ' returned by Fill then land in a table that carries those constraints.
                        .FillSchema(dtb, SchemaType.Mapped)
                    End If
                    .Fill(dtb)
                    GetDBTableBase = dtb
                End With
            Finally
                '關閉與清除連接
                If blnOpenNewCnFlag Then
                    ' Runs only when this method created the connection. CloseCn disposes both the
                    ' connection and the command. Through the ByRef chain, it sets the command
                    ' variable the caller passed to Nothing.
                    CloseCn(.Connection, parCm)
                End If
            End Try
        End With
    End Function

    '=================================================================

    '以此函數查詢後，結束[GetDBTable(string parSQLTxt)]函式後，會幫我們把Command或Connection物件關閉再清掉
    Overloads Public Shared Function GetDBTable(ByVal parSQLTxt As String) As DataTable

        Dim tmpCn As OdbcConnection = Nothing
        Dim tmpTrans As OdbcTransaction = Nothing
        ' Passes empty ByRef locals, so GetDBTableBase creates, opens and closes its own
        ' connection. Nothing of it escapes to the caller.
        Return GetDBTable(parSQLTxt, Nothing, tmpCn, tmpTrans)

    End Function

    '以此函數查詢後，結束[GetDBTable(string parSQLTxt)]函式後，會幫我們把Command或Connection物件關閉再清掉
    Overloads Public Shared Function GetDBTable(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection) As DataTable
        Dim tmpCn As OdbcConnection = Nothing
        Dim tmpTrans As OdbcTransaction = Nothing
        ' Same as the SQL-only overload, but binds the supplied parameters. ODBC matches them to
        ' "?" markers by position, so their order must follow the SQL text.
        Return GetDBTable(parSQLTxt, parParams, tmpCn, tmpTrans)
    End Function

    '=================================================================

    '以此函數查詢後，結束[GetDBTable(string parSQLTxt)]函式後，會幫我們把Command或Connection物件關閉再清掉
    Overloads Public Shared Function GetDBTable(ByVal parSQLTxt As String, ByRef parCn As OdbcConnection) As DataTable
        Dim tmpTrans As OdbcTransaction = Nothing
        ' When parCn is open or closed but not Nothing, it is used and left open. When it is
        ' Nothing, the query runs on a private connection and parCn stays Nothing afterwards.
        Return GetDBTable(parSQLTxt, Nothing, parCn, tmpTrans)

    End Function

    '以此函數查詢後，結束[GetDBTable(string parSQLTxt)]函式後，會幫我們把Command或Connection物件關閉再清掉
    Overloads Public Shared Function GetDBTable(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection, ByRef parCn As OdbcConnection) As DataTable
        Dim tmpTrans As OdbcTransaction = Nothing
        ' Combines the supplied parameters with the caller's connection. The connection is left
        ' open when given; when Nothing, a private one is used and discarded.
        Return GetDBTable(parSQLTxt, parParams, parCn, tmpTrans)
    End Function

    '=================================================================

    '以此函數查詢相關資料後，我們只需自行維護Connection物件的關閉與釋放
    Overloads Public Shared Function GetDBTable(ByVal parSQLTxt As String, ByVal parCommandType As CommandType, ByVal parParams As IDataParameterCollection, ByRef parCn As OdbcConnection, ByRef parTrans As OdbcTransaction) As DataTable
        ' The general form: the other GetDBTable string overloads reach this with
        ' CommandType.Text. Pass StoredProcedure here to call a procedure; the XACT_ABORT prefix
        ' is then skipped.
        Return GetDBTableBase(parSQLTxt, parCommandType, parParams, parCn, parTrans)
    End Function

    '以此函數查詢相關資料後，我們只需自行維護Connection物件的關閉與釋放
    Overloads Public Shared Function GetDBTable(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection, ByRef parCn As OdbcConnection, ByRef parTrans As OdbcTransaction) As DataTable
        ' Fixes the command type to Text and forwards everything else unchanged.
        Return GetDBTable(parSQLTxt, CommandType.Text, parParams, parCn, parTrans)
    End Function


    '以此函數查詢相關資料後，我們只需自行維護Connection物件的關閉與釋放
    Overloads Public Shared Function GetDBTable(ByRef parCm As OdbcCommand) As DataTable
        ' Runs the caller's command as is, without adding the XACT_ABORT prefix. If the command
        ' had no connection, a temporary one is used and the caller's command variable comes back
        ' as Nothing.
        Return GetDBTableBase(parCm)
    End Function

#Region "WithSchema"
    ''' <summary>
    ''' Every WithSchema overload passes True as the last flag to GetDBTableBase. FillSchema
    ''' therefore runs before Fill, and the returned table carries the key and column constraints.
    ''' Connection handling matches the plain GetDBTable overload with the same arguments.
    ''' </summary>
    Overloads Public Shared Function GetDBTableWithSchema(ByVal parSQLTxt As String) As DataTable
        Return GetDBTableBase(parSQLTxt, CommandType.Text, Nothing, Nothing, Nothing, True)
    End Function

    Overloads Public Shared Function GetDBTableWithSchema(ByVal parSQLTxt As String, ByVal parCommandType As CommandType, ByVal parParams As IDataParameterCollection) As DataTable
        Return GetDBTableBase(parSQLTxt, parCommandType, parParams, Nothing, Nothing, True)
    End Function

    Overloads Public Shared Function GetDBTableWithSchema(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection) As DataTable
        ' Defaults the command type to Text and reuses the three-argument schema overload.
        Return GetDBTableWithSchema(parSQLTxt, CommandType.Text, parParams)
    End Function

    Overloads Public Shared Function GetDBTableWithSchema(ByVal parSQLTxt As String, ByRef parCn As OdbcConnection) As DataTable
        ' Passes the caller's connection ByRef. It is used and left open when not Nothing.
        Return GetDBTableBase(parSQLTxt, CommandType.Text, Nothing, parCn, Nothing, True)
    End Function

    Overloads Public Shared Function GetDBTableWithSchema(ByVal parSQLTxt As String, ByVal parCommandType As CommandType, ByVal parParams As IDataParameterCollection, ByRef parCn As OdbcConnection) As DataTable
        Return GetDBTableBase(parSQLTxt, parCommandType, parParams, parCn, Nothing, True)
    End Function

    Overloads Public Shared Function GetDBTableWithSchema(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection, ByRef parCn As OdbcConnection) As DataTable
        Return GetDBTableBase(parSQLTxt, CommandType.Text, parParams, parCn, Nothing, True)
    End Function

    Overloads Public Shared Function GetDBTableWithSchema(ByVal parSQLTxt As String, ByVal parCommandType As CommandType, ByVal parParams As IDataParameterCollection, ByRef parCn As OdbcConnection, ByRef parTrans As OdbcTransaction) As DataTable
        ' The only schema overload that carries a transaction. The command is enlisted in
        ' parTrans, so the read sees that transaction's uncommitted changes.
        Return GetDBTableBase(parSQLTxt, parCommandType, parParams, parCn, parTrans, True)
    End Function

    Overloads Public Shared Function GetDBTableWithSchema(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection, ByRef parCn As OdbcConnection, ByRef parTrans As OdbcTransaction) As DataTable
        Return GetDBTableBase(parSQLTxt, CommandType.Text, parParams, parCn, parTrans, True)
    End Function

    Overloads Public Shared Function GetDBTableWithSchema(ByRef parCm As OdbcCommand) As DataTable
        ' Fills schema and rows from the caller's prepared command, with the same connection rules
        ' as GetDBTable(parCm).
        Return GetDBTableBase(parCm, True)
    End Function
#End Region
#End Region


#Region "GetDBRow相關函式"
    ''' <summary>
    ''' Always runs the SQL as CommandType.Text and fills the whole table, then keeps only the first
    ''' row. An empty result or a Nothing table gives Nothing, so callers must test for Nothing
    ''' before reading fields. The returned row still belongs to its DataTable, so its Table
    ''' property and columns stay available.
    ''' </summary>
    Overloads Public Shared Function GetDBRowBase(ByVal parSQLTxt As String, Optional ByVal Params As IDataParameterCollection = Nothing, Optional ByRef parCn As OdbcConnection = Nothing, Optional ByRef parTrans As OdbcTransaction = Nothing, Optional ByVal parFillWithSchemaFlag As Boolean = False) As DataRow
        Dim dtbTmp As DataTable
        If parFillWithSchemaFlag Then
            dtbTmp = GetDBTableWithSchema(parSQLTxt, Params, parCn, parTrans)
        Else
            dtbTmp = GetDBTable(parSQLTxt, Params, parCn, parTrans)
        End If
        If Not dtbTmp Is Nothing AndAlso dtbTmp.Rows.Count > 0 Then
            Return dtbTmp.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same first-row rule as the SQL overload, using the caller's command. The table and its
    ''' connection handling come from GetDBTable or GetDBTableWithSchema.
    ''' </summary>
    Overloads Public Shared Function GetDBRowBase(ByRef parCm As OdbcCommand, Optional ByVal parFillWithSchemaFlag As Boolean = False) As DataRow
        Dim dtbTmp As DataTable
        If parFillWithSchemaFlag Then
            dtbTmp = GetDBTableWithSchema(parCm)
        Else
            dtbTmp = GetDBTable(parCm)
        End If
        If Not dtbTmp Is Nothing AndAlso dtbTmp.Rows.Count > 0 Then
            Return dtbTmp.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    '以此函數查詢後，結束[GetDBTable(string parSQLTxt)]函式後，會幫我們把Command或Connection物件關閉再清掉
    Overloads Public Shared Function GetDBRow(ByVal parSQLTxt As String) As DataRow
        Dim tmpCn As OdbcConnection = Nothing
        Dim tmpTrans As OdbcTransaction = Nothing
        ' Empty ByRef locals make the call use and close a private connection. Only the first row
        ' is returned.
        Return GetDBRowBase(parSQLTxt, Nothing, tmpCn, tmpTrans)

    End Function

    '以此函數查詢後，結束[GetDBTable(string parSQLTxt)]函式後，會幫我們把Command或Connection物件關閉再清掉
    Overloads Public Shared Function GetDBRow(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection) As DataRow
        Dim tmpCn As OdbcConnection = Nothing
        Dim tmpTrans As OdbcTransaction = Nothing
        ' Binds the supplied parameters in order and returns only the first row, or Nothing when
        ' no row comes back.
        Return GetDBRowBase(parSQLTxt, parParams, tmpCn, tmpTrans)
    End Function

    '=================================================================

    '以此函數查詢後，結束[GetDBTable(string parSQLTxt)]函式後，會幫我們把Command或Connection物件關閉
    Overloads Public Shared Function GetDBRow(ByVal parSQLTxt As String, ByRef parCn As OdbcConnection) As DataRow
        Dim tmpTrans As OdbcTransaction = Nothing
        ' Uses the caller's connection when not Nothing and leaves it open. The result is the
        ' first row or Nothing.
        Return GetDBRowBase(parSQLTxt, Nothing, parCn, tmpTrans)
    End Function

    '以此函數查詢後，結束[GetDBTable(string parSQLTxt)]函式後，會幫我們把Command或Connection物件關閉
    Overloads Public Shared Function GetDBRow(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection, ByRef parCn As OdbcConnection) As DataRow
        Dim tmpTrans As OdbcTransaction = Nothing
        Return GetDBRowBase(parSQLTxt, parParams, parCn, tmpTrans)
    End Function

    '=================================================================

    '以此函數查詢相關資料後，我們只需自行維護Connection物件的關閉與釋放
    Overloads Public Shared Function GetDBRow(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection, ByRef parCn As OdbcConnection, ByRef parTrans As OdbcTransaction) As DataRow
        ' Enlists the query in the caller's transaction through GetDBRowBase, so uncommitted rows
        ' from that transaction are visible.
        Return GetDBRowBase(parSQLTxt, parParams, parCn, parTrans)
    End Function


    '以此函數查詢相關資料後，我們只需自行維護Connection物件的關閉與釋放
    Overloads Public Shared Function GetDBRow(ByRef parCm As OdbcCommand) As DataRow
        ' Executes the prepared command and returns only its first row.
        Return GetDBRowBase(parCm)
    End Function

#Region "WithSchema"
    Overloads Public Shared Function GetDBRowWithSchema(ByVal parSQLTxt As String) As DataRow
        ' Literal Nothing values fill the ByRef connection and transaction slots, so a private
        ' connection is opened and closed. The schema flag is True.
        Return GetDBRowBase(parSQLTxt, Nothing, Nothing, Nothing, True)
    End Function

    Overloads Public Shared Function GetDBRowWithSchema(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection) As DataRow
        Return GetDBRowBase(parSQLTxt, parParams, Nothing, Nothing, True)
    End Function

    Overloads Public Shared Function GetDBRowWithSchema(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection, ByRef parCn As OdbcConnection) As DataRow
        Return GetDBRowBase(parSQLTxt, parParams, parCn, Nothing, True)
    End Function

    Overloads Public Shared Function GetDBRowWithSchema(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection, ByRef parCn As OdbcConnection, ByRef parTrans As OdbcTransaction) As DataRow
        ' Full form of the schema row lookup: the caller's parameters, connection and transaction
        ' are all passed through.
        Return GetDBRowBase(parSQLTxt, parParams, parCn, parTrans, True)
    End Function

    Overloads Public Shared Function GetDBRowWithSchema(ByRef parCm As OdbcCommand) As DataRow
        Return GetDBRowBase(parCm, True)
    End Function
#End Region
#End Region

    '============================================

#Region "GetDBVal相關函式"
    '以此函數查詢資料庫值
    Overloads Public Shared Function GetDBVal(ByVal parSQLTxt As String) As Object
        Dim tmpCn As OdbcConnection = Nothing
        Dim tmpTrans As OdbcTransaction = Nothing
        ' Empty ByRef locals route through the five-argument overload. That overload creates, uses
        ' and disposes its own connection.
        Return GetDBVal(parSQLTxt, Nothing, tmpCn, tmpTrans)
    End Function

    '以此函數查詢資料庫值
    Overloads Public Shared Function GetDBVal(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection) As Object
        Dim tmpCn As OdbcConnection = Nothing
        Dim tmpTrans As OdbcTransaction = Nothing
        Return GetDBVal(parSQLTxt, parParams, tmpCn, tmpTrans)
    End Function

    '===============================================

    '以此函數查詢資料庫值，可透過參數上的tmpCn，取出前次Command所使用的Connection
    Overloads Public Shared Function GetDBVal(ByVal parSQLTxt As String, ByRef parCn As OdbcConnection) As Object
        Dim tmpTrans As OdbcTransaction = Nothing
        ' When parCn is not Nothing it is opened if needed and left open. Otherwise the call opens
        ' a private connection and parCn ends as Nothing again.
        Return GetDBVal(parSQLTxt, Nothing, parCn, tmpTrans)
    End Function

    '以此函數查詢資料庫值，可透過參數上的tmpCn，取出前次Command所使用的Connection
    Overloads Public Shared Function GetDBVal(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection, ByRef parCn As OdbcConnection) As Object
        Dim tmpTrans As OdbcTransaction = Nothing
        Return GetDBVal(parSQLTxt, parParams, parCn, tmpTrans)
    End Function

    '===================================================================

    '在函數中宣告Connection物件，透過參數返回前次Command所使用的Connection
    '以此函數查詢資料庫值，還會回傳呼叫function時所使用的Connection與Transaction物件
    Overloads Public Shared Function GetDBVal(ByVal parSQLTxt As String, ByVal parCommandType As CommandType, ByVal Params As IDataParameterCollection, ByRef parCn As OdbcConnection, ByRef parTrans As OdbcTransaction) As Object
        ' Unlike GetDBTable, a newly created connection is written into the caller's parCn at
        ' first. Then CloseCn in Finally disposes it and sets parCn back to Nothing, so after
        ' return the caller never holds it. A connection the caller passed in is opened when
        ' needed and stays open.
        Dim blnOpenNewCnFlag As Boolean = False '是否為新開啟連線

        If parCn Is Nothing Then
            parCn = NewCn()
            blnOpenNewCnFlag = True
        End If

        If parCn.State <> ConnectionState.Open Then
            parCn.Open()
        End If

        Dim tmpCm As OdbcCommand = Nothing
        ' CreateODBCCommand attaches the connection and transaction and adds the XACT_ABORT prefix
        ' to Text commands when that setting is on.
        tmpCm = CreateODBCCommand(parSQLTxt, parCommandType, Params, tmpCm, parCn, parTrans)

        Try
            DBBaseTool.WriteToFile(tmpCm.CommandText, tmpCm)
        Catch ex As Exception

        End Try

        Dim rtnObj As Object
        Try
            ' ExecuteScalar returns the first column of the first row, Nothing for an empty result
            ' and DBNull.Value for a database null. Finally closes a self-opened connection even
            ' when execution throws, and the exception still propagates.
            rtnObj = tmpCm.ExecuteScalar()
        Finally
            If blnOpenNewCnFlag Then
                CloseCn(parCn, tmpCm)
            End If
        End Try
        Return rtnObj
    End Function


    '以此函數查詢資料庫值，還會回傳呼叫function時所使用的Connection與Transaction物件
    Overloads Public Shared Function GetDBVal(ByVal parSQLTxt As String, ByVal Params As IDataParameterCollection, ByRef parCn As OdbcConnection, ByRef parTrans As OdbcTransaction) As Object
        ' Fixes the command type to Text and forwards to the general scalar overload.
        Return GetDBVal(parSQLTxt, CommandType.Text, Params, parCn, parTrans)
    End Function

    '以此函數查詢資料庫值
    Overloads Public Shared Function GetDBVal(ByRef parCm As OdbcCommand) As Object
        ' Executes a caller-built command as a scalar. The prefix is prepended to the command's
        ' own CommandText, so it stays changed after return. Running the same command through here
        ' twice adds the prefix twice.
        With parCm
            Dim blnOpenNewCnFlag As Boolean = False '是否為新開啟連線
            .CommandTimeout = DBBaseTool.GetCommandTimeOut()
            If .Connection Is Nothing Then
                .Connection = NewCn()
                blnOpenNewCnFlag = True
            End If
            If .Connection.State <> ConnectionState.Open Then
                .Connection.Open()
            End If

            Try
                ' The prefix step sits inside the same swallowed Try as logging. An error while
                ' reading the setting or writing the log therefore skips the rest of this block
                ' silently, and the command still runs.
                If DBBaseTool.GetXACTABORT() AndAlso .CommandType = CommandType.Text Then
                    .CommandText = strXactAbortTxt & .CommandText
                End If
                DBBaseTool.WriteToFile(.CommandText, parCm)
            Catch ex As Exception

            End Try

            Dim rtnObj As Object
            Dim tmpCm As OdbcCommand
            Dim tmpCn As OdbcConnection
            Try
                rtnObj = .ExecuteScalar()
            Finally
                If blnOpenNewCnFlag Then
                    ' CloseCn clears parCm, so tmpCm keeps hold of the command object. The
                    ' connection returned from CloseCn is Nothing, which leaves that command with
                    ' no connection.
                    tmpCm = parCm
                    tmpCn = tmpCm.Connection
                    CloseCn(tmpCn, parCm)
                    tmpCm.Connection = tmpCn
                End If
            End Try
            Return rtnObj
        End With
    End Function

#End Region

    Overloads Public Shared Function GetDBExec(ByVal parSQLTxt As String) As Integer
        Dim tmpCn As OdbcConnection = Nothing
        Dim tmpTrans As OdbcTransaction = Nothing
        ' Runs a non-query on a private connection that is opened and closed inside the
        ' five-argument overload.
        Return GetDBExec(parSQLTxt, Nothing, tmpCn, tmpTrans)
    End Function

    Overloads Public Shared Function GetDBExec(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection) As Integer
        Dim tmpCn As OdbcConnection = Nothing
        Dim tmpTrans As OdbcTransaction = Nothing
        ' Binds the supplied parameters in order and runs the statement on a private connection.
        Return GetDBExec(parSQLTxt, parParams, tmpCn, tmpTrans)
    End Function

    Overloads Public Shared Function GetDBExec(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection, ByRef parCn As OdbcConnection) As Integer
        Dim tmpTrans As OdbcTransaction = Nothing
        ' Uses the caller's connection without a transaction. It stays open when supplied.
        Return GetDBExec(parSQLTxt, parParams, parCn, tmpTrans)
    End Function

    Overloads Public Shared Function GetDBExec(ByVal parSQLTxt As String, ByVal parCommandType As CommandType, ByVal parParams As IDataParameterCollection, ByRef parCn As OdbcConnection, ByRef parTrans As OdbcTransaction) As Integer
        ' Same connection rules as the general GetDBVal, but uses ExecuteNonQuery. The result is
        ' the affected row count, and the provider reports -1 for statements that change no rows,
        ' such as SELECT.
        Dim blnOpenNewCnFlag As Boolean = False '是否為新開啟連線

        If parCn Is Nothing Then
            parCn = NewCn()
            blnOpenNewCnFlag = True
        End If

        If parCn.State <> ConnectionState.Open Then
            parCn.Open()
        End If

        Dim tmpCm As OdbcCommand = Nothing
        tmpCm = CreateODBCCommand(parSQLTxt, parCommandType, parParams, tmpCm, parCn, parTrans)

        Try
            DBBaseTool.WriteToFile(tmpCm.CommandText, tmpCm)
        Catch ex As Exception

        End Try

        Dim rtnObj As Object
        Try
            rtnObj = tmpCm.ExecuteNonQuery()
        Finally
            If blnOpenNewCnFlag Then
                CloseCn(parCn, tmpCm)
            Else
                ' On a caller-owned connection the command is only cancelled, not disposed, and
                ' the connection stays open for further work.
                tmpCm.Cancel()
            End If
        End Try
        Return rtnObj
    End Function

    Overloads Public Shared Function GetDBExec(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection, ByRef parCn As OdbcConnection, ByRef parTrans As OdbcTransaction) As Integer
        ' Fixes the command type to Text and keeps the caller's connection and transaction.
        Return GetDBExec(parSQLTxt, CommandType.Text, parParams, parCn, parTrans)
    End Function

    Overloads Public Shared Function GetDBExec(ByVal parSQLTxt As String, ByRef parCn As OdbcConnection, ByRef parTrans As OdbcTransaction) As Integer
        ' Passes Nothing for the parameters, so the statement runs unparameterized inside the
        ' caller's transaction.
        Return GetDBExec(parSQLTxt, Nothing, parCn, parTrans)
    End Function

    ''' <summary>
    ''' 返回更新的行數
    ''' </summary>
    Overloads Public Shared Function GetDBExec(ByRef parCm As OdbcCommand) As Integer
        ' Mirrors GetDBVal(parCm), including the in-place prefix on CommandText and the command
        ' being left without a connection when one was created here. The Integer result is the
        ' affected row count.
        With parCm
            Dim blnOpenNewCnFlag As Boolean = False '是否為新開啟連線
            .CommandTimeout = DBBaseTool.GetCommandTimeOut()
            If .Connection Is Nothing Then
                .Connection = NewCn()
                blnOpenNewCnFlag = True
            End If
            If .Connection.State <> ConnectionState.Open Then
                .Connection.Open()
            End If

            Try
                If DBBaseTool.GetXACTABORT() AndAlso .CommandType = CommandType.Text Then
                    .CommandText = strXactAbortTxt & .CommandText
                End If
                DBBaseTool.WriteToFile(.CommandText, parCm)
            Catch ex As Exception

            End Try

            Dim rtnObj As Object
            Dim tmpCm As OdbcCommand
            Dim tmpCn As OdbcConnection
            Try
                rtnObj = .ExecuteNonQuery()
            Finally
                If blnOpenNewCnFlag Then
                    tmpCm = parCm
                    tmpCn = tmpCm.Connection
                    CloseCn(tmpCn, parCm)
                    tmpCm.Connection = tmpCn
                End If
            End Try
            Return rtnObj
        End With
    End Function

    '建立Command
    Overloads Public Shared Function CreateODBCCommand(ByVal parSqlTxt As String, ByVal parCommandType As CommandType, Optional ByRef parCm As OdbcCommand = Nothing, Optional ByRef parCn As OdbcConnection = Nothing, Optional ByRef parTrans As OdbcTransaction = Nothing) As OdbcCommand
        ' Always builds and returns a new OdbcCommand. This overload binds no parameters. Only
        ' this overload ends the prefixed text with an extra CrLf: "SELECT 1" becomes the prefix
        ' line, then "SELECT 1", then a line break.
        Dim tmpCm As New OdbcCommand
        tmpCm.CommandType = parCommandType
        ' The connection goes on first: under Mono, setting it clears the command's transaction.
        tmpCm.Connection = parCn
        tmpCm.Transaction = parTrans
        ' Every command built here gets the same configured timeout, so a slow query depends on
        ' DBBaseTool.GetCommandTimeOut rather than the provider default.
        tmpCm.CommandTimeout = DBBaseTool.GetCommandTimeOut()
        If DBBaseTool.GetXACTABORT() AndAlso tmpCm.CommandType = CommandType.Text Then
            tmpCm.CommandText = strXactAbortTxt & parSqlTxt & ControlChars.CrLf
        Else
            tmpCm.CommandText = parSqlTxt
        End If
        Return tmpCm
    End Function

    Overloads Public Shared Function CreateODBCCommand(ByVal parSqlTxt As String, Optional ByRef parCm As OdbcCommand = Nothing, Optional ByRef parCn As OdbcConnection = Nothing, Optional ByRef parTrans As OdbcTransaction = Nothing) As OdbcCommand
        ' Defaults the command type to Text, so the prefix rule applies whenever XACT_ABORT is
        ' enabled.
        Return CreateODBCCommand(parSqlTxt, CommandType.Text, parCm, parCn, parTrans)
    End Function

    ''' <summary>
    ''' Parameters are added in array order before anything else, and ODBC binds them to "?" markers
    ''' by that position. A Nothing array leaves the command without parameters.
    ''' </summary>
    Overloads Public Shared Function CreateODBCCommand(ByVal parSqlTxt As String, ByVal parCommandType As CommandType, ByVal parameters() As IDataParameter, Optional ByRef parCm As OdbcCommand = Nothing, Optional ByRef parCn As OdbcConnection = Nothing, Optional ByRef parTrans As OdbcTransaction = Nothing) As OdbcCommand
        Dim tmpCm As New OdbcCommand
        If Not parameters Is Nothing Then
            For Each parameter As IDataParameter In parameters
                tmpCm.Parameters.Add(parameter)
            Next
        End If
        tmpCm.CommandType = parCommandType
        ' The connection goes on first: under Mono, setting it clears the command's transaction.
        tmpCm.Connection = parCn
        tmpCm.Transaction = parTrans
        tmpCm.CommandTimeout = DBBaseTool.GetCommandTimeOut()
        If DBBaseTool.GetXACTABORT() AndAlso tmpCm.CommandType = CommandType.Text Then
            tmpCm.CommandText = strXactAbortTxt & parSqlTxt
        Else
            tmpCm.CommandText = parSqlTxt
        End If
        Return tmpCm
    End Function

    Overloads Public Shared Function CreateODBCCommand(ByVal parSqlTxt As String, ByVal parameters() As IDataParameter, Optional ByRef parCm As OdbcCommand = Nothing, Optional ByRef parCn As OdbcConnection = Nothing, Optional ByRef parTrans As OdbcTransaction = Nothing) As OdbcCommand
        ' Text-type shortcut for the array overload. The XACT_ABORT prefix applies when enabled.
        Return CreateODBCCommand(parSqlTxt, CommandType.Text, parameters, parCm, parCn, parTrans)
    End Function

    '建立Command
    Overloads Public Shared Function CreateODBCCommand(ByVal parSqlTxt As String, ByVal parCommandType As CommandType, ByVal parParams As DBBaseTool.ParameterCollection, Optional ByRef parCm As OdbcCommand = Nothing, Optional ByRef parCn As OdbcConnection = Nothing, Optional ByRef parTrans As OdbcTransaction = Nothing) As OdbcCommand
        ' Same as the array overload, but enumerates DBBaseTool.ParameterCollection. Each item is
        ' added in enumeration order, which must match the "?" order in parSqlTxt.
        Dim tmpCm As New OdbcCommand
        If Not parParams Is Nothing Then
            For Each param As IDataParameter In parParams
                tmpCm.Parameters.Add(param)
            Next
        End If
        tmpCm.CommandType = parCommandType
        ' The connection goes on first: under Mono, setting it clears the command's transaction.
        tmpCm.Connection = parCn
        tmpCm.Transaction = parTrans
        tmpCm.CommandTimeout = DBBaseTool.GetCommandTimeOut()
        If DBBaseTool.GetXACTABORT() AndAlso tmpCm.CommandType = CommandType.Text Then
            tmpCm.CommandText = strXactAbortTxt & parSqlTxt
        Else
            tmpCm.CommandText = parSqlTxt
        End If
        Return tmpCm
    End Function

    Overloads Public Shared Function CreateODBCCommand(ByVal parSqlTxt As String, ByVal parParams As DBBaseTool.ParameterCollection, Optional ByRef parCm As OdbcCommand = Nothing, Optional ByRef parCn As OdbcConnection = Nothing, Optional ByRef parTrans As OdbcTransaction = Nothing) As OdbcCommand
        ' Text-type shortcut for the ParameterCollection overload.
        Return CreateODBCCommand(parSqlTxt, CommandType.Text, parParams, parCm, parCn, parTrans)
    End Function

#Region "檢查資料庫連接與命令物件初始化"
    ''' <summary>
    ''' These obsolete overloads take the command first and only reorder their arguments before
    ''' calling the connection-first overload of the same shape. They add no behavior of their own.
    ''' </summary>
    <System.Obsolete("請勿再繼續使用本函數，請改呼叫同名稱但以Connect為第一個的函數")>
    Overloads Public Shared Function CheckConnection(ByRef parCm As OdbcCommand, ByRef parCn As OdbcConnection) As Boolean
        Return CheckConnection(parCn, parCm)
    End Function

    <System.Obsolete("請勿再繼續使用本函數，請改呼叫同名稱但以Connect為第一個的函數")>
    Overloads Public Shared Function CheckConnection(ByRef parCm As OdbcCommand, ByRef parCn As OdbcConnection, ByVal parObjParams As DBBaseTool.ParameterCollection, Optional ByVal parSqlTxt As String = Nothing) As Boolean
        Return CheckConnection(parCn, parCm, parObjParams, parSqlTxt)
    End Function

    <System.Obsolete("請勿再繼續使用本函數，請改呼叫同名稱但以Connect為第一個的函數")>
    Overloads Public Shared Function CheckConnection(ByRef parCm As OdbcCommand, ByRef parTrans As OdbcTransaction, ByRef parCn As OdbcConnection) As Boolean
        Return CheckConnection(parCn, parTrans, parCm)
    End Function

    <System.Obsolete("請勿再繼續使用本函數，請改呼叫同名稱但以Connect為第一個的函數")>
    Overloads Public Shared Function CheckConnection(ByRef parCm As OdbcCommand, ByRef parTrans As OdbcTransaction, ByRef parCn As OdbcConnection, ByVal parObjParams As DBBaseTool.ParameterCollection, Optional ByVal parSqlTxt As String = Nothing) As Boolean
        Return CheckConnection(parCn, parTrans, parCm, parObjParams, parSqlTxt)
    End Function

    <System.Obsolete("請勿再繼續使用本函數，請改呼叫同名稱但以Connect為第一個的函數")>
    Overloads Public Shared Function CheckConnection(ByRef parCm As OdbcCommand, ByRef parTrans As OdbcTransaction, ByRef parCn As OdbcConnection, ByVal parObjParameters() As IDataParameter, Optional ByVal parSqlTxt As String = Nothing) As Boolean
        Return CheckConnection(parCn, parTrans, parCm, parObjParameters, parSqlTxt)
    End Function

    <System.Obsolete("請勿再繼續使用本函數，請改呼叫同名稱但以Connect為第一個的函數")>
    Overloads Public Shared Function CheckConnection(ByRef parTrans As OdbcTransaction, ByRef parCn As OdbcConnection) As Boolean
        Return CheckConnection(parCn, parTrans)
    End Function

    ''' <summary>
    ''' Returns True only when it had to create the connection, which tells the caller that it owns
    ''' it and must close it. The connection is not opened here.
    ''' </summary>
    Overloads Public Shared Function CheckConnection(ByRef parCn As OdbcConnection) As Boolean
        CheckConnection = False
        If parCn Is Nothing Then
            parCn = NewCn()
            CheckConnection = True
        End If
    End Function

    ''' <summary>
    ''' A missing connection is first borrowed from the supplied command, and only then created new,
    ''' which is the one case that returns True. The connection is opened only when a command has to
    ''' be created; a supplied command is not touched.
    ''' </summary>
    Overloads Public Shared Function CheckConnection(ByRef parCn As OdbcConnection, ByRef parCm As OdbcCommand) As Boolean
        CheckConnection = False
        If parCn Is Nothing AndAlso Not parCm Is Nothing Then
            parCn = parCm.Connection
        End If
        If parCn Is Nothing Then
            parCn = NewCn()
            CheckConnection = True
        End If

        '若其一空白
        If parCm Is Nothing Then
            '若db屬性出問題，才需再處理關閉連接
            If parCn.State = ConnectionState.Closed Then
                parCn.Open()
            End If
            parCm = parCn.CreateCommand
            parCm.CommandType = CommandType.Text
            parCm.Connection = parCn
        Else

        End If
    End Function

    ''' <summary>
    ''' Unlike the two-argument overload, this one does not borrow the command's connection, so a
    ''' Nothing parCn always becomes a new connection.
    ''' </summary>
    Overloads Public Shared Function CheckConnection(ByRef parCn As OdbcConnection, ByRef parCm As OdbcCommand, ByVal parObjParams As DBBaseTool.ParameterCollection, Optional ByVal parSqlTxt As String = Nothing) As Boolean
        CheckConnection = False

        If parCn Is Nothing Then
            CheckConnection = True
            parCn = NewCn()
        End If

        '若其一空白
        If parCm Is Nothing Then
            '若db屬性出問題，才需再處理關閉連接
            If parCn.State = ConnectionState.Closed Then
                parCn.Open()
            End If
            parCm = parCn.CreateCommand
            parCm.CommandType = CommandType.Text
            parCm.Connection = parCn
        Else

        End If
        ' VB compares a Nothing string as "", so this test is False for both Nothing and an empty
        ' string, and the existing command text is kept in both cases.
        If parSqlTxt <> Nothing Then
            parCm.CommandText = parSqlTxt
        End If
        If Not parObjParams Is Nothing Then
            ' A supplied collection replaces the command's parameters completely; without one,
            ' existing parameters stay bound.
            parCm.Parameters.Clear()
            For Each objParam As IDataParameter In parObjParams
                parCm.Parameters.Add(objParam)
            Next
        End If
    End Function

    ''' <summary>
    ''' Used by InsertData, UpdateData and DeleteData. Only the branch with neither command nor
    ''' transaction returns True, having opened the connection and begun the transaction itself.
    ''' Every other path returns False, including the cases where a transaction is begun here. With
    ''' a transaction but no command, the command is built on the transaction's connection.
    ''' </summary>
    Overloads Public Shared Function CheckConnection(ByRef parCn As OdbcConnection, ByRef parTrans As OdbcTransaction, ByRef parCm As OdbcCommand) As Boolean
        CheckConnection = False

        '若其一空白
        If parCm Is Nothing Then
            If parTrans Is Nothing Then
                If parCn Is Nothing Then
                    parCn = NewCn()
                End If
                If parCn.State = ConnectionState.Closed Then
                    parCn.Open()
                End If
                parCm = parCn.CreateCommand
                parCm.CommandType = CommandType.Text
                parTrans = parCn.BeginTransaction
                parCm.Connection = parCn
                parCm.Transaction = parTrans
                CheckConnection = True
            Else
                parCm = parTrans.Connection.CreateCommand
                parCm.CommandType = CommandType.Text
                parCm.Connection = parTrans.Connection
                parCm.Transaction = parTrans

                If parCn Is Nothing Then
                    parCn = parTrans.Connection
                End If
            End If
        Else
            '事務處理物件也為空白的狀況，直接開新的
            If parCn Is Nothing Then
                If parTrans Is Nothing Then
                    parCn = NewCn()
                    parCn.Open()
                    parTrans = parCn.BeginTransaction
                Else
                    parCn = parTrans.Connection
                End If
                parCm.Connection = parCn
                parCm.Transaction = parTrans
            Else
                If parTrans Is Nothing Then
                    parTrans = parCm.Transaction
                    'A、B兩階層的Function共享同一組cm對象，
                    'B未處理parCm.Transaction變數，導致A誤認為B已Commit，刪除交易物件
                    'A將空的TransObj傳參數傳入B。若B未能再次偵測到交易物件已取消，會發生No transaction Exception Error。
                End If
                ' Still no transaction after checking the command, so one is begun on the caller's
                ' connection, opening it first if it is closed.
                If parTrans Is Nothing Then
                    If parCn.State = ConnectionState.Closed Then
                        parCn.Open()
                    End If
                    parTrans = parCn.BeginTransaction
                End If
                parCm.Connection = parCn
                parCm.Transaction = parTrans
            End If
        End If
    End Function

    ''' <summary>
    ''' Same creation rules as the three-argument transaction overload when the command is Nothing.
    ''' A supplied command is left with its own connection and transaction untouched; only its text
    ''' and parameters change.
    ''' </summary>
    Overloads Public Shared Function CheckConnection(ByRef parCn As OdbcConnection, ByRef parTrans As OdbcTransaction, ByRef parCm As OdbcCommand, ByVal parObjParams As DBBaseTool.ParameterCollection, Optional ByVal parSqlTxt As String = Nothing) As Boolean
        CheckConnection = False

        If parCm Is Nothing Then
            If parTrans Is Nothing Then
                If parCn Is Nothing Then
                    parCn = NewCn()
                End If
                If parCn.State = ConnectionState.Closed Then
                    parCn.Open()
                End If
                parCm = parCn.CreateCommand
                parCm.CommandType = CommandType.Text
                parTrans = parCn.BeginTransaction
                parCm.Connection = parCn
                parCm.Transaction = parTrans
                CheckConnection = True
            Else
                parCm = parTrans.Connection.CreateCommand
                parCm.CommandType = CommandType.Text
                parCm.Connection = parTrans.Connection
                parCm.Transaction = parTrans

                If parCn Is Nothing Then
                    parCn = parTrans.Connection
                End If
            End If
        End If

        If parSqlTxt <> Nothing Then
            parCm.CommandText = parSqlTxt
        End If
        If Not parObjParams Is Nothing Then
            parCm.Parameters.Clear()
            For Each objParam As IDataParameter In parObjParams
                parCm.Parameters.Add(objParam)
            Next
        End If
    End Function

    ''' <summary>
    ''' Also reopens a Broken connection. When a transaction but no command is given, parCn is not
    ''' filled in from the transaction, so it can stay Nothing. A supplied command gets only its
    ''' text and parameters updated.
    ''' </summary>
    Overloads Public Shared Function CheckConnection(ByRef parCn As OdbcConnection, ByRef parTrans As OdbcTransaction, ByRef parCm As OdbcCommand, ByVal parObjParameters() As IDataParameter, Optional ByVal parSqlTxt As String = Nothing) As Boolean
        CheckConnection = False

        If parCm Is Nothing Then
            If parTrans Is Nothing Then
                If parCn Is Nothing Then
                    parCn = NewCn()
                End If
                If parCn.State = ConnectionState.Closed OrElse parCn.State = ConnectionState.Broken Then
                    parCn.Open()
                End If
                parCm = parCn.CreateCommand

                parTrans = parCn.BeginTransaction
                parCm.CommandType = CommandType.Text
                parCm.Connection = parCn
                parCm.Transaction = parTrans
                CheckConnection = True
            Else
                parCm = parTrans.Connection.CreateCommand
                parCm.CommandType = CommandType.Text
                parCm.Connection = parTrans.Connection
                parCm.Transaction = parTrans
            End If
        Else

        End If

        If parSqlTxt <> Nothing Then
            parCm.CommandText = parSqlTxt
        End If
        If Not parObjParameters Is Nothing Then
            parCm.Parameters.Clear()
            For Each objParam As IDataParameter In parObjParameters
                parCm.Parameters.Add(objParam)
            Next
        End If
    End Function

    ''' <summary>
    ''' 只呼叫了[檢查資料庫連接物件]
    ''' </summary>
    Overloads Public Shared Function CheckConnection(ByRef parCn As OdbcConnection, ByRef parTrans As OdbcTransaction) As Boolean
        ' Returns True only when both were Nothing and it opened a new connection with a new
        ' transaction. Example: a caller connection with no transaction gets a transaction begun
        ' on it, but the result is False.
        CheckConnection = False
        If parCn Is Nothing AndAlso parTrans Is Nothing Then
            parCn = NewCn()
            If parCn.State = ConnectionState.Closed OrElse parCn.State = ConnectionState.Broken Then
                parCn.Open()
            End If
            parTrans = parCn.BeginTransaction
            CheckConnection = True
        Else
            If parCn Is Nothing Then
                parCn = parTrans.Connection
            End If
            If parCn.State = ConnectionState.Closed OrElse parCn.State = ConnectionState.Broken Then
                parCn.Open()
            End If
            If parTrans Is Nothing Then
                parTrans = parCn.BeginTransaction
            End If
            CheckConnection = False
        End If
    End Function

#Region "CheckConnection 補充說明"
    ''' <summary>
    ''' 本檢查函式做了以下事情
    ''' 若cn為空本身的話，則自動開啟一個Connector物件
    ''' 若command為空，則自動建立一個Command
    ''' 若cn狀態為closed，自動執行cn.open();
    ''' 由於未開啟事務處理，直接以cn物件的事項處理，然後指定command物件使用本cn物件
    ''' 本邏輯似乎廢棄，原本設計是給Command物件
    ''' 但若不用自行又建立or使用中的Connection物件，但又想包在同一個事項中
    ''' 則傳入柱Connection或是Transaction中包住的Connection物件皆可運作
    ''' </summary>
    Private Shared Function CheckCn(ByRef parCn As OdbcConnection, ByRef parTrans As OdbcTransaction, ByRef parCm As OdbcCommand) As Boolean

        ' Resolves a missing connection from the command, then from the transaction, and a missing
        ' transaction from the command, before creating whatever is still absent. The result is
        ' True only when all three arguments arrived as Nothing.
        If parCn Is Nothing AndAlso parCm Is Nothing AndAlso parTrans Is Nothing Then
            parCn = NewCn()
            If parCn.State = ConnectionState.Closed OrElse parCn.State = ConnectionState.Broken Then
                parCn.Open()
            End If
            parCm = parCn.CreateCommand
            parTrans = parCn.BeginTransaction
            parCm.Transaction = parTrans
            Return True
        Else
            If parCn Is Nothing Then
                If Not parCm Is Nothing AndAlso Not parCm.Connection Is Nothing Then
                    parCn = parCm.Connection
                End If
                If parCn Is Nothing Then
                    If Not parTrans Is Nothing AndAlso Not parTrans.Connection Is Nothing Then
                        parCn = parTrans.Connection
                    End If
                End If
            End If
            If parTrans Is Nothing Then
                If Not parCm Is Nothing AndAlso Not parCm.Transaction Is Nothing Then
                    parTrans = parCm.Transaction
                End If
            End If
            If parCn Is Nothing Then
                parCn = NewCn()
            End If

            If parCn.State = ConnectionState.Closed OrElse parCn.State = ConnectionState.Broken Then
                parCn.Open()
            End If
            If parTrans Is Nothing Then
                parTrans = parCn.BeginTransaction
            End If
            If parCm Is Nothing Then
                parCm = parCn.CreateCommand
                parCm.Transaction = parTrans
            End If

            Return False
        End If

    End Function

#End Region


#End Region

#Region "UpdateData相關函式"

    Public Shared Function UpdateData(ByVal parTableName As String, ByVal parObjParams As DBBaseTool.ParameterCollection, Optional ByRef parCm As OdbcCommand = Nothing, Optional ByRef parCn As OdbcConnection = Nothing, Optional ByRef parTrans As OdbcTransaction = Nothing) As String
        Dim blnNewTrans As Boolean
        ' A True result means this call began the transaction and owns it, so it must commit or
        ' roll back and then dispose the command and close the connection below. It is also True
        ' when the caller passed a connection but no command and no transaction; that connection
        ' stays open for the caller. On False the caller commits.
        Dim blnNewCn As Boolean = parCn Is Nothing
        ' blnNewCn is read before this call, because CheckConnection fills parCn and that would
        ' hide whether the caller supplied one.
        blnNewTrans = CheckConnection(parCn, parTrans, parCm)

        Dim strAllFieldSetList As String
        Dim strAllFieldWhereSetList As String
        strAllFieldWhereSetList = ""
        strAllFieldSetList = ""

        ' Every item is treated as an OdbcParameter, so the collection must hold only those.
        For Each objParam As OdbcParameter In parObjParams
            ' Only names that begin with "@parOld" go into the WHERE list; every other parameter
            ' becomes a SET item. Example: @parName and @parOldID give "Name=?" in SET and "ID=?"
            ' in WHERE.
            If objParam.ParameterName.IndexOf("@parOld") = 0 Then
                If strAllFieldWhereSetList <> "" Then
                    strAllFieldWhereSetList = strAllFieldWhereSetList & " And "
                End If
                '需跳脫所有Where部分，Where內應使用優化後之參數值
                strAllFieldWhereSetList = strAllFieldWhereSetList & objParam.ParameterName.Replace("@parOld", "") & "=?"
            Else
                If strAllFieldSetList <> "" Then
                    strAllFieldSetList = strAllFieldSetList & ", "
                End If
                strAllFieldSetList = strAllFieldSetList & objParam.ParameterName.Replace("@par", "") & "=?"
            End If

            With parCm
                ' Each parameter object is added to parCm. An OdbcParameter can belong to only one
                ' parameter collection, so the same objects cannot be added to another command
                ' while they are still in this one. ODBC binds ? markers by position, so the SET
                ' values go on here and the @parOld keys after them.
                If objParam.ParameterName.IndexOf("@parOld") <> 0 Then .Parameters.Add(objParam)
            End With
        Next
        ' Second pass: appends the key parameters after all SET values, matching the order of the
        ' "?" markers in "Set ... Where ...".
        For Each objParam As OdbcParameter In parObjParams
            If objParam.ParameterName.IndexOf("@parOld") = 0 Then parCm.Parameters.Add(objParam)
        Next
        Try
            '並未指定條件參數
            If strAllFieldWhereSetList = "" Then
                Throw New Exception("並未指定條件參數。")
            End If

            ' Table and column names are concatenated into the text; only values are bound.
            ' Example: table T with @parName and @parOldID gives " Update T Set ", a line break,
            ' then "Name=? Where ID=?".
            parCm.CommandText = " Update " & parTableName & " Set " & ControlChars.CrLf & strAllFieldSetList & " Where " & strAllFieldWhereSetList
            parCm.CommandType = CommandType.Text

            Try
                DBBaseTool.WriteToFile(parCm.CommandText, parCm)
            Catch ex As Exception

            End Try

            ' Executed through GetDBVal, and the scalar result is ignored. The connection is
            ' already open, so GetDBVal leaves it open, and it adds the XACT_ABORT prefix to the
            ' text when enabled.
            GetDBVal(parCm)

            If blnNewTrans Then
                ' Commits only a transaction this call began. A caller-supplied transaction is
                ' left for the caller to commit.
                parTrans.Commit()
            End If

            ' "Y" is the only value returned; every failure is raised as an exception instead.
            Return "Y"
        Catch ex As Exception
            If blnNewTrans Then
                ' Rolls back only a transaction owned by this call, then rethrows. "Throw ex"
                ' restarts the exception's stack trace at this line.
                parTrans.Rollback()
            End If
            Throw ex
        Finally
            ' Finally runs after both Return and Throw. When the call did not own the transaction,
            ' parCm keeps this statement's text and parameters, so a caller reusing it must clear
            ' Parameters first.
            If blnNewTrans Then
                parCm.Dispose()
                If blnNewCn Then
                    parCn.Close()
                    parCn.Dispose()
                End If
            End If
        End Try
    End Function

    Public Shared Function InsertData(ByVal parTableName As String, ByVal parObjParams As DBBaseTool.ParameterCollection, Optional ByRef parCm As OdbcCommand = Nothing, Optional ByRef parCn As OdbcConnection = Nothing, Optional ByRef parTrans As OdbcTransaction = Nothing) As String
        Dim blnNewTrans As Boolean
        ' Captured before CheckConnection fills parCn, so only a connection created during this
        ' call is closed below.
        Dim blnNewCn As Boolean = parCn Is Nothing
        blnNewTrans = CheckConnection(parCn, parTrans, parCm)

        Dim strAllFieldList As String
        Dim strAllParamList As String
        strAllFieldList = ""
        strAllParamList = ""

        ' Every parameter becomes both a column and a "?" value, in the same order, and is bound
        ' to parCm. An empty collection yields empty column and value lists; there is no check for
        ' it.
        For Each objParam As OdbcParameter In parObjParams
            '欄名of值組
            If strAllFieldList <> "" Then
                strAllFieldList = strAllFieldList & ", "
            End If
            ' The column name is the parameter name with every "@par" removed. Example: @parID and
            ' @parName give "( ID, Name )" and "Values ( ?, ? )". There is no
            ' "@parOld" handling here, so @parOldX would become column "OldX".
            strAllFieldList = strAllFieldList & objParam.ParameterName.Replace("@par", "")

            If strAllParamList <> "" Then
                strAllParamList = strAllParamList & ", "
            End If
            strAllParamList = strAllParamList & "?"

            With parCm
                .Parameters.Add(objParam)
            End With
        Next

        Dim strSql As String
        ' Example: table T with @parID and @parName gives " Insert Into  T ( ID, Name )  ", a line
        ' break, then " Values (  ?, ? )".
        strSql = " Insert Into  " & parTableName & " ( " & strAllFieldList & " )  " & ControlChars.CrLf & " Values (  " & strAllParamList & " )"
        parCm.CommandText = strSql
        parCm.CommandType = CommandType.Text

        Try
            ' Runs the insert through GetDBVal on the already open connection and ignores the
            ' scalar result. A self-begun transaction is committed next.
            GetDBVal(parCm)

            If blnNewTrans Then
                parTrans.Commit()
            End If

            Return "Y"
        Catch ex As Exception
            ' Owned transactions are rolled back before rethrowing. Both branches rethrow the same
            ' exception.
            If blnNewTrans Then
                parTrans.Rollback()
                Throw ex
            End If
            Throw ex
        Finally
            If blnNewTrans Then
                ' The command and a connection created here are disposed only when this call owned
                ' the transaction, as in UpdateData.
                parCm.Dispose()
                If blnNewCn Then
                    parCn.Close()
                    parCn.Dispose()
                End If
            End If
        End Try
    End Function

    Public Shared Function DeleteData(ByVal parTableName As String, ByVal parObjParams As DBBaseTool.ParameterCollection, Optional ByRef parCm As OdbcCommand = Nothing, Optional ByRef parCn As OdbcConnection = Nothing, Optional ByRef parTrans As OdbcTransaction = Nothing) As String
        Dim blnNewTrans As Boolean
        ' Same ownership rules as InsertData: blnNewCn is read before CheckConnection fills parCn.
        Dim blnNewCn As Boolean = parCn Is Nothing
        blnNewTrans = CheckConnection(parCn, parTrans, parCm)

        Dim strAllFieldSetList As String
        Dim strAllFieldWhereSetList As String
        strAllFieldWhereSetList = ""
        strAllFieldSetList = ""

        For Each objParam As OdbcParameter In parObjParams
            ' Only "@parOld" names contribute to the statement. Example: @parOldID gives "ID=?",
            ' while a plain @parName is neither bound nor placed in the SQL text.
            If objParam.ParameterName.IndexOf("@parOld") = 0 Then
                If strAllFieldWhereSetList <> "" Then
                    strAllFieldWhereSetList = strAllFieldWhereSetList & " And "
                End If
                '需跳脫所有Where部分，Where內應使用優化後之參數值
                strAllFieldWhereSetList = strAllFieldWhereSetList & objParam.ParameterName.Replace("@parOld", "") & "=?"
            Else
                If strAllFieldSetList <> "" Then
                    strAllFieldSetList = strAllFieldSetList & ", "
                End If
                strAllFieldSetList = strAllFieldSetList & objParam.ParameterName.Replace("@par", "") & "=?"
            End If

            ' Only the @parOld keys stand in the text as ? markers, so only they are bound.
            With parCm
                If objParam.ParameterName.IndexOf("@parOld") = 0 Then .Parameters.Add(objParam)
            End With
        Next

        Try
            ' Refuses to build a DELETE with no key, so a call with only plain parameters raises
            ' this exception.
            If strAllFieldWhereSetList = "" Then
                Throw New Exception("並未指定條件參數。")
            End If

            Dim strSql As String
            ' Example: table T with @parOldID and @parOldLine gives " Delete From T Where ID=? And
            ' Line=?", with values bound in that order.
            strSql = " Delete From " & parTableName & " Where " & strAllFieldWhereSetList
            parCm.CommandText = strSql
            parCm.CommandType = CommandType.Text

            ' Executes on the open connection through GetDBVal. The XACT_ABORT prefix is added
            ' when enabled.
            GetDBVal(parCm)

            If blnNewTrans Then
                parTrans.Commit()
            End If

            Return "Y"
        Catch ex As Exception
            If blnNewTrans Then
                ' Owned transactions roll back before the exception is rethrown to the caller.
                parTrans.Rollback()
                Throw ex
            End If
            Throw ex
        Finally
            If blnNewTrans Then
                ' Cleanup matches InsertData and UpdateData: the command and a self-created
                ' connection are disposed only when the transaction was owned.
                parCm.Dispose()
                If blnNewCn Then
                    parCn.Close()
                    parCn.Dispose()
                End If
            End If
        End Try
    End Function

#End Region

#Region "Parameter 相關操作"
    Public Shared Function GetParameter(ByVal parParamName As String, ByVal parParamVal As Object, ByVal parParamDataType As OdbcType) As OdbcParameter
        ' Names that do not start with "@" get "@par" prepended. Example: "ID" becomes "@parID",
        ' and "OldID" becomes "@parOldID", which UpdateData and DeleteData treat as a WHERE key.
        ' Names already starting with "@" are kept as given.
        Dim objParam As New OdbcParameter

        With objParam
            .OdbcType = parParamDataType

            If parParamName.IndexOf("@") <> 0 Then
                parParamName = "@par" & parParamName
            End If

            .ParameterName = parParamName
            ' The value is set after the type, so GetParamVal sees the type and can turn Nothing
            ' or an empty string into DBNull.
            .Value = GetParamVal(parParamVal, .OdbcType)
            .IsNullable = True
            .Size = 0
        End With
        Return objParam
    End Function

    ''' <summary>
    ''' Like the OdbcType overload, but looks the type up by name through GetParamDataType.
    ''' </summary>
    Public Shared Function GetParameter(ByVal parParamName As String, ByVal parParamVal As Object, ByVal parParamDataType As String) As OdbcParameter
        Dim objParam As New OdbcParameter
        ' An unknown name gives no OdbcType, and the parameter stays untyped.
        Dim vDataType As OdbcType = GetParamDataType(parParamDataType)

        With objParam
            ' Nothing for an enum is its zero value, which GetParamDataType returns for unknown
            ' names. This test leaves such parameters untyped, and GetParamVal then passes their
            ' values through unchanged.
            If vDataType <> Nothing Then .OdbcType = vDataType

            If parParamName.IndexOf("@") <> 0 Then
                parParamName = "@par" & parParamName
            End If

            .ParameterName = parParamName
            .Value = GetParamVal(parParamVal, vDataType)
            .IsNullable = True
            .Size = 0
        End With
        Return objParam
    End Function

    Public Shared Function GetParamDataType(ByVal parSqlDataType As String) As OdbcType
        ' The match ignores case because both sides go through LCase: "varchar" and "VARCHAR" both
        ' give OdbcType.VarChar. Names not listed, such as "Decimal", return the zero value.
        Select Case LCase(parSqlDataType)
            Case LCase("BigInt")
                Return OdbcType.BigInt
            Case LCase("Binary")
                Return OdbcType.Binary
            Case LCase("Bit")
                Return OdbcType.Bit
            Case LCase("Char")
                Return OdbcType.Char
            Case LCase("Date")
                Return OdbcType.Date
            Case LCase("DateTime")
                Return OdbcType.DateTime
            ' "Float" and "Double" both map to OdbcType.Double, ODBC's double-precision float.
            Case LCase("Float")
                Return OdbcType.Double
            Case LCase("Double")
                Return OdbcType.Double
            Case LCase("Image")
                Return OdbcType.Image
            Case LCase("Int")
                Return OdbcType.Int
            Case LCase("NChar")
                Return OdbcType.NChar
            Case LCase("NText")
                Return OdbcType.NText
            Case LCase("Numeric")
                Return OdbcType.Numeric
            Case LCase("NVarChar")
                Return OdbcType.NVarChar
            Case LCase("Real")
                Return OdbcType.Real
            Case LCase("SmallDateTime")
                Return OdbcType.SmallDateTime
            Case LCase("SmallInt")
                Return OdbcType.SmallInt
            Case LCase("Text")
                Return OdbcType.Text
            Case LCase("Time")
                Return OdbcType.Time
            Case LCase("Timestamp")
                Return OdbcType.Timestamp
            Case LCase("TinyInt")
                Return OdbcType.TinyInt
            Case LCase("UniqueIdentifier")
                Return OdbcType.UniqueIdentifier
            Case LCase("VarBinary")
                Return OdbcType.VarBinary
            Case LCase("VarChar")
                Return OdbcType.VarChar
            Case Else
                Return Nothing
        End Select
    End Function

    Public Shared Function GetParamVal(ByVal parObjVal As Object, ByVal parDataType As OdbcType) As Object
        ' Applies only when a type is set. Nothing, DBNull and any value whose ToString is ""
        ' become DBNull.Value; for example "" becomes DBNull, while 0 stays 0 because its text is
        ' "0". With the zero type, the value is returned unchanged, even Nothing.
        If parDataType <> Nothing AndAlso ((parObjVal Is Nothing OrElse IsDBNull(parObjVal)) OrElse parObjVal.ToString = "") Then
            Return DBNull.Value
        Else
            Return parObjVal
        End If
    End Function

    Public Shared Function GetParamDataLength(ByVal parSqlDataType As String, ByVal parSqlDataVal As Object) As Integer
        ' For text types the result is the trimmed string length: "  ab " gives 2, and Nothing
        ' gives 0 because Nothing & "" is "". Every other type name gives -1.
        Select Case LCase(parSqlDataType)
            Case LCase("Char"), LCase("NChar"), LCase("NText"), LCase("NVarChar"), LCase("Text"), LCase("VarChar")
                Return Trim(parSqlDataVal & "").Length
            Case Else
                Return -1
        End Select
    End Function

    Public Shared Function GetParamDataLength(ByVal parSqlDataType As OdbcType, ByVal parSqlDataVal As Object) As Integer
        ' Same rule as the string overload, keyed by OdbcType: trimmed length for the six text
        ' types, otherwise -1.
        Select Case parSqlDataType
            Case OdbcType.Char, OdbcType.NChar, OdbcType.NText, OdbcType.NVarChar, OdbcType.Text, OdbcType.VarChar
                Return Trim(parSqlDataVal & "").Length
            Case Else
                Return -1
        End Select
    End Function
#End Region
End Class
