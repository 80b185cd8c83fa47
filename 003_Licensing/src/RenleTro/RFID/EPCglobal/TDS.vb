Namespace RenleTro.RFID.EPCglobal.TDS

''' <summary>
''' An EPC in one of the binary encodings of GS1's Tag Data Standard.
''' </summary>
Public MustInherit Class EPCEncoding

    Public MustOverride Function GetHexString() As String

    ''' <summary>
    ''' The pure-identity tag URI, for example urn:epc:tag:sgtin-96:3.0614141.812345.6789.
    ''' </summary>
    Public MustOverride Function GetTagURI() As String

    Public Overrides Function ToString() As String
        Return GetTagURI()
    End Function

End Class

''' <summary>
''' SGTIN-96 (header 0x30): 3 filter bits, 3 partition bits, the company prefix and item reference
''' sharing 44 bits as the partition table says, then a 38-bit serial number.
''' </summary>
Public Class SGTIN96
    Inherits EPCEncoding

    Public Const Header As Byte = &H30

    ' Bits and digits of the company prefix for partition values 0 to 6; the item reference has
    ' the remaining 44 bits and 13 digits.
    Private Shared ReadOnly PrefixBits As Integer() = {40, 37, 34, 30, 27, 24, 20}
    Private Shared ReadOnly PrefixDigits As Integer() = {12, 11, 10, 9, 8, 7, 6}

    Private ReadOnly m_Bits As Byte()

    Public ReadOnly FilterValue As Integer
    Public ReadOnly Partition As Integer
    Public ReadOnly CompanyPrefix As Long
    Public ReadOnly ItemReference As Long
    Public ReadOnly SerialNumber As Long

    ''' <summary>
    ''' Decodes 24 hex digits; throws FormatException when they are not an SGTIN-96.
    ''' </summary>
    Public Sub New(ByVal HexEPC As String)
        If HexEPC Is Nothing OrElse HexEPC.Trim().Length <> 24 Then
            Throw New FormatException(String.Format("'{0}' is not a 96-bit EPC", HexEPC))
        End If
        HexEPC = HexEPC.Trim()
        m_Bits = New Byte(11) {}
        For i As Integer = 0 To 11
            If Not Byte.TryParse(HexEPC.Substring(i * 2, 2), Globalization.NumberStyles.HexNumber, Nothing, m_Bits(i)) Then
                Throw New FormatException(String.Format("'{0}' is not hexadecimal", HexEPC))
            End If
        Next
        If m_Bits(0) <> Header Then
            Throw New FormatException(String.Format("'{0}' does not have the SGTIN-96 header", HexEPC))
        End If
        FilterValue = CInt(ReadBits(8, 3))
        Partition = CInt(ReadBits(11, 3))
        If Partition > 6 Then
            Throw New FormatException(String.Format("'{0}' has the invalid partition {1}", HexEPC, Partition))
        End If
        CompanyPrefix = CLng(ReadBits(14, PrefixBits(Partition)))
        ItemReference = CLng(ReadBits(14 + PrefixBits(Partition), 44 - PrefixBits(Partition)))
        SerialNumber = CLng(ReadBits(58, 38))
    End Sub

    ''' <summary>
    ''' Reads Count bits (at most 64) starting at bit Start, most significant bit first.
    ''' </summary>
    Private Function ReadBits(ByVal Start As Integer, ByVal Count As Integer) As ULong
        Dim Value As ULong = 0
        For i As Integer = Start To Start + Count - 1
            Value = (Value << 1) Or CULng((m_Bits(i \ 8) >> (7 - (i Mod 8))) And 1)
        Next
        Return Value
    End Function

    Public Overrides Function GetHexString() As String
        Return BitConverter.ToString(m_Bits).Replace("-", "")
    End Function

    Public Overrides Function GetTagURI() As String
        Dim Digits As Integer = PrefixDigits(Partition)
        Return String.Format("urn:epc:tag:sgtin-96:{0}.{1}.{2}.{3}", FilterValue,
                             CompanyPrefix.ToString().PadLeft(Digits, "0"c),
                             ItemReference.ToString().PadLeft(13 - Digits, "0"c),
                             SerialNumber)
    End Function

End Class

Public Class EPCEncodingFactory

    ''' <summary>
    ''' Decodes the hex EPC into its encoding, or gives False and Nothing when no known encoding
    ''' fits.
    ''' </summary>
    Public Shared Function TryParse(ByVal HexEPC As String, ByRef Tag As EPCEncoding) As Boolean
        Try
            Tag = New SGTIN96(HexEPC)
            Return True
        Catch ex As FormatException
            Tag = Nothing
            Return False
        End Try
    End Function

End Class

End Namespace
