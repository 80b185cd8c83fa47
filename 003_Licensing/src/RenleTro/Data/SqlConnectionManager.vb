Imports System.Data.SqlClient
Imports System.Globalization

Namespace RenleTro.Data

''' <summary>
''' Readers that turn a column value into a .NET value, giving the default for DBNull or Nothing,
''' and builders of typed SqlParameters. With Nullable True an empty value is sent as NULL.
''' </summary>
Public Class SqlConnectionManager

    ''' <summary>
    ''' Every Get*Value reader calls this first, so Nothing and DBNull both end in the caller's
    ''' default. Without it a DBNull would reach Convert, which throws InvalidCastException for
    ''' DBNull in the numeric, Boolean and Date conversions.
    ''' </summary>
    Private Shared Function IsNullValue(ByVal Value As Object) As Boolean
        Return Value Is Nothing OrElse Convert.IsDBNull(Value)
    End Function

    ''' <summary>
    ''' TrimValue removes the padding of fixed-width columns.
    ''' </summary>
    Public Shared Function GetStringValue(ByVal Value As Object, Optional ByVal DefaultValue As String = "", Optional ByVal TrimValue As Boolean = False) As String
        ' The default comes back exactly as given, so TrimValue is never applied to it.
        If IsNullValue(Value) Then Return DefaultValue
        ' Invariant culture keeps the text the same on every machine: a Double 1.5 becomes "1.5",
        ' never "1,5".
        Dim Text As String = Convert.ToString(Value, CultureInfo.InvariantCulture)
        ' Trim removes white space at both ends, not only the trailing padding, so "  AB  " gives
        ' "AB".
        Return If(TrimValue, Text.Trim(), Text)
    End Function

    Public Shared Function GetIntegerValue(ByVal Value As Object, Optional ByVal DefaultValue As Integer = 0) As Integer
        If IsNullValue(Value) Then Return DefaultValue
        ' A string is parsed with invariant rules. A Double or Decimal is rounded to the nearest
        ' even integer, so 2.5 gives 2 and 3.5 gives 4. Values outside the Integer range throw
        ' OverflowException.
        Return Convert.ToInt32(Value, CultureInfo.InvariantCulture)
    End Function

    Public Shared Function GetLongValue(ByVal Value As Object, Optional ByVal DefaultValue As Long = 0) As Long
        If IsNullValue(Value) Then Return DefaultValue
        Return Convert.ToInt64(Value, CultureInfo.InvariantCulture)
    End Function

    Public Shared Function GetShortValue(ByVal Value As Object, Optional ByVal DefaultValue As Short = 0) As Short
        If IsNullValue(Value) Then Return DefaultValue
        ' Short holds -32768 to 32767, so a column value of 40000 throws OverflowException instead
        ' of wrapping.
        Return Convert.ToInt16(Value, CultureInfo.InvariantCulture)
    End Function

    Public Shared Function GetDecimalValue(ByVal Value As Object, Optional ByVal DefaultValue As Decimal = 0) As Decimal
        If IsNullValue(Value) Then Return DefaultValue
        Return Convert.ToDecimal(Value, CultureInfo.InvariantCulture)
    End Function

    Public Shared Function GetDoubleValue(ByVal Value As Object, Optional ByVal DefaultValue As Double = 0) As Double
        If IsNullValue(Value) Then Return DefaultValue
        Return Convert.ToDouble(Value, CultureInfo.InvariantCulture)
    End Function

    Public Shared Function GetBooleanValue(ByVal Value As Object, Optional ByVal DefaultValue As Boolean = False) As Boolean
        If IsNullValue(Value) Then Return DefaultValue
        ' A string must be "True" or "False" in any letter case, or FormatException is thrown. A
        ' number gives True for anything but zero.
        Return Convert.ToBoolean(Value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A Date default of Nothing is Date.MinValue. The Date overload of AsSqlParameter sends that
    ''' value as NULL when Nullable is set, so a NULL read here goes out as NULL again.
    ''' </summary>
    Public Shared Function GetDateValue(ByVal Value As Object, Optional ByVal DefaultValue As Date = Nothing) As Date
        If IsNullValue(Value) Then Return DefaultValue
        Return Convert.ToDateTime(Value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The first character of the value; an empty string gives the default.
    ''' </summary>
    Public Shared Function GetCharValue(ByVal Value As Object, Optional ByVal DefaultValue As Char = ChrW(0)) As Char
        If IsNullValue(Value) Then Return DefaultValue
        Dim Text As String = Convert.ToString(Value, CultureInfo.InvariantCulture)
        ' "YES" gives "Y". An empty string falls back to the default, as DBNull does. The ChrW(0)
        ' default matches the empty marker of the Char overload of AsSqlParameter.
        Return If(Text.Length > 0, Text(0), DefaultValue)
    End Function

    Public Shared Function AsSqlParameter(ByVal Name As String, ByVal Value As Short) As SqlParameter
        Return New SqlParameter(Name, SqlDbType.SmallInt) With {.Value = Value}
    End Function

    Public Shared Function AsSqlParameter(ByVal Name As String, ByVal Value As UShort) As SqlParameter
        ' UShort reaches 65535, which is beyond SmallInt's 32767, so the value is widened to Int,
        ' where CInt never overflows.
        Return New SqlParameter(Name, SqlDbType.Int) With {.Value = CInt(Value)}
    End Function

    Public Shared Function AsSqlParameter(ByVal Name As String, ByVal Value As Integer) As SqlParameter
        Return New SqlParameter(Name, SqlDbType.Int) With {.Value = Value}
    End Function

    Public Shared Function AsSqlParameter(ByVal Name As String, ByVal Value As Long) As SqlParameter
        Return New SqlParameter(Name, SqlDbType.BigInt) With {.Value = Value}
    End Function

    Public Shared Function AsSqlParameter(ByVal Name As String, ByVal Value As ULong) As SqlParameter
        ' BigInt is signed and CLng is a checked conversion, so values above 9223372036854775807
        ' throw OverflowException instead of turning negative.
        Return New SqlParameter(Name, SqlDbType.BigInt) With {.Value = CLng(Value)}
    End Function

    ''' <summary>
    ''' The text is cut to Size characters. Nothing is sent as "" unless Nullable is set.
    ''' </summary>
    Public Shared Function AsSqlParameter(ByVal Name As String, ByVal Value As String, ByVal Size As Integer, ByVal Nullable As Boolean) As SqlParameter
        Dim Param As New SqlParameter(Name, SqlDbType.NVarChar, Size)
        ' Nothing and "" are treated alike here.
        If String.IsNullOrEmpty(Value) Then
            ' CObj gives both branches the type Object, because DBNull and String have no common
            ' type.
            Param.Value = If(Nullable, CObj(DBNull.Value), "")
        Else
            ' With Size 5, "ABCDEFGH" is sent as "ABCDE". A negative Size makes Substring throw
            ' ArgumentOutOfRangeException.
            Param.Value = If(Value.Length > Size, Value.Substring(0, Size), Value)
        End If
        Return Param
    End Function

    ''' <summary>
    ''' Date.MinValue counts as empty.
    ''' </summary>
    Public Shared Function AsSqlParameter(ByVal Name As String, ByVal Value As Date, ByVal Nullable As Boolean) As SqlParameter
        Dim Param As New SqlParameter(Name, SqlDbType.DateTime)
        ' Without Nullable, Date.MinValue is sent as it is.
        Param.Value = If(Nullable AndAlso Value = Date.MinValue, CObj(DBNull.Value), Value)
        Return Param
    End Function

    ''' <summary>
    ''' ChrW(0) counts as empty.
    ''' </summary>
    Public Shared Function AsSqlParameter(ByVal Name As String, ByVal Value As Char, ByVal Nullable As Boolean) As SqlParameter
        Dim Param As New SqlParameter(Name, SqlDbType.NChar, 1)
        ' The Char is sent as a one-character string to fit the NChar parameter of size 1.
        Param.Value = If(Nullable AndAlso Value = ChrW(0), CObj(DBNull.Value), Value.ToString())
        Return Param
    End Function

    ''' <summary>
    ''' A date as a SQL literal in the given layout.
    ''' </summary>
    Public Shared Function AsValueString(ByVal Value As Date, ByVal Format As String) As String
        ' Invariant culture stops "/" and ":" in Format from turning into local separators. The
        ' formatted text is wrapped in quotes, and no quote inside it is doubled.
        Return "'" & Value.ToString(Format, CultureInfo.InvariantCulture) & "'"
    End Function

    ''' <summary>
    ''' Text as a SQL literal cut to MaxLength characters; with Nullable an empty text is NULL.
    ''' </summary>
    Public Shared Function AsValueString(ByVal Value As String, ByVal MaxLength As Integer, ByVal Nullable As Boolean) As String
        If String.IsNullOrEmpty(Value) Then Return If(Nullable, "NULL", "''")
        ' The text is cut before quotes are doubled, so the literal can grow past MaxLength: with
        ' MaxLength 3, "it's" is cut to "it'" and returned as 'it'''.
        If Value.Length > MaxLength Then Value = Value.Substring(0, MaxLength)
        Return "'" & Value.Replace("'", "''") & "'"
    End Function

    Public Shared Function AsValueString(ByVal Value As Long) As String
        ' The text has no quotes, so it is a numeric literal: -42 gives -42.
        Return Value.ToString(CultureInfo.InvariantCulture)
    End Function

End Class

End Namespace
