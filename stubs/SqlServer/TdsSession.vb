' Part of the SQL Server stand-in (see Program.vb): one client connection, with its own SQLite
' connection. Requests are read as TDS messages; every answer comes from SQLite.
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

Friend Class TdsSession
    Private ReadOnly mClient As TcpClient
    Private ReadOnly mStream As NetworkStream
    Private ReadOnly mDb As SQLiteConnection
    Private mPacketSize As Integer = 4096
    Private mTransaction As SQLiteTransaction
    Private mTransactionId As Long

    ''' <summary>SET option statements (SET XACT_ABORT ON and the like) have no SQLite meaning.</summary>
    Private Shared ReadOnly SetOption As New Regex("\bSET\s+(?:[A-Z_]+\s*,\s*)*[A-Z_]+\s+(?:ON|OFF)\b\s*;?", RegexOptions.IgnoreCase)
    Private Shared ReadOnly FormatOnly As New Regex("\bSET\s+FMTONLY\s+(ON|OFF)\b\s*;?", RegexOptions.IgnoreCase)
    Private Shared ReadOnly SelectInto As New Regex("^\s*SELECT\s+(?<columns>.*?)\s+INTO\s+(?<table>[#\w\[\]""]+)\s+FROM\s+(?<rest>.*ORDER\s+BY\s+(?<order>[^()]*?)\s*|.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    Private Shared ReadOnly Identity As New Regex("IDENTITY\s*\(\s*\w+\s*,\s*\d+\s*,\s*\d+\s*\)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly TempName As New Regex("(?<![\w""\[])(#{1,2}\w+)")
    Private Shared ReadOnly TableCollations As New Regex("EXEC\s+\S*sp_tablecollations_100\s+N'(?:.*\.)?\[?([^\]']*)\]?'", RegexOptions.IgnoreCase)
    Private Shared ReadOnly BulkInsert As New Regex("^\s*INSERT\s+BULK\s+(\S+)", RegexOptions.IgnoreCase)
    Private mFormatOnly As Boolean
    Private mBulkTable As String

    Public Sub New(client As TcpClient, databaseFile As String)
        mClient = client
        mStream = client.GetStream()
        mDb = New SQLiteConnection("Data Source=" & databaseFile & ";Default Timeout=10")
        mDb.Open()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte, status As Byte
                Dim message As Byte() = ReadMessage(type, status)
                If message Is Nothing Then Exit Do
                ' A pooled connection handed to a new user: what it left open is undone.
                If (status And &H8) <> 0 Then
                    ' Only the transaction and FMTONLY are undone here, while SQL Server's
                    ' connection reset also drops the session's temporary tables and restores its
                    ' SET options.
                    EndTransaction(False)
                    mFormatOnly = False
                End If
                Dim reply As Byte()
                Try
                    reply = Answer(type, message)
                Catch ex As Exception When TypeOf ex IsNot IOException
                    reply = Failure(ex.Message)
                End Try
                Send(reply)
            Loop
        Catch ex As Exception
            Console.Error.WriteLine("connection ended: " & ex.Message)
        Finally
            EndTransaction(False)
            mDb.Dispose()
            mClient.Close()
        End Try
    End Sub

    Private Function Answer(type As Byte, message As Byte()) As Byte()
        Select Case type
            Case 18 : Return PreLoginAnswer()
            Case 16 : Return Login(message)
            Case 1 : Return Batch(message)
            Case 3 : Return Rpc(message)
            Case 14 : Return TransactionRequest(message)
            Case 7 : Return BulkLoad(message)
            Case 6
                Dim w As New TdsWriter
                w.Done(&HFD, TdsWriter.DoneAttention, 0, 0)
                Return w.ToArray()
            Case Else
                Return Failure("TDS message type " & type & " is not served by the stand-in.")
        End Select
    End Function

#Region "Packets"
    Private Function ReadExactly(count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = mStream.Read(data, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return data
    End Function

    ''' <summary>Joins the packets of one message, up to the one marked end of message.</summary>
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim message As New MemoryStream
        Dim first As Boolean = True
        Do
            Dim header As Byte() = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            If first Then type = header(0) : status = header(1) : first = False
            Dim length As Integer = header(2) * 256 + header(3)
            Dim payload As Byte() = ReadExactly(length - 8)
            If payload Is Nothing Then Return Nothing
            message.Write(payload, 0, payload.Length)
            If (header(1) And 1) <> 0 Then Return message.ToArray()
        Loop
    End Function

    Private Sub Send(tokens As Byte())
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(mPacketSize - 8, tokens.Length - offset)
            Dim last As Boolean = offset + size >= tokens.Length
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = packetId
            Array.Copy(tokens, offset, packet, 8, size)
            mStream.Write(packet, 0, packet.Length)
            offset += size
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub
#End Region

#Region "Login"
    Private Function PreLoginAnswer() As Byte()
        ' VERSION, ENCRYPTION (2: not supported, so the session stays unencrypted), INSTOPT, MARS.
        Dim options As Byte()() = {New Byte() {11, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim tokens As Byte() = {0, 1, 2, 4}
        Dim w As New TdsWriter
        Dim offset As Integer = 5 * options.Length + 1
        For i As Integer = 0 To options.Length - 1
            w.Bytes(New Byte() {tokens(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(options(i).Length)})
            offset += options(i).Length
        Next
        w.Bytes(New Byte() {&HFF})
        For Each data As Byte() In options
            w.Bytes(data)
        Next
        Return w.ToArray()
    End Function

    Private Function Login(message As Byte()) As Byte()
        ' The login's user name and password are never read, and any database name is accepted and
        ' served from the one SQLite file, whereas SQL Server checks credentials and refuses a
        ' database that does not exist.
        mPacketSize = BitConverter.ToInt32(message, 8)
        Dim databaseOffset As Integer = BitConverter.ToUInt16(message, 68)
        Dim databaseLength As Integer = BitConverter.ToUInt16(message, 70)
        Dim database As String = Encoding.Unicode.GetString(message, databaseOffset, databaseLength * 2)
        If database = "" Then database = "master"
        Dim w As New TdsWriter
        w.EnvChange(1, database, "master")
        w.EnvChange(7, TdsWriter.Collation, New Byte() {})
        w.LoginAck()
        w.EnvChange(4, mPacketSize.ToString(), mPacketSize.ToString())
        w.Done(&HFD, 0, 0, 0)
        Return w.ToArray()
    End Function
#End Region

#Region "Requests"
    Private Shared Function Failure(text As String, Optional doneToken As Byte = &HFD) As Byte()
        Dim w As New TdsWriter
        w.Error(text)
        w.Done(doneToken, TdsWriter.DoneError, 0, 0)
        Return w.ToArray()
    End Function

    ''' <summary>A SQL batch: the headers, then the text in UTF-16.</summary>
    Private Function Batch(message As Byte()) As Byte()
        Dim start As Integer = BitConverter.ToInt32(message, 0)
        Return Execute(Encoding.Unicode.GetString(message, start, message.Length - start), New List(Of SQLiteParameter), False)
    End Function

    ''' <summary>sp_executesql: the statement, its declarations, then the parameters by name.</summary>
    Private Function Rpc(message As Byte()) As Byte()
        Dim r As New TdsReader(message, BitConverter.ToInt32(message, 0))
        Dim nameLength As Integer = r.UInt16()
        Dim isExecuteSql As Boolean
        If nameLength = &HFFFF Then
            isExecuteSql = r.UInt16() = 10
        Else
            isExecuteSql = r.Unicode(nameLength).ToLowerInvariant() = "sp_executesql"
        End If
        If Not isExecuteSql Then Return Failure("Only sp_executesql is served by the stand-in.", &HFE)
        r.UInt16()
        Dim sql As String = Nothing
        Dim parameters As New List(Of SQLiteParameter)
        Dim index As Integer = 0
        While Not r.AtEnd
            Dim name As String = r.Unicode(r.Byte())
            ' The parameter's status flags are read and dropped, so output parameters never come
            ' back, whereas SQL Server answers them with RETURNVALUE tokens.
            r.Byte()
            Dim value As Object = r.TypedValue()
            If index = 0 Then
                sql = CStr(value)
            ElseIf index > 1 Then
                parameters.Add(New SQLiteParameter(name, value))
            End If
            index += 1
        End While
        Return Execute(sql, parameters, True)
    End Function

    ''' <summary>
    ''' Runs the text on SQLite and answers with its result sets and the rows it changed; an
    ''' error from SQLite goes back as an ERROR token. Between SET FMTONLY ON and OFF only the
    ''' columns of each result are answered, and nothing is changed.
    ''' </summary>
    Private Function Execute(sql As String, parameters As List(Of SQLiteParameter), isRpc As Boolean) As Byte()
        Dim doneToken As Byte = If(isRpc, CByte(&HFF), CByte(&HFD))
        ' SET options inside sp_executesql last to its end, as in a nested scope.
        Dim formatOnlyBefore As Boolean = mFormatOnly
        Dim w As New TdsWriter
        Try
            Dim affected As Integer = -1
            Dim parts As String() = FormatOnly.Split(sql)
            For i As Integer = 0 To parts.Length - 1
                If i Mod 2 = 1 Then
                    mFormatOnly = parts(i).ToUpperInvariant() = "ON"
                    Continue For
                End If
                Dim statement As String = Rewrite(parts(i))
                If statement.Trim().Trim(";"c).Trim() = "" Then Continue For
                Dim bulk As Match = BulkInsert.Match(statement)
                If bulk.Success Then
                    ' Only the table name of INSERT BULK is kept; its column list and WITH options
                    ' are not read.
                    mBulkTable = bulk.Groups(1).Value
                    Continue For
                End If
                ' Apart from what Rewrite changes, the text reaches SQLite as written, so T-SQL
                ' that SQLite lacks, such as SELECT TOP or IF blocks, comes back as an error.
                Using cm As New SQLiteCommand(statement, mDb, mTransaction)
                    cm.Parameters.AddRange(parameters.ToArray())
                    Dim collations As Match = TableCollations.Match(statement)
                    If collations.Success Then
                        ' The collation columns are always null here, while SQL Server reports
                        ' each column's collation.
                        cm.CommandText = "Select cid + 1 As colid, name, Null As tds_collation_100, Null As collation_100 From pragma_table_info(@table)"
                        cm.Parameters.AddWithValue("@table", collations.Groups(1).Value)
                    End If
                    Using reader As SQLiteDataReader = cm.ExecuteReader(If(mFormatOnly, CommandBehavior.SchemaOnly, CommandBehavior.Default))
                        Do
                            If reader.FieldCount > 0 Then WriteResult(w, reader, doneToken)
                        Loop While reader.NextResult()
                        If reader.RecordsAffected >= 0 Then affected = Math.Max(affected, 0) + reader.RecordsAffected
                    End Using
                End Using
            Next
            ' One DONE carries the sum of the rows changed by all statements, whereas SQL Server
            ' sends a DONE or DONEINPROC with its own count after each statement.
            Dim status As Short = If(affected >= 0, TdsWriter.DoneCount, 0S)
            If isRpc Then
                w.Done(&HFF, status Or TdsWriter.DoneMore, 0, Math.Max(affected, 0))
                w.ReturnStatus(0)
                w.Done(&HFE, 0, 0, 0)
            Else
                w.Done(&HFD, status, 0, Math.Max(affected, 0))
            End If
            Return w.ToArray()
        Catch ex As SQLiteException
            Return Failure(ex.Message, If(isRpc, CByte(&HFE), CByte(&HFD)))
        Finally
            If isRpc Then mFormatOnly = formatOnlyBefore
        End Try
    End Function

    ''' <summary>
    ''' What T-SQL says that SQLite reads otherwise: SET options are dropped, @@TRANCOUNT is this
    ''' session's, SELECT … INTO becomes CREATE TABLE … AS SELECT (IDENTITY a row number in the
    ''' same order) and # / ## temporary names are quoted.
    ''' </summary>
    Private Function Rewrite(sql As String) As String
        ' Dropped SET options have no effect: SET NOCOUNT ON still leaves row counts in DONE
        ' tokens, and SET XACT_ABORT ON does not roll back on error, unlike on SQL Server.
        sql = SetOption.Replace(sql, "")
        ' @@TRANCOUNT is only ever 0 or 1, while SQL Server counts nested BEGIN TRANSACTIONs.
        sql = Regex.Replace(sql, "@@TRANCOUNT", If(mTransaction Is Nothing, "0", "1"), RegexOptions.IgnoreCase)
        Dim into As Match = SelectInto.Match(sql)
        If into.Success Then
            Dim columns As String = Identity.Replace(into.Groups("columns").Value, "Row_Number() Over (Order By " & into.Groups("order").Value & ")")
            sql = "Create Table " & into.Groups("table").Value & " As Select " & columns & " From " & into.Groups("rest").Value
        End If
        ' Quoting turns #name and ##name into ordinary tables of the shared SQLite file, seen by
        ' every connection and kept after this one closes, whereas SQL Server drops them and keeps
        ' a # table private to its session.
        Return TempName.Replace(sql, """$1""")
    End Function

    Private Shared Sub WriteResult(w As TdsWriter, reader As SQLiteDataReader, doneToken As Byte)
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim values(reader.FieldCount - 1) As Object
            For i As Integer = 0 To reader.FieldCount - 1
                Try
                    values(i) = reader.GetValue(i)
                Catch ex As Exception
                    values(i) = reader.GetString(i)
                End Try
            Next
            rows.Add(values)
        End While
        Dim columns As New List(Of ResultColumn)
        For i As Integer = 0 To reader.FieldCount - 1
            Dim column As Integer = i
            columns.Add(ColumnOf(reader.GetName(i), reader.GetDataTypeName(i), rows.Select(Function(r) r(column)).Where(Function(v) Not IsDBNull(v)).ToList()))
        Next
        w.ColumnMetadata(columns)
        For Each values As Object() In rows
            w.Row(columns, values)
        Next
        w.Done(doneToken, TdsWriter.DoneMore Or TdsWriter.DoneCount, TdsWriter.SelectCommand, rows.Count)
    End Sub

    ''' <summary>
    ''' The column's type from its declared SQLite type, else from its values: whole numbers are
    ''' int while they all fit, as an expression such as COUNT(*) is on SQL Server.
    ''' </summary>
    Private Shared Function ColumnOf(name As String, declared As String, values As List(Of Object)) As ResultColumn
        Dim column As New ResultColumn With {.Name = name, .Kind = ColumnKind.NVarChar}
        Dim t As String = (declared & "").ToLowerInvariant()
        Dim sample As Object = values.FirstOrDefault()
        If t = "" Then
            If TypeOf sample Is Long OrElse TypeOf sample Is Integer OrElse TypeOf sample Is Short OrElse TypeOf sample Is Byte Then
                column.Kind = If(values.All(Function(v) Math.Abs(Convert.ToDecimal(v)) <= Integer.MaxValue), ColumnKind.Int, ColumnKind.BigInt)
            ElseIf TypeOf sample Is Double OrElse TypeOf sample Is Single Then
                column.Kind = ColumnKind.Float
            ElseIf TypeOf sample Is Decimal Then
                column.Kind = ColumnKind.DecimalNumber : column.Scale = 4
            ElseIf TypeOf sample Is Boolean Then
                column.Kind = ColumnKind.Bit
            ElseIf TypeOf sample Is Date Then
                column.Kind = ColumnKind.DateTime
            ElseIf TypeOf sample Is Guid Then
                column.Kind = ColumnKind.Guid
            ElseIf TypeOf sample Is Byte() Then
                column.Kind = ColumnKind.VarBinary
            End If
        ElseIf t.Contains("bigint") OrElse t = "integer" Then
            column.Kind = ColumnKind.BigInt
        ElseIf t.Contains("smallint") Then
            column.Kind = ColumnKind.SmallInt
        ElseIf t.Contains("tinyint") Then
            column.Kind = ColumnKind.TinyInt
        ElseIf t.Contains("bit") OrElse t.Contains("bool") Then
            column.Kind = ColumnKind.Bit
        ElseIf t.Contains("int") Then
            column.Kind = ColumnKind.Int
        ElseIf t.Contains("real") OrElse t.Contains("float") OrElse t.Contains("double") Then
            column.Kind = ColumnKind.Float
        ElseIf t.Contains("dec") OrElse t.Contains("numeric") OrElse t.Contains("money") Then
            column.Kind = ColumnKind.DecimalNumber
            Dim scale As Match = Regex.Match(t, ",\s*(\d+)\s*\)")
            column.Scale = CByte(If(scale.Success, Integer.Parse(scale.Groups(1).Value), 4))
        ElseIf t = "date" Then
            column.Kind = ColumnKind.DateOnly
        ElseIf t.Contains("date") OrElse t.Contains("time") Then
            column.Kind = ColumnKind.DateTime
        ElseIf t.Contains("uniqueidentifier") OrElse t.Contains("guid") Then
            column.Kind = ColumnKind.Guid
        ElseIf t.Contains("blob") OrElse t.Contains("binary") OrElse t.Contains("image") Then
            column.Kind = ColumnKind.VarBinary
        End If
        ' Declared types that no branch matches, varchar and char among them, stay NVarChar and
        ' are announced as nvarchar of 4000 characters, not as the column's own type and length.
        Return column
    End Function

    ''' <summary>
    ''' SqlBulkCopy's rows for the table of the INSERT BULK before it: COLMETADATA in the types
    ''' the stand-in gave for the table's columns, then a ROW token a row, all inserted or none.
    ''' </summary>
    Private Function BulkLoad(message As Byte()) As Byte()
        Dim r As New TdsReader(message, 0)
        Dim names As New List(Of String)
        Dim types As New List(Of Integer())
        Dim count As Integer = 0
        Dim own As SQLiteTransaction = If(mTransaction Is Nothing, mDb.BeginTransaction(), Nothing)
        Try
            While Not r.AtEnd
                Select Case r.Byte()
                    Case &H81
                        Dim columns As Integer = r.UInt16()
                        If columns = &HFFFF Then Continue While
                        For i As Integer = 1 To columns
                            r.Int32()
                            r.UInt16()
                            types.Add(r.TypeInfo())
                            names.Add(r.Unicode(r.Byte()))
                        Next
                    Case &HD1
                        Using cm As New SQLiteCommand("Insert Into " & mBulkTable & " (""" & String.Join(""", """, names) & """) Values (" &
                                                      String.Join(", ", names.Select(Function(n, i) "@p" & i)) & ")", mDb)
                            For i As Integer = 0 To names.Count - 1
                                cm.Parameters.AddWithValue("@p" & i, r.Value(types(i)))
                            Next
                            cm.ExecuteNonQuery()
                        End Using
                        count += 1
                    Case Else
                        Exit While
                End Select
            End While
            If own IsNot Nothing Then own.Commit()
        Catch ex As SQLiteException
            If own IsNot Nothing Then own.Rollback()
            Return Failure(ex.Message)
        End Try
        Dim w As New TdsWriter
        w.Done(&HFD, TdsWriter.DoneCount, 0, count)
        Return w.ToArray()
    End Function

    ''' <summary>Begin, commit and rollback of the client's transaction, run on SQLite.</summary>
    Private Function TransactionRequest(message As Byte()) As Byte()
        Dim r As New TdsReader(message, BitConverter.ToInt32(message, 0))
        Dim request As Integer = r.UInt16()
        Dim w As New TdsWriter
        Try
            Select Case request
                Case 5
                    mTransaction = mDb.BeginTransaction()
                    mTransactionId += 1
                    w.EnvChange(8, BitConverter.GetBytes(mTransactionId), New Byte() {})
                Case 7, 8
                    EndTransaction(request = 7)
                    w.EnvChange(CByte(If(request = 7, 9, 10)), New Byte() {}, BitConverter.GetBytes(mTransactionId))
                Case Else
                    Return Failure("Transaction request " & request & " is not served by the stand-in.")
            End Select
        Catch ex As SQLiteException
            Return Failure(ex.Message)
        End Try
        w.Done(&HFD, 0, 0, 0)
        Return w.ToArray()
    End Function

    Private Sub EndTransaction(commit As Boolean)
        If mTransaction Is Nothing Then Return
        Dim t As SQLiteTransaction = mTransaction
        mTransaction = Nothing
        If commit Then
            t.Commit()
        Else
            ' SQLite may have ended it already, after an error.
            Try
                t.Rollback()
            Catch ex As SQLiteException
            End Try
        End If
    End Sub
#End Region
End Class
