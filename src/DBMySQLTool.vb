' Static helpers that run MySQL queries, single values and non-queries, either from SQL text plus
' parameters or from a prepared command, and build commands tied to a connection and transaction.
' Each executing method follows the same path. It reuses the caller's connection or creates one
' from configuration through NewCn, then opens it where needed and copies parameters onto the
' command. It passes the text to DBBaseTool.WriteToFile, ignoring any error there, then executes
' and closes only a connection it created itself. Callers who pass their own connection or
' transaction keep it and must close or commit it. CheckConnection prepares a transactional
' command for a run of statements and reports whether it began that transaction.
Imports System.Data.SqlClient

Imports MyDBTools.DBBaseTool
Imports System.Runtime.InteropServices
Imports MySql.Data.MySqlClient

Public Class DBMySQLTool

    '2.0.0828+ 增加的，若没有参数，则用默认的配置文件中的
    Public Shared Function NewCn(Optional ByRef parMySQLCnName As String = Nothing) As MySqlConnection
        Dim strCn As String = ""
        ' The optional name, which may be Nothing, goes straight to DBBaseTool.GetConfigCnString.
        ' The returned connection is not opened, so callers open it or let a data adapter do so.
        strCn = DBBaseTool.GetConfigCnString(parMySQLCnName)
        Dim mCn As New MySqlConnection(strCn)
        Return mCn
    End Function

    '关闭连接。 编写成一个函数。 
    Public Shared Function CloseCn(ByRef parCn As MySqlConnection) As Boolean
        ' An exception from disposing or closing is caught and reported as False. A Nothing
        ' argument does nothing and returns True.
        Try
            If parCn IsNot Nothing Then
                parCn.Dispose()
                parCn.Close()
                ' Because the parameter is ByRef, the caller's variable is cleared. Methods that
                ' test for Nothing will then build a fresh connection.
                parCn = Nothing
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Shared Function GetDBTable(ByVal parSQLTxt As String, Optional ByVal Params As IDataParameterCollection = Nothing, _
                                 Optional ByRef parCn As MySqlConnection = Nothing, _
                                 Optional ByRef parTrans As MySqlTransaction = Nothing) As DataTable
        ' True only when this call created the connection, so a connection supplied by the caller
        ' is left open for reuse.
        Dim blnNeedCloseCn As Boolean
        If parCn Is Nothing Then
            ' parCn is ByRef, so the new connection is written into the caller's variable until
            ' CloseCn resets it below. For example, passing Nothing leaves the caller's variable
            ' Nothing afterwards.
            parCn = NewCn()
            blnNeedCloseCn = True
        End If

        Dim dt As New DataTable
        ' The connection is not opened here. Fill opens a closed connection for the fill and
        ' closes it again, while an already open connection stays open.
        Dim da As New MySqlDataAdapter(parSQLTxt, parCn)

        With da

            With .SelectCommand
                ' The transaction must belong to parCn. Nothing runs the query outside any
                ' transaction.
                .Transaction = parTrans
                If Params IsNot Nothing Then
                    ' Each item is cast to MySqlParameter, so the collection may hold only MySQL
                    ' parameters.
                    For Each prm As MySqlParameter In Params
                        .Parameters.Add(prm)
                    Next
                End If
            End With

            Try
                ' Logging is best-effort. Any exception from WriteToFile is swallowed, so it never
                ' stops the query.
                DBBaseTool.WriteToFile(parSQLTxt, .SelectCommand)
            Catch ex As Exception

            End Try

            .Fill(dt)
        End With
        If blnNeedCloseCn Then
            CloseCn(parCn)
        End If
        Return dt

    End Function

    Public Shared Function GetDBTable(ByRef parMySQLCm As MySqlCommand) As DataTable
        Dim MyIsNeedCloseCn As Boolean
        Dim dt As DataTable
        With parMySQLCm

            ' A command without a connection gets one from configuration, which this method then
            ' owns and closes.
            If .Connection Is Nothing Then
                .Connection = NewCn()
                MyIsNeedCloseCn = True
            End If

            ' The connection is opened explicitly, so Fill leaves it open afterwards. That is why
            ' the Finally below must close a connection this call owns.
            If .Connection.State <> ConnectionState.Open Then
                .Connection.Open()
            End If

            Dim da As New MySqlDataAdapter
            With da
                .SelectCommand = parMySQLCm
                .SelectCommand.Transaction = parMySQLCm.Transaction
                Try
                    DBBaseTool.WriteToFile(.SelectCommand.CommandText, .SelectCommand)
                Catch ex As Exception

                End Try

                dt = New DataTable
                ' Finally releases an owned connection even when Fill throws. Passing the
                ' Connection property ByRef writes Nothing back into it, so the command ends with
                ' no connection.
                Try
                    .Fill(dt)
                Finally
                    If MyIsNeedCloseCn Then
                        CloseCn(parMySQLCm.Connection)
                    End If
                End Try

            End With
        End With
        Return dt
    End Function

    Public Shared Function GetDbVal(ByVal parSQLTxt As String, _
                                    Optional ByVal Params As IDataParameterCollection = Nothing, Optional ByRef parCn As MySqlConnection = Nothing, Optional ByRef parTrans As MySqlTransaction = Nothing _
                                    ) As Object
        Dim MyIsNeedCloseCn As Boolean
        If parCn Is Nothing Then
            parCn = NewCn()
            MyIsNeedCloseCn = True
        End If
        ' ExecuteScalar needs an open connection, unlike the adapter path. It is opened here
        ' whether or not this call created it.
        If parCn.State <> ConnectionState.Open Then
            parCn.Open()
        End If

        Dim cm As New MySqlCommand(parSQLTxt, parCn, parTrans)
        If Params IsNot Nothing Then
            For Each prm As MySqlParameter In Params
                cm.Parameters.Add(prm)
            Next
        End If

        Try
            DBBaseTool.WriteToFile(parSQLTxt, cm)
        Catch ex As Exception

        End Try
        Dim val As Object
        Try
            ' ExecuteScalar returns the first column of the first row. With no rows it gives
            ' Nothing, and a SQL NULL comes back as DBNull.Value, so callers should check for
            ' both.
            val = cm.ExecuteScalar()
        Finally
            ' The command is disposed only when this call owns the connection. With a caller's
            ' connection the command is left undisposed.
            If MyIsNeedCloseCn Then
                CloseCn(parCn)
                cm.Dispose()
            End If
        End Try
        Return val

    End Function

    Public Shared Function GetDbVal(ByRef parMySQLCm As MySqlCommand) As Object
        Dim MyIsNeedCloseCn As Boolean
        With parMySQLCm

            ' Same ownership rule as GetDBTable(MySqlCommand): a command without a connection gets
            ' one from configuration, and that connection is closed after execution.
            If .Connection Is Nothing Then
                .Connection = NewCn()
                MyIsNeedCloseCn = True
            End If

            If parMySQLCm.Connection.State <> ConnectionState.Open Then
                parMySQLCm.Connection.Open()
            End If

            Try
                DBBaseTool.WriteToFile(.CommandText, parMySQLCm)
            Catch ex As Exception

            End Try
            Dim val As Object
            Try
                val = .ExecuteScalar()
            Finally
                ' When this call supplied the connection it also disposes the caller's command, so
                ' that command should not be reused after such a call.
                If MyIsNeedCloseCn Then
                    CloseCn(.Connection)
                    .Dispose()
                End If
            End Try
            Return val
        End With
    End Function
    '执行不带返回的SQL，返回受影响行数
    Public Shared Function GetDBExec(ByVal parSQLTxt As String, Optional ByVal Params As IDataParameterCollection = Nothing, _
                                                                          Optional ByRef parCn As MySqlConnection = Nothing, _
                                                                          Optional ByRef parTrans As MySqlTransaction = Nothing) As Integer
        Dim MyIsNeedCloseCn As Boolean
        If parCn Is Nothing Then
            parCn = NewCn()
            MyIsNeedCloseCn = True
        End If
        If parCn.State <> ConnectionState.Open Then
            parCn.Open()
        End If
        ' The three-argument constructor binds text, connection and transaction in one step.
        ' parTrans may be Nothing.
        Dim cm As New MySqlCommand(parSQLTxt, parCn, parTrans)
        If Params IsNot Nothing Then
            For Each prm As MySqlParameter In Params
                cm.Parameters.Add(prm)
            Next
        End If
        Try
            DBBaseTool.WriteToFile(cm.CommandText, cm)
        Catch ex As Exception

        End Try
        Dim val As Object
        Try
            val = cm.ExecuteNonQuery()
        Finally
            If MyIsNeedCloseCn Then
                CloseCn(parCn)
                cm.Dispose()
            End If
        End Try
        ' val holds the row count that ExecuteNonQuery reports, unboxed by CInt. An UPDATE
        ' reported as touching 3 rows returns 3.
        Return CInt(val)

    End Function

    Public Shared Function GetDBExec(ByRef parMySQLCm As MySqlCommand) As Integer
        Dim MyIsNeedCloseCn As Boolean
        With parMySQLCm
            ' Same ownership rule as the other command overloads: only a connection created here
            ' is closed afterwards.
            If .Connection Is Nothing Then
                .Connection = NewCn()
                MyIsNeedCloseCn = True
            End If

            If .Connection.State <> ConnectionState.Open Then
                .Connection.Open()
            End If

            Try
                DBBaseTool.WriteToFile(.CommandText, parMySQLCm)
            Catch ex As Exception

            End Try
            Dim val As Object
            Try
                val = .ExecuteNonQuery()
            Finally
                ' As in GetDbVal(MySqlCommand), owning the connection also means the passed
                ' command is disposed here.
                If MyIsNeedCloseCn Then
                    CloseCn(.Connection)
                    .Dispose()
                End If
            End Try
            Return CInt(val)
        End With
    End Function

    ''' <summary>
    ''' 创建SQLCommand对象
    ''' </summary>
    ''' <param name="parSql">sql语句</param>
    ''' <param name="parameters">参数数组</param>
    Public Shared Function CreateCommand(ByVal parSql As String, _
                                          ByVal parameters() As IDataParameter, _
                                           Optional ByRef parMySQLCm As MySqlCommand = Nothing, _
                                           Optional ByRef parMySQLCn As MySqlConnection = Nothing, _
                                           Optional ByRef parMySQLTrans As MySqlTransaction = Nothing _
                                           ) As MySqlCommand

        ' Connection and transaction are copied as given, so either may be Nothing. Nothing is
        ' opened here, and the connection must be set and opened before the command is executed.
        Dim cmd As New MySqlCommand()
        With cmd
            If parameters IsNot Nothing Then
                For Each parameter As IDataParameter In parameters
                    .Parameters.Add(parameter)
                Next
            End If

            .CommandText = parSql
            .CommandType = CommandType.Text
            .Transaction = parMySQLTrans
            .Connection = parMySQLCn

        End With

        Return cmd

    End Function

    ''' <summary>
    ''' 创建SQLCommand对象
    ''' </summary>
    ''' <param name="parSql">sql语句</param>
    ''' <param name="parameters">参数集合</param>
    Public Shared Function CreateCommand(ByVal parSql As String, ByVal parameters As DBBaseTool.ParameterCollection, _
                                          Optional ByRef parMySQLCm As MySqlCommand = Nothing, Optional ByRef parMySQLCn As MySqlConnection = Nothing, Optional ByRef parMySQLTrans As MySqlTransaction = Nothing _
                                          ) As MySqlCommand
        ' Same construction as the array overload, iterating a DBBaseTool.ParameterCollection
        ' instead.
        Dim cmd As New MySqlCommand()
        With cmd

            If parameters IsNot Nothing Then
                For Each parameter As IDataParameter In parameters
                    .Parameters.Add(parameter)

                Next
            End If

            .CommandText = parSql
            .CommandType = CommandType.Text
            .Transaction = parMySQLTrans
            .Connection = parMySQLCn

        End With

        Return cmd

    End Function

    ''' <summary>
    ''' Prepares a command for a multi-statement unit of work. It returns True only when it began a
    ''' new transaction, which the caller must then commit or roll back. An existing command is left
    ''' as it is (False). An existing transaction gets a new command on its connection (False).
    ''' Otherwise a connection is reused or created, opened if Closed or Broken, and a transaction
    ''' is started on it.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parMySQLCm As MySqlCommand, ByRef parMySQLTrans As MySqlTransaction, ByRef parMySQLCn As MySqlConnection) As Boolean
        Dim RtnVal As Boolean = False
        If parMySQLCm Is Nothing Then
            If parMySQLTrans Is Nothing Then
                If parMySQLCn Is Nothing Then
                    parMySQLCn = NewCn()
                End If
                ' Only the Closed and Broken states lead to Open. A connection in any other state
                ' is used as it is.
                If parMySQLCn.State = ConnectionState.Closed OrElse parMySQLCn.State = ConnectionState.Broken Then
                    parMySQLCn.Open()
                End If
                parMySQLCm = parMySQLCn.CreateCommand()
                ' Beginning the transaction needs the connection opened above. The new transaction
                ' is written back through the ByRef parMySQLTrans, so later calls take the Else
                ' branch and share it.
                parMySQLTrans = parMySQLCn.BeginTransaction()
                With parMySQLCm
                    .Connection = parMySQLCn
                    .Transaction = parMySQLTrans
                    .CommandType = CommandType.Text
                End With

                RtnVal = True
            Else

                parMySQLCm = parMySQLTrans.Connection.CreateCommand()
                With parMySQLCm
                    .CommandType = CommandType.Text
                    .Connection = parMySQLTrans.Connection
                    .Transaction = parMySQLTrans
                End With
            End If
        End If
        Return RtnVal
    End Function

    ''' <summary>
    ''' Adds setting the text and parameters to the first overload's behaviour. The Boolean result
    ''' still reports only a newly begun transaction.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parMySQLCm As MySqlCommand, ByRef parMySQLTrans As MySqlTransaction, ByRef parMySQLCn As MySqlConnection, ByVal parObjParams As DBBaseTool.ParameterCollection, Optional ByVal parSqlTxt As String = Nothing) As Boolean
        Dim RtnVal As Boolean = False
        If parMySQLCm Is Nothing Then
            If parMySQLTrans Is Nothing Then
                If parMySQLCn Is Nothing Then
                    parMySQLCn = NewCn()
                End If
                If parMySQLCn.State = ConnectionState.Closed OrElse parMySQLCn.State = ConnectionState.Broken Then
                    parMySQLCn.Open()
                End If
                parMySQLCm = parMySQLCn.CreateCommand()
                parMySQLTrans = parMySQLCn.BeginTransaction()
                With parMySQLCm
                    .Connection = parMySQLCn
                    .Transaction = parMySQLTrans
                    .CommandType = CommandType.Text
                End With

                RtnVal = True
            Else

                parMySQLCm = parMySQLTrans.Connection.CreateCommand()
                With parMySQLCm
                    .CommandType = CommandType.Text
                    .Connection = parMySQLTrans.Connection
                    .Transaction = parMySQLTrans
                End With
            End If
        End If
        ' VB compares a string with Nothing as if it were empty, so both Nothing and an empty
        ' string keep the command's current text.
        If parSqlTxt <> Nothing Then
            parMySQLCm.CommandText = parSqlTxt
        End If
        If parObjParams IsNot Nothing Then
            ' Clearing first replaces, rather than adds to, the parameters left from the command's
            ' previous statement. Passing Nothing keeps the old ones.
            parMySQLCm.Parameters.Clear()
            For Each prm As IDataParameter In parObjParams
                parMySQLCm.Parameters.Add(prm)
            Next
        End If
        Return RtnVal
    End Function

    ''' <summary>
    ''' Identical to the ParameterCollection overload, except that the parameters arrive as an
    ''' array.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parMySQLCm As MySqlCommand, ByRef parMySQLTrans As MySqlTransaction, ByRef parMySQLCn As MySqlConnection, ByVal parameters() As IDataParameter, Optional ByVal parSqlTxt As String = Nothing) As Boolean
        Dim RtnVal As Boolean = False
        If parMySQLCm Is Nothing Then
            If parMySQLTrans Is Nothing Then
                If parMySQLCn Is Nothing Then
                    parMySQLCn = NewCn()
                End If
                If parMySQLCn.State = ConnectionState.Closed OrElse parMySQLCn.State = ConnectionState.Broken Then
                    parMySQLCn.Open()
                End If
                parMySQLCm = parMySQLCn.CreateCommand()
                parMySQLTrans = parMySQLCn.BeginTransaction()
                With parMySQLCm
                    .Connection = parMySQLCn
                    .Transaction = parMySQLTrans
                    .CommandType = CommandType.Text
                End With

                RtnVal = True
            Else

                parMySQLCm = parMySQLTrans.Connection.CreateCommand()
                With parMySQLCm
                    .CommandType = CommandType.Text
                    .Connection = parMySQLTrans.Connection
                    .Transaction = parMySQLTrans
                End With
            End If
        End If
        If parSqlTxt <> Nothing Then
            parMySQLCm.CommandText = parSqlTxt
        End If
        If parameters IsNot Nothing Then
            ' The same replace-not-append rule applies: an empty array clears all parameters,
            ' while Nothing keeps them.
            parMySQLCm.Parameters.Clear()
            For Each prm As IDataParameter In parameters
                parMySQLCm.Parameters.Add(prm)
            Next
        End If
        Return RtnVal
    End Function

End Class
