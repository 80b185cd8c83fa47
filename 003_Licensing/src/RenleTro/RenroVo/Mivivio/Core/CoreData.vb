Imports System.Runtime.Serialization
Imports RenleTro.RFID.EPCglobal.TDS

Namespace RenleTro.RenroVo.Mivivio.Core

''' <summary>
''' One tag read by a station. EPCData holds the tag's EPC as hex; SGTIN96Tag decodes it and throws
''' when it is not an SGTIN-96. TagId is the decoded tag on the side that built it and does not
''' travel over the wire.
''' </summary>
<DataContract()>
<Serializable()>
Public Class Observation

    ''' <summary>
    ''' ObsTypeAsCode is the number of the member as text, so the code fits in five characters.
    ''' </summary>
    Public Enum ObservationType
        ''' <summary>
        ''' DataContractSerializer writes this enum on the wire by member name, so renaming a member
        ''' changes the contract. ObsTypeAsCode and ParseObsType, however, depend on the numbers 0
        ''' to 2.
        ''' </summary>
        Unknown = 0
        NetPack = 1
        Pallet = 2
    End Enum

    ''' <summary>
    ''' Order fixes the element order of each member. IsRequired makes deserialization throw when an
    ''' element is missing, so every field below must be present in each message, even when it holds
    ''' Nothing.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=0)>
    Public ObservationTime As Date
    <DataMember(IsRequired:=True, Order:=1)>
    Public EPCData As String
    <DataMember(IsRequired:=True, Order:=2)>
    Public SerializedTID As String
    <DataMember(IsRequired:=True, Order:=3)>
    Public Type As String
    <DataMember(IsRequired:=True, Order:=4)>
    Public Status As String
    <DataMember(IsRequired:=True, Order:=5)>
    Public Portal As String
    <DataMember(IsRequired:=True, Order:=6)>
    Public StationName As String
    <DataMember(IsRequired:=True, Order:=7)>
    Public Antenna As Integer
    <DataMember(IsRequired:=True, Order:=8)>
    Public ObsType As ObservationType
    <DataMember(IsRequired:=True, Order:=9)>
    Public ErrorCode As Integer
    <DataMember(IsRequired:=True, Order:=10)>
    Public Code1 As String
    <DataMember(IsRequired:=True, Order:=11)>
    Public PalletEPC As String

    ''' <summary>
    ''' Nothing keeps TagId in step with EPCData, so assigning EPCData later leaves TagId describing
    ''' the earlier tag.
    ''' </summary>
    Public TagId As EPCEncoding

    ''' <summary>
    ''' DataContractSerializer builds instances without running this constructor. It serves code
    ''' that fills the fields one by one, and it leaves ObsType as Unknown and EPCData as Nothing.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The tag's hex becomes EPCData when a tag is given.
    ''' </summary>
    Public Sub New(ByVal ObservationTime As Date, ByVal TagId As EPCEncoding, ByVal Antenna As Integer, ByVal ObsType As ObservationType)
        Me.ObservationTime = ObservationTime
        Me.TagId = TagId
        Me.Antenna = Antenna
        Me.ObsType = ObsType
        ' With no tag, EPCData stays Nothing, and SGTIN96Tag then throws FormatException.
        If TagId IsNot Nothing Then EPCData = TagId.GetHexString()
    End Sub

    Public ReadOnly Property SGTIN96Tag As SGTIN96
        Get
            ' A fresh SGTIN96 is decoded on every read, so callers that need several fields should
            ' keep the result. A header other than 0x30, a length other than 24 hex digits or a
            ' partition above 6 throws FormatException.
            Return New SGTIN96(EPCData)
        End Get
    End Property

    Public ReadOnly Property ObsTypeAsCode As String
        Get
            ' Pallet gives "2". A number outside the enum, such as 7, still gives "7", which
            ' ParseObsType turns back into Unknown.
            Return CInt(ObsType).ToString()
        End Get
    End Property

    Public Sub SetObsType(ByVal Code As String)
        ' A code that ParseObsType rejects sets Unknown instead of throwing.
        ObsType = ParseObsType(Code)
    End Sub

    ''' <summary>
    ''' Reads a code written by ObsTypeAsCode; anything else gives Unknown.
    ''' </summary>
    Friend Shared Function ParseObsType(ByVal Code As String) As ObservationType
        Dim Value As Integer
        ' Integer.TryParse accepts surrounding white space and a sign, so " 2 " gives Pallet. "3",
        ' "Pallet" and Nothing all fall through to Unknown, because either TryParse fails or the
        ' number is not a member.
        If Integer.TryParse(Code, Value) AndAlso [Enum].IsDefined(GetType(ObservationType), Value) Then
            Return CType(Value, ObservationType)
        End If
        Return ObservationType.Unknown
    End Function

    Public Overrides Function ToString() As String
        ' The time is formatted with the current culture, so this text can differ between
        ' machines; it suits logs, not parsing.
        Return String.Format("{0} {1} at {2}", EPCData, ObsTypeAsCode, ObservationTime)
    End Function

End Class

''' <summary>
''' One stored observation as the observation-log queries return it, with the SGTIN-96 fields of
''' its tag.
''' </summary>
<DataContract()>
<Serializable()>
Public Class ObservationLog
    ''' <summary>
    ''' The same Order and IsRequired rules as in Observation apply, so every member must be present
    ''' in the message.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=0)>
    Public RecordId As Integer
    <DataMember(IsRequired:=True, Order:=1)>
    Public ObservationTime As Date
    <DataMember(IsRequired:=True, Order:=2)>
    Public RFIDEPC As String
    <DataMember(IsRequired:=True, Order:=3)>
    Public SerializedTID As String
    <DataMember(IsRequired:=True, Order:=4)>
    Public TagFilterValue As Short
    <DataMember(IsRequired:=True, Order:=5)>
    Public CompanyPrefix As Long
    <DataMember(IsRequired:=True, Order:=6)>
    Public ItemReference As Long
    <DataMember(IsRequired:=True, Order:=7)>
    Public GS1SerialNumber As Long
    <DataMember(IsRequired:=True, Order:=8)>
    Public Plant As Short
    <DataMember(IsRequired:=True, Order:=9)>
    Public Line As Short
    <DataMember(IsRequired:=True, Order:=10)>
    Public Year As Short
    <DataMember(IsRequired:=True, Order:=11)>
    Public DOY As Short
    <DataMember(IsRequired:=True, Order:=12)>
    Public ReferenceNbr As Short
    <DataMember(IsRequired:=True, Order:=13)>
    Public StationName As String
    <DataMember(IsRequired:=True, Order:=14)>
    Public Antenna As Short
    ''' <summary>
    ''' ObsType is text here, not the ObservationType enum used by Observation and Bundle, so its
    ''' value is not checked against that enum when a record is read.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=15)>
    Public ObsType As String
    <DataMember(IsRequired:=True, Order:=16)>
    Public ErrorCode As Short
    <DataMember(IsRequired:=True, Order:=17)>
    Public Code1 As String
    <DataMember(IsRequired:=True, Order:=18)>
    Public PalletEPC As String
End Class

''' <summary>
''' A bundle read on a pallet.
''' </summary>
<DataContract()>
<Serializable()>
Public Class Bundle
    ''' <summary>
    ''' Antenna, ErrorCode and ObsType keep Observation's types here and in Pallet, while
    ''' ObservationLog holds them as Short, Short and String.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=0)>
    Public RecordId As Integer
    <DataMember(IsRequired:=True, Order:=1)>
    Public PalletId As Long
    <DataMember(IsRequired:=True, Order:=2)>
    Public ObservationTime As Date
    <DataMember(IsRequired:=True, Order:=3)>
    Public Type As String
    <DataMember(IsRequired:=True, Order:=4)>
    Public Status As String
    <DataMember(IsRequired:=True, Order:=5)>
    Public RFIDEPC As String
    <DataMember(IsRequired:=True, Order:=6)>
    Public RFIDTID As String
    <DataMember(IsRequired:=True, Order:=7)>
    Public PalletEPC As String
    <DataMember(IsRequired:=True, Order:=8)>
    Public Portal As String
    <DataMember(IsRequired:=True, Order:=9)>
    Public ObsType As Observation.ObservationType
    <DataMember(IsRequired:=True, Order:=10)>
    Public Antenna As Integer
    <DataMember(IsRequired:=True, Order:=11)>
    Public Code1 As String
    <DataMember(IsRequired:=True, Order:=12)>
    Public ErrorCode As Integer

    ''' <summary>
    ''' TagId is not a DataMember, and nothing here sets it, so it is Nothing after deserialization.
    ''' </summary>
    Public TagId As EPCEncoding

    ''' <summary>
    ''' The wire carries ObsType by name; this gives its number as text, the same code that
    ''' Observation.ObsTypeAsCode produces.
    ''' </summary>
    Public ReadOnly Property ObsTypeAsCode As String
        Get
            Return CInt(ObsType).ToString()
        End Get
    End Property
End Class

''' <summary>
''' A pallet read; SGTIN96Tag decodes RFIDEPC.
''' </summary>
<DataContract()>
<Serializable()>
Public Class Pallet
    <DataMember(IsRequired:=True, Order:=0)>
    Public RecordId As Integer
    <DataMember(IsRequired:=True, Order:=1)>
    Public ObservationTime As Date
    <DataMember(IsRequired:=True, Order:=2)>
    Public Type As String
    <DataMember(IsRequired:=True, Order:=3)>
    Public Status As String
    <DataMember(IsRequired:=True, Order:=4)>
    Public RFIDEPC As String
    <DataMember(IsRequired:=True, Order:=5)>
    Public RFIDTID As String
    <DataMember(IsRequired:=True, Order:=6)>
    Public Portal As String
    <DataMember(IsRequired:=True, Order:=7)>
    Public StationName As String
    <DataMember(IsRequired:=True, Order:=8)>
    Public ObsType As Observation.ObservationType
    <DataMember(IsRequired:=True, Order:=9)>
    Public Antenna As Integer
    <DataMember(IsRequired:=True, Order:=10)>
    Public Code1 As String
    <DataMember(IsRequired:=True, Order:=11)>
    Public ErrorCode As Integer

    ''' <summary>
    ''' As in Bundle, TagId does not travel and stays Nothing on the receiving side; SGTIN96Tag
    ''' decodes RFIDEPC instead.
    ''' </summary>
    Public TagId As EPCEncoding

    Public ReadOnly Property SGTIN96Tag As SGTIN96
        Get
            ' RFIDEPC is decoded on every read, and FormatException is thrown when it is Nothing
            ' or not an SGTIN-96.
            Return New SGTIN96(RFIDEPC)
        End Get
    End Property
End Class

''' <summary>
''' A pallet with the bundles read on it.
''' </summary>
<DataContract()>
<Serializable()>
Public Class Pallet_Bundles
    <DataMember(IsRequired:=True, Order:=0)>
    Public ThePallet As Pallet
    ''' <summary>
    ''' DataContractSerializer runs no field initializers, so this empty list only helps instances
    ''' built in code. A received message supplies its own list, and IsRequired makes a missing list
    ''' an error.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=1)>
    Public BundleList As New List(Of Bundle)
End Class

''' <summary>
''' A station's tag read as GetStationActivity and the RFIDTagRead callback report it.
''' </summary>
<DataContract()>
<Serializable()>
Public Class RFIDTagReadInfo
    <DataMember(IsRequired:=True, Order:=0)>
    Public ObservationTime As Date
    <DataMember(IsRequired:=True, Order:=1)>
    Public EPCData As String
    <DataMember(IsRequired:=True, Order:=2)>
    Public SerializedTID As String
    ''' <summary>
    ''' Portal is an Integer here but a String in Observation, Bundle and Pallet, so copying between
    ''' them needs a conversion.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=3)>
    Public Portal As Integer
    <DataMember(IsRequired:=True, Order:=4)>
    Public StationName As String
    <DataMember(IsRequired:=True, Order:=5)>
    Public Antenna As Integer
    <DataMember(IsRequired:=True, Order:=6)>
    Public ObsType As Observation.ObservationType
    <DataMember(IsRequired:=True, Order:=7)>
    Public ErrorCode As Integer
    <DataMember(IsRequired:=True, Order:=8)>
    Public Code1 As String
    ''' <summary>
    ''' PalletId is a ULong here but a Long in Bundle.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=9)>
    Public PalletId As ULong

    Public Sub SetObsType(ByVal Code As String)
        ' This shares Observation's parsing, so an unknown code gives Unknown here as well.
        ObsType = Observation.ParseObsType(Code)
    End Sub
End Class

''' <summary>
''' A station known to the service, as the UI sees it.
''' </summary>
<DataContract()>
<Serializable()>
Public Class StationInfo
    <DataMember(IsRequired:=True, Order:=0)>
    Public Name As String
    <DataMember(IsRequired:=True, Order:=1)>
    Public IPAddress As String
    <DataMember(IsRequired:=True, Order:=2)>
    Public Status As String
    <DataMember(IsRequired:=True, Order:=3)>
    Public LastSeen As Date
End Class

''' <summary>
''' What a station reports through SetStationStatus; it also serves as a keep-alive.
''' </summary>
<DataContract()>
<Serializable()>
Public Class StationStatus
    <DataMember(IsRequired:=True, Order:=0)>
    Public Status As String
End Class

''' <summary>
''' Connection state of one of the service's databases.
''' </summary>
<DataContract()>
<Serializable()>
Public Class ServiceStatus
    <DataMember(IsRequired:=True, Order:=0)>
    Public ServiceName As String
    <DataMember(IsRequired:=True, Order:=1)>
    Public IsOpen As Boolean
    <DataMember(IsRequired:=True, Order:=2)>
    Public ErrMsg As String

    ''' <summary>
    ''' DataContractSerializer does not call this constructor; it is for building an instance in
    ''' code.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal ServiceName As String, ByVal IsOpen As Boolean, ByVal ErrMsg As String)
        Me.ServiceName = ServiceName
        Me.IsOpen = IsOpen
        Me.ErrMsg = ErrMsg
    End Sub

    ''' <summary>
    ''' State is not a DataMember, so each side works it out from IsOpen. True gives Open and False
    ''' gives Closed; no other ConnectionState value comes out.
    ''' </summary>
    Public ReadOnly Property State As ConnectionState
        Get
            Return If(IsOpen, ConnectionState.Open, ConnectionState.Closed)
        End Get
    End Property
End Class

End Namespace
