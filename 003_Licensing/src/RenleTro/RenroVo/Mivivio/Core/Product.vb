Imports System.Runtime.Serialization

Namespace RenleTro.RenroVo.Mivivio.Core

  ''' <summary>
  ''' DataContractSerializer reads the DataMember attributes below. Serializable only matters to
  ''' formatters that copy every field.
  ''' </summary>
  <DataContract()> _
  <Serializable()> _
  Public Class Product
    ''' <summary>
    ''' Every member is IsRequired, so a message missing any one of them fails with a
    ''' SerializationException. Order fixes the element sequence that clients expect.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=0)> _
    Public RecordId As Integer
    ''' <summary>
    ''' The company prefix is held as a number, so any leading zeros are not kept; a prefix written
    ''' as 0012345 is stored and sent as 12345.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=1)> _
    Public CompanyPrefix As Long
    <DataMember(IsRequired:=True, Order:=2)> _
    Public GTIN As Long
    ''' <summary>
    ''' GTIN, GTIN12 and GTIN13 are separate Long fields, and nothing here keeps them consistent
    ''' with each other or with CompanyPrefix. A 12-digit code such as 012345678905 becomes
    ''' 12345678905, so callers must pad it back to 12 or 13 digits when formatting.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=3)> _
    Public GTIN12 As Long
    <DataMember(IsRequired:=True, Order:=4)> _
    Public GTIN13 As Long
    <DataMember(IsRequired:=True, Order:=5)> _
    Public BrandName As String
    <DataMember(IsRequired:=True, Order:=6)> _
    Public Brand1Language As String
    <DataMember(IsRequired:=True, Order:=7)> _
    Public ProductDescription As String
    <DataMember(IsRequired:=True, Order:=8)> _
    Public Desc1Language As String
    <DataMember(IsRequired:=True, Order:=9)> _
    Public ProductIndustry As String
    <DataMember(IsRequired:=True, Order:=10)> _
    Public PackagingLevel As String
    ''' <summary>
    ''' The flag fields are single Char values with no fixed set of allowed letters. Any character,
    ''' including the default Chr(0), is accepted and serialized.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=11)> _
    Public IsVariable As Char
    <DataMember(IsRequired:=True, Order:=12)> _
    Public IsPurchasable As Char
    <DataMember(IsRequired:=True, Order:=13)> _
    Public StatusLabel As String
    ''' <summary>
    ''' Dates are value types, so an unset date stays at DateTime.MinValue rather than Nothing, and
    ''' a reader cannot tell an empty date from that minimum.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=14)> _
    Public DateAvailableforReuse As DateTime
    ''' <summary>
    ''' Height, Width and Depth are plain Decimals. The unit lives only in the separate
    ''' DimensionMeasure string, and no conversion or check ties the numbers to it.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=15)> _
    Public Height As Decimal
    <DataMember(IsRequired:=True, Order:=16)> _
    Public Width As Decimal
    <DataMember(IsRequired:=True, Order:=17)> _
    Public Depth As Decimal
    <DataMember(IsRequired:=True, Order:=18)> _
    Public DimensionMeasure As String
    <DataMember(IsRequired:=True, Order:=19)> _
    Public GrossWeight As Decimal
    <DataMember(IsRequired:=True, Order:=20)> _
    Public NetWeight As Decimal
    <DataMember(IsRequired:=True, Order:=21)> _
    Public WeightMeasure As String
    <DataMember(IsRequired:=True, Order:=22)> _
    Public SKU As String
    <DataMember(IsRequired:=True, Order:=23)> _
    Public Comments As String
    <DataMember(IsRequired:=True, Order:=24)> _
    Public HasImage As Char
    <DataMember(IsRequired:=True, Order:=25)> _
    Public CCPEnhanced As Char
    <DataMember(IsRequired:=True, Order:=26)> _
    Public SubBrandName As String
    <DataMember(IsRequired:=True, Order:=27)> _
    Public ProductDescriptionShort As String
    <DataMember(IsRequired:=True, Order:=28)> _
    Public LabelDescription As String
    ''' <summary>
    ''' Three count and unit pairs span Order 29 to 34. Each count is a Decimal, so a fractional
    ''' content such as 1.5 is kept exactly.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=29)> _
    Public NetContent1Count As Decimal
    <DataMember(IsRequired:=True, Order:=30)> _
    Public NetContent1UnitOfMeasure As String
    <DataMember(IsRequired:=True, Order:=31)> _
    Public NetContent2Count As Decimal
    <DataMember(IsRequired:=True, Order:=32)> _
    Public NetContent2UnitOfMeasure As String
    <DataMember(IsRequired:=True, Order:=33)> _
    Public NetContent3Count As Decimal
    <DataMember(IsRequired:=True, Order:=34)> _
    Public NetContent3UnitOfMeasure As String
    <DataMember(IsRequired:=True, Order:=35)> _
    Public BrandName2 As String
    <DataMember(IsRequired:=True, Order:=36)> _
    Public Brand2Language As String
    <DataMember(IsRequired:=True, Order:=37)> _
    Public Description2 As String
    <DataMember(IsRequired:=True, Order:=38)> _
    Public GlobalProductClassification As String
    <DataMember(IsRequired:=True, Order:=39)> _
    Public ImageURL As String
    <DataMember(IsRequired:=True, Order:=40)> _
    Public ImageURLValidation As String
    <DataMember(IsRequired:=True, Order:=41)> _
    Public TargetMarket As String
    <DataMember(IsRequired:=True, Order:=42)> _
    Public LastModifiedDate As DateTime
    ''' <summary>
    ''' ProductFamily takes the last Order, 43. Adding another IsRequired member after it makes
    ''' messages from senders that lack the new member fail to deserialize.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=43)> _
    Public ProductFamily As String

    ''' <summary>
    ''' Leaves every field at its default: zero numbers, Nothing strings, Chr(0) flags and
    ''' DateTime.MinValue dates. These defaults are still serialized.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Sets only the company prefix, barcode numbers, description and SKU. All other fields keep
    ''' their defaults.
    ''' </summary>
    Public Sub New(ByVal CompanyPrefix As Long, _
                   ByVal GTIN As Long, _
                   ByVal GTIN12 As Long, _
                   ByVal GTIN13 As Long, _
                   ByVal ProductDescription As String, _
                   ByVal SKU As String)
      ' Me. is needed on each assignment because the parameters share the field names; without it,
      ' each parameter would be assigned to itself and the field would stay at its default.
      ' RecordId is not a parameter, so it stays 0.
      Me.CompanyPrefix = CompanyPrefix
      Me.GTIN = GTIN
      Me.GTIN12 = GTIN12
      Me.GTIN13 = GTIN13
      ' Strings are stored as passed, Nothing included. A Nothing member is written as a nil
      ' element, which still satisfies IsRequired.
      Me.ProductDescription = ProductDescription
      Me.SKU = SKU
    End Sub
  End Class
End Namespace
