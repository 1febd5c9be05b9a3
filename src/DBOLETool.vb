Public Class DBOLETool
    ''' <summary>
    ''' Builds an unopened connection from the configured connection string for the given name.
    ''' Callers here always pass Nothing, so they get whatever connection
    ''' DBBaseTool.GetConfigCnString picks for that case.
    ''' </summary>
    Public Shared Function NewCn(Optional ByRef parOleCnName As String = Nothing) As OleDb.OleDbConnection
        Dim tmpCn As OleDb.OleDbConnection
        Dim strConn As String = ""

        strConn = DBBaseTool.GetConfigCnString(parOleCnName)
        tmpCn = New OleDb.OleDbConnection(strConn)

        Return tmpCn
    End Function

    ''' <summary>
    ''' Returns False only when Dispose or Close throws; a Nothing connection counts as success and
    ''' returns True.
    ''' </summary>
    Public Shared Function CloseCn(ByRef parOleCn As OleDb.OleDbConnection) As Boolean
        Try
            If parOleCn IsNot Nothing Then
                parOleCn.Dispose()
                parOleCn.Close()
                ' Because the parameter is ByRef, the caller's variable is cleared too. When a
                ' property such as a command's Connection is passed, Visual Basic writes Nothing
                ' back into that property.
                parOleCn = Nothing
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' A SQL Server statement that, when prefixed to a batch, makes any run-time error roll back
    ''' the whole open transaction.
    ''' </summary>
    Shared strXactAbortTxt As String = " SET XACT_ABORT ON ;" & vbCrLf

    Public Shared Function GetDBTable(ByVal parSQLTxt As String) As DataTable
        Return GetDBTable(parSQLTxt, Nothing, Nothing, Nothing)
    End Function
    Public Shared Function GetDBTable(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection) As DataTable
        Return GetDBTable(parSQLTxt, parParams, Nothing, Nothing)
    End Function
    Public Shared Function GetDBTable(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection, ByRef parOleCn As OleDb.OleDbConnection) As DataTable
        Return GetDBTable(parSQLTxt, parParams, parOleCn, Nothing)
    End Function
    ''' <summary>
    ''' All other GetDBTable text overloads end here. mustClose records whether the connection was
    ''' created in this call, and so whether this call must release it. The connection is not opened
    ''' here, because the data adapter's Fill opens a closed connection and closes it again
    ''' afterwards.
    ''' </summary>
    Public Shared Function GetDBTable(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection, ByRef parOleCn As OleDb.OleDbConnection, ByRef parOleTrans As OleDb.OleDbTransaction) As DataTable
        Dim mustClose As Boolean
        If parOleCn Is Nothing Then
            parOleCn = NewCn(Nothing)
            mustClose = True
        Else
            mustClose = False
        End If

        Dim tmpDT As DataTable = New DataTable
        Dim tmpOleDA As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(parSQLTxt, parOleCn)
        With tmpOleDA
            With .SelectCommand
                .Transaction = parOleTrans
                If parParams IsNot Nothing Then
                    ' Each parameter is added to this new command's collection. OleDb rejects a
                    ' parameter that another command's collection still holds, so a collection
                    ' reused across calls must not still be attached elsewhere.
                    For Each tmpParam As OleDb.OleDbParameter In parParams
                        .Parameters.Add(tmpParam)
                    Next
                End If
            End With

            ' Logging is best effort: an exception from WriteToFile is swallowed so that it can
            ' never stop the query.
            Try
                DBBaseTool.WriteToFile(parSQLTxt, .SelectCommand)
            Catch ex As Exception
            End Try

            .Fill(tmpDT)
        End With

        ' Only resources created in this call are released; a caller's connection stays in
        ' whatever state Fill left it.
        If mustClose Then
            tmpOleDA.SelectCommand.Cancel()
            tmpOleDA.SelectCommand.Dispose()
            tmpDT.Dispose()
            CloseCn(parOleCn)
        End If

        Return tmpDT
    End Function

    Public Shared Function GetDBTable(ByVal parSQLTxt As String, ByRef parOleCn As OleDb.OleDbConnection) As DataTable
        Return GetDBTable(parSQLTxt, Nothing, parOleCn, Nothing)
    End Function
    Public Shared Function GetDBTable(ByVal parSQLTxt As String, ByRef parOleCn As OleDb.OleDbConnection, ByRef parOleTrans As OleDb.OleDbTransaction) As DataTable
        Return GetDBTable(parSQLTxt, Nothing, parOleCn, parOleTrans)
    End Function
    ''' <summary>
    ''' Runs a prepared command. If the command has no connection, a configured one is attached and
    ''' this call owns it. Any connection that is not open is opened first, so a caller's connection
    ''' stays open afterwards.
    ''' </summary>
    Public Shared Function GetDBTable(ByRef parOleCm As OleDb.OleDbCommand) As DataTable
        Dim mustClose As Boolean = False
        With parOleCm
            If .Connection Is Nothing Then
                .Connection = NewCn(Nothing)
                mustClose = True
            End If
            If .Connection.State <> ConnectionState.Open Then .Connection.Open()
        End With

        Dim tmpDT As DataTable
        Dim tmpOleDA As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter
        With tmpOleDA
            .SelectCommand = parOleCm
            .SelectCommand.Transaction = parOleCm.Transaction

            Try
                DBBaseTool.WriteToFile(.SelectCommand.CommandText, .SelectCommand)
            Catch ex As Exception
            End Try

            tmpDT = New DataTable
            ' The Finally clause releases an owned connection even when Fill throws, and the
            ' exception still reaches the caller.
            Try
                .Fill(tmpDT)
            Finally
                If mustClose Then
                    parOleCm.Cancel()
                    With parOleCm
                        ' CloseCn takes the connection ByRef, so it writes Nothing back to the
                        ' command's Connection property. After an owned run, the caller's command
                        ' has no connection.
                        CloseCn(.Connection)
                    End With
                End If
            End Try
        End With

        Return tmpDT
    End Function

    Public Shared Function GetDBVal(ByVal parSQLTxt As String) As Object
        Return GetDBVal(parSQLTxt, Nothing, Nothing, Nothing)
    End Function
    Public Shared Function GetDBVal(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection) As Object
        Return GetDBVal(parSQLTxt, parParams, Nothing, Nothing)
    End Function
    Public Shared Function GetDBVal(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection, ByRef parOleCn As OleDb.OleDbConnection) As Object
        Return GetDBVal(parSQLTxt, parParams, parOleCn, Nothing)
    End Function
    ''' <summary>
    ''' All text overloads of GetDBVal end here. Unlike GetDBTable, this opens the connection
    ''' explicitly, because ExecuteScalar needs an open connection.
    ''' </summary>
    Public Shared Function GetDBVal(ByVal parSQLTxt As String, ByVal parParams As IDataParameterCollection, ByRef parOleCn As OleDb.OleDbConnection, ByRef parOleTrans As OleDb.OleDbTransaction) As Object
        Dim mustClose As Boolean = False
        If parOleCn Is Nothing Then
            parOleCn = NewCn(Nothing)
            mustClose = True
        End If
        If parOleCn.State <> ConnectionState.Open Then parOleCn.Open()
        Dim tmpOleCm As OleDb.OleDbCommand = New OleDb.OleDbCommand(parSQLTxt, parOleCn, parOleTrans)
        If parParams IsNot Nothing Then
            For Each tmpParam As OleDb.OleDbParameter In parParams
                tmpOleCm.Parameters.Add(tmpParam)
            Next
        End If

        Try
            DBBaseTool.WriteToFile(parSQLTxt, tmpOleCm)
        Catch ex As Exception
        End Try

        Dim retVal As Object
        Try
            ' ExecuteScalar returns the first column of the first row. It returns Nothing when the
            ' result has no rows, and DBNull when that cell is null.
            retVal = tmpOleCm.ExecuteScalar
        Finally
            ' The connection and command are released only when this call created the connection;
            ' a caller's connection is left open.
            If mustClose Then
                CloseCn(parOleCn)
                tmpOleCm.Dispose()
            End If
        End Try

        Return retVal
    End Function

    Public Shared Function GetDBVal(ByVal parSQLTxt As String, ByRef parOleCn As OleDb.OleDbConnection) As Object
        Return GetDBVal(parSQLTxt, Nothing, parOleCn, Nothing)
    End Function
    Public Shared Function GetDBVal(ByVal parSQLTxt As String, ByRef parOleCn As OleDb.OleDbConnection, ByRef parOleTrans As OleDb.OleDbTransaction) As Object
        Return GetDBVal(parSQLTxt, Nothing, parOleCn, parOleTrans)
    End Function

    ''' <summary>
    ''' The data-change methods execute through this overload. If the command already carries a
    ''' connection, which is always true for a command CheckConnection created, nothing is closed or
    ''' disposed here.
    ''' </summary>
    Public Shared Function GetDBVal(ByRef parOleCm As OleDb.OleDbCommand) As Object
        Dim mustClose As Boolean = False
        With parOleCm
            If .Connection Is Nothing Then
                .Connection = NewCn(Nothing)
                mustClose = True
            End If
            If .Connection.State <> ConnectionState.Open Then .Connection.Open()
        End With

        Try
            DBBaseTool.WriteToFile(parOleCm.CommandText, parOleCm)
        Catch ex As Exception
        End Try

        Dim retVal As Object
        Try
            retVal = parOleCm.ExecuteScalar
        Finally
            ' With an owned connection, the caller's command is also disposed, and its Connection
            ' is set to Nothing through the ByRef CloseCn.
            If mustClose Then
                With parOleCm
                    CloseCn(.Connection)
                    .Dispose()
                End With
            End If
        End Try

        Return retVal
    End Function

    Public Shared Function GetDBExec(ByVal parSQLTxt As String) As Object
        Return GetDBExec(parSQLTxt, Nothing, Nothing, Nothing)
    End Function
    Public Shared Function GetDBExec(ByVal parSQLTxt As String, ByVal Params As IDataParameterCollection) As Object
        Return GetDBExec(parSQLTxt, Params, Nothing, Nothing)
    End Function
    Public Shared Function GetDBExec(ByVal parSQLTxt As String, ByVal Params As IDataParameterCollection, ByRef parOleCn As OleDb.OleDbConnection) As Object
        Return GetDBExec(parSQLTxt, Params, parOleCn, Nothing)
    End Function
    ''' <summary>
    ''' All text overloads of GetDBExec end here. The command is built by CreateCommand, so it takes
    ''' its timeout from DBBaseTool.GetCommandTimeOut.
    ''' </summary>
    Public Shared Function GetDBExec(ByVal parSQLTxt As String, ByVal Params As IDataParameterCollection, ByRef parOleCn As OleDb.OleDbConnection, ByRef parOleTrans As OleDb.OleDbTransaction) As Object
        Dim mustClose As Boolean = False
        If parOleCn Is Nothing Then
            parOleCn = NewCn(Nothing)
            mustClose = True
        End If
        If parOleCn.State <> ConnectionState.Open Then parOleCn.Open()

        ' Params must be Nothing or a DBBaseTool.ParameterCollection, because CType throws
        ' InvalidCastException for any other collection type.
        Dim cmd As OleDb.OleDbCommand = CreateCommand(parSQLTxt, CType(Params, DBBaseTool.ParameterCollection), Nothing, parOleCn, parOleTrans)

        Try
            DBBaseTool.WriteToFile(cmd.CommandText, cmd)
        Catch ex As Exception
        End Try

        Dim Result As Object
        Try
            ' The result is the boxed Integer row count from ExecuteNonQuery.
            Result = cmd.ExecuteNonQuery()
        Finally
            If mustClose Then
                DBOLETool.CloseCn(parOleCn)
                cmd.Dispose()
            End If
        End Try

        Return Result
    End Function

    Public Shared Function GetDBExec(ByVal parSQLTxt As String, ByRef parOleCn As OleDb.OleDbConnection) As Object
        Return GetDBExec(parSQLTxt, Nothing, parOleCn, Nothing)
    End Function
    Public Shared Function GetDBExec(ByVal parSQLTxt As String, ByRef parOleCn As OleDb.OleDbConnection, ByRef parOleTrans As OleDb.OleDbTransaction) As Object
        Return GetDBExec(parSQLTxt, Nothing, parOleCn, parOleTrans)
    End Function
    ''' <summary>
    ''' Runs a prepared command as a non-query, with the same ownership rule as the command overload
    ''' of GetDBVal.
    ''' </summary>
    Public Shared Function GetDBExec(ByRef parOleCm As OleDb.OleDbCommand) As Object
        Dim mustClose As Boolean = False
        With parOleCm
            ' Any timeout the caller set on the command is replaced by the configured value.
            .CommandTimeout = DBBaseTool.GetCommandTimeOut()
            If .Connection Is Nothing Then
                .Connection = NewCn(Nothing)
                mustClose = True
            End If
            If .Connection.State <> ConnectionState.Open Then .Connection.Open()
        End With

        Try
            DBBaseTool.WriteToFile(parOleCm.CommandText, parOleCm)
        Catch ex As Exception
        End Try

        Dim retVal As Object
        Try
            retVal = parOleCm.ExecuteNonQuery
        Catch ex As Exception
            Throw ex
        Finally
            If mustClose Then
                With parOleCm
                    CloseCn(.Connection)
                    .Dispose()
                End With
            End If
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Builds an unopened text command bound to the given connection and transaction, with the
    ''' configured timeout. The parOleCm argument has no effect on the result.
    ''' </summary>
    Public Shared Function CreateCommand(ByVal parSql As String, _
                                          Optional ByRef parOleCm As OleDb.OleDbCommand = Nothing, _
                                          Optional ByRef parOleCn As OleDb.OleDbConnection = Nothing, _
                                          Optional ByRef parOleTrans As OleDb.OleDbTransaction = Nothing) As OleDb.OleDbCommand

        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand()
        With cmd
            .CommandText = parSql
            .CommandType = CommandType.Text
            .Transaction = parOleTrans
            .Connection = parOleCn
            .CommandTimeout = DBBaseTool.GetCommandTimeOut()
        End With

        Return cmd
    End Function
    ''' <summary>
    ''' Same as the first overload, but also adds each parameter in array order. A Nothing array
    ''' adds none.
    ''' </summary>
    Public Shared Function CreateCommand(ByVal parSql As String, _
                                         ByVal parameters As IDataParameter(), _
                                         Optional ByRef parOleCm As OleDb.OleDbCommand = Nothing, _
                                         Optional ByRef parOleCn As OleDb.OleDbConnection = Nothing, _
                                         Optional ByRef parOleTrans As OleDb.OleDbTransaction = Nothing _
                                         ) As OleDb.OleDbCommand

        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        With cmd
            If Not parameters Is Nothing Then
                For Each parameter As IDataParameter In parameters
                    .Parameters.Add(parameter)
                Next
            End If

            .CommandText = parSql
            .CommandType = CommandType.Text
            .Transaction = parOleTrans
            .Connection = parOleCn
            .CommandTimeout = DBBaseTool.GetCommandTimeOut()
        End With
        Return cmd

    End Function

    ''' <summary>
    ''' Same as the array overload, but takes the parameters from a DBBaseTool.ParameterCollection.
    ''' </summary>
    Public Shared Function CreateCommand(ByVal parSql As String, _
                                         ByVal parameters As DBBaseTool.ParameterCollection, _
                                         Optional ByRef parOleCm As OleDb.OleDbCommand = Nothing, _
                                         Optional ByRef parOleCn As OleDb.OleDbConnection = Nothing, _
                                         Optional ByRef parOleTrans As OleDb.OleDbTransaction = Nothing _
                                         ) As OleDb.OleDbCommand
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand
        With cmd
            If Not parameters Is Nothing Then
                For Each parameter As IDataParameter In parameters
                    .Parameters.Add(parameter)
                Next
            End If
            .CommandText = parSql
            .CommandType = CommandType.Text
            .Transaction = parOleTrans
            .Connection = parOleCn
            .CommandTimeout = DBBaseTool.GetCommandTimeOut()
        End With
        Return cmd
    End Function

    ''' <summary>
    ''' Returns True only when the command was created here. A missing connection is taken from the
    ''' given command, or else made from configuration, and opened; a given command is kept.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parOleCm As OleDb.OleDbCommand, ByRef parOleCn As OleDb.OleDbConnection) As Boolean
        Dim mustClose As Boolean = False
        If parOleCn Is Nothing AndAlso parOleCm IsNot Nothing Then parOleCn = parOleCm.Connection
        If parOleCn Is Nothing Then parOleCn = NewCn(Nothing)
        If parOleCn.State = ConnectionState.Closed Then parOleCn.Open()

        If parOleCm Is Nothing Then
            parOleCm = parOleCn.CreateCommand
            parOleCm.CommandType = CommandType.Text
            mustClose = True
        End If

        parOleCm.Connection = parOleCn
        Return mustClose
    End Function

    ''' <summary>
    ''' Prepares the command for the data-change methods. When parOleCm is given, it is returned
    ''' untouched and parOleCn is ignored. The result is True only when this call created both the
    ''' command and a new transaction, which tells the caller to commit and clean up.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parOleCm As OleDb.OleDbCommand, _
                                           ByRef parOleTrans As OleDb.OleDbTransaction, _
                                           ByRef parOleCn As OleDb.OleDbConnection) As Boolean
        Dim mustClose As Boolean = False
        If parOleCm Is Nothing Then
            If parOleTrans Is Nothing Then
                If parOleCn Is Nothing Then parOleCn = NewCn(Nothing)
                If parOleCn.State = ConnectionState.Closed Then parOleCn.Open()

                parOleCm = parOleCn.CreateCommand
                parOleCm.CommandType = CommandType.Text
                ' A fresh command always runs inside a new transaction, so the caller's single
                ' statement can be rolled back as a unit.
                parOleTrans = parOleCn.BeginTransaction

                parOleCm.Connection = parOleCn
                parOleCm.Transaction = parOleTrans
                mustClose = True
            Else
                ' A caller's transaction supplies the connection. parOleCn is left as passed, and
                ' the result stays False, so committing remains with the caller.
                parOleCm = parOleTrans.Connection.CreateCommand
                parOleCm.Transaction = parOleTrans
            End If
        End If

        Return mustClose
    End Function

    ''' <summary>
    ''' Prepares the command exactly as the three-argument overload does, then optionally sets its
    ''' text and replaces its parameters.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parOleCm As OleDb.OleDbCommand, _
            ByRef parOleTrans As OleDb.OleDbTransaction, _
            ByRef parOleCn As OleDb.OleDbConnection, _
            ByVal parObjParams As DBBaseTool.ParameterCollection, Optional ByVal parSqlTxt As String = Nothing) As Boolean
        Dim mustClose As Boolean = False
        If parOleCm Is Nothing Then
            If parOleTrans Is Nothing Then
                If parOleCn Is Nothing Then parOleCn = NewCn(Nothing)
                If parOleCn.State = ConnectionState.Closed Then parOleCn.Open()

                parOleCm = parOleCn.CreateCommand
                parOleCm.CommandType = CommandType.Text
                parOleTrans = parOleCn.BeginTransaction

                parOleCm.Connection = parOleCn
                parOleCm.Transaction = parOleTrans
                mustClose = True
            Else
                parOleCm = parOleTrans.Connection.CreateCommand
                parOleCm.Transaction = parOleTrans
            End If
        End If

        ' In Visual Basic a string compared with Nothing treats Nothing as "". Both Nothing and ""
        ' therefore keep the command's existing text.
        If Not parSqlTxt = Nothing Then
            parOleCm.CommandText = parSqlTxt
        End If

        If parObjParams IsNot Nothing Then
            ' A given collection replaces all existing parameters, so an empty collection leaves
            ' the command with none; Nothing leaves them as they are.
            parOleCm.Parameters.Clear()
            For Each tmpParam As IDataParameter In parObjParams
                parOleCm.Parameters.Add(tmpParam)
            Next
        End If

        Return mustClose
    End Function

    ''' <summary>
    ''' Identical to the collection overload, except the replacement parameters come from an array.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parOleCm As OleDb.OleDbCommand, _
            ByRef parOleTrans As OleDb.OleDbTransaction, _
            ByRef parOleCn As OleDb.OleDbConnection, _
            ByVal parameters As IDataParameter(), Optional ByVal parSqlTxt As String = Nothing) As Boolean
        Dim mustClose As Boolean = False
        If parOleCm Is Nothing Then
            If parOleTrans Is Nothing Then
                If parOleCn Is Nothing Then parOleCn = NewCn(Nothing)
                If parOleCn.State = ConnectionState.Closed Then parOleCn.Open()

                parOleCm = parOleCn.CreateCommand
                parOleCm.CommandType = CommandType.Text
                parOleTrans = parOleCn.BeginTransaction

                parOleCm.Connection = parOleCn
                parOleCm.Transaction = parOleTrans
                mustClose = True
            Else
                parOleCm = parOleTrans.Connection.CreateCommand
                parOleCm.Transaction = parOleTrans
            End If
        End If

        If Not parSqlTxt = Nothing Then
            parOleCm.CommandText = parSqlTxt
        End If

        If parameters IsNot Nothing Then
            parOleCm.Parameters.Clear()
            For Each tmpParam As IDataParameter In parameters
                parOleCm.Parameters.Add(tmpParam)
            Next
        End If

        Return mustClose
    End Function

    Public Shared Function UpdateData(ByVal parTableName As String, ByVal parObjParams As DBBaseTool.ParameterCollection, ByRef parOleCm As OleDb.OleDbCommand, ByRef parOleTrans As OleDb.OleDbTransaction, ByRef parOleCn As OleDb.OleDbConnection) As String
        ' mustClose is True only when CheckConnection created the command and began the
        ' transaction here. Only then does this method commit, roll back and close (a connection the
        ' caller gave stays open). With a caller's command or transaction, committing and closing
        ' stay with the caller.
        Dim blnNewCn As Boolean = parOleCn Is Nothing
        Dim mustClose As Boolean = CheckConnection(parOleCm, parOleTrans, parOleCn)
        Dim strCond As String = "", strSet As String = "", strExeTxt As String

        ' parObjParams must not be Nothing. Names beginning "@parOld" build the Where clause, and
        ' every other name builds the Set list. For example, @parName and @parOldID give "Set
        ' Name=@parName Where ID=@parOldID". Each parameter is also appended to the command in
        ' collection order.
        For Each tmpParam As Data.OleDb.OleDbParameter In parObjParams
            If tmpParam.ParameterName.IndexOf("@parOld") = 0 Then
                If strCond <> "" Then strCond += " And "
                strCond += tmpParam.ParameterName.Replace("@parOld", "") + "=" + tmpParam.ParameterName
            Else
                If strSet <> "" Then strSet += ", "
                strSet += tmpParam.ParameterName.Replace("@par", "") + "=" + tmpParam.ParameterName
            End If
            With parOleCm
                .Parameters.Add(tmpParam)
            End With
        Next

        Try
            ' Refusing to run without any @parOld parameter prevents an Update with no Where
            ' clause, which would change every row.
            If strCond = "" Then Throw New Exception("並未指定條件參數。")

            strExeTxt = " Update " + parTableName + " Set " + vbCrLf + strSet + " Where " + strCond
            With parOleCm
                .CommandText = strExeTxt
                .CommandType = CommandType.Text
            End With

            Try
                DBBaseTool.WriteToFile(parOleCm.CommandText, parOleCm)
            Catch ex As Exception
            End Try

            ' Executed through GetDBVal, so the command keeps the connection and transaction that
            ' CheckConnection or the caller gave it.
            GetDBVal(parOleCm)
            If mustClose Then parOleTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If mustClose Then parOleTrans.Rollback()
            ' The exception is rethrown after any rollback, so the caller sees the failure and the
            ' "Y" result is returned only on success.
            Throw ex
        Finally
            If mustClose Then
                parOleCm.Dispose()
                If blnNewCn Then
                    parOleCn.Close()
                    parOleCn.Dispose()
                End If
            End If
        End Try
    End Function

    Public Shared Function InsertData(ByVal parTableName As String, ByVal parObjParams As DBBaseTool.ParameterCollection, Optional ByRef parOleCm As OleDb.OleDbCommand = Nothing, Optional ByRef parOleCn As OleDb.OleDbConnection = Nothing, Optional ByRef parOleTrans As OleDb.OleDbTransaction = Nothing) As String
        Dim blnNewCn As Boolean = parOleCn Is Nothing
        Dim mustClose As Boolean = CheckConnection(parOleCm, parOleTrans, parOleCn)
        Dim strCols As String = "", strVals As String = "", strExeTxt As String

        For Each tmpParam As Data.OleDb.OleDbParameter In parObjParams
            If strCols <> "" Then strCols += ", "
            strCols += tmpParam.ParameterName.Replace("@par", "")

            If strVals <> "" Then strVals += ", "
            strVals += tmpParam.ParameterName

            With parOleCm
                .Parameters.Add(tmpParam)
            End With
        Next

        strExeTxt = " Insert Into  " + parTableName + " ( " + strCols + " )  " + vbCrLf + _
                               " Values (  " + strVals + " )"

        With parOleCm
            .CommandText = strExeTxt
            .CommandType = CommandType.Text
        End With

        Try '執行括入指令
            GetDBVal(parOleCm)
            If mustClose Then parOleTrans.Commit()
            Return "Y"
        Catch ex As Exception
            ' A transaction is rolled back only when this call began it; otherwise the caller
            ' decides, and the exception is rethrown either way.
            If mustClose Then
                parOleTrans.Rollback()
                Throw ex
            End If
            Throw ex
        Finally
            If mustClose Then
                parOleCm.Dispose()
                If blnNewCn Then
                    parOleCn.Close()
                    parOleCn.Dispose()
                End If
            End If
        End Try
    End Function

    Public Shared Function DeleteData(ByVal parTableName As String, ByVal parObjParams As DBBaseTool.ParameterCollection, Optional ByRef parOleCm As OleDb.OleDbCommand = Nothing, Optional ByRef parOleCn As OleDb.OleDbConnection = Nothing, Optional ByRef parOleTrans As OleDb.OleDbTransaction = Nothing) As String
        Dim blnNewCn As Boolean = parOleCn Is Nothing
        Dim mustClose As Boolean = CheckConnection(parOleCm, parOleTrans, parOleCn)
        Dim strCond As String = "", strSet As String = "", strExeTxt As String

        For Each tmpParam As Data.OleDb.OleDbParameter In parObjParams
            If tmpParam.ParameterName.IndexOf("@parOld") = 0 Then
                If strCond <> "" Then strCond += " And "
                strCond += tmpParam.ParameterName.Replace("@parOld", "") + "=" + tmpParam.ParameterName
            Else
                If strSet <> "" Then strSet += ", "
                strSet += tmpParam.ParameterName.Replace("@par", "") + "=" + tmpParam.ParameterName
            End If

            With parOleCm
                .Parameters.Add(tmpParam)
            End With
        Next

        Try
            ' As in UpdateData, a missing condition throws before anything runs, so an
            ' unconditioned Delete can never be issued.
            If strCond = "" Then Throw New Exception("並未指定條件參數。")

            strExeTxt = " Delete From " + parTableName + " Where " + strCond
            With parOleCm
                .CommandText = strExeTxt
                .CommandType = CommandType.Text
            End With

            GetDBVal(parOleCm)
            If mustClose Then parOleTrans.Commit()
            Return "Y"
        Catch ex As Exception
            If mustClose Then
                parOleTrans.Rollback()
                Throw ex
            End If
            Throw ex
        Finally
            If mustClose Then
                parOleCm.Dispose()
                If blnNewCn Then
                    parOleCn.Close()
                    parOleCn.Dispose()
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds a parameter typed by DbType, named so that the statement builders can recognise it.
    ''' </summary>
    Public Shared Function GetOleParameter(ByVal parParamName As String, ByVal parParamVal As Object, ByVal parParamDataType As DbType) As OleDb.OleDbParameter
        Dim tmpParam As OleDb.OleDbParameter = New OleDb.OleDbParameter
        With tmpParam
            .DbType = parParamDataType
            ' A name that does not start with "@" is given the "@par" prefix. "Name" becomes
            ' "@parName" and "OldID" becomes "@parOldID", which UpdateData and DeleteData then
            ' treat as conditions. "@x" is kept as it is.
            If parParamName.IndexOf("@") <> 0 Then parParamName = "@par" + parParamName
            .ParameterName = parParamName
            ' Empty and null values become Nothing for every type except AnsiString, according to
            ' GetOleParamVal.
            .Value = GetOleParamVal(parParamVal, .DbType)
            ' Size 0 leaves the parameter without a fixed length.
            .Size = 0
        End With

        Return tmpParam
    End Function

    ''' <summary>
    ''' Same as the DbType overload, but the type comes from an OleDbType name. The DbType passed to
    ''' GetOleParamVal is the one OleDbParameter derives from that OleDbType.
    ''' </summary>
    Public Shared Function GetOleParameter(ByVal parParamName As String, ByVal parParamVal As Object, ByVal parParamDataType As String) As OleDb.OleDbParameter
        Dim tmpParam As OleDb.OleDbParameter = New OleDb.OleDbParameter
        With tmpParam
            .OleDbType = GetOleDbParamDataType(parParamDataType)
            If parParamName.IndexOf("@") <> 0 Then parParamName = "@par" + parParamName
            .ParameterName = parParamName
            .Value = GetOleParamVal(parParamVal, .DbType)
            .Size = 0
        End With

        Return tmpParam
    End Function

    ''' <summary>
    ''' Maps an OleDbType name, matched case-insensitively, to its enum value. For example,
    ''' "varchar" and "VarChar" both give VarChar.
    ''' </summary>
    Public Shared Function GetOleDbParamDataType(ByVal parOleDbDataType As String) As OleDb.OleDbType
        Select Case LCase(parOleDbDataType)
            Case LCase("BigInt") : Return OleDb.OleDbType.BigInt
            Case LCase("Binary") : Return OleDb.OleDbType.Binary
            Case LCase("Boolean") : Return OleDb.OleDbType.Boolean
            Case LCase("BSTR") : Return OleDb.OleDbType.BSTR
            Case LCase("Char") : Return OleDb.OleDbType.Char
            Case LCase("Currency") : Return OleDb.OleDbType.Currency
            Case LCase("Date") : Return OleDb.OleDbType.Date
            Case LCase("DBDate") : Return OleDb.OleDbType.DBDate
            Case LCase("DBTime") : Return OleDb.OleDbType.DBTime
            Case LCase("DBTimeStamp") : Return OleDb.OleDbType.DBTimeStamp
            Case LCase("Decimal") : Return OleDb.OleDbType.Decimal
            Case LCase("Double") : Return OleDb.OleDbType.Double
            Case LCase("Empty") : Return OleDb.OleDbType.Empty
            Case LCase("Error") : Return OleDb.OleDbType.Error
            Case LCase("Filetime") : Return OleDb.OleDbType.Filetime
            Case LCase("Guid") : Return OleDb.OleDbType.Guid
            Case LCase("IDispatch") : Return OleDb.OleDbType.IDispatch
            Case LCase("Integer") : Return OleDb.OleDbType.Integer
            Case LCase("IUnknown") : Return OleDb.OleDbType.IUnknown
            Case LCase("LongVarBinary") : Return OleDb.OleDbType.LongVarBinary
            Case LCase("LongVarChar") : Return OleDb.OleDbType.LongVarChar
            Case LCase("LongVarWChar") : Return OleDb.OleDbType.LongVarWChar
            Case LCase("Numeric") : Return OleDb.OleDbType.Numeric
            Case LCase("PropVariant") : Return OleDb.OleDbType.PropVariant
            Case LCase("Single") : Return OleDb.OleDbType.Single
            Case LCase("SmallInt") : Return OleDb.OleDbType.SmallInt
            Case LCase("TinyInt") : Return OleDb.OleDbType.TinyInt
            Case LCase("UnsignedBigInt") : Return OleDb.OleDbType.UnsignedBigInt
            Case LCase("UnsignedInt") : Return OleDb.OleDbType.UnsignedInt
            Case LCase("UnsignedSmallInt") : Return OleDb.OleDbType.UnsignedSmallInt
            Case LCase("UnsignedTinyInt") : Return OleDb.OleDbType.UnsignedTinyInt
            Case LCase("VarBinary") : Return OleDb.OleDbType.VarBinary
            Case LCase("VarChar") : Return OleDb.OleDbType.VarChar
            Case LCase("Variant") : Return OleDb.OleDbType.Variant
            Case LCase("VarNumeric") : Return OleDb.OleDbType.VarNumeric
            Case LCase("VarWChar") : Return OleDb.OleDbType.VarWChar
            Case LCase("WChar") : Return OleDb.OleDbType.WChar
            ' Unknown names give Empty, the same result as the name "Empty", so a caller cannot
            ' tell the two apart.
            Case Else : Return OleDb.OleDbType.Empty
        End Select
    End Function

    ''' <summary>
    ''' The SqlDbType for a DbType name, matched case-insensitively; an unknown name gives BigInt.
    ''' A DbType that SQL Server has no type for gives the nearest type that holds its values.
    ''' </summary>
    Public Shared Function GetDbDataType(ByVal parOleDbDataType As String) As SqlDbType
        Select Case LCase(parOleDbDataType)
            Case LCase("AnsiString") : Return SqlDbType.VarChar
            Case LCase("Binary") : Return SqlDbType.VarBinary
            Case LCase("Byte") : Return SqlDbType.TinyInt
            Case LCase("Boolean") : Return SqlDbType.Bit
            Case LCase("Currency") : Return SqlDbType.Money
            Case LCase("Date") : Return SqlDbType.Date
            Case LCase("DateTime") : Return SqlDbType.DateTime
            Case LCase("Decimal") : Return SqlDbType.Decimal
            Case LCase("Double") : Return SqlDbType.Float
            Case LCase("Guid") : Return SqlDbType.UniqueIdentifier
            Case LCase("Int16") : Return SqlDbType.SmallInt
            Case LCase("Int32") : Return SqlDbType.Int
            Case LCase("Int64") : Return SqlDbType.BigInt
            Case LCase("Object") : Return SqlDbType.Variant
            Case LCase("SByte") : Return SqlDbType.SmallInt
            Case LCase("Single") : Return SqlDbType.Real
            Case LCase("String") : Return SqlDbType.NVarChar
            Case LCase("Time") : Return SqlDbType.Time
            ' UInt16 reaches 65535, which is above SmallInt's 32767, so the next wider type, Int,
            ' is used. UInt32 goes to BigInt and UInt64 to Decimal for the same reason.
            Case LCase("UInt16") : Return SqlDbType.Int
            Case LCase("UInt32") : Return SqlDbType.BigInt
            Case LCase("UInt64") : Return SqlDbType.Decimal
            Case LCase("VarNumeric") : Return SqlDbType.Decimal
            Case LCase("AnsiStringFixedLength") : Return SqlDbType.Char
            Case LCase("StringFixedLength") : Return SqlDbType.NChar
            Case LCase("Xml") : Return SqlDbType.Xml
            Case LCase("DateTime2") : Return SqlDbType.DateTime2
            Case LCase("DateTimeOffset") : Return SqlDbType.DateTimeOffset
            Case Else : Return SqlDbType.BigInt
        End Select
    End Function


    ''' <summary>
    ''' Normalises a parameter value: Nothing, DBNull and any value whose ToString is "" become
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetOleParamVal(ByVal parObjVal As Object, ByVal parDataType As DbType) As Object
        Dim tmpIsNull As Integer = 0
        ' AnsiString values are never normalised, so "" and DBNull stay as passed for that type.
        If Not parDataType = DbType.AnsiString Then
            If parObjVal Is Nothing OrElse IsDBNull(parObjVal) Then
                tmpIsNull = 1
            ElseIf parObjVal.ToString = "" Then
                tmpIsNull = 1
            End If
        End If
        ' tmpIsNull is an Integer used as a Boolean, so any non-zero value counts as True.
        If tmpIsNull Then Return Nothing Else Return parObjVal
    End Function

    ''' <summary>
    ''' Gives the trimmed text length for character-like OleDbType names and -1 for every other
    ''' type. For example, "VarChar" with " ab " gives 2.
    ''' </summary>
    Public Shared Function GetOleParamDataLength(ByVal parDataType As String, ByVal parDataVal As Object) As Integer
        Select Case LCase(parDataType)
            Case LCase("Char"), LCase("Guid"), LCase("LongVarChar"), LCase("LongVarWChar"), LCase("VarChar"), LCase("VarWChar"), LCase("WChar")
                ' Concatenating "" turns a Nothing value into "", so a missing value gives 0.
                Return Trim(parDataVal & "").Length
            Case Else : Return -1
        End Select
    End Function
    ''' <summary>
    ''' Same rule for SqlDbType values: text, character and UniqueIdentifier types give the trimmed
    ''' length, and any other type gives -1.
    ''' </summary>
    Public Shared Function GetOleParamDataLength(ByVal parDataType As SqlDbType, ByVal parDataVal As Object) As Integer
        Select Case parDataType
            Case SqlDbType.Char, SqlDbType.UniqueIdentifier, SqlDbType.Text, SqlDbType.NText, SqlDbType.VarChar, SqlDbType.NVarChar, SqlDbType.NChar
                Return Trim(parDataVal & "").Length
            Case Else : Return -1
        End Select
    End Function

End Class
