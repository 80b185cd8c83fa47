Namespace RenleTro.RenroVo.Mivivio.Core

''' <summary>
''' Result codes carried in CoreMessage.ErrCode. The names travel over the wire, and
''' CoreMessage.IsTxError counts every value of 11 or above as a transaction error.
''' </summary>
Public Enum ErrorCode
    Success = 0
    Exception = 1
    NotAuthorized = 2
    ParameterError = 3
    NeedDbConnection = 4
    NoRecordsFound = 5
    DbNoRecord = 6
    PartNotFound = 7
    DatabaseNoMatchingRecord = 8
    InvalidARMLicense = 9
    AntennaSerialInUse = 10
    DependantRowCountMismatch = 11
    DatabaseError = 12
    DatabaseFailure = 13
    GeneralDatabaseError = 14
    NO_DATABASE_CONNECTION = 15
    SQLError = 16
    Internal_NoResults = 17
    Internal_SP_ResultError = 18
    GeneralClientError = 19
    UNEXPECTED = 20
    Undefined_Unknown = 21
    UnknownError = 22
    InternalError = 255
End Enum

''' <summary>
''' What happened to a station, as told to the UI through StationChanged.
''' </summary>
Public Enum StationEventType
    LoggedOn = 0
    LoggedOff = 1
    StatusUpdated = 2
    TimedOut = 3
End Enum

Public Delegate Sub ServiceStateChangedDelegate(ByVal Status As ServiceStatus)
Public Delegate Sub StationChangedDelegate(ByVal EventType As StationEventType, ByVal StnInfo As StationInfo)
Public Delegate Sub RFIDTagReadDelegate(ByVal TagInfo As RFIDTagReadInfo)

End Namespace
