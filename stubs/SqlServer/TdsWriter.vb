' Part of the SQL Server stand-in (see Program.vb): builds the tokens of a TDS response.

''' <summary>The column types the stand-in answers with, chosen from SQLite's declared types.</summary>
Friend Enum ColumnKind
    TinyInt
    SmallInt
    Int
    BigInt
    Float
    DecimalNumber
    Bit
    DateTime
    DateOnly
    Guid
    NVarChar
    VarBinary
End Enum

Friend Class ResultColumn
    Public Name As String
    Public Kind As ColumnKind
    Public Scale As Byte
End Class

Friend Class TdsWriter
    Private ReadOnly mBuffer As New MemoryStream
    Private ReadOnly mOut As New BinaryWriter(mBuffer)

    Public Const DoneMore As Short = &H1
    Public Const DoneError As Short = &H2
    Public Const DoneCount As Short = &H10
    Public Const DoneAttention As Short = &H20
    Public Const SelectCommand As Short = &HC1

    ''' <summary>Latin1_General, case-insensitive (code page 1252): the server's collation.</summary>
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Public Shared ReadOnly CodePage As Encoding = Encoding.GetEncoding(1252)

    Public Function ToArray() As Byte()
        mOut.Flush()
        Return mBuffer.ToArray()
    End Function

    Public Sub Bytes(data As Byte())
        mOut.Write(data)
    End Sub

    Private Sub BVarChar(text As String)
        mOut.Write(CByte(text.Length))
        mOut.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Public Sub EnvChange(type As Byte, newValue As String, oldValue As String)
        mOut.Write(CByte(&HE3))
        mOut.Write(CUShort(3 + 2 * (newValue.Length + oldValue.Length)))
        mOut.Write(type)
        BVarChar(newValue)
        BVarChar(oldValue)
    End Sub

    Public Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        mOut.Write(CByte(&HE3))
        mOut.Write(CUShort(3 + newValue.Length + oldValue.Length))
        mOut.Write(type)
        mOut.Write(CByte(newValue.Length))
        mOut.Write(newValue)
        mOut.Write(CByte(oldValue.Length))
        mOut.Write(oldValue)
    End Sub

    Public Sub LoginAck()
        Dim name As String = "SQLite stand-in"
        mOut.Write(CByte(&HAD))
        mOut.Write(CUShort(10 + 2 * name.Length))
        mOut.Write(CByte(1))
        mOut.Write(New Byte() {&H74, &H0, &H0, &H4})
        BVarChar(name)
        mOut.Write(New Byte() {11, 0, 0, 0})
    End Sub

    Public Sub [Error](message As String)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        Dim server As String = "sqlite"
        mOut.Write(CByte(&HAA))
        mOut.Write(CUShort(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * server.Length + 1 + 4))
        mOut.Write(50000)
        mOut.Write(CByte(1))
        mOut.Write(CByte(16))
        mOut.Write(CUShort(message.Length))
        mOut.Write(Encoding.Unicode.GetBytes(message))
        BVarChar(server)
        BVarChar("")
        mOut.Write(1)
    End Sub

    ''' <summary>DONE (&amp;HFD), DONEPROC (&amp;HFE) or DONEINPROC (&amp;HFF).</summary>
    Public Sub Done(token As Byte, status As Short, command As Short, count As Long)
        mOut.Write(token)
        mOut.Write(status)
        mOut.Write(command)
        mOut.Write(count)
    End Sub

    Public Sub ReturnStatus(value As Integer)
        mOut.Write(CByte(&H79))
        mOut.Write(value)
    End Sub

    Public Sub ColumnMetadata(columns As IList(Of ResultColumn))
        mOut.Write(CByte(&H81))
        mOut.Write(CUShort(columns.Count))
        For Each column As ResultColumn In columns
            mOut.Write(0)
            mOut.Write(CUShort(&H9))
            Select Case column.Kind
                Case ColumnKind.TinyInt : mOut.Write(New Byte() {&H26, 1})
                Case ColumnKind.SmallInt : mOut.Write(New Byte() {&H26, 2})
                Case ColumnKind.Int : mOut.Write(New Byte() {&H26, 4})
                Case ColumnKind.BigInt : mOut.Write(New Byte() {&H26, 8})
                Case ColumnKind.Float : mOut.Write(New Byte() {&H6D, 8})
                ' Precision is always 38, whereas SQL Server reports the column's declared
                ' precision.
                Case ColumnKind.DecimalNumber : mOut.Write(New Byte() {&H6A, 17, 38, column.Scale})
                Case ColumnKind.Bit : mOut.Write(New Byte() {&H68, 1})
                Case ColumnKind.DateTime : mOut.Write(New Byte() {&H6F, 8})
                Case ColumnKind.DateOnly : mOut.Write(CByte(&H28))
                Case ColumnKind.Guid : mOut.Write(New Byte() {&H24, 16})
                Case ColumnKind.NVarChar
                    mOut.Write(CByte(&HE7))
                    mOut.Write(CUShort(8000))
                    mOut.Write(Collation)
                Case ColumnKind.VarBinary
                    mOut.Write(CByte(&HA5))
                    mOut.Write(CUShort(8000))
            End Select
            BVarChar(column.Name)
        Next
    End Sub

    Public Sub Row(columns As IList(Of ResultColumn), values As Object())
        mOut.Write(CByte(&HD1))
        For i As Integer = 0 To columns.Count - 1
            Value(columns(i), values(i))
        Next
    End Sub

    ''' <summary>One value in the column's type; NULL is a zero length (&amp;HFFFF for the long types).</summary>
    Private Sub Value(column As ResultColumn, v As Object)
        Dim isNull As Boolean = v Is Nothing OrElse IsDBNull(v)
        Select Case column.Kind
            Case ColumnKind.NVarChar
                If isNull Then mOut.Write(UShort.MaxValue) : Return
                Dim text As String = If(TypeOf v Is Byte(), Encoding.UTF8.GetString(CType(v, Byte())), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                ' Longer text is cut to the 4000 characters the metadata announces, while SQL
                ' Server sends an nvarchar(max) or ntext value whole.
                If text.Length > 4000 Then text = text.Substring(0, 4000)
                mOut.Write(CUShort(2 * text.Length))
                mOut.Write(Encoding.Unicode.GetBytes(text))
                Return
            Case ColumnKind.VarBinary
                If isNull Then mOut.Write(UShort.MaxValue) : Return
                Dim data As Byte() = If(TypeOf v Is Byte(), CType(v, Byte()), Encoding.UTF8.GetBytes(v.ToString()))
                mOut.Write(CUShort(data.Length))
                mOut.Write(data)
                Return
        End Select
        If isNull Then mOut.Write(CByte(0)) : Return
        Select Case column.Kind
            Case ColumnKind.TinyInt : mOut.Write(CByte(1)) : mOut.Write(Convert.ToByte(v))
            Case ColumnKind.SmallInt : mOut.Write(CByte(2)) : mOut.Write(Convert.ToInt16(v))
            Case ColumnKind.Int : mOut.Write(CByte(4)) : mOut.Write(Convert.ToInt32(v))
            Case ColumnKind.BigInt : mOut.Write(CByte(8)) : mOut.Write(Convert.ToInt64(v))
            Case ColumnKind.Float : mOut.Write(CByte(8)) : mOut.Write(Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture))
            Case ColumnKind.Bit : mOut.Write(CByte(1)) : mOut.Write(CByte(If(Convert.ToBoolean(v), 1, 0)))
            Case ColumnKind.DecimalNumber
                Dim d As Decimal = Convert.ToDecimal(v, Globalization.CultureInfo.InvariantCulture)
                Dim bits As Integer() = Decimal.GetBits(Decimal.Round(Math.Abs(d) * CDec(10 ^ column.Scale)))
                mOut.Write(CByte(17))
                mOut.Write(CByte(If(d < 0, 0, 1)))
                mOut.Write(bits(0)) : mOut.Write(bits(1)) : mOut.Write(bits(2)) : mOut.Write(0)
            Case ColumnKind.DateTime
                Dim t As Date = Convert.ToDateTime(v, Globalization.CultureInfo.InvariantCulture)
                mOut.Write(CByte(8))
                mOut.Write(CInt((t.Date - New Date(1900, 1, 1)).TotalDays))
                mOut.Write(CUInt(Math.Round((t - t.Date).TotalMilliseconds * 0.3)))
            Case ColumnKind.DateOnly
                Dim days As Integer = CInt((Convert.ToDateTime(v, Globalization.CultureInfo.InvariantCulture).Date - Date.MinValue).TotalDays)
                mOut.Write(CByte(3))
                mOut.Write(BitConverter.GetBytes(days), 0, 3)
            Case ColumnKind.Guid
                Dim g As Guid = If(TypeOf v Is Guid, CType(v, Guid), If(TypeOf v Is Byte(), New Guid(CType(v, Byte())), New Guid(v.ToString())))
                mOut.Write(CByte(16))
                mOut.Write(g.ToByteArray())
        End Select
    End Sub
End Class
