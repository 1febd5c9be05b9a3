' Shared helpers run SQL against an OLE DB database whose connection string NewCn reads from the
' application configuration. GetDBTable fills a DataTable and GetDbVal returns one scalar. Each
' takes either SQL text with optional parameters, connection and transaction, or a ready command.
' When given no connection, each makes one with NewCn and closes it through CloseCn before
' returning. CheckConnection builds a transaction-bound command only when the caller has none,
' CreateCommand packs SQL and parameters into an unopened command, and RenameTables shares one
' open connection across its GetDbVal calls.
Imports System.Data.OleDb
Imports MyDBTools.DBBaseTool

Public Class DBAccessTool
    ''' <summary>
    ''' On the database of NewCn(), renames each user table whose name holds sTextToRemove to that
    ''' name without the text. Jet SQL has no RENAME, so the table is copied and the old one dropped.
    ''' </summary>
    Public Shared Sub RenameTables(ByVal sTextToRemove As String)
        Dim cn As OleDbConnection = NewCn()
        cn.Open()
        Try
            ' The restriction array is catalog, schema, table name, table type, so "TABLE" keeps
            ' only user tables and leaves out views and system tables. The list is read once
            ' before any change, so tables created in the loop are not visited.
            Dim tables As DataTable = cn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
            For Each table As DataRow In tables.Rows
                Dim oldName As String = CStr(table("TABLE_NAME"))
                If oldName.Contains(sTextToRemove) Then
                    ' Replace removes every occurrence, so with sTextToRemove "old_" the table
                    ' "old_Sales" is copied into [Sales]. Because cn is passed already open,
                    ' GetDbVal does not close it between statements.
                    GetDbVal("SELECT * INTO [" & oldName.Replace(sTextToRemove, "") & "] FROM [" & oldName & "]", Nothing, cn)
                    ' The drop runs only after the copy returns. If the copy throws, the source
                    ' table is kept and the Finally block still closes the connection.
                    GetDbVal("DROP TABLE [" & oldName & "]", Nothing, cn)
                End If
            Next
        Finally
            CloseCn(cn)
        End Try
    End Sub
    ''' <summary>
    ''' The connection string is looked up in this order: the named connection string, the named app
    ''' setting, connection string "SqlDBCn", app setting "SqlDBConnStr", then app setting
    ''' "SqlDBConnStr.ConnectionString". The first value found wins.
    ''' </summary>
    Public Shared Function NewCn(Optional ByVal parOleCnName As String = Nothing) As OleDbConnection
        Dim ConnectionStr As String = ""
        ' In VB a string compared with Nothing equals it when empty. So an empty name skips the
        ' named lookup, and an empty value found at any step counts as not found.
        If Not parOleCnName = Nothing Then
            Try
                ' For a missing entry the indexer returns Nothing, so reading ConnectionString
                ' throws. The empty Catch swallows that and leaves the string empty for the next
                ' fallback.
                ConnectionStr = Configuration.ConfigurationManager.ConnectionStrings(parOleCnName).ConnectionString
            Catch ex As Exception

            End Try
            If ConnectionStr = Nothing Then
                Try
                    ConnectionStr = Configuration.ConfigurationManager.AppSettings(parOleCnName)
                Catch ex As Exception

                End Try
            End If
        End If
        If ConnectionStr = Nothing Then
            Try
                ConnectionStr = Configuration.ConfigurationManager.ConnectionStrings("SqlDBCn").ConnectionString
            Catch ex As Exception

            End Try
        End If
        If ConnectionStr = Nothing Then
            Try
                ConnectionStr = Configuration.ConfigurationManager.AppSettings("SqlDBConnStr")
            Catch ex As Exception

            End Try
        End If
        If ConnectionStr = Nothing Then
            ' This last fallback has no Try. If every lookup is empty, the connection is built
            ' with no connection string and opening it will throw.
            ConnectionStr = Configuration.ConfigurationManager.AppSettings("SqlDBConnStr.ConnectionString")
        End If
        ' The connection is returned closed; each caller opens it when needed.
        Dim rc As OleDbConnection = New OleDbConnection(ConnectionStr)
        Return rc
    End Function


    ''' <summary>
    ''' parCn is ByRef, so the caller's variable is set to Nothing. The result is False only when
    ''' Dispose or Close throws; no caller in this class reads it.
    ''' </summary>
    Public Shared Function CloseCn(ByRef parCn As OleDbConnection) As Boolean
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
    Public Shared Function GetDBTable(ByVal parSQLTxt As String, _
                                      Optional ByVal Params As IDataParameterCollection = Nothing, _
                                      Optional ByRef parCn As OleDbConnection = Nothing, _
                                      Optional ByRef parTrans As OleDbTransaction = Nothing _
                                      ) As DataTable
        ' blnNew records whether this call owns the connection and must close it.
        Dim blnNew As Boolean
        If parCn Is Nothing Then
            parCn = NewCn()
            blnNew = True
        Else
            blnNew = False
        End If
        Dim rc As New DataTable

        ' The connection is not opened here. Fill opens a closed connection and returns it to
        ' closed. parTrans must belong to parCn for the command to run.
        Dim oleDa As New OleDbDataAdapter(parSQLTxt, parCn)
        With oleDa
            With .SelectCommand
                .Transaction = parTrans
                If Not Params Is Nothing Then
                    ' OLE DB binds parameters by position ("?" placeholders), so the collection
                    ' order must match the SQL. An OleDbParameter already held by another
                    ' command's collection cannot be added again.
                    For Each p As OleDbParameter In Params
                        .Parameters.Add(p)
                    Next
                End If
            End With
            .Fill(rc)
        End With
        If blnNew Then
            ' Only a connection made here is closed. A caller's connection is left in the state
            ' Fill left it.
            CloseCn(parCn)
        End If
        Return rc
    End Function
    Public Shared Function GetDBTable(ByVal parOleCm As OleDbCommand) As DataTable
        Dim rc As DataTable
        With parOleCm
            Dim blnNew As Boolean
            If .Connection Is Nothing Then
                .Connection = NewCn()
                blnNew = True
            Else
                blnNew = False
            End If
            ' A caller's closed connection is opened here and stays open after return, because
            ' Fill does not close a connection it found open.
            If Not .Connection.State = ConnectionState.Open Then
                .Connection.Open()
            End If
            Dim da As New OleDbDataAdapter
            With da
                .SelectCommand = parOleCm
                .SelectCommand.Transaction = parOleCm.Transaction
                rc = New DataTable
                Try
                    .Fill(rc)
                Finally
                    If blnNew Then
                        ' A property passed ByRef is copied back in VB, so CloseCn also sets
                        ' parOleCm.Connection to Nothing.
                        CloseCn(parOleCm.Connection)
                    End If
                End Try
            End With
        End With
        Return rc
    End Function

    Public Shared Function GetDbVal(ByVal parSQLTxt As String, _
                                    Optional ByVal Params As IDataParameterCollection = Nothing, _
                                    Optional ByRef parCn As OleDbConnection = Nothing, _
                                    Optional ByRef parTrans As OleDbTransaction = Nothing _
                                    ) As Object
        Dim blnNew As Boolean
        If parCn Is Nothing Then
            parCn = NewCn()
            blnNew = True
        Else
            blnNew = False
        End If
        ' A caller's connection is opened if needed and left open, so repeated calls can share it
        ' inside one transaction.
        If Not parCn.State = ConnectionState.Open Then
            parCn.Open()
        End If

        Dim oleCm As New OleDbCommand(parSQLTxt, parCn, parTrans)
        If Not Params Is Nothing Then
            For Each p As OleDbParameter In Params
                oleCm.Parameters.Add(p)
            Next
        End If

        Dim rc As Object
        Try
            ' ExecuteScalar gives the first column of the first row. It returns Nothing when there
            ' are no rows, for example after a DROP or SELECT INTO as used by RenameTables, and
            ' DBNull.Value for a null field.
            rc = oleCm.ExecuteScalar
        Finally
            If blnNew Then
                CloseCn(parCn)
                ' The command is disposed only when the connection was made here; otherwise it is
                ' left to the caller's connection lifetime.
                oleCm.Dispose()
            End If
        End Try
        Return rc
    End Function
    Public Shared Function GetDbVal(ByVal parOleCm As OleDbCommand) As Object
        With parOleCm
            Dim blnNew As Boolean
            If .Connection Is Nothing Then
                .Connection = NewCn()
                blnNew = True
            Else
                blnNew = False
            End If
            If Not .Connection.State = ConnectionState.Open Then
                .Connection.Open()
            End If
            Dim rc As Object
            Try
                rc = .ExecuteScalar
            Finally
                If blnNew Then
                    CloseCn(parOleCm.Connection)
                    ' The connection was reset to Nothing by the ByRef copy-back and the command
                    ' is disposed, so the caller should not reuse parOleCm afterwards.
                    parOleCm.Dispose()
                End If
            End Try
            Return rc
        End With
    End Function

    ''' <summary>
    ''' Nothing is opened or executed here. Connection and transaction may be Nothing, and the
    ''' caller must set and open them before running the command.
    ''' </summary>
    Shared Function CreateCommand(parSql As String, parameters As IDataParameter(), _
                          Optional parOleCm As OleDbCommand = Nothing, _
                          Optional parOleCn As OleDbConnection = Nothing, _
                          Optional parOleTrans As OleDbTransaction = Nothing) As OleDbCommand
        Dim OleCm As New OleDbCommand

        With OleCm
            If Not parameters Is Nothing Then
                For Each sqlp As IDataParameter In parameters
                    .Parameters.Add(sqlp)
                Next
            End If

            .CommandText = parSql
            .CommandType = CommandType.Text
            .Transaction = parOleTrans
            .Connection = parOleCn

        End With
        Return OleCm

    End Function


    ''' <summary>
    ''' Works like the array overload, but enumerates a ParameterCollection whose items must be OLE
    ''' DB parameters to be accepted.
    ''' </summary>
    Shared Function CreateCommand(parSql As String, parameters As ParameterCollection, _
                          Optional parOleCm As OleDbCommand = Nothing, _
                          Optional parOleCn As OleDbConnection = Nothing, _
                          Optional parOleTrans As OleDbTransaction = Nothing) As OleDbCommand
        Dim OleCm As New OleDbCommand

        With OleCm
            If Not parameters Is Nothing Then
                For Each sqlp As Data.IDataParameter In parameters
                    .Parameters.Add(sqlp)
                Next
            End If

            .CommandText = parSql
            .CommandType = CommandType.Text
            .Transaction = parOleTrans
            .Connection = parOleCn

        End With
        Return OleCm

    End Function


    ''' <summary>
    ''' The result is True only when this call began a new transaction. The caller then owns commit
    ''' or rollback and closing parCn. If a command is already given, nothing changes and the result
    ''' is False.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parOleCm As OleDbCommand, _
                                           ByRef parTrans As OleDbTransaction, _
                                           ByRef parCn As OleDbConnection) As Boolean
        CheckConnection = False
        If parOleCm Is Nothing Then
            If parTrans Is Nothing Then
                If parCn Is Nothing Then
                    parCn = NewCn()
                End If
                If parCn.State = ConnectionState.Closed Then
                    parCn.Open()
                End If

                parOleCm = parCn.CreateCommand
                parOleCm.CommandType = CommandType.Text
                ' BeginTransaction needs an open connection, hence the Open above. OLE DB refuses
                ' to run a command on a connection with a pending transaction unless its
                ' Transaction is set, which the next lines do.
                parTrans = parCn.BeginTransaction
                parOleCm.Connection = parCn
                parOleCm.Transaction = parTrans
                CheckConnection = True
            Else
                ' With only a transaction given, the command comes from that transaction's
                ' connection and parCn is left unchanged. The result stays False, since the caller
                ' already owns the transaction.
                parOleCm = parTrans.Connection.CreateCommand
                parOleCm.Transaction = parTrans
            End If

        End If
    End Function

    Public Shared Function CheckConnection(ByRef parOleCm As OleDbCommand, _
                                           ByRef parTrans As OleDbTransaction, _
                                           ByRef parCn As OleDbConnection, _
                                            parObjParams As ParameterCollection, _
                                            Optional parSqlTxt As String = Nothing _
                                            ) As Boolean
        CheckConnection = False
        If parOleCm Is Nothing Then
            If parTrans Is Nothing Then
                If parCn Is Nothing Then
                    parCn = NewCn()
                End If
                If parCn.State = ConnectionState.Closed Then
                    parCn.Open()
                End If
                parOleCm = parCn.CreateCommand
                parOleCm.CommandType = CommandType.Text
                parTrans = parCn.BeginTransaction
                parOleCm.Connection = parCn
                parOleCm.Transaction = parTrans
                CheckConnection = True
            Else
                parOleCm = parTrans.Connection.CreateCommand
                parOleCm.Transaction = parTrans
            End If
        End If
        ' Nothing or empty text keeps the command's previous CommandText, so one command can be
        ' reused across calls.
        If Not parSqlTxt = Nothing Then
            parOleCm.CommandText = parSqlTxt
        End If


        If Not parObjParams Is Nothing Then
            ' Clearing first stops parameters from a previous call from shifting the positional
            ' binding of the new ones.
            parOleCm.Parameters.Clear()
            For Each p As IDataParameter In parObjParams
                parOleCm.Parameters.Add(p)
            Next
        End If
    End Function

    ''' <summary>
    ''' Works like the ParameterCollection overload, but takes an array of parameters.
    ''' </summary>
    Public Shared Function CheckConnection(ByRef parOleCm As OleDbCommand, _
                                           ByRef parTrans As OleDbTransaction, _
                                           ByRef parCn As OleDbConnection, _
                                            parameters As IDataParameter(), _
                                            Optional parSqlTxt As String = Nothing _
                                            ) As Boolean
        CheckConnection = False
        If parOleCm Is Nothing Then
            If parTrans Is Nothing Then
                If parCn Is Nothing Then
                    parCn = NewCn()
                End If
                If parCn.State = ConnectionState.Closed Then
                    parCn.Open()
                End If
                parOleCm = parCn.CreateCommand
                parOleCm.CommandType = CommandType.Text
                parTrans = parCn.BeginTransaction
                parOleCm.Connection = parCn
                parOleCm.Transaction = parTrans
                CheckConnection = True
            Else
                parOleCm = parTrans.Connection.CreateCommand
                parOleCm.Transaction = parTrans
            End If
        End If
        If Not parSqlTxt = Nothing Then
            parOleCm.CommandText = parSqlTxt
        End If

        If Not parameters Is Nothing Then
            parOleCm.Parameters.Clear()
            For Each p As IDataParameter In parameters

                parOleCm.Parameters.Add(p)
            Next
        End If
    End Function

End Class
