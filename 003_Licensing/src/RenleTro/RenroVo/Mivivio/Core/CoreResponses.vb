Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace RenleTro.RenroVo.Mivivio.Core

''' <summary>
''' One row of the station table. Name is the key.
''' </summary>
<DebuggerDisplay("{ToString(),nq}")>
<Serializable()>
<DataContract()>
<LicenseProvider(GetType(Global.Licensing.ActivationLicenseProvider))>
<CLSCompliant(False)>
Public Class StationMaster

    Inherits CoreMessage

    ''' <summary>
    ''' DataContractSerializer writes the members of the CoreMessage base before these, so the Order
    ''' numbers here count from 0 within this class only.
    ''' </summary>
    <DataMember(Order:=0, IsRequired:=True)>
    Public Name As String

    <DataMember(Order:=1, IsRequired:=True)>
    Public StationType As String

    <DataMember(Order:=2, IsRequired:=True)>
    Public Description As String

    <DataMember(Order:=3, IsRequired:=True)>
    Public CreationDate As Date

    ''' <summary>
    ''' ActivationKey, AuthToken and LicenseKey travel with the row like every other member, so
    ''' every message that carries a StationMaster carries them too.
    ''' </summary>
    <DataMember(Order:=4, IsRequired:=True)>
    Public ActivationKey As String

    <DataMember(Order:=5, IsRequired:=True)>
    Public IPAddress As String

    <DataMember(Order:=6, IsRequired:=True)>
    Public AuthToken As String

    <DataMember(Order:=7, IsRequired:=True)>
    Public AuthTimestamp As Date

    <DataMember(Order:=8, IsRequired:=True)>
    Public LicenseKey As String

    ''' <summary>
    ''' The same three settings appear in CoreAuthResponse at Order 3 to 5, so a change of type here
    ''' should be matched there.
    ''' </summary>
    <DataMember(Order:=9, IsRequired:=True)>
    Public TampDelay As Integer

    <DataMember(Order:=10, IsRequired:=True)>
    Public TagMgrTimeOut As Integer

    <DataMember(Order:=11, IsRequired:=True)>
    Public TagMgrDupTime As Integer

    ''' <summary>
    ''' LicenseManager.Validate uses the LicenseProvider attribute above and throws LicenseException
    ''' when no valid license is found. Thrown from a shared constructor, it arrives as
    ''' TypeInitializationException, and the type stays unusable for the rest of the application
    ''' domain. The check runs once, before the first use of the type.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(StationMaster))
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' This builds an error reply through CoreMessage and leaves the data fields at their defaults.
    ''' </summary>
    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

End Class

''' <summary>
''' One antenna of a station; StationName and AntennaID together are the key.
''' </summary>
<DebuggerDisplay("{ToString(),nq}")>
<Serializable()>
<DataContract()>
<LicenseProvider(GetType(Global.Licensing.ActivationLicenseProvider))>
<CLSCompliant(False)>
Public Class AntennaMaster

    Inherits CoreMessage

    <DataMember(Order:=0, IsRequired:=True)>
    Public StationName As String

    <DataMember(Order:=1, IsRequired:=True)>
    Public PortalName As String

    <DataMember(Order:=2, IsRequired:=True)>
    Public AntennaID As Integer

    <DataMember(Order:=3, IsRequired:=True)>
    Public RFIDAntenna As Integer

    <DataMember(Order:=4, IsRequired:=True)>
    Public TxPower As Double

    <DataMember(Order:=5, IsRequired:=True)>
    Public RxSensitivity As Integer

    <DataMember(Order:=6, IsRequired:=True)>
    Public Enabled As Boolean

    <DataMember(Order:=7, IsRequired:=True)>
    Public TimeStamp As Date

    ''' <summary>
    ''' This is the same license check as in StationMaster, made separately for this type.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(AntennaMaster))
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

End Class

''' <summary>
''' Answer to AuthenticateStation: the token for later calls, the station's antenna ids as a
''' comma-separated list and its settings.
''' </summary>
<DebuggerDisplay("{ToString(),nq}")>
<Serializable()>
<DataContract()>
<LicenseProvider(GetType(Global.Licensing.ActivationLicenseProvider))>
<CLSCompliant(False)>
Public Class CoreAuthResponse

    Inherits CoreMessage

    <DataMember(Order:=0, IsRequired:=True)>
    Public AuthToken As String

    ''' <summary>
    ''' The list is one string, not a collection, so the receiver has to split it on commas; for
    ''' example, "1,2,4" gives 1, 2 and 4.
    ''' </summary>
    <DataMember(Order:=1, IsRequired:=True)>
    Public Antennas As String

    <DataMember(Order:=2, IsRequired:=True)>
    Public StationType As String

    <DataMember(Order:=3, IsRequired:=True)>
    Public TampDelay As Integer

    <DataMember(Order:=4, IsRequired:=True)>
    Public TagMgrTimeOut As Integer

    <DataMember(Order:=5, IsRequired:=True)>
    Public TagMgrDupTime As Integer

    Shared Sub New()
        LicenseManager.Validate(GetType(CoreAuthResponse))
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

End Class

''' <summary>
''' Reply to the product queries, with the same license check and error constructor as the types
''' above.
''' </summary>
<DebuggerDisplay("{ToString(),nq}")>
<Serializable()>
<DataContract()>
<LicenseProvider(GetType(Global.Licensing.ActivationLicenseProvider))>
<CLSCompliant(False)>
Public Class CoreProductResponse

    Inherits CoreMessage

    ''' <summary>
    ''' IsRequired False lets the list be left out. DataContractSerializer runs no field
    ''' initializers, so a message without the list leaves ProductList as Nothing, not empty, and
    ''' readers must check for Nothing.
    ''' </summary>
    <DataMember(Order:=0, IsRequired:=False)>
    Public ProductList As New List(Of Product)

    Shared Sub New()
        LicenseManager.Validate(GetType(CoreProductResponse))
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

End Class

''' <summary>
''' Reply to the bundle queries. BundlesList behaves like ProductList and is Nothing when the
''' message leaves it out.
''' </summary>
<DebuggerDisplay("{ToString(),nq}")>
<Serializable()>
<DataContract()>
<LicenseProvider(GetType(Global.Licensing.ActivationLicenseProvider))>
<CLSCompliant(False)>
Public Class CoreBundleResponse

    Inherits CoreMessage

    <DataMember(Order:=0, IsRequired:=False)>
    Public BundlesList As New List(Of Bundle)

    Shared Sub New()
        LicenseManager.Validate(GetType(CoreBundleResponse))
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

End Class

''' <summary>
''' Reply to the pallet queries. PalletsList is Nothing when the message leaves it out.
''' </summary>
<DebuggerDisplay("{ToString(),nq}")>
<Serializable()>
<DataContract()>
<LicenseProvider(GetType(Global.Licensing.ActivationLicenseProvider))>
<CLSCompliant(False)>
Public Class CorePalletResponse

    Inherits CoreMessage

    <DataMember(Order:=0, IsRequired:=False)>
    Public PalletsList As New List(Of Pallet)

    Shared Sub New()
        LicenseManager.Validate(GetType(CorePalletResponse))
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

End Class

''' <summary>
''' Reply to the ObservationLog queries, both the regular and the Internal ones. Its list is Nothing
''' when the message leaves it out.
''' </summary>
<DebuggerDisplay("{ToString(),nq}")>
<Serializable()>
<DataContract()>
<LicenseProvider(GetType(Global.Licensing.ActivationLicenseProvider))>
<CLSCompliant(False)>
Public Class CoreObservationLogResponse

    Inherits CoreMessage

    <DataMember(Order:=0, IsRequired:=False)>
    Public ObservationLogList As New List(Of ObservationLog)

    Shared Sub New()
        LicenseManager.Validate(GetType(CoreObservationLogResponse))
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

End Class

''' <summary>
''' Reply to GetStationActivity. The same RFIDTagReadInfo items also arrive one at a time through
''' the RFIDTagRead callback.
''' </summary>
<DebuggerDisplay("{ToString(),nq}")>
<Serializable()>
<DataContract()>
<LicenseProvider(GetType(Global.Licensing.ActivationLicenseProvider))>
<CLSCompliant(False)>
Public Class RFIDTagReadInfoResponse

    Inherits CoreMessage

    <DataMember(Order:=0, IsRequired:=False)>
    Public RFIDTagReadInfoList As New List(Of RFIDTagReadInfo)

    Shared Sub New()
        LicenseManager.Validate(GetType(RFIDTagReadInfoResponse))
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

End Class

End Namespace
