' Wraps System.Data.SQLite access in shared helpers that read tables, rows and scalar values, run
' non-query statements, build Insert, Update and Delete statements from named parameters, and
' return one page of a query along with a total count. Most query and execute helpers either
' borrow a caller's connection, transaction or command or create their own through NewCn. The
' Boolean blnNeedClose records which case applies, so only resources the helper created are
' cancelled, closed and disposed at the end. The CheckConnection overloads centralise that choice
' for the data-changing methods and begin a transaction when none is supplied, so UpdateData,
' InsertData and DeleteData commit or roll back only what they started. Parameter names follow the
' convention produced by GetSQLiteParameter: "@par" marks a column value and "@parOld" marks a
' Where condition.
Imports System.Data.SQLite

''' <summary>
''' All members are Shared and the class holds no fields, so each call receives its connection,
''' transaction or command through its parameters.
''' </summary>
Public Class DBSQLiteTool

#Region "  建立並返回 SQLiteConnection  物件 "

    ''' <summary> 建立並返回 SQLiteConnection  物件 </summary>
    Public Shared Function NewCn(Optional ByVal parCnName As String = Nothing) As SQLiteConnection
        Dim strCns As String = ""
        strCns = DBBaseTool.GetConfigCnString(parCnName)

        Return New SQLiteConnection(strCns)
    End Function

#End Region


#Region "  顯示關閉資料庫連線 "
    ''' <summary>顯示關閉資料庫連線</summary>
    Public Shared Function CloseCn(ByRef parCn As SQLiteConnection) As Boolean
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
#End Region

#Region "  取得資料表 "

    ''' <summary> 取得資料表 </summary>
    ''' <param name="parSQLTxt">SQL 語法</param>
    ''' <param name="Params">SQL 參數</param>
    ''' <param name="parCn">SQLiteConnection </param>
    ''' <param name="parTrans">SQLiteTransaction </param>
    ''' <returns>返回DataTable物件</returns>
    ''' <remarks>共用GetDBTable，只是多一個(Optional ByVal parFillWithSchema As Boolean =False)</remarks>
    Private Shared Function GetDBTableBase(ByVal parSQLTxt As String _
        , Optional ByVal Params As System.Data.IDataParameterCollection = Nothing _
        , Optional ByRef parCn As SQLiteConnection = Nothing _
        , Optional ByRef parTrans As SQLiteTransaction = Nothing _
        , Optional ByVal parFillWithSchemaFlag As Boolean = False) As DataTable

        ' Builds a command from the SQL text, the optional connection and the optional
        ' transaction, copies in each parameter, and delegates to the command overload. That
        ' overload creates and later releases a connection when parCn is Nothing. Each item in
        ' Params must be a SQLiteParameter, because the loop casts every item to that type.
        Dim myCmd As SQLiteCommand = New SQLiteCommand(parSQLTxt, parCn, parTrans)

        If (Params IsNot Nothing) Then
            For Each eachParam As SQLiteParameter In Params
                myCmd.Parameters.Add(eachParam)
            Next
        End If
        Return GetDBTableBase(myCmd, parFillWithSchemaFlag)
    End Function

    ''' <summary>
    ''' Opens the command's connection unless it is already Open. When the command has no
    ''' connection, one is created here and flagged in blnNeedClose, so that after the fill the
    ''' command is cancelled, the connection is closed and the command is disposed. A caller's
    ''' connection is left open, even if it was opened here.
    ''' </summary>
    Private Shared Function GetDBTableBase(ByRef parCm As SQLiteCommand _
        , Optional ByVal parFillWithSchemaFlag As Boolean = False) As DataTable

        With parCm
            Dim blnNeedClose As Boolean
            If .Connection Is Nothing Then
                .Connection = NewCn()
                blnNeedClose = True
            Else
                blnNeedClose = False
            End If
            If (.Connection.State <> ConnectionState.Open) Then
                .Connection.Open()
            End If


            Dim myDA As New SQLiteDataAdapter
            With myDA
                .SelectCommand = parCm
                .SelectCommand.Transaction = parCm.Transaction


                Dim resultDT As New DataTable

                ' The logging call is wrapped so that any failure in DBBaseTool.WriteToFile is
                ' ignored and the query still runs.
                Try
                    DBBaseTool.WriteToFile(.SelectCommand.CommandText, .SelectCommand)
                Catch ex As Exception
                End Try

                ' With the flag set, FillSchema first adds the columns with the schema details the
                ' provider reports, such as keys, AllowDBNull and MaxLength, using mapped table
                ' names. Fill then loads the rows into that prepared table.
                If (parFillWithSchemaFlag = True) Then
                    .FillSchema(resultDT, SchemaType.Mapped)
                End If
                .Fill(resultDT)

                If (blnNeedClose) Then
                    parCm.Cancel()
                    ' Passing the Connection property ByRef lets CloseCn write Nothing back into
                    ' it before the command is disposed.
                    CloseCn(parCm.Connection)
                    parCm.Dispose()
                End If
                Return resultDT
            End With
        End With

    End Function

    ''' <summary>
    ''' Unlike GetDBTableBase, this overload stores a newly created connection in the caller's
    ''' parCn. CloseCn then clears that same ByRef variable, so it is Nothing again on return. For
    ''' example, GetDBTable(sql) with no connection creates, opens, fills and closes, leaving
    ''' nothing open. GetDBTable(sql, , cn) with a closed cn opens it and returns with cn still
    ''' open.
    ''' </summary>
    Public Shared Function GetDBTable(ByVal parSQLTxt As String _
        , Optional ByVal Params As System.Data.IDataParameterCollection = Nothing _
        , Optional ByRef parCn As SQLiteConnection = Nothing _
        , Optional ByRef parTrans As SQLiteTransaction = Nothing) As DataTable

        Dim blnNeedClose As Boolean
        If (parCn Is Nothing) Then
            parCn = NewCn()
            blnNeedClose = True
        Else
            blnNeedClose = False
        End If

        Dim dt As New DataTable
        Dim myDA As New SQLiteDataAdapter(parSQLTxt, parCn)
        With myDA.SelectCommand
            ' A Nothing transaction leaves the adapter's command outside any transaction.
            .Transaction = parTrans

            If (Params IsNot Nothing) Then
                For Each eachParam As SQLiteParameter In Params
                    .Parameters.Add(eachParam)
                Next
            End If
        End With


        Try
            DBBaseTool.WriteToFile(myDA.SelectCommand.CommandText, myDA.SelectCommand)
        Catch ex As Exception
        End Try

        Dim mystat As ConnectionState = parCn.State
        ' Only a Closed connection is opened here; a connection in any other state is handed to
        ' Fill as it is.
        If mystat = ConnectionState.Closed Then
            parCn.Open()
        End If

        ' The Finally block releases a connection created by this call even when Fill throws, and
        ' it never closes a connection the caller passed in.
        Try
            myDA.Fill(dt)
        Finally
            If (blnNeedClose) Then
                myDA.SelectCommand.Cancel()
                CloseCn(parCn)
            End If
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Follows the same flow as GetDBTableBase without the schema step. A missing connection is
    ''' created, used and released along with the command, while a supplied connection is opened if
    ''' needed and left open.
    ''' </summary>
    Public Shared Function GetDBTable(ByRef parCm As SQLiteCommand) As DataTable

        With parCm

            Dim blnNeedClose As Boolean
            If .Connection Is Nothing Then
                .Connection = NewCn()
                blnNeedClose = True
            Else
                blnNeedClose = False
            End If
            If (.Connection.State <> ConnectionState.Open) Then
                .Connection.Open()
            End If


            Dim myDA As New SQLiteDataAdapter
            With myDA
                .SelectCommand = parCm
                .SelectCommand.Transaction = parCm.Transaction


                Dim resultDT As New DataTable

                Try
                    DBBaseTool.WriteToFile(.SelectCommand.CommandText, .SelectCommand)
                Catch ex As Exception
                End Try

                .Fill(resultDT)

                If (blnNeedClose) Then
                    parCm.Cancel()
                    CloseCn(parCm.Connection)
                    parCm.Dispose()
                End If
                Return resultDT
            End With
        End With

    End Function

#Region "  Get DB Table With Schema  "

    ''' <summary> 取得 資料表 資料，含 Schema </summary>
    ''' <param name="parSQLTxt">SQL 語法</param>
    ''' <param name="Params">SQL 參數</param>
    ''' <param name="parCn">SQLiteConnection</param>
    ''' <param name="parTrans">SQLiteTransaction</param>
    ''' <returns>表結構, SQLiteDataAdapater.FillSchema</returns>
    Public Shared Function GetDBTableWithSchema(ByVal parSQLTxt As String _
        , Optional ByVal Params As System.Data.IDataParameterCollection = Nothing _
        , Optional ByRef parCn As SQLiteConnection = Nothing _
        , Optional ByRef parTrans As SQLiteTransaction = Nothing) As DataTable

        ' Delegates with the schema flag set, so the keys and column constraints reported by the
        ' provider are applied to the returned table before its rows are loaded.
        Return GetDBTableBase(parSQLTxt, Params, parCn, parTrans, True)
    End Function


    ''' <summary> 取得 資料表 資料，含 Schema </summary>
    ''' <param name="parCm">SQLiteCommand </param>
    ''' <returns>表結構 SQLiteDataAdapater.FillSchema</returns>
    Public Shared Function GetDBTableWithSchema(ByRef parCm As SQLiteCommand) As DataTable
        Return GetDBTableBase(parCm, True)
    End Function

#End Region

#End Region

#Region "  Get Row "

    ''' <summary>
    ''' Runs the query through GetDBTable and returns only the first row, or Nothing when no rows
    ''' come back. Any further rows are discarded. The returned row stays attached to its DataTable,
    ''' so its Table and column definitions remain reachable.
    ''' </summary>
    Public Shared Function GetDBRow(ByVal parSQLTxt As String _
        , Optional ByVal Params As System.Data.IDataParameterCollection = Nothing _
        , Optional ByRef parCn As SQLiteConnection = Nothing _
        , Optional ByRef parTrans As SQLiteTransaction = Nothing) As DataRow

        Dim dt As DataTable
        dt = GetDBTable(parSQLTxt, Params, parCn, parTrans)

        If dt.Rows.Count > 0 Then
            Return dt.Rows.Item(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Applies the same first-row-or-Nothing rule to a prepared command, with connection handling
    ''' taken from GetDBTable(parCm).
    ''' </summary>
    Public Shared Function GetDBRow(ByRef parCm As SQLiteCommand) As DataRow

        Dim dt As DataTable
        dt = GetDBTable(parCm)

        If dt.Rows.Count > 0 Then
            Return dt.Rows.Item(0)
        Else
            Return Nothing
        End If
    End Function

#Region "  Get DB Row With Schema  "

    ''' <summary> 取得 Row 資料，含 Schema </summary>
    ''' <param name="parSQLTxt">SQL 語法</param>
    ''' <param name="Params">SQL 參數</param>
    ''' <param name="parCn">SQLiteConnection </param>
    ''' <param name="parTrans">SQLiteTransaction </param>
    ''' <returns>SQLiteDataAdapaterAdapter .FillSchema 處理後的 Row 資料</returns>
    Public Shared Function GetDBRowWithSchema(ByVal parSQLTxt As String _
        , Optional ByVal Params As System.Data.IDataParameterCollection = Nothing _
        , Optional ByRef parCn As SQLiteConnection = Nothing _
        , Optional ByRef parTrans As SQLiteTransaction = Nothing) As DataRow

        Dim dt As DataTable
        ' The row comes from a table prepared by FillSchema, so its columns carry the schema
        ' details set before the fill.
        dt = GetDBTableWithSchema(parSQLTxt, Params, parCn, parTrans)

        If dt.Rows.Count > 0 Then
            Return dt.Rows.Item(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary> 取得 Row 資料，含 Schema </summary>
    ''' <param name="parCm">SQLiteCommand </param>
    ''' <returns>SQLiteDataAdapaterAdapter .FillSchema 處理後的 Row 資料</returns>
    Public Shared Function GetDBRowWithSchema(ByRef parCm As SQLiteCommand) As DataRow

        Dim dt As DataTable
        dt = GetDBTableWithSchema(parCm)

        If dt.Rows.Count > 0 Then
            Return dt.Rows.Item(0)
        Else
            Return Nothing
        End If
    End Function

#End Region

#End Region


#Region "  查詢單一資料 "

    ''' <summary>查詢單一資料</summary>
    ''' <remarks>
    '''  2010/3/18  參數相同原則，凡IDBCommand.Parameter為必要，
    '''               IDBCommand.CommandText 為必要，
    '''               後續所使用 Parameters 一定要含 IDBCommand 參數才不會亂  
    ''' </remarks>
    Public Shared Function GetDBVal(ByVal parSQLTxt As String _
           , Optional ByVal Params As System.Data.IDataParameterCollection = Nothing _
           , Optional ByRef parCn As SQLiteConnection = Nothing _
           , Optional ByRef parTrans As SQLiteTransaction = Nothing) As Object
        ' Tracks whether the connection is created here. In that case it is stored in the caller's
        ' parCn and then cleared again by CloseCn, so the caller sees Nothing on return.
        Dim blnNeedClose As Boolean

        If (parCn Is Nothing) Then
            parCn = NewCn()
            blnNeedClose = True
        Else
            blnNeedClose = False
        End If
        ' Any state other than Open, including Broken, leads to an Open call here.
        If parCn.State <> ConnectionState.Open Then
            parCn.Open()
        End If

        Dim myCmd As New SQLiteCommand(parSQLTxt, parCn, parTrans)
        If (Params IsNot Nothing) Then
            For Each eachParam As SQLiteParameter In Params
                myCmd.Parameters.Add(eachParam)
            Next
        End If

        Try
            DBBaseTool.WriteToFile(myCmd.CommandText, myCmd)
        Catch ex As Exception

        End Try

        Dim obj As Object
        Try
            ' ExecuteScalar returns the first column of the first row, or Nothing when the
            ' statement yields no rows. The raw Object, which may be DBNull, is returned for the
            ' caller to convert.
            obj = myCmd.ExecuteScalar
        Finally
            ' The Finally block cancels and disposes a self-created command and closes its
            ' connection even if ExecuteScalar throws.
            If (blnNeedClose) Then
                myCmd.Cancel()
                myCmd.Dispose()
                CloseCn(parCn)
            End If
        End Try

        Return obj

    End Function
    ''' <summary>查詢單一資料</summary>
    ''' <param name="parCm">儲存過程執行命令</param>
    Public Shared Function GetDBVal(ByRef parCm As SQLiteCommand) As Object

        ' Runs a prepared command. When it has no connection, one is created, used and closed, and
        ' the command itself is then disposed. A command that already has a connection keeps it
        ' open. This lets UpdateData, InsertData and DeleteData run their statements inside the
        ' transaction they set on the command.
        With parCm
            Dim blnNeedClose As Boolean
            If .Connection Is Nothing Then
                .Connection = NewCn()
                blnNeedClose = True
            Else
                blnNeedClose = False
            End If
            If (.Connection.State <> ConnectionState.Open) Then
                .Connection.Open()
            End If

            Try
                DBBaseTool.WriteToFile(.CommandText, parCm)
            Catch ex As Exception

            End Try

            Dim obj As Object = .ExecuteScalar()

            If (blnNeedClose) Then
                parCm.Cancel()
                CloseCn(parCm.Connection)
                parCm.Dispose()
            End If

            Return obj

        End With
    End Function

#End Region

#Region "  查詢表資料 "

    ''' <summary>查詢資料筆數</summary>
    Public Shared Function GetDBExec(ByVal parSQLTxt As String _
          , Optional ByVal Params As System.Data.IDataParameterCollection = Nothing _
          , Optional ByRef parCn As SQLiteConnection = Nothing _
          , Optional ByRef parTrans As SQLiteTransaction = Nothing) As Integer


        '' 在函式內所使用的連線，請不要放在 Using 內
        '' 因為 Using Block 的作用是 用完即馬上 呼叫 Dispose 釋放資源

        Dim blnNeedClose As Boolean
        ' Uses the same ownership rule as GetDBVal. A connection created here is stored in parCn,
        ' opened, and closed again in the Finally block, which leaves parCn Nothing on return.
        If (parCn Is Nothing) Then
            parCn = NewCn()
            blnNeedClose = True
        Else
            blnNeedClose = False
        End If
        If (parCn.State <> ConnectionState.Open) Then
            parCn.Open()
        End If

        Dim myCmd As New SQLiteCommand(parSQLTxt, parCn, parTrans)

        If (Params IsNot Nothing) Then
            For Each eachParam As SQLiteParameter In Params
                myCmd.Parameters.Add(eachParam)
            Next
        End If

        Try
            DBBaseTool.WriteToFile(myCmd.CommandText, myCmd)
        Catch ex As Exception

        End Try

        Dim obj As Object
        Try
            ' ExecuteNonQuery returns the number of rows the statement changed. That count is held
            ' as an Object and converted back with CInt for the Integer result.
            obj = myCmd.ExecuteNonQuery
        Finally
            If blnNeedClose Then
                myCmd.Cancel()
                CloseCn(parCn)
                myCmd.Dispose()
            End If
        End Try

        Return CInt(obj)

    End Function
    ''' <summary>查詢資料筆數</summary>
    ''' <param name="parCm">儲存過程執行命令</param>
    Public Shared Function GetDBExec(ByRef parCm As SQLiteCommand) As Integer


        '' 在函式內所使用的連線，請不要放在 Using 內
        '' 因為 Using Block 的作用是 用完即馬上 呼叫 Dispose 釋放資源
        With parCm

            ' Mirrors GetDBVal(parCm) but returns the changed-row count. Only a connection created
            ' here is closed, and in that case the command is disposed as well.
            Dim blnNeedClose As Boolean

            If (.Connection) Is Nothing Then
                .Connection = NewCn()
                blnNeedClose = True
            Else
                blnNeedClose = False
            End If
            If (.Connection.State <> ConnectionState.Open) Then
                .Connection.Open()
            End If

            Try
                DBBaseTool.WriteToFile(.CommandText, parCm)
            Catch ex As Exception

            End Try

            Dim obj As Object = .ExecuteNonQuery()

            If blnNeedClose Then
                parCm.Cancel()
                CloseCn(parCm.Connection)
                parCm.Dispose()
            End If

            Return CInt(obj)
        End With


    End Function

#End Region

#Region "  Create SQLiteCommand 物件 "
    ''' <summary>
    ''' Builds a plain-text command from the SQL and the parameters and attaches the given
    ''' connection and transaction without opening anything. Either may be Nothing; the query
    ''' helpers that take a command then create and release their own connection. A new command
    ''' object is returned on every call.
    ''' </summary>
    Public Shared Function CreateSQLiteCommand(ByVal parSql As String _
                                            , ByVal parameters() As IDataParameter _
                                            , Optional ByRef parCm As SQLiteCommand = Nothing _
                                            , Optional ByRef parCn As SQLiteConnection = Nothing _
                                            , Optional ByRef parTrans As SQLiteTransaction = Nothing _
                                            ) As SQLiteCommand
        Dim cm As New SQLiteCommand

        ' A Nothing array leaves the command's parameter collection empty.
        If (parameters IsNot Nothing) Then
            For Each eachParam As IDataParameter In parameters
                cm.Parameters.Add(eachParam)
            Next
        End If

        cm.CommandText = parSql
        cm.CommandType = CommandType.Text
        cm.Transaction = parTrans
        cm.Connection = parCn

        Return cm
    End Function

    ''' <summary>
    ''' Works like the array overload but reads the parameters from a
    ''' DBBaseTool.ParameterCollection, each item of which must be an IDataParameter.
    ''' </summary>
    Public Shared Function CreateSQLiteCommand(ByVal parSql As String _
                                             , ByVal parParams As DBBaseTool.ParameterCollection _
                                             , Optional ByRef parCm As SQLiteCommand = Nothing _
                                             , Optional ByRef parCn As SQLiteConnection = Nothing _
                                             , Optional ByRef parTrans As SQLiteTransaction = Nothing _
                                             ) As SQLiteCommand
        Dim cm As New SQLiteCommand

        If (parParams IsNot Nothing) Then
            For Each eachParam As IDataParameter In parParams
                cm.Parameters.Add(eachParam)
            Next
        End If

        cm.CommandText = parSql
        cm.CommandType = CommandType.Text
        cm.Transaction = parTrans
        cm.Connection = parCn

        Return cm
    End Function
#End Region

#Region "  檢查連線狀態 "

    ''' <summary>
    ''' Ensures a command and a connection exist for a call without a transaction. When only a
    ''' command is given, its connection is adopted into parCn. A new connection is created only
    ''' when neither argument supplies one, and the True result tells the caller it owns that
    ''' connection. The connection is opened only on the path that creates the command.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parCm As SQLiteCommand _
                                        , ByRef parCn As SQLiteConnection _
                                        ) As Boolean

        Dim blnNeedClose As Boolean = False

        If (parCn Is Nothing AndAlso parCm IsNot Nothing) Then
            parCn = parCm.Connection
        End If
        If parCn Is Nothing Then
            parCn = NewCn()
            blnNeedClose = True
        End If
        If (parCm Is Nothing) Then
            With parCn
                If parCn.State = ConnectionState.Closed Then
                    parCn.Open()
                End If
                parCm = parCn.CreateCommand
                parCm.CommandType = CommandType.Text
                parCm.Connection = parCn
            End With
        End If
        Return blnNeedClose
    End Function

    ''' <summary>
    ''' Unlike the overload above, this one does not adopt a supplied command's connection, so a
    ''' Nothing parCn always produces a new connection and a True result. Once the command exists,
    ''' non-empty SQL text replaces CommandText, and a non-Nothing collection replaces the command's
    ''' parameters entirely.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parCm As SQLiteCommand _
                                            , ByRef parCn As SQLiteConnection _
                                            , ByVal parObjParams As DBBaseTool.ParameterCollection _
                                            , Optional ByVal parSqlTxt As String = Nothing _
                                            ) As Boolean

        Dim blnNeedClose As Boolean = False

        If (parCn Is Nothing) Then
            blnNeedClose = True
            parCn = NewCn()
        End If

        If (parCm Is Nothing) Then
            With parCn
                If parCn.State = ConnectionState.Closed Then
                    parCn.Open()
                End If
                parCm = parCn.CreateCommand
                parCm.CommandType = CommandType.Text
                parCm.Connection = parCn
            End With
        End If

        ' The comparison with Nothing is a string comparison in which Nothing equals the empty
        ' string, so both Nothing and "" keep the existing CommandText.
        If (parSqlTxt <> Nothing) Then
            parCm.CommandText = parSqlTxt
        End If
        If (parObjParams IsNot Nothing) Then
            ' Clear runs before the adds, so parameters from an earlier statement on a reused
            ' command do not carry over.
            parCm.Parameters.Clear()
            For Each ep As IDataParameter In parObjParams
                parCm.Parameters.Add(ep)
            Next
        End If

        Return blnNeedClose
    End Function

    ''' <summary>
    ''' Prepares a command that runs inside a transaction. A supplied command returns False at once
    ''' and leaves parTrans and parCn untouched. With no transaction, the connection is created if
    ''' needed, opened if Closed, and a new transaction is begun on it; True then means the caller
    ''' must commit or roll back and dispose the command. With a transaction but no command, the
    ''' command is built on the transaction's connection and False is returned.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parCm As SQLiteCommand _
                                            , ByRef parTrans As SQLiteTransaction _
                                            , ByRef parCn As SQLiteConnection _
                                            ) As Boolean

        Dim blnNeedClose As Boolean = False

        If Not parCm Is Nothing Then
            Return False
        Else
            If parTrans Is Nothing Then
                If parCn Is Nothing Then
                    parCn = NewCn()
                End If

                Dim stat As ConnectionState = parCn.State
                If stat = ConnectionState.Closed Then
                    parCn.Open()
                End If

                parCm = parCn.CreateCommand
                parCm.CommandType = CommandType.Text
                ' BeginTransaction needs an open connection, which is why the Open above must come
                ' first.
                parTrans = parCn.BeginTransaction
                parCm.Connection = parCn
                parCm.Transaction = parTrans
                blnNeedClose = True
            Else
                parCm = parTrans.Connection.CreateCommand
                parCm.CommandType = CommandType.Text
                parCm.Connection = parTrans.Connection
                parCm.Transaction = parTrans
            End If

        End If

        Return blnNeedClose
    End Function


    ''' <summary>
    ''' Combines the transaction logic of the previous overload with the text and parameter
    ''' replacement of the ParameterCollection overload. Unlike the previous overload, a supplied
    ''' command still receives the new SQL and parameters, and the method then returns False.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parCm As SQLiteCommand _
                                            , ByRef parTrans As SQLiteTransaction _
                                            , ByRef parCn As SQLiteConnection _
                                            , ByVal parObjParams As DBBaseTool.ParameterCollection _
                                            , Optional ByVal parSqlTxt As String = Nothing _
                                            ) As Boolean

        Dim blnNeedClose As Boolean = False

        If (parCm Is Nothing) Then
            If (parTrans Is Nothing) Then
                If (parCn Is Nothing) Then
                    parCn = NewCn()
                End If
                Dim stat As ConnectionState = parCn.State
                If (stat = ConnectionState.Closed) Then
                    parCn.Open()
                End If
                parCm = parCn.CreateCommand
                parCm.CommandType = CommandType.Text
                parTrans = parCn.BeginTransaction
                parCm.Connection = parCn
                parCm.Transaction = parTrans
                blnNeedClose = True
            Else
                parCm = parTrans.Connection.CreateCommand
                parCm.CommandType = CommandType.Text
                parCm.Connection = parTrans.Connection
                parCm.Transaction = parTrans
            End If
        End If

        If (parSqlTxt <> Nothing) Then
            parCm.CommandText = parSqlTxt
        End If
        If (parObjParams IsNot Nothing) Then
            parCm.Parameters.Clear()
            For Each ep As IDataParameter In parObjParams
                parCm.Parameters.Add(ep)
            Next
        End If

        Return blnNeedClose
    End Function

    ''' <summary>
    ''' Works like the ParameterCollection version but takes an IDataParameter array. It also
    ''' reopens a connection whose state is Broken, not only one that is Closed.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parCm As SQLiteCommand _
                                            , ByRef parTrans As SQLiteTransaction _
                                            , ByRef parCn As SQLiteConnection _
                                            , ByVal parObjParameters() As IDataParameter _
                                            , Optional ByVal parSqlTxt As String = Nothing _
                                            ) As Boolean
        Dim blnNeedClose As Boolean = False

        If (parCm Is Nothing) Then
            If (parTrans Is Nothing) Then
                If (parCn Is Nothing) Then
                    parCn = NewCn()
                End If
                Dim stat As ConnectionState = parCn.State
                If (stat = ConnectionState.Closed Or stat = ConnectionState.Broken) Then
                    parCn.Open()
                End If

                parCm = parCn.CreateCommand
                parTrans = parCn.BeginTransaction
                parCm.CommandType = CommandType.Text
                parCm.Connection = parCn
                parCm.Transaction = parTrans
                blnNeedClose = True
            Else
                parCm = parTrans.Connection.CreateCommand
                parCm.CommandType = CommandType.Text
                parCm.Connection = parTrans.Connection
                parCm.Transaction = parTrans
            End If

        End If

        If (parSqlTxt <> Nothing) Then
            parCm.CommandText = parSqlTxt
        End If
        If (parObjParameters IsNot Nothing) Then
            parCm.Parameters.Clear()
            For Each ep As IDataParameter In parObjParameters
                parCm.Parameters.Add(ep)
            Next
        End If

        Return blnNeedClose
    End Function

    ''' <summary>
    ''' Begins a transaction when none is given, creating and opening the connection if needed, and
    ''' returns True so the caller knows it must finish that transaction. When a transaction is
    ''' supplied, it is returned unchanged with False and parCn is not examined.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parTrans As SQLiteTransaction, ByRef parCn As SQLiteConnection) As Boolean
        Dim blnNeedClose As Boolean = False


        If (parTrans Is Nothing) Then
            If (parCn Is Nothing) Then
                parCn = NewCn()
            End If
            Dim stat As ConnectionState = parCn.State
            If (stat = ConnectionState.Closed) Then
                parCn.Open()
            End If

            parTrans = parCn.BeginTransaction
            blnNeedClose = True

        End If

        Return blnNeedClose

    End Function


#End Region

#Region "  更新資料 "

    Public Shared Function UpdateData(ByVal parTableName As String _
                                        , ByVal parObjParams As DBBaseTool.ParameterCollection _
                                        , Optional ByRef parCm As SQLiteCommand = Nothing _
                                        , Optional ByRef parCn As SQLiteConnection = Nothing _
                                        , Optional ByRef parTrans As SQLiteTransaction = Nothing _
                                        ) As String
        '' 設定交易開始(依參數包括 Tran 方式、資料庫連線)
        Dim blnNewCn As Boolean = parCn Is Nothing
        ' blnNewCn is captured before this call because CheckConnection may fill parCn; only a
        ' connection that was absent on entry is closed in the Finally block. blnNeedClose is True
        ' only when CheckConnection began the transaction, which also means it built parCm.
        Dim blnNeedClose As Boolean = CheckConnection(parCm, parTrans, parCn)

        Dim strSql As String
        Dim strWhereCond As String = ""
        Dim strFldValPair As String = ""
        Dim p As SQLiteParameter
        For Each p In parObjParams
            ' IndexOf returning 0 means the name starts with "@parOld", so any such parameter,
            ' whatever follows, is treated as a condition rather than a value.
            If p.ParameterName.IndexOf("@parOld") = 0 Then
                If Not strWhereCond = "" Then
                    strWhereCond &= " And "
                End If
                strWhereCond &= p.ParameterName.Replace("@parOld", "") & "=" & p.ParameterName
            Else

                If Not strFldValPair = "" Then
                    strFldValPair &= ", "
                End If
                ' Replace removes every "@par" in the name, so @parPrice yields the column Price.
                strFldValPair &= p.ParameterName.Replace("@par", "") & "=" & p.ParameterName
            End If

            With parCm
                ' Every parameter, whether a condition or a value, is added to the command. On a
                ' caller-supplied command, these are appended to the parameters it already holds.
                .Parameters.Add(p)
            End With
        Next

        Try
            ' An Update without any @parOld parameter is refused rather than run against every
            ' row. The exception goes through the Catch below, so a transaction begun here is
            ' rolled back.
            If strWhereCond = "" Then
                Throw New Exception("並未指定條件參數。")
            Else
                ' The table name and column names are placed directly into the SQL text; only the
                ' values are bound as parameters.
                strSql = " Update " & parTableName & " Set " & vbCrLf & _
                    strFldValPair & " Where " & strWhereCond
            End If

            With parCm
                .CommandText = strSql
                .CommandType = CommandType.Text
            End With

            Try
                DBBaseTool.WriteToFile(parCm.CommandText, parCm)
            Catch ex As Exception

            End Try
            ' When parCm came from CheckConnection, it already carries the connection and
            ' transaction, so GetDBVal uses them and leaves them open for the commit below.
            GetDBVal(parCm)
            ' Only a transaction begun here is committed; a caller's transaction stays open for
            ' the caller to finish.
            If (blnNeedClose) Then
                parTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If (blnNeedClose) Then
                parTrans.Rollback()
            End If
            Throw ex
        Finally

            ' Cleanup follows ownership. The command is disposed only when this method built it,
            ' and the connection is closed only if it was also created here. A caller's connection
            ' therefore survives even after a transaction begun here is committed.
            If (blnNeedClose) Then
                parCm.Dispose()
                If blnNewCn Then
                    parCn.Close()
                    parCn.Dispose()
                End If
            End If
        End Try
    End Function

#End Region

#Region "  新增資料 "

    ''' <summary>新增資料</summary>
    Public Shared Function InsertData(ByVal parTableName As String _
                                            , ByVal parObjParams As DBBaseTool.ParameterCollection _
                                            , Optional ByRef parCm As SQLiteCommand = Nothing _
                                            , Optional ByRef parCn As SQLiteConnection = Nothing _
                                            , Optional ByRef parTrans As SQLiteTransaction = Nothing _
                                            ) As String
        Dim blnNewCn As Boolean = parCn Is Nothing
        ' Uses the same ownership bookkeeping as UpdateData: the transaction and command are owned
        ' when blnNeedClose is True, and the connection is owned when blnNewCn is also True.
        Dim blnNeedClose As Boolean = CheckConnection(parCm, parTrans, parCn)
        Dim strSql As String
        Dim strFldList As String = ""
        Dim strFldValList As String = ""
        Dim p As SQLiteParameter
        ' Every parameter contributes both a column and a placeholder, in the same order. For
        ' @parName and @parAge on table T, the statement becomes " Insert Into  T ( Name, Age )",
        ' a line break, then " Values (  @parName, @parAge )". Names starting with "@parOld" get
        ' no special treatment here.
        For Each p In parObjParams
            If Not strFldList = "" Then
                strFldList &= ", "
            End If
            strFldList &= p.ParameterName.Replace("@par", "")
            If Not strFldValList = "" Then
                strFldValList &= ", "
            End If
            strFldValList &= p.ParameterName
            With parCm
                .Parameters.Add(p)
            End With
        Next
        strSql = " Insert Into  " & parTableName & " ( " & strFldList & " )  " & vbCrLf & _
            " Values (  " & strFldValList & " )"

        With parCm
            .CommandText = strSql
            .CommandType = CommandType.Text
        End With
        Try
            ' The statement runs through GetDBVal, its scalar result is discarded, and "Y" signals
            ' success.
            GetDBVal(parCm)
            If (blnNeedClose) Then
                parTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            ' A transaction begun here is rolled back before the exception is rethrown. Under a
            ' caller's transaction, the exception is rethrown and the rollback is left to the
            ' caller.
            If (blnNeedClose) Then
                parTrans.Rollback()
                Throw ex
            End If
            Throw ex
        Finally

            If (blnNeedClose) Then
                parCm.Dispose()
                If blnNewCn Then
                    parCn.Close()
                    parCn.Dispose()
                End If
            End If
        End Try

    End Function

#End Region

#Region "  刪除資料 "

    ''' <summary>刪除資料</summary>
    Public Shared Function DeleteData(ByVal parTableName As String _
                                             , ByVal parObjParams As DBBaseTool.ParameterCollection _
                                             , Optional ByRef parCm As SQLiteCommand = Nothing _
                                             , Optional ByRef parCn As SQLiteConnection = Nothing _
                                             , Optional ByRef parTrans As SQLiteTransaction = Nothing _
                                             ) As String
        ' Builds a Delete whose Where clause comes only from "@parOld" parameters joined with And.
        ' For @parOldId and @parOldLine on table T, the statement is " Delete From T Where
        ' Id=@parOldId And Line=@parOldLine". Other parameters are still added to the command but
        ' do not appear in the SQL text.
        Dim blnNewCn As Boolean = parCn Is Nothing
        Dim blnNeedClose As Boolean = CheckConnection(parCm, parTrans, parCn)
        Dim strSql As String
        Dim strWhereCond As String = ""
        Dim strFldValList As String = ""
        Dim p As SQLiteParameter
        For Each p In parObjParams
            If p.ParameterName.IndexOf("@parOld") = 0 Then
                If Not strWhereCond = "" Then
                    strWhereCond &= " And "
                End If
                strWhereCond &= p.ParameterName.Replace("@parOld", "") & "=" & p.ParameterName
            Else
                If Not strFldValList = "" Then
                    strFldValList &= ", "
                End If
                strFldValList &= p.ParameterName.Replace("@par", "") & "=" & p.ParameterName
            End If
            With parCm
                .Parameters.Add(p)
            End With
        Next

        Try
            ' With no condition parameter, the method throws before any SQL runs, and a
            ' transaction begun here is rolled back in the Catch block.
            If strWhereCond = "" Then
                Throw New Exception("並未指定條件參數。")
            Else
                strSql = " Delete From " & parTableName & " Where " & strWhereCond

            End If

            With parCm
                .CommandText = strSql
                .CommandType = CommandType.Text
            End With

            GetDBVal(parCm)
            If (blnNeedClose) Then
                parTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If (blnNeedClose) Then
                parTrans.Rollback()
                Throw ex
            End If
            Throw ex
        Finally

            If (blnNeedClose) Then
                parCm.Dispose()
                If blnNewCn Then
                    parCn.Close()
                    parCn.Dispose()
                End If
            End If
        End Try
    End Function

#End Region

#Region "  建立 SQLiteParameter "

    ''' <summary>生成通用參數 </summary>
    ''' <param name="parParamName">欄位名稱</param>
    ''' <param name="parParamVal">欄位值</param>
    Public Shared Function GetSQLiteParameter(ByVal parParamName As String _
                                           , ByVal parParamVal As Object _
                                           , ByVal parParamDataType As DbType _
                                             ) As SQLiteParameter

        ' Names without a leading "@" get the "@par" prefix that UpdateData, InsertData and
        ' DeleteData parse, so "Id" becomes "@parId" and "OldId" becomes "@parOldId", while "@Id"
        ' is kept as given. The value passes through GetSQLiteParamVal so that empty input can
        ' become a typed null.
        Dim cp As New SQLiteParameter
        With cp
            .DbType = parParamDataType
            If parParamName.IndexOf("@") <> 0 Then
                parParamName = "@par" & parParamName
            End If
            .ParameterName = parParamName
            .Value = GetSQLiteParamVal(parParamVal, parParamDataType)
            .Size = 0
        End With

        Return cp
    End Function

    Public Shared Function GetSQLiteParameter(ByVal parParamName As String _
                                              , ByVal parParamVal As Object _
                                              , ByVal parParamDataType As String _
                                              ) As SQLiteParameter

        ' Works like the DbType overload, but the type name is first mapped through
        ' GetSQLiteParamDataType, once for DbType and once for null handling. An unrecognised name
        ' therefore yields AnsiString, and the value is kept exactly as given.
        Dim cp As New SQLiteParameter
        With cp
            .DbType = GetSQLiteParamDataType(parParamDataType)
            If parParamName.IndexOf("@") <> 0 Then
                parParamName = "@par" & parParamName
            End If
            .ParameterName = parParamName
            .Value = GetSQLiteParamVal(parParamVal, GetSQLiteParamDataType(parParamDataType))
            .Size = 0
        End With

        Return cp
    End Function
    ''' <summary>取得參數欄位資料類型</summary>
    ''' <param name="parSQLiteDataType">字串型態資料類型</param>
    ''' <remarks>修正 2010/02/25</remarks>
    Public Shared Function GetSQLiteParamDataType(ByVal parSQLiteDataType As String) As DbType
        ' Matching is case-insensitive because both sides are lowercased, so "NVARCHAR" and
        ' "nvarchar" both give DbType.String. Float and Double both map to Double. Any name not
        ' listed, including "Char", "VarChar" and "Text", falls through to AnsiString.
        Dim p1 As String = LCase(parSQLiteDataType)
        If p1 = LCase("BigInt") Then
            Return DbType.Int64
        ElseIf p1 = LCase("Binary") Then
            Return DbType.Binary
        ElseIf p1 = LCase("Byte") Then
            Return DbType.Byte
        ElseIf p1 = LCase("String") Then
            Return DbType.String
        ElseIf p1 = LCase("Date") Then
            Return DbType.Date
        ElseIf p1 = LCase("DateTime") Then
            Return DbType.DateTime
        ElseIf p1 = LCase("DateTime2") Then
            Return DbType.DateTime2
        ElseIf p1 = LCase("DateTimeOffset") Then
            Return DbType.DateTimeOffset
        ElseIf p1 = LCase("Double") Then
            Return DbType.Double
        ElseIf p1 = LCase("Float") Then
            Return DbType.Double
        ElseIf p1 = LCase("Binary") Then
            Return DbType.DateTime
        ElseIf p1 = LCase("Int") Then
            Return DbType.Int32
        ElseIf p1 = LCase("Money") Then
            Return DbType.Currency
        ElseIf p1 = LCase("NChar") Then
            Return DbType.StringFixedLength
        ElseIf p1 = LCase("NText") Then
            Return DbType.String
        ElseIf p1 = LCase("NVarChar") Then
            Return DbType.String
        ElseIf p1 = LCase("Double") Then
            Return DbType.Double
        ElseIf p1 = LCase("SmallInt") Then
            Return DbType.Int16
        Else
            Return DbType.AnsiString
        End If
    End Function
    ''' <summary>取得NULL 時之值 </summary>
    ''' <param name="parObjVal">欄位值 Object</param>
    ''' <param name="parSQLiteDataType">欄位型態 System.Data.DbType</param>
    ''' <remarks>2008/10/30</remarks>
    Public Shared Function GetSQLiteParamVal(ByVal parObjVal As Object, ByVal parSQLiteDataType As DbType) As Object
        ' A value counts as null when it is Nothing, DBNull or converts to an empty string.
        ' AnsiString is the exception: its values, including "", are returned unchanged. For
        ' example, "" with DbType.Int32 is flagged, while "" with DbType.AnsiString is not.
        Dim tmpIsNull As Integer = 0
        If parSQLiteDataType <> DbType.AnsiString Then
            If parObjVal Is Nothing OrElse IsDBNull(parObjVal) OrElse parObjVal.ToString() = "" Then
                tmpIsNull = 1
            End If
        End If

        If tmpIsNull = 1 Then
            ' A flagged value gets a typed null chosen by the lowercased name of the DbType. When
            ' none of the listed names matches, the original value, whether Nothing, DBNull or "",
            ' is returned.
            Select Case LCase(parSQLiteDataType.ToString)
                Case LCase("BigInt") : Return SqlTypes.SqlInt64.Null
                Case LCase("Float") : Return SqlTypes.SqlDecimal.Null
                Case LCase("Int") : Return SqlTypes.SqlInt32.Null
                Case LCase("Money") : Return SqlTypes.SqlMoney.Null
                Case LCase("Real") : Return SqlTypes.SqlDouble.Null
                Case LCase("SmallInt") : Return SqlTypes.SqlInt16.Null
                Case LCase("SmallMoney") : Return SqlTypes.SqlMoney.Null
                Case LCase("TinyInt") : Return SqlTypes.SqlInt16.Null
                Case Else : Return parObjVal
            End Select
        Else
            Return parObjVal
        End If
    End Function

    ''' <summary>
    ''' Returns the trimmed character length for Char, NChar, NText, NVarChar, Text and VarChar, and
    ''' -1 for every other name, listed or not. Matching ignores case, and appending "" turns a
    ''' Nothing value into an empty string of length 0. For example, "  abc " as VarChar gives 3.
    ''' </summary>
    Public Shared Function GetSQLiteParamDataLength(ByVal parSQLiteDataType As String, ByVal parSQLiteDataVal As Object) As Integer
        Select Case LCase(parSQLiteDataType)
            Case LCase("BigInt") : Return -1
            Case LCase("Binary") : Return -1
            Case LCase("Bit") : Return -1
            Case LCase("Char") : Return Trim(parSQLiteDataVal & "").Length
            Case LCase("Date") : Return -1
            Case LCase("DateTime") : Return -1
            Case LCase("DateTime2") : Return -1
            Case LCase("DateTimeOffset") : Return -1
            Case LCase("Float") : Return -1
            Case LCase("Binary") : Return -1
            Case LCase("Image") : Return -1
            Case LCase("Int") : Return -1
            Case LCase("Money") : Return -1
            Case LCase("NChar") : Return Trim(parSQLiteDataVal & "").Length
            Case LCase("NText") : Return Trim(parSQLiteDataVal & "").Length
            Case LCase("NVarChar") : Return Trim(parSQLiteDataVal & "").Length
            Case LCase("Real") : Return -1
            Case LCase("SmallDateTime") : Return -1
            Case LCase("SmallInt") : Return -1
            Case LCase("SmallMoney") : Return -1
            Case LCase("Structured") : Return -1
            Case LCase("Text") : Return Trim(parSQLiteDataVal & "").Length
            Case LCase("Time") : Return -1
            Case LCase("Timestamp") : Return -1
            Case LCase("TinyInt") : Return -1
            Case LCase("Udt") : Return -1
            Case LCase("UniqueIdentifier") : Return -1
            Case LCase("VarBinary") : Return -1
            Case LCase("VarChar") : Return Trim(parSQLiteDataVal & "").Length
            Case LCase("Variant") : Return -1
            Case LCase("Xml") : Return -1
            Case Else : Return -1
        End Select
    End Function


    ''' <summary>
    ''' Applies the same rule to the enum: the six character SqlDbType values give the trimmed
    ''' length of the value, and every other type gives -1.
    ''' </summary>
    Public Shared Function GetSQLiteParamDataLength(ByVal parSqlDataType As SqlDbType, ByVal parSqlDataVal As Object) As Integer
        Select Case parSqlDataType
            Case SqlDbType.Char, SqlDbType.NChar, SqlDbType.NText, SqlDbType.NVarChar, SqlDbType.Text, SqlDbType.VarChar
                Return Trim(parSqlDataVal & "").Length
            Case Else
                Return -1
        End Select
    End Function
#End Region

#Region "  功能函式：DataPager 分頁模組 "

    ''' <summary>
    ''' Runs cmdText on its own connection and returns only one page, in the DataSet table "result".
    ''' It then runs countText with the same parameters to set the ByRef recordCount. Page numbers
    ''' start at 1: pageIndex 3 with pageSize 20 skips 40 rows and keeps up to 20. The connection is
    ''' closed when the Using block ends.
    ''' </summary>
    Public Shared Function ExecutePager(ByRef recordCount As Integer, ByVal pageIndex As Integer,
                                        ByVal pageSize As Integer, ByVal cmdText As String,
                                        ByVal countText As String,
                                        ByVal ParamArray p() As Object) As DataSet

        '定义返回值
        Dim result As DataSet = New DataSet()

        Dim command = New SQLiteCommand()
        Using connection As SQLiteConnection = NewCn()

            ' Opening before Fill matters because an adapter leaves an already open connection
            ' open, so the later ExecuteScalar on the same command still has a live connection.
            If connection.State <> ConnectionState.Open Then
                connection.Open()
            End If

            command.Parameters.Clear()
            command.Connection = connection
            command.CommandText = cmdText
            command.CommandType = CommandType.Text
            command.CommandTimeout = 30

            If Not p Is Nothing Then
                For Each pr As Object In p
                    ' Values are added without names, in the order passed, so they line up with
                    ' placeholders by position. The same values serve both cmdText and countText.
                    command.Parameters.AddWithValue(String.Empty, pr)
                Next
            End If

            Dim adapter = New SQLiteDataAdapter(command)
            ' Fill skips (pageIndex - 1) * pageSize rows and adds at most pageSize. pageIndex 1
            ' starts at row 0, while pageIndex 0 gives a negative start, which Fill rejects with
            ' an exception. The whole query still executes, and rows outside the page are read and
            ' dropped.
            adapter.Fill(result, (pageIndex - 1) * pageSize, pageSize, "result")

            ' countText runs with the same parameters and gives the total for the pager.
            command.CommandText = countText
            ' If the count query returns no row, ExecuteScalar gives Nothing, which CInt converts
            ' to 0.
            recordCount = CInt(command.ExecuteScalar())

        End Using

        Return result
    End Function

#End Region

End Class
