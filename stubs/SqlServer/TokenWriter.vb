' Stand-in for SQL Server that hands the app's T-SQL to PostgreSQL (for development and test on
' machines without SQL Server). This file builds the TDS tokens of a reply (little-endian).
Imports System.Globalization
Imports System.IO
Imports System.Numerics
Imports System.Text

''' <summary>A result column: its name and the TDS type it is sent as.</summary>
Friend Class ResultColumn
    Public Const IntN As Byte = &H26, NVarChar As Byte = &HE7, DecimalN As Byte = &H6A
    Public Const DateTimeN As Byte = &H6F, BitN As Byte = &H68, FltN As Byte = &H6D

    Public ReadOnly Name As String
    Public ReadOnly TypeCode As Byte
    Public ReadOnly Size As Byte
    Public Scale As Byte

    ''' <summary>Picks the TDS type for a PostgreSQL type OID; other types go as their text.</summary>
    Public Sub New(name As String, oid As UInteger)
        Me.Name = name
        Select Case oid
            Case 21 : TypeCode = IntN : Size = 2           ' smallint
            Case 23 : TypeCode = IntN : Size = 4           ' integer
            Case 20 : TypeCode = IntN : Size = 8           ' bigint
            Case 1700 : TypeCode = DecimalN : Size = 17    ' numeric
            Case 1114, 1082 : TypeCode = DateTimeN : Size = 8 ' timestamp, date
            Case 16 : TypeCode = BitN : Size = 1           ' boolean
            Case 700 : TypeCode = FltN : Size = 4          ' real
            Case 701 : TypeCode = FltN : Size = 8          ' double precision
            Case Else : TypeCode = NVarChar : Size = 0
        End Select
    End Sub
End Class

Friend Class TokenWriter
    Inherits BinaryWriter

    ''' <summary>LCID 0x0404 (code page 950): the client encodes VARCHAR parameters as Big5.</summary>
    Public Shared ReadOnly Collation As Byte() = {&H4, &H4, &HD0, 0, 0}
    Public Const DoneToken As Byte = &HFD, DoneProc As Byte = &HFE, DoneInProc As Byte = &HFF
    ''' <summary>Day 0 of DATETIME values, both ways.</summary>
    Friend Shared ReadOnly Epoch As New DateTime(1900, 1, 1)

    Public Sub New()
        MyBase.New(New MemoryStream(), Encoding.Unicode)
    End Sub

    Public Function ToArray() As Byte()
        Flush()
        Return DirectCast(BaseStream, MemoryStream).ToArray()
    End Function

    Public Sub BVarChar(text As String)
        Write(CByte(text.Length))
        Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Public Sub EnvChange(type As Byte, newValue As String, oldValue As String)
        Write(CByte(&HE3))
        Write(CUShort(3 + 2 * (newValue.Length + oldValue.Length)))
        Write(type)
        BVarChar(newValue)
        BVarChar(oldValue)
    End Sub

    Public Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        Write(CByte(&HE3))
        Write(CUShort(3 + newValue.Length + oldValue.Length))
        Write(type)
        Write(CByte(newValue.Length))
        Write(newValue)
        Write(CByte(oldValue.Length))
        Write(oldValue)
    End Sub

    Public Sub LoginAck(programName As String)
        Write(CByte(&HAD))
        Write(CUShort(10 + 2 * programName.Length))
        Write(CByte(1))
        Write(New Byte() {&H74, 0, 0, 4})    ' TDS 7.4, big-endian
        BVarChar(programName)
        Write(New Byte() {11, 0, &HB, &HB8})
    End Sub

    Public Sub [Error](number As Integer, severity As Byte, message As String)
        Const Server As String = "SqlServerStandIn"
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        Write(CByte(&HAA))
        Write(CUShort(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * Server.Length + 1 + 4))
        Write(number)
        Write(CByte(1))                      ' state
        Write(severity)
        Write(CUShort(message.Length))
        Write(Encoding.Unicode.GetBytes(message))
        BVarChar(Server)
        BVarChar("")                         ' procedure
        Write(0)                             ' line
    End Sub

    Public Sub Done(token As Byte, status As UShort, command As UShort, count As Long)
        Write(token)
        Write(status)
        Write(command)
        Write(count)
    End Sub

    Public Sub ReturnStatus()
        Write(CByte(&H79))
        Write(0)
    End Sub

    Public Sub ColumnMetadata(columns As ResultColumn())
        Write(CByte(&H81))
        Write(CUShort(columns.Length))
        For Each column In columns
            Write(0)                         ' user type
            Write(CUShort(1))                ' flags: nullable
            Write(column.TypeCode)
            Select Case column.TypeCode
                Case ResultColumn.NVarChar
                    Write(CUShort(8000))
                    Write(Collation)
                Case ResultColumn.DecimalN
                    Write(column.Size)
                    Write(CByte(38))
                    Write(column.Scale)
                Case Else
                    Write(column.Size)
            End Select
            BVarChar(column.Name)
        Next
    End Sub

    Public Sub Row(columns As ResultColumn(), values As Object())
        Write(CByte(&HD1))
        For i = 0 To columns.Length - 1
            Dim column = columns(i), value = values(i)
            If value Is DBNull.Value Then
                If column.TypeCode = ResultColumn.NVarChar Then Write(UShort.MaxValue) Else Write(CByte(0))
                Continue For
            End If
            Select Case column.TypeCode
                Case ResultColumn.IntN                  ' the low Size bytes of the little-endian Int64
                    Write(column.Size)
                    Write(BitConverter.GetBytes(Convert.ToInt64(value)), 0, column.Size)
                Case ResultColumn.DecimalN
                    Dim number = Convert.ToDecimal(value)
                    Dim digits = Math.Abs(number).ToString("F" & column.Scale, CultureInfo.InvariantCulture).Replace(".", "")
                    Dim magnitude(15) As Byte
                    BigInteger.Parse(digits).ToByteArray(isUnsigned:=True).CopyTo(magnitude, 0)
                    Write(column.Size)
                    Write(CByte(If(number < 0, 0, 1)))
                    Write(magnitude)
                Case ResultColumn.DateTimeN
                    Dim time = If(TypeOf value Is DateOnly, DirectCast(value, DateOnly).ToDateTime(TimeOnly.MinValue), Convert.ToDateTime(value))
                    Write(CByte(8))
                    Write((time.Date - Epoch).Days)
                    Write(CInt(Math.Min(25919999, Math.Round((time - time.Date).Ticks * 3 / 100000.0))))
                Case ResultColumn.BitN
                    Write(CByte(1))
                    Write(Convert.ToBoolean(value))
                Case ResultColumn.FltN
                    Write(column.Size)
                    If column.Size = 4 Then Write(Convert.ToSingle(value)) Else Write(Convert.ToDouble(value))
                Case Else
                    Dim text = Convert.ToString(value, CultureInfo.InvariantCulture)
                    Write(CUShort(2 * text.Length))
                    Write(Encoding.Unicode.GetBytes(text))
            End Select
        Next
    End Sub
End Class
