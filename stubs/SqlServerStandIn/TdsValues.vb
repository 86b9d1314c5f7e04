' Stand-in for SQL Server (not to be had here): TDS values both ways. Parameters arrive as
' SqlClient sends them; result columns go out as int, bigint, bit, nvarchar(max),
' uniqueidentifier, datetime or float.
Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>
''' Describes result columns by their .NET field type and writes their metadata and row values in
''' TDS form. The module reads RPC parameter values into .NET values, turns them into PostgreSQL
''' text and maps SQLSTATE codes to SQL Server error numbers.
''' </summary>
Friend Class TdsColumn
    Public ReadOnly Name As String
    Public ReadOnly Type As Type

    Public Sub New(name As String, type As Type)
        Me.Name = name
        Me.Type = type
    End Sub

    Public Sub WriteTypeInfo(w As BinaryWriter)
        Select Case True
            ' Smallint and tinyint columns go out as 4-byte int, where SQL Server keeps their own
            ' types.
            Case Type Is GetType(Integer), Type Is GetType(Short), Type Is GetType(Byte)
                w.Write(New Byte() {&H26, 4})
            Case Type Is GetType(Long)
                w.Write(New Byte() {&H26, 8})
            Case Type Is GetType(Boolean)
                w.Write(New Byte() {&H68, 1})
            Case Type Is GetType(Guid)
                w.Write(New Byte() {&H24, 16})
            ' Every date column goes out as datetime, rounded to 1/300 second, where SQL Server
            ' also has date, datetime2 and datetimeoffset.
            Case Type Is GetType(Date)
                w.Write(New Byte() {&H6F, 8})
            ' Decimal columns go out as float, so values can lose precision, where SQL Server
            ' sends decimal.
            Case Type Is GetType(Double), Type Is GetType(Single), Type Is GetType(Decimal)
                w.Write(New Byte() {&H6D, 8})
            ' Any other field type goes out as nvarchar(max) text.
            Case Else
                w.Write(New Byte() {&HE7, &HFF, &HFF, &H9, &H4, &HD0, &H0, &H34})
        End Select
    End Sub

    Public Sub WriteValue(w As BinaryWriter, value As Object)
        Select Case True
            Case Type Is GetType(Integer), Type Is GetType(Short), Type Is GetType(Byte)
                If value Is Nothing Then w.Write(CByte(0)) Else w.Write(CByte(4)) : w.Write(Convert.ToInt32(value))
            Case Type Is GetType(Long)
                If value Is Nothing Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(Convert.ToInt64(value))
            Case Type Is GetType(Boolean)
                If value Is Nothing Then w.Write(CByte(0)) Else w.Write(CByte(1)) : w.Write(CByte(If(CBool(value), 1, 0)))
            Case Type Is GetType(Guid)
                If value Is Nothing Then w.Write(CByte(0)) Else w.Write(CByte(16)) : w.Write(DirectCast(value, Guid).ToByteArray())
            Case Type Is GetType(Date)
                If value Is Nothing Then
                    w.Write(CByte(0))
                Else
                    Dim d = DirectCast(value, Date)
                    Dim days = CInt(Math.Floor((d.Date - TdsValues.SqlEpoch).TotalDays))
                    w.Write(CByte(8))
                    w.Write(days)
                    w.Write(CUInt(Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond)))
                End If
            Case Type Is GetType(Double), Type Is GetType(Single), Type Is GetType(Decimal)
                If value Is Nothing Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(Convert.ToDouble(value, CultureInfo.InvariantCulture))
            Case Else
                If value Is Nothing Then
                    w.Write(ULong.MaxValue)
                Else
                    Dim data = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
                    w.Write(CULng(data.Length))
                    If data.Length > 0 Then
                        w.Write(data.Length)
                        w.Write(data)
                    End If
                    w.Write(0)
                End If
        End Select
    End Sub
End Class

Friend Module TdsValues
    Public ReadOnly SqlEpoch As New Date(1900, 1, 1)

    Public Sub WriteColumnMetadata(w As BinaryWriter, columns As List(Of TdsColumn))
        w.Write(CByte(&H81))
        w.Write(CUShort(columns.Count))
        For Each column In columns
            w.Write(0)
            w.Write(CUShort(1))
            column.WriteTypeInfo(w)
            w.Write(CByte(column.Name.Length))
            w.Write(Encoding.Unicode.GetBytes(column.Name))
        Next
    End Sub

    ''' <summary>SQL Server's numbers for the errors that callers tell apart.</summary>
    Public Function GetErrorNumber(sqlState As String) As Integer
        Select Case sqlState
            Case "23505" : Return 2627
            Case "23503" : Return 547
            Case "42P01" : Return 208
            Case "42703" : Return 207
            ' Any other SQLSTATE becomes 50000.
            Case Else : Return 50000
        End Select
    End Function

    ''' <summary>The text form PostgreSQL reads into whatever type the value stands against.</summary>
    Public Function ToPostgreSqlText(value As Object) As Object
        Select Case True
            Case value Is Nothing : Return DBNull.Value
            Case TypeOf value Is Boolean : Return If(CBool(value), "true", "false")
            Case TypeOf value Is Date : Return DirectCast(value, Date).ToString("yyyy-MM-dd HH:mm:ss.fffffff", CultureInfo.InvariantCulture)
            Case TypeOf value Is DateTimeOffset : Return DirectCast(value, DateTimeOffset).ToString("o", CultureInfo.InvariantCulture)
            Case TypeOf value Is Byte() : Return "\x" & Convert.ToHexString(DirectCast(value, Byte()))
            Case TypeOf value Is IFormattable : Return DirectCast(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Case Else : Return value.ToString()
        End Select
    End Function

    ''' <summary>Reads one RPC parameter value: its TYPE_INFO, then its data.</summary>
    Public Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H30 : Return CInt(r.ReadByte())
            Case &H32 : Return r.ReadByte() <> 0
            Case &H34 : Return CInt(r.ReadInt16())
            Case &H38 : Return r.ReadInt32()
            Case &H7F : Return r.ReadInt64()
            Case &H3E : Return r.ReadDouble()
            Case &H3D : Return ReadDateTime(r.ReadBytes(8))
            Case &H26, &H68, &H24, &H6D, &H6E, &H6F
                r.ReadByte()
                Dim data = r.ReadBytes(r.ReadByte())
                If data.Length = 0 Then Return Nothing
                Select Case type
                    Case &H26 : Return If(data.Length = 8, BitConverter.ToInt64(data, 0), If(data.Length = 4, BitConverter.ToInt32(data, 0), If(data.Length = 2, CLng(BitConverter.ToInt16(data, 0)), CLng(data(0)))))
                    Case &H68 : Return data(0) <> 0
                    Case &H24 : Return New Guid(data)
                    Case &H6D : Return If(data.Length = 8, BitConverter.ToDouble(data, 0), CDbl(BitConverter.ToSingle(data, 0)))
                    Case &H6E : Return If(data.Length = 8, ((CLng(BitConverter.ToInt32(data, 0)) << 32) Or BitConverter.ToUInt32(data, 4)) / 10000D, BitConverter.ToInt32(data, 0) / 10000D)
                    Case Else : Return If(data.Length = 8, ReadDateTime(data), SqlEpoch.AddDays(BitConverter.ToUInt16(data, 0)).AddMinutes(BitConverter.ToUInt16(data, 2)))
                End Select
            Case &H6A, &H6C
                r.ReadByte()
                r.ReadByte()
                Dim scale = r.ReadByte()
                Dim data = r.ReadBytes(r.ReadByte())
                If data.Length = 0 Then Return Nothing
                Dim magnitude As New Numerics.BigInteger(data.Skip(1).Concat({CByte(0)}).ToArray())
                Dim result = CDec(magnitude) / CDec(Math.Pow(10, scale))
                Return If(data(0) = 1, result, -result)
            Case &H28
                Dim data = r.ReadBytes(r.ReadByte())
                If data.Length = 0 Then Return Nothing
                Return Date.MinValue.AddDays(data(0) Or (CInt(data(1)) << 8) Or (CInt(data(2)) << 16))
            Case &H29, &H2A, &H2B
                Dim scale = r.ReadByte()
                Dim data = r.ReadBytes(r.ReadByte())
                If data.Length = 0 Then Return Nothing
                Dim timeLength = If(scale <= 2, 3, If(scale <= 4, 4, 5))
                Dim units = 0L
                For i = timeLength - 1 To 0 Step -1
                    units = (units << 8) Or data(i)
                Next
                Dim time = TimeSpan.FromTicks(units * CLng(Math.Pow(10, 7 - scale)))
                If type = &H29 Then Return time
                Dim days = data(timeLength) Or (CInt(data(timeLength + 1)) << 8) Or (CInt(data(timeLength + 2)) << 16)
                Dim value = Date.MinValue.AddDays(days).Add(time)
                If type = &H2A Then Return value
                Return New DateTimeOffset(value, TimeSpan.Zero).ToOffset(TimeSpan.FromMinutes(BitConverter.ToInt16(data, timeLength + 3)))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                Dim maxLength = r.ReadUInt16()
                If type <> &HA5 AndAlso type <> &HAD Then r.ReadBytes(5)
                Dim data As Byte()
                If maxLength = &HFFFF Then
                    data = ReadPlp(r)
                Else
                    Dim length = r.ReadUInt16()
                    data = If(length = &HFFFF, Nothing, r.ReadBytes(length))
                End If
                If data Is Nothing Then Return Nothing
                Select Case type
                    Case &HE7, &HEF : Return Encoding.Unicode.GetString(data)
                    Case &HA7, &HAF : Return Encoding.Latin1.GetString(data)
                    Case Else : Return data
                End Select
            Case &H63, &H23, &H22
                r.ReadInt32()
                If type <> &H22 Then r.ReadBytes(5)
                Dim length = r.ReadInt32()
                If length = -1 Then Return Nothing
                Dim data = r.ReadBytes(length)
                Return If(type = &H63, Encoding.Unicode.GetString(data), If(type = &H23, Encoding.Latin1.GetString(data), CObj(data)))
            Case Else
                Throw New NotSupportedException($"TDS parameter type 0x{type:X2} is not supported by the stand-in.")
        End Select
    End Function

    Private Function ReadDateTime(data As Byte()) As Date
        Return SqlEpoch.AddDays(BitConverter.ToInt32(data, 0)).AddTicks(CLng(Math.Round(BitConverter.ToUInt32(data, 4) * TimeSpan.TicksPerSecond / 300.0)))
    End Function

    Private Function ReadPlp(r As BinaryReader) As Byte()
        Dim total = r.ReadUInt64()
        If total = ULong.MaxValue Then Return Nothing
        Dim data As New MemoryStream
        Do
            Dim chunk = r.ReadInt32()
            If chunk = 0 Then Exit Do
            data.Write(r.ReadBytes(chunk), 0, chunk)
        Loop
        Return data.ToArray()
    End Function
End Module
