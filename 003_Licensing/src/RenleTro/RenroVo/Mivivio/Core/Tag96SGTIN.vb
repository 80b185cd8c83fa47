Imports RenleTro.RFID.EPCglobal.TDS

Namespace RenleTro.RenroVo.Mivivio.Core

''' <summary>
''' An SGTIN-96 whose 38-bit serial number carries the asset fields, from the most significant bit:
''' Plant (6 bits), Line (4), Year (7, years after 2000), DOY (9, day of the year) and
''' ReferenceNumber (12).
''' </summary>
Public Class Tag96SGTIN
    Inherits SGTIN96

    Public ReadOnly Plant As Short
    Public ReadOnly Line As Short
    Public ReadOnly Year As Short
    Public ReadOnly DOY As Short
    Public ReadOnly ReferenceNumber As Short

    Public Sub New(ByVal Tag As SGTIN96)
        MyBase.New(Tag.GetHexString())
        Plant = CShort((SerialNumber >> 32) And &H3FL)
        Line = CShort((SerialNumber >> 28) And &HFL)
        Year = CShort((SerialNumber >> 21) And &H7FL)
        DOY = CShort((SerialNumber >> 12) And &H1FFL)
        ReferenceNumber = CShort(SerialNumber And &HFFFL)
    End Sub

End Class

End Namespace
