' Part of the SQL Server stand-in (see Program.vb): reads the parts of a TDS request, and the
' parameter values SqlClient sends in an RPC, as .NET values for SQLite.

Friend Class TdsReader
    ''' <summary>The lengths of the fixed-length types INT1, INT2, INT4, INT8, BIT, FLT4 and FLT8.</summary>
    Private Shared ReadOnly FixedSizes As New Dictionary(Of Byte, Integer) From {{&H30, 1}, {&H34, 2}, {&H38, 4}, {&H7F, 8}, {&H32, 1}, {&H3B, 4}, {&H3E, 8}}
    Private ReadOnly mData As Byte()
    Private mPos As Integer

    Public Sub New(data As Byte(), start As Integer)
        mData = data
        mPos = start
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return mPos >= mData.Length
        End Get
    End Property

    Public Function [Byte]() As Byte
        mPos += 1
        Return mData(mPos - 1)
    End Function

    Public Function Take(count As Integer) As Byte()
        Dim result(count - 1) As Byte
        Array.Copy(mData, mPos, result, 0, count)
        mPos += count
        Return result
    End Function

    Public Function UInt16() As Integer
        mPos += 2
        Return BitConverter.ToUInt16(mData, mPos - 2)
    End Function

    Public Function Int32() As Integer
        mPos += 4
        Return BitConverter.ToInt32(mData, mPos - 4)
    End Function

    Public Function Unicode(characters As Integer) As String
        Return Encoding.Unicode.GetString(Take(2 * characters))
    End Function

    ''' <summary>A value with its TYPE_INFO, as SqlClient writes RPC parameters; NULL is DBNull.</summary>
    Public Function TypedValue() As Object
        Return Value(TypeInfo())
    End Function

    ''' <summary>TYPE_INFO: the type, then its length, precision and scale, or collation.</summary>
    Public Function TypeInfo() As Integer()
        Dim type As Byte = [Byte]()
        Select Case type
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 ' INTN, BITN, FLTN, MONEYN, DATETIMN, GUID
                Return {type, [Byte]()}
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                [Byte]() : [Byte]()
                Return {type, 17, [Byte]()}
            Case &H28 ' DATEN
                Return {type}
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD ' (N)VARCHAR, (N)CHAR, VARBINARY, BINARY
                Dim maxLength As Integer = UInt16()
                If type <> &HA5 AndAlso type <> &HAD Then Take(5)
                Return {type, maxLength}
            Case &H23, &H63, &H22 ' TEXT, NTEXT, IMAGE
                Int32()
                If type <> &H22 Then Take(5)
                Return {type}
            Case &H30, &H34, &H38, &H7F, &H32, &H3B, &H3E ' fixed-length INT1, INT2, INT4, INT8, BIT, FLT4, FLT8
                Return {type}
        End Select
        ' Only the types listed above are read, so a parameter of a type such as datetime2, time,
        ' datetimeoffset or xml ends here in NotSupportedException, where SQL Server accepts it.
        Throw New NotSupportedException("TDS type " & type & " is not served by the stand-in.")
    End Function

    ''' <summary>One value of the type that TypeInfo read.</summary>
    Public Function Value(info As Integer()) As Object
        Dim type As Byte = CByte(info(0))
        Select Case type
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                Dim length As Integer = [Byte]()
                If length = 0 Then Return DBNull.Value
                Return FixedValue(type, Take(length))
            Case &H6A, &H6C
                Dim length As Integer = [Byte]()
                If length = 0 Then Return DBNull.Value
                Dim positive As Boolean = [Byte]() = 1
                Dim magnitude As Byte() = Take(length - 1)
                Dim parts(3) As Integer
                ' Magnitude bytes beyond the 96 bits a .NET Decimal holds are ignored, while SQL
                ' Server's decimal carries up to 38 digits.
                Buffer.BlockCopy(magnitude, 0, parts, 0, Math.Min(12, magnitude.Length))
                Return New Decimal(parts(0), parts(1), parts(2), Not positive, CByte(info(2)))
            Case &H28
                Dim length As Integer = [Byte]()
                If length = 0 Then Return DBNull.Value
                Dim days As Byte() = Take(3)
                Return Date.MinValue.AddDays(days(0) + 256 * days(1) + 65536 * days(2))
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD
                Dim data As Byte()
                If info(1) = &HFFFF Then
                    data = PartlyLengthPrefixed()
                Else
                    Dim length As Integer = UInt16()
                    data = If(length = &HFFFF, Nothing, Take(length))
                End If
                Return Decode(type, data)
            Case &H23, &H63, &H22
                Dim length As Integer = Int32()
                Return Decode(type, If(length = -1, Nothing, Take(length)))
            Case Else
                Dim kind As Byte = If(type = &H32, CByte(&H68), If(type = &H3B OrElse type = &H3E, CByte(&H6D), CByte(&H26)))
                Return FixedValue(kind, Take(FixedSizes(type)))
        End Select
    End Function

    Private Shared Function FixedValue(type As Byte, data As Byte()) As Object
        Select Case type
            Case &H26
                Select Case data.Length
                    Case 1 : Return CLng(data(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(data, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(data, 0))
                    Case Else : Return BitConverter.ToInt64(data, 0)
                End Select
            Case &H68 : Return data(0) <> 0
            Case &H6D : Return If(data.Length = 4, CDbl(BitConverter.ToSingle(data, 0)), BitConverter.ToDouble(data, 0))
            Case &H6E
                If data.Length = 4 Then Return BitConverter.ToInt32(data, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(data, 0)) << 32) Or BitConverter.ToUInt32(data, 4)) / 10000D
            Case &H6F
                If data.Length = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(data, 0)).AddMinutes(BitConverter.ToUInt16(data, 2))
                Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(data, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(data, 4) / 0.3))
            Case Else : Return New Guid(data)
        End Select
    End Function

    ''' <summary>A PLP value (the MAX types): the total length, then chunks up to a zero one.</summary>
    Private Function PartlyLengthPrefixed() As Byte()
        Dim total As ULong = BitConverter.ToUInt64(Take(8), 0)
        If total = ULong.MaxValue Then Return Nothing
        Dim data As New MemoryStream
        Do
            Dim chunk As Integer = Int32()
            If chunk = 0 Then Return data.ToArray()
            data.Write(Take(chunk), 0, chunk)
        Loop
    End Function

    Private Shared Function Decode(type As Byte, data As Byte()) As Object
        If data Is Nothing Then Return DBNull.Value
        Select Case type
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(data)
            ' The collation skipped in TypeInfo is not used: every VARCHAR, CHAR and TEXT value is
            ' read as code page 1252, whatever collation the client sent, where SQL Server decodes
            ' by that collation.
            Case &HA7, &HAF, &H23 : Return TdsWriter.CodePage.GetString(data)
            Case Else : Return data
        End Select
    End Function
End Class
