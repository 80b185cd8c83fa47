Imports System.ServiceModel

Namespace RenleTro.RenroVo.Mivivio.Core

''' <summary>
''' The stations' full service. Subscribe registers the caller's callback channel for RFIDTagRead,
''' so the contract needs a duplex binding.
''' </summary>
<ServiceContract(CallbackContract:=GetType(ICoreServiceEvents))>
Public Interface ICoreService

    ''' <summary>
    ''' GetVersion, Subscribe, Unsubscribe and AuthenticateStation take no AuthToken. Every other
    ''' operation here takes it first, so a station calls AuthenticateStation before any of them.
    ''' </summary>
    <OperationContract()>
    Function GetVersion() As String
    ''' <summary>
    ''' Subscribe registers the channel of the current call, so it has to be made on the duplex
    ''' channel that is to receive RFIDTagRead.
    ''' </summary>
    <OperationContract()>
    Sub Subscribe()
    <OperationContract()>
    Sub Unsubscribe()
    ''' <summary>
    ''' The AuthToken in the reply is the value that the later operations expect as their first
    ''' argument.
    ''' </summary>
    <OperationContract()>
    Function AuthenticateStation(ByVal ActivationKey As String) As CoreAuthResponse
    ''' <summary>
    ''' A Sub that is not one-way still waits for an empty reply, so faults from the service reach
    ''' the caller.
    ''' </summary>
    <OperationContract()>
    Sub StationLogOff(ByVal AuthToken As String)
    ''' <summary>
    ''' Observation.TagId is not a DataMember, so the service receives only EPCData and has to
    ''' decode it itself, for example through SGTIN96Tag.
    ''' </summary>
    <OperationContract()>
    Function LogObservation(ByVal AuthToken As String, ByVal Obs As Observation) As CoreResponse
    ''' <summary>
    ''' The message has the same shape as LogObservation; only the operation name tells the two
    ''' apart.
    ''' </summary>
    <OperationContract()>
    Function LogInitialization(ByVal AuthToken As String, ByVal Obs As Observation) As CoreResponse
    <OperationContract()>
    Function PalletBundleAssocInsert(ByVal AuthToken As String, ByVal PalletBndls As Pallet_Bundles) As CoreResponse
    <OperationContract()>
    Function Bundles_UpdatePallets(ByVal AuthToken As String, ByVal pPalletBundles As Pallet_Bundles) As CoreResponse
    ''' <summary>
    ''' Record id types differ across these operations: ULong here, Long in Bundles_GetByByRecordId,
    ''' and Integer in Bundle.RecordId.
    ''' </summary>
    <OperationContract()>
    Function Bundles_Delete(ByVal AuthToken As String, ByVal pRecordId As ULong) As CoreResponse
    <OperationContract()>
    Function Bundles_GetByByRecordId(ByVal AuthToken As String, ByVal BundleKey As Long) As CoreBundleResponse
    <OperationContract()>
    Function Bundles_GetByByPalletEPC(ByVal AuthToken As String, ByVal PalletEPC As String) As CoreBundleResponse
    <OperationContract()>
    Function Bundles_GetByCreation(ByVal AuthToken As String, ByVal StartDte As Date, ByVal EndDte As Date) As CoreBundleResponse
    <OperationContract()>
    Function Pallets_GetByRecordId(ByVal AuthToken As String, ByVal PalletKey As Long) As CorePalletResponse
    <OperationContract()>
    Function Pallets_GetByEPC(ByVal AuthToken As String, ByVal EPC As String) As CorePalletResponse
    <OperationContract()>
    Function Product_Insert(ByVal AuthToken As String, ByVal Prod As Product) As CoreResponse
    <OperationContract()>
    Function Product_Update(ByVal AuthToken As String, ByVal Prod As Product) As CoreResponse
    <OperationContract()>
    Function Products_GetByRecordId(ByVal AuthToken As String, ByVal RecordId As Integer) As CoreProductResponse
    <OperationContract()>
    Function Products_GetBySKU(ByVal AuthToken As String, ByVal SKU As String) As CoreProductResponse
    <OperationContract()>
    Function Products_GetByGTIN(ByVal AuthToken As String, ByVal GTIN As Long) As CoreProductResponse
    <OperationContract()>
    Function Products_GetALL(ByVal AuthToken As String) As CoreProductResponse
    ''' <summary>
    ''' Each TableMaster and ObservationLog operation has an Internal twin with the same parameters.
    ''' WCF names an operation after its method, so each twin is a separate action.
    ''' </summary>
    <OperationContract()>
    Function TableMaster_Insert(ByVal AuthToken As String, ByVal pTableMaster As TableMaster) As CoreResponse
    <OperationContract()>
    Function InternalTableMaster_Insert(ByVal AuthToken As String, ByVal pTableMaster As TableMaster) As CoreResponse
    <OperationContract()>
    Function TableMaster_Update(ByVal AuthToken As String, ByVal pTableMaster As TableMaster) As CoreResponse
    <OperationContract()>
    Function InternalTableMaster_Update(ByVal AuthToken As String, ByVal pTableMaster As TableMaster) As CoreResponse
    <OperationContract()>
    Function TableMaster_GetByRecordId(ByVal AuthToken As String, ByVal RecordId As Integer) As CoreTableMasterResponse
    <OperationContract()>
    Function InternalTableMaster_GetByRecordId(ByVal AuthToken As String, ByVal RecordId As Integer) As CoreTableMasterResponse
    <OperationContract()>
    Function TableMaster_GetByTableName(ByVal AuthToken As String, ByVal TableName As String) As CoreTableMasterResponse
    <OperationContract()>
    Function InternalTableMaster_GetByTableName(ByVal AuthToken As String, ByVal TableName As String) As CoreTableMasterResponse
    <OperationContract()>
    Function TableMaster_GetAll(ByVal AuthToken As String) As CoreTableMasterResponse
    <OperationContract()>
    Function InternalTableMaster_GetAll(ByVal AuthToken As String) As CoreTableMasterResponse
    <OperationContract()>
    Function ObservationLog_GetByRecordId(ByVal AuthToken As String, ByVal RecordId As Long) As CoreObservationLogResponse
    <OperationContract()>
    Function InternalObservationLog_GetByRecordId(ByVal AuthToken As String, ByVal RecordId As Long) As CoreObservationLogResponse
    <OperationContract()>
    Function ObservationLog_GetByRFIDEPC(ByVal AuthToken As String, ByVal RFIDEPC As String) As CoreObservationLogResponse
    <OperationContract()>
    Function InternalObservationLog_GetByRFIDEPC(ByVal AuthToken As String, ByVal RFIDEPC As String) As CoreObservationLogResponse
    <OperationContract()>
    Function ObservationLog_GetByDate(ByVal AuthToken As String, ByVal BeginDte As Date, ByVal EndDte As Date) As CoreObservationLogResponse
    <OperationContract()>
    Function InternalObservationLog_GetByDate(ByVal AuthToken As String, ByVal BeginDte As Date, ByVal EndDte As Date) As CoreObservationLogResponse
    <OperationContract()>
    Function SetStationStatus(ByVal AuthToken As String, ByVal Status As StationStatus) As CoreResponse
    ''' <summary>
    ''' The operation has the same name as its return type, so the type is written from Global to
    ''' keep the name from resolving to this member.
    ''' </summary>
    <OperationContract()>
    Function NextRefResponse(ByVal AuthToken As String) As Global.RenleTro.RenroVo.Mivivio.Core.NextRefResponse
    ''' <summary>
    ''' The row itself is returned instead of a wrapper. As a CoreMessage it can also carry an
    ''' ErrorCode and a message, set through its second constructor.
    ''' </summary>
    <OperationContract()>
    Function GetAntennaMaster(ByVal AuthToken As String, ByVal AntennaId As Integer) As AntennaMaster
    <OperationContract()>
    Function GetStationActivity(ByVal AuthToken As String, ByVal Station As String) As RFIDTagReadInfoResponse

End Interface

''' <summary>
''' Callbacks to the stations subscribed through ICoreService.Subscribe. Callbacks are one-way,
''' so the service never waits on a client while it handles another's call.
''' </summary>
Public Interface ICoreServiceEvents

    ''' <summary>
    ''' A one-way operation must be a Sub; declaring it as a Function makes WCF reject the contract
    ''' when it is loaded. Exceptions in the client's handler are not reported back to the service.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub RFIDTagRead(ByVal TagInfo As RFIDTagReadInfo)

End Interface

''' <summary>
''' The request/reply subset of ICoreService that a station uses through EmbeddedCoreClient.
''' </summary>
<ServiceContract()>
Public Interface ICoreServiceEmbedded

    ''' <summary>
    ''' The names and parameters match ICoreService, so one class can implement both contracts, and
    ''' WCF's default action includes the contract name, so each operation still has a distinct
    ''' action per contract. With no callback contract, this one runs over a plain request/reply
    ''' binding, and its callers cannot receive RFIDTagRead.
    ''' </summary>
    <OperationContract()>
    Function GetVersion() As String
    <OperationContract()>
    Sub StationLogOff(ByVal AuthToken As String)
    <OperationContract()>
    Function GetAntennaMaster(ByVal AuthToken As String, ByVal AntennaId As Integer) As AntennaMaster
    <OperationContract()>
    Function AuthenticateStation(ByVal ActivationKey As String) As CoreAuthResponse
    <OperationContract()>
    Function LogObservation(ByVal AuthToken As String, ByVal Obs As Observation) As CoreResponse
    <OperationContract()>
    Function SetStationStatus(ByVal AuthToken As String, ByVal Status As StationStatus) As CoreResponse
    ''' <summary>
    ''' Products_GetByGTIN is the only product operation offered here.
    ''' </summary>
    <OperationContract()>
    Function Products_GetByGTIN(ByVal AuthToken As String, ByVal GTIN As Long) As CoreProductResponse

End Interface

''' <summary>
''' The desktop UI's service. A session keeps its subscription, so the contract needs a duplex,
''' sessionful binding.
''' </summary>
<ServiceContract(CallbackContract:=GetType(ICoreUIServiceEvents), SessionMode:=SessionMode.Required)>
Public Interface ICoreUIService

    ''' <summary>
    ''' With SessionMode.Required, a binding without sessions fails when the service opens.
    ''' Subscribe and Unsubscribe act on the caller's session.
    ''' </summary>
    <OperationContract()>
    Sub Subscribe()
    <OperationContract()>
    Sub Unsubscribe()
    <OperationContract()>
    Function GetVersion() As String
    <OperationContract()>
    Function GetAllStations() As List(Of StationInfo)
    ''' <summary>
    ''' The Boolean replies in this contract report only success or failure, with no ErrorCode or
    ''' message such as the CoreResponse replies of ICoreService carry.
    ''' </summary>
    <OperationContract()>
    Function UpdateStationList() As Boolean
    <OperationContract()>
    Function GetServiceStatuses() As List(Of ServiceStatus)
    ''' <summary>
    ''' The license check in StationMaster's shared constructor also applies in the UI process, the
    ''' first time that process uses the type.
    ''' </summary>
    <OperationContract()>
    Function GetStationList() As List(Of StationMaster)
    <OperationContract()>
    Function InsertStation(ByVal StnMaster As StationMaster) As Boolean
    <OperationContract()>
    Function UpdateStation(ByVal StnMaster As StationMaster) As Boolean
    <OperationContract()>
    Function DeleteStation(ByVal StationName As String) As Boolean
    <OperationContract()>
    Function GetAntennaMasterList(ByVal StationName As String) As List(Of AntennaMaster)
    <OperationContract()>
    Function UpdateAntennaMaster(ByVal AntMstr As AntennaMaster) As Boolean
    <OperationContract()>
    Function InsertAntennaMaster(ByVal AntMstr As AntennaMaster) As Boolean
    ''' <summary>
    ''' Both arguments are needed because StationName and AntennaID together form the AntennaMaster
    ''' key.
    ''' </summary>
    <OperationContract()>
    Function DeleteAntennaMaster(ByVal StnName As String, ByVal AntId As Integer) As Boolean

End Interface

''' <summary>
''' Callbacks to the UI clients subscribed through ICoreUIService.Subscribe; one-way, as above.
''' </summary>
Public Interface ICoreUIServiceEvents

    <OperationContract(IsOneWay:=True)>
    Sub ServiceStateChanged(ByVal DBStatus As ServiceStatus)
    ''' <summary>
    ''' The parameters match StationChangedDelegate, so a UI handler can pass the call straight on
    ''' to a delegate of that type.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub StationChanged(ByVal EventType As StationEventType, ByVal StnInfo As StationInfo)

End Interface

End Namespace
