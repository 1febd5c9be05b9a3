' Runs SQL against spreadsheet files through OLE DB, returning a filled DataTable, a single scalar
' value or an affected-row count. The query methods take either an existing connection (or a
' command carrying one) or a file path, open the connection when needed, log the command text
' through DBBaseTool.WriteToFile and execute. A connection is closed afterwards only when the
' method itself created it, so a connection supplied by the caller stays open. CreateOLECommand
' and CreateSqlCommand build commands to feed those methods. Three of the CheckConnection
' overloads lazily create a command and connection, plus a transaction that the caller then owns.
Imports System.Reflection.Assembly

Imports System.Security.Cryptography

Public Class DBExcelTool

    ''' <summary>
    ''' The returned connection is not yet opened. HDR=Yes makes the first sheet row supply column
    ''' names, while No treats it as data. IMEX=1 asks the driver to read mixed-type columns as
    ''' text.
    ''' </summary>
    Public Shared Function NewCn(parFilePath As String, Optional parHDR As String = "Yes") As OleDb.OleDbConnection

        NewCn = New System.Data.OleDb.OleDbConnection _
            ("provider=Microsoft.Jet.OLEDB.4.0; data source=" & parFilePath & "; Extended Properties='Excel 8.0;HDR=" & parHDR & ";IMEX=1;'")

    End Function
    '--------------------------------------------------------------------------
    Public Shared Function CloseCn(ByRef parCn As OleDb.OleDbConnection) As Boolean
        ' Because parCn is ByRef, the caller's variable is cleared. The result is False only if
        ' Dispose or Close throws, and True when the connection was already Nothing.
        Try
            If Not parCn Is Nothing Then
                parCn.Dispose()
                parCn.Close()
                parCn = Nothing
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
#Region "--GetDBTable"
    '--------------------------------------------------------------------------
    Public Shared Function GetDBTable(parSQLTxt As String, Optional Params As System.Data.IDataParameterCollection = Nothing,
                                      Optional ByRef parCn As OleDb.OleDbConnection = Nothing, Optional ByRef parTrans As OleDb.OleDbTransaction = Nothing,
                                       Optional parFilePath As String = Nothing, Optional parFirstRowAsCaption As String = "Yes") As DataTable
        ' Ownership flag: True only when this call created the connection. Only such a connection
        ' is closed in the Finally block, so a caller's connection is never closed here.
        Dim myCnOpenFlag As Boolean
        If parCn Is Nothing Then
            ' Since parCn is ByRef, the caller's variable receives the new connection and is set
            ' back to Nothing when CloseCn runs in the Finally block.
            parCn = NewCn(parFilePath, parFirstRowAsCaption)
            myCnOpenFlag = True
        Else
            myCnOpenFlag = False
        End If
        Dim myOleAda As New OleDb.OleDbDataAdapter(parSQLTxt, parCn)
        Dim myTable As New DataTable

        With myOleAda
            With .SelectCommand
                .Transaction = parTrans

                If Not Params Is Nothing Then
                    ' OLE DB binds parameters by position to "?" placeholders, so the collection
                    ' order must match the SQL. Each item must be an OLE DB parameter not already
                    ' held by another command, or Add throws.
                    For Each MyParam As IDataParameter In Params
                        .Parameters.Add(MyParam)
                    Next
                End If
            End With

            ' Logging happens before execution, so the text is recorded even when the query then
            ' fails.
            Call DBBaseTool.WriteToFile(.SelectCommand.CommandText, .SelectCommand)

            Try
                ' Because the connection is opened explicitly, Fill leaves it open. A closed
                ' connection passed in by the caller therefore comes back open.
                If parCn.State = ConnectionState.Closed Then parCn.Open()
                .Fill(myTable)
            Finally
                If myCnOpenFlag Then Call CloseCn(parCn)
            End Try
        End With

        Return myTable
    End Function
    '--------------------------------------------------------------------------
    Public Shared Function GetDBTable(parOleCm As OleDb.OleDbCommand,
                                       Optional parFilePath As String = Nothing, Optional parFirstRowAsCaption As String = "Yes") As DataTable
        Dim myCnOpenFlag As Boolean = False
        With parOleCm
            ' A command without a connection gets one built from the file path, flagged so it is
            ' closed after the fill.
            If .Connection Is Nothing Then
                .Connection = NewCn(parFilePath, parFirstRowAsCaption)
                myCnOpenFlag = True
            End If
            If .Connection.State <> ConnectionState.Open Then
                .Connection.Open()
            End If
        End With

        Dim adpt As New OleDb.OleDbDataAdapter
        With adpt
            .SelectCommand = parOleCm
            .SelectCommand.Transaction = parOleCm.Transaction

            Dim myTable As New DataTable

            Call DBBaseTool.WriteToFile(.SelectCommand.CommandText, parOleCm)

            Try
                .Fill(myTable)
            Finally
                With parOleCm
                    ' Passing the Connection property ByRef makes VB copy the result back. After
                    ' CloseCn the command's Connection is Nothing, so reusing the command needs a
                    ' new connection.
                    If myCnOpenFlag Then Call CloseCn(.Connection)
                End With
            End Try
            Return myTable
        End With
    End Function
#End Region

#Region "--GetDBVal"
    '--------------------------------------------------------------------------
    Public Shared Function GetDBVal(parSQLTxt As String, Optional Params As System.Data.IDataParameterCollection = Nothing,
                        Optional ByRef parCn As OleDb.OleDbConnection = Nothing, Optional ByRef parTrans As OleDb.OleDbTransaction = Nothing,
                         Optional parFilePath As String = Nothing, Optional parFirstRowAsCaption As String = "Yes") As Object
        Dim myCnOpenFlag As Boolean
        If parCn Is Nothing Then
            parCn = NewCn(parFilePath, parFirstRowAsCaption)
            myCnOpenFlag = True
        Else
            myCnOpenFlag = False
        End If
        ' Unlike the text overload of GetDBTable, this opens the connection whenever it is not
        ' Open, not only when it is Closed.
        If parCn.State <> ConnectionState.Open Then parCn.Open()

        ' If the connection already has a pending transaction, OLE DB requires that transaction to
        ' be passed here, or execution throws.
        Dim GetDBValCm As New OleDb.OleDbCommand(parSQLTxt, parCn, parTrans)

        If Not Params Is Nothing Then
            For Each MyParam As IDataParameter In Params
                GetDBValCm.Parameters.Add(MyParam)
            Next
        End If

        Call DBBaseTool.WriteToFile(GetDBValCm.CommandText, GetDBValCm)
        Try
            ' ExecuteScalar returns the first column of the first row: Nothing when no rows come
            ' back, and DBNull.Value for a null cell.
            GetDBVal = GetDBValCm.ExecuteScalar
        Finally
            ' The command is disposed only together with a connection created here. With a
            ' caller's connection, the command and its attached parameters are left as they are.
            If myCnOpenFlag Then
                Call CloseCn(parCn)
                GetDBValCm.Dispose()
            End If
        End Try
    End Function
    '--------------------------------------------------------------------------
    Public Shared Function GetDBVal(parOleCm As OleDb.OleDbCommand,
                                       Optional parFilePath As String = Nothing, Optional parFirstRowAsCaption As String = "Yes") As Object
        Dim myCnOpenFlag As Boolean
        With parOleCm
            If .Connection Is Nothing Then
                .Connection = NewCn(parFilePath, parFirstRowAsCaption)
                myCnOpenFlag = True
            Else
                myCnOpenFlag = False
            End If
            If .Connection.State <> ConnectionState.Open Then
                .Connection.Open()
            End If
            Call DBBaseTool.WriteToFile(.CommandText, parOleCm)
            Try
                GetDBVal = .ExecuteScalar
            Finally
                If myCnOpenFlag Then
                    Call CloseCn(.Connection)

                    ' When the connection was created here, the caller's own command object is
                    ' disposed too. CloseCn has already set its Connection to Nothing.
                    parOleCm.Dispose()
                End If
            End Try
        End With
    End Function
#End Region

#Region "GetDBExec"
    '--------------------------------------------------------------------------
    Public Shared Function GetDBExec(parSQLTxt As String, Optional Params As System.Data.IDataParameterCollection = Nothing,
                                    Optional ByRef parCn As OleDb.OleDbConnection = Nothing, Optional ByRef parTrans As OleDb.OleDbTransaction = Nothing,
                                     Optional parFilePath As String = Nothing, Optional parFirstRowAsCaption As String = "Yes") As Integer
        Dim myCnOpenFlag As Boolean
        If parCn Is Nothing Then
            parCn = NewCn(parFilePath, parFirstRowAsCaption)
            myCnOpenFlag = True
        Else
            myCnOpenFlag = False
        End If
        If parCn.State <> ConnectionState.Open Then parCn.Open()

        Dim GetDBExecCm As New OleDb.OleDbCommand(parSQLTxt, parCn, parTrans)

        If Not Params Is Nothing Then
            For Each MyParam As IDataParameter In Params
                GetDBExecCm.Parameters.Add(MyParam)
            Next
        End If

        Call DBBaseTool.WriteToFile(GetDBExecCm.CommandText, GetDBExecCm)
        Try
            ' ExecuteNonQuery returns the number of rows changed by INSERT, UPDATE or DELETE, and
            ' -1 for other statements.
            GetDBExec = GetDBExecCm.ExecuteNonQuery
        Finally
            If myCnOpenFlag Then
                Call CloseCn(parCn)
                GetDBExecCm.Dispose()
            End If
        End Try
    End Function
    '--------------------------------------------------------------------------
    Public Shared Function GetDBExec(parOleCm As OleDb.OleDbCommand,
                                       Optional parFilePath As String = Nothing, Optional parFirstRowAsCaption As String = "Yes") As Integer
        Dim myCnOpenFlag As Boolean
        With parOleCm
            If .Connection Is Nothing Then
                .Connection = NewCn(parFilePath, parFirstRowAsCaption)
                myCnOpenFlag = True
            Else
                myCnOpenFlag = False
            End If
            If .Connection.State <> ConnectionState.Open Then
                .Connection.Open()
            End If
            Call DBBaseTool.WriteToFile(.CommandText, parOleCm)
            Try
                GetDBExec = .ExecuteNonQuery
            Finally
                If myCnOpenFlag Then
                    Call CloseCn(.Connection)

                    parOleCm.Dispose()
                End If
            End Try
        End With
    End Function
#End Region

#Region "--Create / Check"
    '--------------------------------------------------------------------------
    Public Shared Function CreateOLECommand(parSql As String, parameters() As IDataParameter,
        Optional parOleCm As OleDb.OleDbCommand = Nothing, Optional parOleCn As OleDb.OleDbConnection = Nothing, Optional parOleTrans As OleDb.OleDbTransaction = Nothing) As OleDb.OleDbCommand
        ' The connection may be Nothing here. Such a command can go to GetDBTable, GetDBVal or
        ' GetDBExec together with a file path, and those supply and then close a connection.
        Dim dbCmd As New OleDb.OleDbCommand
        If Not parameters Is Nothing Then
            For Each parameter As IDataParameter In parameters
                dbCmd.Parameters.Add(parameter)
            Next
        End If
        With dbCmd
            .CommandText = parSql
            .CommandType = CommandType.Text
            .Transaction = parOleTrans
            .Connection = parOleCn
        End With

        Return dbCmd
    End Function
    '--------------------------------------------------------------------------
    Public Shared Function CreateSqlCommand(parSql As String, ByVal parameters As DBBaseTool.ParameterCollection,
        Optional parOleCm As OleDb.OleDbCommand = Nothing, Optional parOleCn As OleDb.OleDbConnection = Nothing, Optional parOleTrans As OleDb.OleDbTransaction = Nothing) As OleDb.OleDbCommand
        ' Builds the same kind of command as CreateOLECommand, but reads a
        ' DBBaseTool.ParameterCollection. Its items must be OLE DB parameters for Add to accept
        ' them.
        Dim dbCmd = New OleDb.OleDbCommand
        If Not parameters Is Nothing Then
            For Each parameter As IDataParameter In parameters
                dbCmd.Parameters.Add(parameter)
            Next
        End If
        With dbCmd
            .CommandText = parSql
            .CommandType = CommandType.Text
            .Transaction = parOleTrans
            .Connection = parOleCn
        End With

        Return dbCmd
    End Function
    '--------------------------------------------------------------------------
    Public Shared Function CheckConnection(ByRef parOleCm As OleDb.OleDbCommand, ByRef parOleCn As OleDb.OleDbConnection,
                              Optional parFilePath As String = Nothing, Optional parFirstRowAsCaption As String = "Yes") As Boolean
        ' Returns True only when it built the command here. An existing command leaves every
        ' argument untouched and the result False.
        CheckConnection = False
        If parOleCm Is Nothing Then
            If parOleCn Is Nothing Then
                ' The connection created here is handed back ByRef and stays open. The caller owns
                ' it and must close it, for example with CloseCn.
                parOleCn = NewCn(parFilePath, parFirstRowAsCaption)
            End If
            If parOleCn.State = ConnectionState.Closed Then parOleCn.Open()
            parOleCm = parOleCn.CreateCommand
            parOleCm.CommandType = CommandType.Text
            parOleCm.Connection = parOleCn
            CheckConnection = True
        End If
    End Function
    '--------------------------------------------------------------------------
    Public Shared Function CheckConnection(ByRef parOleCm As OleDb.OleDbCommand, ByRef parOleCn As OleDb.OleDbConnection, ByRef parOleTrans As OleDb.OleDbTransaction,
                              Optional parFilePath As String = Nothing, Optional parFirstRowAsCaption As String = "Yes") As Boolean
        CheckConnection = False
        If parOleCm Is Nothing Then
            ' Without a transaction, a new one is begun on the connection and handed back ByRef,
            ' and the caller must commit or roll it back. With an existing transaction, the
            ' command comes from that transaction's connection, parOleCn is not updated, and the
            ' result stays False.
            If parOleTrans Is Nothing Then
                If parOleCn Is Nothing Then
                    parOleCn = NewCn(parFilePath, parFirstRowAsCaption)
                End If
                If parOleCn.State = ConnectionState.Closed Then parOleCn.Open()
                parOleCm = parOleCn.CreateCommand
                parOleCm.CommandType = CommandType.Text
                ' The command's Transaction must be set to this transaction. OLE DB rejects
                ' commands run on a connection with a pending transaction they do not carry.
                parOleTrans = parOleCn.BeginTransaction
                parOleCm.Connection = parOleCn
                parOleCm.Transaction = parOleTrans

                CheckConnection = True
            Else
                ' This connection is already open, since a transaction can only be begun on an
                ' open connection.
                parOleCm = parOleTrans.Connection.CreateCommand
                parOleCm.Transaction = parOleTrans
            End If
        End If
    End Function
    '--------------------------------------------------------------------------
    Public Shared Function CheckConnection(ByRef parOleCm As OleDb.OleDbCommand, ByRef parOleCn As OleDb.OleDbConnection, ByRef parOleTrans As OleDb.OleDbTransaction, parObjParams As DBBaseTool.ParameterCollection,
                                                  Optional parSqlTxt As String = Nothing,
                                      Optional parFilePath As String = Nothing, Optional parFirstRowAsCaption As String = "Yes") As Boolean
        ' Same setup as the previous overload. Setting the text and parameters below also happens
        ' when the command already existed.
        CheckConnection = False
        If parOleCm Is Nothing Then
            If parOleTrans Is Nothing Then
                If parOleCn Is Nothing Then
                    parOleCn = NewCn(parFilePath, parFirstRowAsCaption)
                End If
                If parOleCn.State = ConnectionState.Closed Then parOleCn.Open()
                parOleCm = parOleCn.CreateCommand
                parOleCm.CommandType = CommandType.Text
                parOleTrans = parOleCn.BeginTransaction
                parOleCm.Connection = parOleCn

                parOleCm.Transaction = parOleTrans

                CheckConnection = True
            Else
                parOleCm = parOleTrans.Connection.CreateCommand
                parOleCm.Transaction = parOleTrans
            End If
        End If
        '--------------------------------------
        If parSqlTxt <> Nothing Then
            parOleCm.CommandText = parSqlTxt
        End If
        If Not parObjParams Is Nothing Then
            ' Clearing first lets one command be reused across statements without parameters from
            ' earlier statements piling up.
            parOleCm.Parameters.Clear()

            For Each parObjParam As IDataParameter In parObjParams
                parOleCm.Parameters.Add(parObjParam)
            Next
        End If
    End Function
    '--------------------------------------------------------------------------
    Public Shared Function CheckConnection(ByRef parOleCm As OleDb.OleDbCommand, ByRef parOleCn As OleDb.OleDbConnection, ByRef parOleTrans As OleDb.OleDbTransaction, parameters As IDataParameter(),
                                                  Optional parSqlTxt As String = Nothing,
                                      Optional parFilePath As String = Nothing, Optional parFirstRowAsCaption As String = "Yes") As Boolean
        ' Same as the previous overload, except the parameters arrive as an array instead of a
        ' DBBaseTool.ParameterCollection.
        CheckConnection = False
        If parOleCm Is Nothing Then
            If parOleTrans Is Nothing Then
                If parOleCn Is Nothing Then
                    parOleCn = NewCn(parFilePath, parFirstRowAsCaption)
                End If
                If parOleCn.State = ConnectionState.Closed Then parOleCn.Open()
                parOleCm = parOleCn.CreateCommand
                parOleCm.CommandType = CommandType.Text
                parOleTrans = parOleCn.BeginTransaction
                parOleCm.Connection = parOleCn

                parOleCm.Transaction = parOleTrans

                CheckConnection = True
            Else
                parOleCm = parOleTrans.Connection.CreateCommand
                parOleCm.Transaction = parOleTrans
            End If
        End If
        '--------------------------------------
        If parSqlTxt <> Nothing Then
            parOleCm.CommandText = parSqlTxt
        End If
        If Not parameters Is Nothing Then
            ' Clearing and re-adding keeps the array order, which OLE DB uses to match parameters
            ' to "?" placeholders.
            parOleCm.Parameters.Clear()

            For Each parameter As IDataParameter In parameters
                parOleCm.Parameters.Add(parameter)
            Next
        End If
    End Function
#End Region
End Class
