' STAND-IN for SQL Server (see Program.vb): part of its TDS listener over SQLite.
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace SqlServerStub

''' <summary>
''' Reads the little-endian fields of a TDS message.
''' </summary>
Friend Class TdsReader
    Private ReadOnly m_Data As Byte()
    Public Position As Integer

    Public Sub New(ByVal data As Byte(), Optional ByVal start As Integer = 0)
        m_Data = data
        Position = start
    End Sub

    Public ReadOnly Property Remaining As Integer
        Get
            Return m_Data.Length - Position
        End Get
    End Property

    Public Function ReadByte() As Byte
        Position += 1
        Return m_Data(Position - 1)
    End Function

    Public Function ReadBytes(ByVal count As Integer) As Byte()
        Dim result(count - 1) As Byte
        Array.Copy(m_Data, Position, result, 0, count)
        Position += count
        Return result
    End Function

    Public Function ReadUInt16() As Integer
        Position += 2
        Return BitConverter.ToUInt16(m_Data, Position - 2)
    End Function

    Public Function ReadInt32() As Integer
        Position += 4
        Return BitConverter.ToInt32(m_Data, Position - 4)
    End Function

    Public Function ReadUInt32() As UInteger
        Position += 4
        Return BitConverter.ToUInt32(m_Data, Position - 4)
    End Function

    Public Function ReadInt64() As Long
        Position += 8
        Return BitConverter.ToInt64(m_Data, Position - 8)
    End Function

    Public Function ReadUcs2(ByVal chars As Integer) As String
        Position += chars * 2
        Return Encoding.Unicode.GetString(m_Data, Position - chars * 2, chars * 2)
    End Function

    Public Function ReadBVarchar() As String
        Return ReadUcs2(ReadByte())
    End Function

    ''' <summary>
    ''' A partially length-prefixed value: a total length, then chunks until an empty one. Gives
    ''' Nothing for NULL.
    ''' </summary>
    Public Function ReadPlp() As Byte()
        Dim total As Long = ReadInt64()
        If total = -1 Then Return Nothing
        Dim buffer As New MemoryStream()
        Do
            Dim chunk As Integer = ReadInt32()
            If chunk = 0 Then Exit Do
            buffer.Write(ReadBytes(chunk), 0, chunk)
        Loop
        Return buffer.ToArray()
    End Function
End Class

''' <summary>
''' Writes the little-endian fields of a TDS message.
''' </summary>
Friend Class TdsWriter
    Private ReadOnly m_Buffer As New MemoryStream()

    Public Sub WriteByte(ByVal value As Integer)
        m_Buffer.WriteByte(CByte(value And &HFF))
    End Sub

    Public Sub WriteBytes(ByVal value As Byte())
        m_Buffer.Write(value, 0, value.Length)
    End Sub

    Public Sub WriteUInt16(ByVal value As Integer)
        WriteBytes(BitConverter.GetBytes(CUShort(value And &HFFFF)))
    End Sub

    Public Sub WriteInt32(ByVal value As Integer)
        WriteBytes(BitConverter.GetBytes(value))
    End Sub

    Public Sub WriteInt64(ByVal value As Long)
        WriteBytes(BitConverter.GetBytes(value))
    End Sub

    Public Sub WriteUcs2(ByVal value As String)
        WriteBytes(Encoding.Unicode.GetBytes(value))
    End Sub

    Public Sub WriteBVarchar(ByVal value As String)
        WriteByte(value.Length)
        WriteUcs2(value)
    End Sub

    Public Sub WriteUsVarchar(ByVal value As String)
        WriteUInt16(value.Length)
        WriteUcs2(value)
    End Sub

    Public ReadOnly Property Length As Integer
        Get
            Return CInt(m_Buffer.Length)
        End Get
    End Property

    Public Function ToArray() As Byte()
        Return m_Buffer.ToArray()
    End Function
End Class

''' <summary>
''' A TDS data type as TYPE_INFO gives it, with the reading and writing of its values. Values are
''' DBNull, Long, Boolean, Double, Decimal, Date, String or Byte().
''' </summary>
Friend Class TdsType
    Public Const INTN As Byte = &H26, BITN As Byte = &H68, FLTN As Byte = &H6D, MONEYN As Byte = &H6E
    Public Const DECIMALN As Byte = &H6A, NUMERICN As Byte = &H6C, DATETIMN As Byte = &H6F
    Public Const DATEN As Byte = &H28, TIMEN As Byte = &H29, DATETIME2N As Byte = &H2A, GUIDN As Byte = &H24
    Public Const NVARCHAR As Byte = &HE7, NCHAR As Byte = &HEF, BIGVARCHAR As Byte = &HA7, BIGCHAR As Byte = &HAF
    Public Const BIGVARBINARY As Byte = &HA5, BIGBINARY As Byte = &HAD, NTEXT As Byte = &H63, TEXT As Byte = &H23

    ' Fixed-length types and their sizes.
    Private Shared ReadOnly FixedSizes As New Dictionary(Of Byte, Integer) From {
        {&H30, 1}, {&H32, 1}, {&H34, 2}, {&H38, 4}, {&H7F, 8}, {&H3B, 4}, {&H3E, 8}, {&H3D, 8}, {&H3A, 4}}

    ''' <summary>
    ''' Latin1_General_CI_AS, sent with every character type.
    ''' </summary>
    Public Shared ReadOnly DefaultCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Code As Byte
    Public MaxLen As Integer
    Public Precision As Byte
    Public Scale As Byte
    Public Collation As Byte() = DefaultCollation

    Private ReadOnly Property IsPlp As Boolean
        Get
            Return MaxLen = &HFFFF AndAlso (Code = NVARCHAR OrElse Code = BIGVARCHAR OrElse Code = BIGVARBINARY)
        End Get
    End Property

    Private ReadOnly Property IsCharacter As Boolean
        Get
            Return Code = NVARCHAR OrElse Code = NCHAR OrElse Code = BIGVARCHAR OrElse Code = BIGCHAR OrElse Code = NTEXT OrElse Code = TEXT
        End Get
    End Property

    Public Shared Function ReadInfo(ByVal r As TdsReader) As TdsType
        Dim t As New TdsType With {.Code = r.ReadByte()}
        Select Case t.Code
            Case INTN, BITN, FLTN, MONEYN, DATETIMN, GUIDN
                t.MaxLen = r.ReadByte()
            Case DECIMALN, NUMERICN
                t.MaxLen = r.ReadByte()
                t.Precision = r.ReadByte()
                t.Scale = r.ReadByte()
            Case DATEN
            Case TIMEN, DATETIME2N
                t.Scale = r.ReadByte()
            Case NVARCHAR, NCHAR, BIGVARCHAR, BIGCHAR
                t.MaxLen = r.ReadUInt16()
                t.Collation = r.ReadBytes(5)
            Case BIGVARBINARY, BIGBINARY
                t.MaxLen = r.ReadUInt16()
            Case NTEXT, TEXT
                t.MaxLen = r.ReadInt32()
                t.Collation = r.ReadBytes(5)
            Case Else
                If Not FixedSizes.ContainsKey(t.Code) Then Throw New NotSupportedException(String.Format("TDS type 0x{0:X2}", t.Code))
                t.MaxLen = FixedSizes(t.Code)
        End Select
        Return t
    End Function

    Public Sub WriteInfo(ByVal w As TdsWriter)
        w.WriteByte(Code)
        Select Case Code
            Case INTN, BITN, FLTN, MONEYN, DATETIMN, GUIDN
                w.WriteByte(MaxLen)
            Case DECIMALN, NUMERICN
                w.WriteByte(MaxLen)
                w.WriteByte(Precision)
                w.WriteByte(Scale)
            Case TIMEN, DATETIME2N
                w.WriteByte(Scale)
            Case NVARCHAR, NCHAR, BIGVARCHAR, BIGCHAR
                w.WriteUInt16(MaxLen)
                w.WriteBytes(Collation)
            Case BIGVARBINARY, BIGBINARY
                w.WriteUInt16(MaxLen)
            Case NTEXT, TEXT
                w.WriteInt32(MaxLen)
                w.WriteBytes(Collation)
        End Select
    End Sub

    ''' <summary>
    ''' The type of a result column, from the column's declared T-SQL type or, for an expression,
    ''' from its values. Character data goes as nvarchar(max).
    ''' </summary>
    Public Shared Function ForColumn(ByVal declared As String, ByVal sample As Object) As TdsType
        Dim name As String = declared.ToLowerInvariant().Trim()
        Dim args As String() = {}
        If name.Contains("(") Then
            args = name.Substring(name.IndexOf("("c) + 1).TrimEnd(")"c).Split(","c)
            name = name.Substring(0, name.IndexOf("("c)).Trim()
        End If
        Select Case name
            Case "int"
                Return New TdsType With {.Code = INTN, .MaxLen = 4}
            Case "smallint"
                Return New TdsType With {.Code = INTN, .MaxLen = 2}
            Case "tinyint"
                Return New TdsType With {.Code = INTN, .MaxLen = 1}
            Case "bigint", "integer"
                Return New TdsType With {.Code = INTN, .MaxLen = 8}
            Case "bit"
                Return New TdsType With {.Code = BITN, .MaxLen = 1}
            Case "float", "real", "double"
                Return New TdsType With {.Code = FLTN, .MaxLen = 8}
            Case "decimal", "numeric", "money", "smallmoney"
                ' Money and smallmoney go out as decimal with scale 4, and every decimal with
                ' precision 38, whereas SQL Server describes money columns with its money types
                ' and decimals with their declared precision.
                Dim s As Byte = If(name.EndsWith("money"), CByte(4), If(args.Length > 1, CByte(args(1)), CByte(0)))
                Return New TdsType With {.Code = DECIMALN, .MaxLen = 17, .Precision = 38, .Scale = s}
            Case "datetime", "datetime2", "smalldatetime", "date"
                ' Date, datetime2 and smalldatetime all go out as 8-byte datetime, which keeps
                ' time only to 1/300 of a second, whereas SQL Server sends each with its own type.
                Return New TdsType With {.Code = DATETIMN, .MaxLen = 8}
            Case "binary", "varbinary", "image", "blob"
                ' Binary columns are always sent as varbinary(max), whereas SQL Server sends the
                ' declared type and length.
                Return New TdsType With {.Code = BIGVARBINARY, .MaxLen = &HFFFF}
            Case "nvarchar", "nchar", "varchar", "char", "text", "ntext"
                Return New TdsType With {.Code = NVARCHAR, .MaxLen = &HFFFF}
        End Select
        If TypeOf sample Is Long OrElse TypeOf sample Is Integer OrElse TypeOf sample Is Short Then Return ForColumn("bigint", Nothing)
        If TypeOf sample Is Double OrElse TypeOf sample Is Single Then Return ForColumn("float", Nothing)
        If TypeOf sample Is Decimal Then Return ForColumn("decimal(38,10)", Nothing)
        If TypeOf sample Is Boolean Then Return ForColumn("bit", Nothing)
        If TypeOf sample Is Date Then Return ForColumn("datetime", Nothing)
        If TypeOf sample Is Byte() Then Return ForColumn("varbinary", Nothing)
        Return ForColumn("nvarchar", Nothing)
    End Function

    Private Shared ReadOnly BaseDate As New Date(1900, 1, 1)

    Public Function ReadValue(ByVal r As TdsReader) As Object
        If IsPlp Then
            Dim bytes As Byte() = r.ReadPlp()
            If bytes Is Nothing Then Return DBNull.Value
            Return FromBytes(bytes)
        End If
        Dim length As Integer
        If Code = NTEXT OrElse Code = TEXT Then
            length = r.ReadInt32()
            If length = -1 Then Return DBNull.Value
        ElseIf Code = NVARCHAR OrElse Code = NCHAR OrElse Code = BIGVARCHAR OrElse Code = BIGCHAR OrElse Code = BIGVARBINARY OrElse Code = BIGBINARY Then
            length = r.ReadUInt16()
            If length = &HFFFF Then Return DBNull.Value
        ElseIf FixedSizes.ContainsKey(Code) Then
            length = MaxLen
        Else
            length = r.ReadByte()
            If length = 0 Then Return DBNull.Value
        End If
        Dim data As Byte() = r.ReadBytes(length)
        Select Case Code
            Case INTN, &H30, &H34, &H38, &H7F
                Select Case length
                    Case 1 : Return CLng(data(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(data, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(data, 0))
                    Case Else : Return BitConverter.ToInt64(data, 0)
                End Select
            Case BITN, &H32
                Return data(0) <> 0
            Case FLTN, &H3B, &H3E
                Return If(length = 4, CDbl(BitConverter.ToSingle(data, 0)), BitConverter.ToDouble(data, 0))
            Case DECIMALN, NUMERICN
                Dim parts(2) As Integer
                For i As Integer = 0 To Math.Min(2, (length - 1) \ 4 - 1)
                    parts(i) = BitConverter.ToInt32(data, 1 + i * 4)
                Next
                Return New Decimal(parts(0), parts(1), parts(2), data(0) = 0, Scale)
            Case DATETIMN, &H3D, &H3A
                If length = 4 Then Return BaseDate.AddDays(BitConverter.ToUInt16(data, 0)).AddMinutes(BitConverter.ToUInt16(data, 2))
                Return BaseDate.AddDays(BitConverter.ToInt32(data, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(data, 4) / 0.3))
            Case DATEN
                Return Date.MinValue.AddDays(data(0) Or (CInt(data(1)) << 8) Or (CInt(data(2)) << 16))
            Case DATETIME2N, TIMEN
                Dim ticks As Long = 0
                Dim timeLength As Integer = If(Code = TIMEN, length, length - 3)
                For i As Integer = timeLength - 1 To 0 Step -1
                    ticks = (ticks << 8) Or data(i)
                Next
                Dim time As TimeSpan = TimeSpan.FromTicks(ticks * CLng(Math.Pow(10, 7 - Scale)))
                If Code = TIMEN Then Return Date.MinValue.Add(time)
                Dim days As Integer = data(timeLength) Or (CInt(data(timeLength + 1)) << 8) Or (CInt(data(timeLength + 2)) << 16)
                Return Date.MinValue.AddDays(days).Add(time)
            Case GUIDN
                Return New Guid(data).ToString()
        End Select
        Return FromBytes(data)
    End Function

    Private Function FromBytes(ByVal data As Byte()) As Object
        If Code = NVARCHAR OrElse Code = NCHAR OrElse Code = NTEXT Then Return Encoding.Unicode.GetString(data)
        ' Non-Unicode text is decoded as code page 1252 whatever the collation says, whereas SQL
        ' Server uses the code page of the value's collation.
        If IsCharacter Then Return Encoding.GetEncoding(1252).GetString(data)
        Return data
    End Function

    Public Sub WriteValue(ByVal w As TdsWriter, ByVal value As Object)
        Dim isNull As Boolean = value Is Nothing OrElse Convert.IsDBNull(value)
        If IsPlp Then
            If isNull Then
                w.WriteInt64(-1)
            Else
                Dim bytes As Byte() = ToBytes(value)
                w.WriteInt64(bytes.Length)
                If bytes.Length > 0 Then
                    w.WriteInt32(bytes.Length)
                    w.WriteBytes(bytes)
                End If
                w.WriteInt32(0)
            End If
            Return
        End If
        Select Case Code
            Case NVARCHAR, NCHAR, BIGVARCHAR, BIGCHAR, BIGVARBINARY, BIGBINARY
                If isNull Then
                    w.WriteUInt16(&HFFFF)
                Else
                    Dim bytes As Byte() = ToBytes(value)
                    If bytes.Length > MaxLen Then ReDim Preserve bytes(MaxLen - 1)
                    w.WriteUInt16(bytes.Length)
                    w.WriteBytes(bytes)
                End If
                Return
        End Select
        If isNull Then
            w.WriteByte(0)
            Return
        End If
        Select Case Code
            Case INTN
                w.WriteByte(MaxLen)
                Dim bytes As Byte() = BitConverter.GetBytes(Convert.ToInt64(value, CultureInfo.InvariantCulture))
                w.WriteBytes(bytes.Take(MaxLen).ToArray())
            Case BITN
                w.WriteByte(1)
                w.WriteByte(If(Convert.ToBoolean(value, CultureInfo.InvariantCulture), 1, 0))
            Case FLTN
                w.WriteByte(MaxLen)
                Dim number As Double = Convert.ToDouble(value, CultureInfo.InvariantCulture)
                w.WriteBytes(If(MaxLen = 4, BitConverter.GetBytes(CSng(number)), BitConverter.GetBytes(number)))
            Case DECIMALN, NUMERICN
                Dim number As Decimal = Decimal.Truncate(Convert.ToDecimal(value, CultureInfo.InvariantCulture) * CDec(Math.Pow(10, Scale)))
                Dim bits As Integer() = Decimal.GetBits(Math.Abs(number))
                w.WriteByte(17)
                w.WriteByte(If(number < 0, 0, 1))
                w.WriteInt32(bits(0))
                w.WriteInt32(bits(1))
                w.WriteInt32(bits(2))
                w.WriteInt32(0)
            Case DATETIMN
                Dim moment As Date = ToDate(value)
                w.WriteByte(8)
                w.WriteInt32((moment.Date - BaseDate).Days)
                w.WriteInt32(CInt(Math.Round(moment.TimeOfDay.TotalMilliseconds * 0.3)))
            ' Values can be written only as integer, bit, float, decimal, datetime, character or
            ' binary types, so an output parameter declared as, for example, date, time or
            ' uniqueidentifier throws here, whereas SQL Server returns it.
            Case Else
                Throw New NotSupportedException(String.Format("Writing TDS type 0x{0:X2}", Code))
        End Select
    End Sub

    Private Function ToBytes(ByVal value As Object) As Byte()
        If TypeOf value Is Byte() Then Return CType(value, Byte())
        Dim text As String = If(TypeOf value Is Date, CDate(value).ToString(SqlEngine.DateFormat, CultureInfo.InvariantCulture), Convert.ToString(value, CultureInfo.InvariantCulture))
        If Code = NVARCHAR OrElse Code = NCHAR OrElse Code = NTEXT Then Return Encoding.Unicode.GetBytes(text)
        Return Encoding.GetEncoding(1252).GetBytes(text)
    End Function

    Friend Shared Function ToDate(ByVal value As Object) As Date
        If TypeOf value Is Date Then Return CDate(value)
        Return Date.Parse(Convert.ToString(value, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
    End Function
End Class

End Namespace
