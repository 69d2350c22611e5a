' Stand-in for SQL Server that hands the app's T-SQL to PostgreSQL (for development and test on
' machines without SQL Server). This file reads an sp_executesql RPC request.
Imports System.Text
Imports Npgsql
Imports NpgsqlTypes

''' <summary>The statement of an sp_executesql call and its parameters as PostgreSQL values.</summary>
Friend Class RpcRequest
    Private Shared ReadOnly Big5 As Encoding = Encoding.GetEncoding(950)

    Public ReadOnly Statement As String
    ''' <summary>Parameters by name with the "@", matched ignoring case as SQL Server does.</summary>
    Public ReadOnly Parameters As New Dictionary(Of String, NpgsqlParameter)(StringComparer.OrdinalIgnoreCase)

    Private ReadOnly data As Byte()
    Private pos As Integer

    ''' <summary>Reads ALL_HEADERS, procedure id 10, flags, then statement, declarations and parameters.</summary>
    Public Sub New(payload As Byte())
        data = payload
        pos = BitConverter.ToInt32(data, 0)
        If BitConverter.ToUInt16(Take(2), 0) <> &HFFFF OrElse BitConverter.ToUInt16(Take(2), 0) <> 10 Then
            Throw New NotSupportedException("Only sp_executesql is supported.")
        End If
        pos += 2                                     ' option flags
        Dim index = 0
        While pos < data.Length
            Dim name = Encoding.Unicode.GetString(Take(2 * Take(1)(0)))
            pos += 1                                 ' status
            Dim parameter = ReadValue()
            If index = 0 Then Statement = CStr(parameter.Value)
            If index > 1 Then Parameters(name) = parameter
            index += 1
        End While
        If Statement Is Nothing Then Throw New NotSupportedException("sp_executesql without a statement.")
    End Sub

    ''' <summary>Reads TYPE_INFO and value. Text goes untyped so PostgreSQL infers its type.</summary>
    Private Function ReadValue() As NpgsqlParameter
        Dim type = Take(1)(0)
        Select Case type
            Case &HE7, &HA7, &HEF, &HAF              ' NVARCHAR, VARCHAR, NCHAR, CHAR
                Dim max = BitConverter.ToUInt16(Take(2), 0)
                pos += 5                             ' collation
                If max = &HFFFF Then Return Text(ReadPlp(), type)
                Dim length = BitConverter.ToUInt16(Take(2), 0)
                Return Text(If(length = &HFFFF, Nothing, Take(length)), type)
            Case &H63, &H23                          ' NTEXT, TEXT
                pos += 4 + 5                         ' max length, collation
                Dim length = BitConverter.ToInt32(Take(4), 0)
                Return Text(If(length < 0, Nothing, Take(length)), type)
        End Select

        Dim size = Take(1)(0)
        Dim scale = If(type = &H6A OrElse type = &H6C, Take(2)(1), CByte(0))   ' precision, scale
        Dim bytes = Take(Take(1)(0))
        Dim isNull = bytes.Length = 0
        Select Case type
            Case &H26                                ' INTN
                Dim number = If(isNull, 0L, ToInteger(bytes))
                If size = 8 Then Return Typed(NpgsqlDbType.Bigint, isNull, number)
                If size = 4 Then Return Typed(NpgsqlDbType.Integer, isNull, CInt(number))
                Return Typed(NpgsqlDbType.Smallint, isNull, CShort(number))
            Case &H6F                                ' DATETIMN: days since 1900, 1/300 s since midnight
                Return Typed(NpgsqlDbType.Timestamp, isNull, If(isNull, TokenWriter.Epoch, TokenWriter.Epoch.AddDays(BitConverter.ToInt32(bytes, 0)).
                             AddTicks(CLng(BitConverter.ToInt32(bytes, 4) * 100000.0 / 3))))
            Case &H68                                ' BITN
                Return Typed(NpgsqlDbType.Boolean, isNull, Not isNull AndAlso bytes(0) <> 0)
            Case &H6D                                ' FLTN
                Return Typed(NpgsqlDbType.Double, isNull, If(isNull, 0.0, If(bytes.Length = 4,
                             CDbl(BitConverter.ToSingle(bytes, 0)), BitConverter.ToDouble(bytes, 0))))
            Case &H6A, &H6C                          ' DECIMALN, NUMERICN: sign, magnitude
                Dim magnitude(15) As Byte
                If Not isNull Then Array.Copy(bytes, 1, magnitude, 0, bytes.Length - 1)
                Return Typed(NpgsqlDbType.Numeric, isNull, New Decimal(BitConverter.ToInt32(magnitude, 0),
                             BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), Not isNull AndAlso bytes(0) = 0, scale))
            Case Else
                Throw New NotSupportedException($"Parameter type 0x{type:X2} is not supported.")
        End Select
    End Function

    Private Shared Function Typed(type As NpgsqlDbType, isNull As Boolean, value As Object) As NpgsqlParameter
        Return New NpgsqlParameter With {.NpgsqlDbType = type, .Value = If(isNull, DBNull.Value, value)}
    End Function

    Private Shared Function Text(bytes As Byte(), type As Byte) As NpgsqlParameter
        Dim encoding = If(type = &HA7 OrElse type = &HAF OrElse type = &H23, Big5, System.Text.Encoding.Unicode)
        Dim value = If(bytes Is Nothing, DBNull.Value, CObj(encoding.GetString(bytes)))
        Return New NpgsqlParameter With {.NpgsqlDbType = NpgsqlDbType.Unknown, .Value = value}
    End Function

    Private Shared Function ToInteger(bytes As Byte()) As Long
        Select Case bytes.Length
            Case 1 : Return bytes(0)
            Case 2 : Return BitConverter.ToInt16(bytes, 0)
            Case 4 : Return BitConverter.ToInt32(bytes, 0)
            Case Else : Return BitConverter.ToInt64(bytes, 0)
        End Select
    End Function

    ''' <summary>A (MAX) value: 8-byte total (all ones for NULL), then chunks ended by a 0 length.</summary>
    Private Function ReadPlp() As Byte()
        If BitConverter.ToUInt64(Take(8), 0) = ULong.MaxValue Then Return Nothing
        Dim result As New List(Of Byte)
        Dim chunk = BitConverter.ToInt32(Take(4), 0)
        While chunk > 0
            result.AddRange(Take(chunk))
            chunk = BitConverter.ToInt32(Take(4), 0)
        End While
        Return result.ToArray()
    End Function

    Private Function Take(count As Integer) As Byte()
        Dim bytes = data.AsSpan(pos, count).ToArray()
        pos += count
        Return bytes
    End Function
End Class
