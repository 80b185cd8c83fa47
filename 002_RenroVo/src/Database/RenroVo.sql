-- RenroVo database: the tables and stored procedures that the core service (002_RenroVo) uses.
-- T-SQL for SQL Server. The SQL Server stand-in (stubs/SqlServer) creates every new catalog
-- from this file; batches are separated by GO.

-- Stations and their antennas.
CREATE TABLE StationMaster (
    Name nvarchar(20) NOT NULL PRIMARY KEY,
    StationType nvarchar(50) NULL,
    Description nvarchar(150) NULL,
    CreationDate datetime NULL,
    ActivationKey nvarchar(50) NULL,
    IPAddress nvarchar(50) NULL,
    AuthToken nvarchar(50) NULL,
    AuthTimestamp datetime NULL,
    LicenseKey nvarchar(2000) NULL,
    TampDelay int NULL,
    TagMgrTimeOut int NULL,
    TagMgrDupTime int NULL
);

CREATE TABLE AntennaMaster (
    stationName nvarchar(20) NOT NULL,
    rfidAntennaId int NOT NULL,
    rfidAntennaName nvarchar(50) NULL,
    rfidAntenna nvarchar(10) NULL,
    txthreshold float NULL,
    rxthreshold int NULL,
    isEnabled smallint NULL,
    timeStamp datetime NULL,
    PRIMARY KEY (stationName, rfidAntennaId)
);

-- Tag observations, as logged by the stations.
CREATE TABLE Observation (
    RecordId int IDENTITY(1,1) PRIMARY KEY,
    ObsTime datetime NOT NULL,
    EPCData nvarchar(37) NULL,
    SerializedTID nvarchar(50) NULL,
    SGTINFilterValue smallint NULL,
    CompanyPrefix bigint NULL,
    ItemReference bigint NULL,
    SerialNumber bigint NULL,
    AssetPlant smallint NULL,
    AssetLine smallint NULL,
    AssetYear smallint NULL,
    AssetDOY smallint NULL,
    AssetReference smallint NULL,
    Portal nvarchar(18) NULL,
    LocationName nvarchar(20) NULL,
    Antenna int NULL,
    ObservationType nvarchar(5) NULL,
    ErrorCode int NULL,
    Code1 nvarchar(50) NULL,
    PalletEPC nvarchar(37) NULL,
    PalletID bigint NOT NULL DEFAULT 0
);

CREATE TABLE ObservationLog (
    RecordId bigint IDENTITY(1,1) PRIMARY KEY,
    ObservationTime datetime NOT NULL,
    RFIDEPC nvarchar(37) NULL
);

CREATE TABLE tblobservationlog (
    id int IDENTITY(1,1) PRIMARY KEY,
    obstime datetime NULL,
    rfidepc nvarchar(37) NULL,
    serialized_TID nvarchar(50) NULL,
    tagfiltervalue smallint NULL,
    companyprefix bigint NULL,
    itemreference bigint NULL,
    [1serialnumber] bigint NULL,
    plant smallint NULL,
    line smallint NULL,
    lyear smallint NULL,
    doy smallint NULL,
    referencenumber smallint NULL,
    stationname nvarchar(20) NULL,
    antenna smallint NULL,
    obs nvarchar(50) NULL,
    errorcode smallint NULL,
    code1 nvarchar(50) NULL,
    pallet_epc nvarchar(37) NULL
);

CREATE TABLE tblphysicalobservationlog (
    midprocid int NULL,
    obstime datetime NULL,
    obs nvarchar(50) NULL,
    status nvarchar(50) NULL,
    epc_data nvarchar(37) NULL,
    zserialized_tid nvarchar(50) NULL,
    zdbupdtime datetime NULL,
    pallet_epc nvarchar(37) NULL
);

CREATE TABLE tblobservationrecords (
    midprocid int NULL,
    obs nvarchar(50) NULL,
    status nvarchar(50) NULL,
    epc_data nvarchar(37) NULL,
    zserialized_tid nvarchar(50) NULL,
    zdbupdtime datetime NULL,
    pallet_epc nvarchar(37) NULL
);

CREATE TABLE tblreadtrackrecords (
    epc_data nvarchar(37) NULL,
    tracknumber nvarchar(37) NULL,
    last_read_time datetime NULL
);

CREATE TABLE tblreadlinkrecords (
    [key] bigint IDENTITY(1,1) PRIMARY KEY,
    epc_data nvarchar(37) NULL,
    linkid nvarchar(50) NULL,
    last_read_time datetime NULL
);

CREATE TABLE tblpalletobservationrecords (
    midprocid int NULL,
    obs nvarchar(50) NULL,
    status nvarchar(50) NULL,
    epc_data nvarchar(37) NULL,
    zserialized_tid nvarchar(50) NULL,
    zdbupdtime datetime NULL,
    pallet_epc nvarchar(37) NULL
);

CREATE TABLE OBSERVATIONS (
    OBSERVATIONID bigint IDENTITY(1,1) PRIMARY KEY,
    FILTER smallint NULL,
    COMPANY_PREFIX bigint NULL,
    ITEM_REFERENCE bigint NULL,
    SERIAL_NUMBER bigint NULL,
    PLANT smallint NULL,
    LINE smallint NULL,
    YEAR smallint NULL,
    DOY smallint NULL,
    REFERENCE_NUMBER smallint NULL,
    OBSERVATIONTIME datetime NULL,
    TYPE nvarchar(50) NULL,
    STATUS nvarchar(50) NULL,
    RFID_EPC nvarchar(37) NULL,
    RFID_TID nvarchar(50) NULL,
    APPLICATIONTIME datetime NULL
);

-- Pallets and the bundles on them.
CREATE TABLE Pallet (
    RecordSurrogateID bigint IDENTITY(1,1) PRIMARY KEY,
    ObservationTime datetime NULL,
    Type nvarchar(50) NULL,
    Status nvarchar(50) NULL,
    RFIDEPC nvarchar(37) NULL,
    RFIDTID nvarchar(50) NULL
);

CREATE TABLE pallets (
    palletid bigint IDENTITY(1,1) PRIMARY KEY,
    palletepc nvarchar(37) NULL,
    palletcode nvarchar(50) NULL
);

CREATE TABLE pallet_feeds (
    feedid int NOT NULL,
    palletid bigint NOT NULL
);

CREATE TABLE Bundle (
    bundleid bigint IDENTITY(1,1) PRIMARY KEY,
    palletid bigint NULL,
    observationtime datetime NULL,
    status nvarchar(50) NULL,
    rfidepc nvarchar(37) NULL,
    rfidtid nvarchar(50) NULL,
    epc nvarchar(37) NULL
);

CREATE TABLE pickeducbundleversions (
    id bigint NOT NULL,
    palletid bigint NULL,
    [timestamp] datetime NULL,
    status nvarchar(50) NULL,
    rfidepc nvarchar(37) NULL,
    rfidtid nvarchar(50) NULL
);

-- Products and the lookup table.
CREATE TABLE Product (
    RecordId int IDENTITY(1,1) PRIMARY KEY,
    CompanyPrefix bigint NULL,
    GTIN bigint NULL,
    GTIN12 bigint NULL,
    GTIN13 bigint NULL,
    BrandName nvarchar(50) NULL,
    Brand1Language nvarchar(10) NULL,
    ProductDescription nvarchar(100) NULL,
    Desc1Language nvarchar(10) NULL,
    ProductIndustry nvarchar(50) NULL,
    PackagingLevel nvarchar(50) NULL,
    IsVariable nchar(1) NULL,
    IsPurchasable nchar(1) NULL,
    StatusLabel nvarchar(50) NULL,
    DateAvailableforReuse datetime NULL,
    Height decimal(18,4) NULL,
    Width decimal(18,4) NULL,
    Depth decimal(18,4) NULL,
    DimensionMeasure nvarchar(50) NULL,
    GrossWeight decimal(18,4) NULL,
    NetWeight decimal(18,4) NULL,
    WeightMeasure nvarchar(50) NULL,
    SKU nvarchar(50) NULL,
    Comments nvarchar(500) NULL,
    HasImage nchar(1) NULL,
    CCPEnhanced nchar(1) NULL,
    SubBrandName nvarchar(50) NULL,
    ProductDescriptionShort nvarchar(100) NULL,
    LabelDescription nvarchar(50) NULL,
    NetContent1Count decimal(18,4) NULL,
    NetContent1UnitOfMeasure nvarchar(50) NULL,
    NetContent2Count decimal(18,4) NULL,
    NetContent2UnitOfMeasure nvarchar(50) NULL,
    NetContent3Count decimal(18,4) NULL,
    NetContent3UnitOfMeasure nvarchar(50) NULL,
    BrandName2 nvarchar(50) NULL,
    Brand2Language nvarchar(10) NULL,
    Description2 nvarchar(100) NULL,
    GlobalProductClassification nvarchar(50) NULL,
    ImageURL nvarchar(100) NULL,
    ImageURLValidation nvarchar(100) NULL,
    TargetMarket nvarchar(50) NULL,
    LastModifiedDate datetime NULL,
    ProductFamily nvarchar(20) NULL
);

CREATE TABLE TableMaster (
    RecordId bigint IDENTITY(1,1) PRIMARY KEY,
    TableName nvarchar(50) NULL,
    TableEntry nvarchar(50) NULL,
    [Description] nvarchar(150) NULL,
    [STATUS] nvarchar(10) NULL,
    [TimeStamp] datetime NULL
);
GO

CREATE SCHEMA bt
GO

CREATE PROCEDURE GetStationMasterByName @varActivationKey nvarchar(50)
AS
BEGIN
    SELECT Name, StationType, Description, CreationDate, ActivationKey, IPAddress, AuthToken, AuthTimestamp, LicenseKey, TampDelay, TagMgrTimeOut, TagMgrDupTime
    FROM StationMaster WHERE ActivationKey = @varActivationKey;
END
GO

CREATE PROCEDURE GetStationMasterByIPAddress @varAuthToken nvarchar(50)
AS
BEGIN
    SELECT Name, StationType, Description, CreationDate, ActivationKey, IPAddress, AuthToken, AuthTimestamp, LicenseKey, TampDelay, TagMgrTimeOut, TagMgrDupTime
    FROM StationMaster WHERE AuthToken = @varAuthToken;
END
GO

CREATE PROCEDURE GetStationMasters
AS
BEGIN
    SELECT Name, StationType, Description, CreationDate, ActivationKey, IPAddress, AuthToken, AuthTimestamp, LicenseKey, TampDelay, TagMgrTimeOut, TagMgrDupTime
    FROM StationMaster ORDER BY Name;
END
GO

CREATE PROCEDURE LogoutStationMaster @varAuthTimestamp datetime, @varName nvarchar(20)
AS
BEGIN
    UPDATE StationMaster SET AuthToken = NULL, AuthTimestamp = @varAuthTimestamp WHERE Name = @varName;
END
GO

CREATE PROCEDURE UpdateStationMaster @varIPAddress nvarchar(50), @varAuthToken nvarchar(50), @varAuthTimestamp datetime, @varName nvarchar(20)
AS
BEGIN
    UPDATE StationMaster SET IPAddress = @varIPAddress, AuthToken = @varAuthToken, AuthTimestamp = @varAuthTimestamp
    WHERE Name = @varName;
END
GO

CREATE PROCEDURE UpdateStationMasterByName @varStationType nvarchar(50), @varDescription nvarchar(150), @varActivationKey nvarchar(50),
    @varLicenseKey nvarchar(2000), @varTampDelay int, @varTagMgrTimeOut int, @varTagMgrDupTime int, @varName nvarchar(20)
AS
BEGIN
    UPDATE StationMaster SET StationType = @varStationType, Description = @varDescription, ActivationKey = @varActivationKey,
        LicenseKey = @varLicenseKey, TampDelay = @varTampDelay, TagMgrTimeOut = @varTagMgrTimeOut, TagMgrDupTime = @varTagMgrDupTime
    WHERE Name = @varName;
END
GO

CREATE PROCEDURE bt.InsertObservation @SGTINFilterValue smallint, @CompanyPrefix bigint, @ItemReference bigint, @SerialNumber bigint,
    @AssetPlant smallint, @AssetLine smallint, @AssetYear smallint, @AssetDOY smallint, @AssetReference smallint,
    @EPC nvarchar(37), @PortalName nvarchar(18), @LocationName nvarchar(20), @Antenna int, @ObservationType nvarchar(5),
    @ErrorCode int, @Code1 nvarchar(50), @ObsTime datetime, @EPCData nvarchar(37), @SerializedTID nvarchar(50)
AS
BEGIN
    INSERT INTO dbo.Observation (ObsTime, EPCData, SerializedTID, SGTINFilterValue, CompanyPrefix, ItemReference, SerialNumber,
        AssetPlant, AssetLine, AssetYear, AssetDOY, AssetReference, Portal, LocationName, Antenna, ObservationType, ErrorCode,
        Code1, PalletEPC)
    VALUES (@ObsTime, @EPCData, @SerializedTID, @SGTINFilterValue, @CompanyPrefix, @ItemReference, @SerialNumber,
        @AssetPlant, @AssetLine, @AssetYear, @AssetDOY, @AssetReference, @PortalName, @LocationName, @Antenna, @ObservationType,
        @ErrorCode, @Code1, @EPC);
END
GO

-- A NetPack read: an asset already seen at this station only gets its 'last seen' time, any
-- other is inserted as by bt.InsertObservation.
CREATE PROCEDURE bt.InsertOrUpdateLastSeenExistingAsset @SGTINFilterValue smallint, @CompanyPrefix bigint, @ItemReference bigint, @SerialNumber bigint,
    @AssetPlant smallint, @AssetLine smallint, @AssetYear smallint, @AssetDOY smallint, @AssetReference smallint,
    @EPC nvarchar(37), @PortalName nvarchar(18), @LocationName nvarchar(20), @Antenna int, @ObservationType nvarchar(5),
    @ErrorCode int, @Code1 nvarchar(50), @ObsTime datetime, @EPCData nvarchar(37), @SerializedTID nvarchar(50)
AS
BEGIN
    UPDATE dbo.Observation SET ObsTime = @ObsTime WHERE EPCData = @EPCData AND LocationName = @LocationName;
    INSERT INTO dbo.Observation (ObsTime, EPCData, SerializedTID, SGTINFilterValue, CompanyPrefix, ItemReference, SerialNumber,
        AssetPlant, AssetLine, AssetYear, AssetDOY, AssetReference, Portal, LocationName, Antenna, ObservationType, ErrorCode,
        Code1, PalletEPC)
    SELECT @ObsTime, @EPCData, @SerializedTID, @SGTINFilterValue, @CompanyPrefix, @ItemReference, @SerialNumber,
        @AssetPlant, @AssetLine, @AssetYear, @AssetDOY, @AssetReference, @PortalName, @LocationName, @Antenna, @ObservationType,
        @ErrorCode, @Code1, @EPC
    WHERE NOT EXISTS (SELECT 1 FROM dbo.Observation WHERE EPCData = @EPCData AND LocationName = @LocationName);
END
GO

-- Adds the pallet the tag names unless it is known, and gives its id.
CREATE PROCEDURE AddNewPallet @RFIDTID nvarchar(50)
AS
BEGIN
    INSERT INTO Pallet (RFIDTID, ObservationTime)
    SELECT @RFIDTID, GETDATE() WHERE NOT EXISTS (SELECT 1 FROM Pallet WHERE RFIDTID = @RFIDTID);
    SELECT RecordSurrogateID FROM Pallet WHERE RFIDTID = @RFIDTID;
END
GO

CREATE PROCEDURE GetPalletsBySGTIN @BoxId int
AS
BEGIN
    SELECT RecordSurrogateID, ObservationTime, Type, Status, RFIDEPC, RFIDTID FROM Pallet WHERE RecordSurrogateID = @BoxId;
END
GO

-- Its only caller (Pallets_GetByEPC) passes the pallet's EPC.
CREATE PROCEDURE GetPalletsByStatus @Status nvarchar(50)
AS
BEGIN
    SELECT RecordSurrogateID, ObservationTime, Type, Status, RFIDEPC, RFIDTID FROM Pallet WHERE RFIDEPC = @Status;
END
GO

CREATE PROCEDURE AddProduct
    @CompanyPrefix bigint, @GTIN bigint, @GTIN12 bigint, @GTIN13 bigint,
    @BrandName nvarchar(50), @Brand1Language nvarchar(10), @ProductDescription nvarchar(100), @Desc1Language nvarchar(10),
    @ProductIndustry nvarchar(50), @PackagingLevel nvarchar(50), @IsVariable nchar(1), @IsPurchasable nchar(1),
    @StatusLabel nvarchar(50), @DateAvailableforReuse datetime, @Height decimal(18,4), @Width decimal(18,4),
    @Depth decimal(18,4), @DimensionMeasure nvarchar(50), @GrossWeight decimal(18,4), @NetWeight decimal(18,4),
    @WeightMeasure nvarchar(50), @SKU nvarchar(50), @Comments nvarchar(500), @HasImage nchar(1),
    @CCPEnhanced nchar(1), @SubBrandName nvarchar(50), @ProductDescriptionShort nvarchar(100), @LabelDescription nvarchar(50),
    @NetContent1Count decimal(18,4), @NetContent1UnitOfMeasure nvarchar(50), @NetContent2Count decimal(18,4), @NetContent2UnitOfMeasure nvarchar(50),
    @NetContent3Count decimal(18,4), @NetContent3UnitOfMeasure nvarchar(50), @BrandName2 nvarchar(50), @Brand2Language nvarchar(10),
    @Description2 nvarchar(100), @GlobalProductClassification nvarchar(50), @ImageURL nvarchar(100), @ImageURLValidation nvarchar(100),
    @TargetMarket nvarchar(50), @LastModifiedDate datetime, @ProductFamily nvarchar(20)
AS
BEGIN
    INSERT INTO Product (
        CompanyPrefix, GTIN, GTIN12, GTIN13, BrandName, Brand1Language,
        ProductDescription, Desc1Language, ProductIndustry, PackagingLevel, IsVariable, IsPurchasable,
        StatusLabel, DateAvailableforReuse, Height, Width, Depth, DimensionMeasure,
        GrossWeight, NetWeight, WeightMeasure, SKU, Comments, HasImage,
        CCPEnhanced, SubBrandName, ProductDescriptionShort, LabelDescription, NetContent1Count, NetContent1UnitOfMeasure,
        NetContent2Count, NetContent2UnitOfMeasure, NetContent3Count, NetContent3UnitOfMeasure, BrandName2, Brand2Language,
        Description2, GlobalProductClassification, ImageURL, ImageURLValidation, TargetMarket, LastModifiedDate,
        ProductFamily)
    VALUES (
        @CompanyPrefix, @GTIN, @GTIN12, @GTIN13, @BrandName, @Brand1Language,
        @ProductDescription, @Desc1Language, @ProductIndustry, @PackagingLevel, @IsVariable, @IsPurchasable,
        @StatusLabel, @DateAvailableforReuse, @Height, @Width, @Depth, @DimensionMeasure,
        @GrossWeight, @NetWeight, @WeightMeasure, @SKU, @Comments, @HasImage,
        @CCPEnhanced, @SubBrandName, @ProductDescriptionShort, @LabelDescription, @NetContent1Count, @NetContent1UnitOfMeasure,
        @NetContent2Count, @NetContent2UnitOfMeasure, @NetContent3Count, @NetContent3UnitOfMeasure, @BrandName2, @Brand2Language,
        @Description2, @GlobalProductClassification, @ImageURL, @ImageURLValidation, @TargetMarket, @LastModifiedDate,
        @ProductFamily);
END
GO

CREATE PROCEDURE p_UpdateProduct @RecordID int,
    @CompanyPrefix bigint, @GTIN bigint, @GTIN12 bigint, @GTIN13 bigint,
    @BrandName nvarchar(50), @Brand1Language nvarchar(10), @ProductDescription nvarchar(100), @Desc1Language nvarchar(10),
    @ProductIndustry nvarchar(50), @PackagingLevel nvarchar(50), @IsVariable nchar(1), @IsPurchasable nchar(1),
    @StatusLabel nvarchar(50), @DateAvailableforReuse datetime, @Height decimal(18,4), @Width decimal(18,4),
    @Depth decimal(18,4), @DimensionMeasure nvarchar(50), @GrossWeight decimal(18,4), @NetWeight decimal(18,4),
    @WeightMeasure nvarchar(50), @SKU nvarchar(50), @Comments nvarchar(500), @HasImage nchar(1),
    @CCPEnhanced nchar(1), @SubBrandName nvarchar(50), @ProductDescriptionShort nvarchar(100), @LabelDescription nvarchar(50),
    @NetContent1Count decimal(18,4), @NetContent1UnitOfMeasure nvarchar(50), @NetContent2Count decimal(18,4), @NetContent2UnitOfMeasure nvarchar(50),
    @NetContent3Count decimal(18,4), @NetContent3UnitOfMeasure nvarchar(50), @BrandName2 nvarchar(50), @Brand2Language nvarchar(10),
    @Description2 nvarchar(100), @GlobalProductClassification nvarchar(50), @ImageURL nvarchar(100), @ImageURLValidation nvarchar(100),
    @TargetMarket nvarchar(50), @LastModifiedDate datetime, @ProductFamily nvarchar(20)
AS
BEGIN
    UPDATE Product SET
        CompanyPrefix = @CompanyPrefix, GTIN = @GTIN, GTIN12 = @GTIN12, GTIN13 = @GTIN13,
        BrandName = @BrandName, Brand1Language = @Brand1Language, ProductDescription = @ProductDescription, Desc1Language = @Desc1Language,
        ProductIndustry = @ProductIndustry, PackagingLevel = @PackagingLevel, IsVariable = @IsVariable, IsPurchasable = @IsPurchasable,
        StatusLabel = @StatusLabel, DateAvailableforReuse = @DateAvailableforReuse, Height = @Height, Width = @Width,
        Depth = @Depth, DimensionMeasure = @DimensionMeasure, GrossWeight = @GrossWeight, NetWeight = @NetWeight,
        WeightMeasure = @WeightMeasure, SKU = @SKU, Comments = @Comments, HasImage = @HasImage,
        CCPEnhanced = @CCPEnhanced, SubBrandName = @SubBrandName, ProductDescriptionShort = @ProductDescriptionShort, LabelDescription = @LabelDescription,
        NetContent1Count = @NetContent1Count, NetContent1UnitOfMeasure = @NetContent1UnitOfMeasure, NetContent2Count = @NetContent2Count, NetContent2UnitOfMeasure = @NetContent2UnitOfMeasure,
        NetContent3Count = @NetContent3Count, NetContent3UnitOfMeasure = @NetContent3UnitOfMeasure, BrandName2 = @BrandName2, Brand2Language = @Brand2Language,
        Description2 = @Description2, GlobalProductClassification = @GlobalProductClassification, ImageURL = @ImageURL, ImageURLValidation = @ImageURLValidation,
        TargetMarket = @TargetMarket, LastModifiedDate = @LastModifiedDate, ProductFamily = @ProductFamily
    WHERE RecordId = @RecordID;
END
GO

CREATE PROCEDURE p_GetProduct @RecordID int
AS
BEGIN
    SELECT RecordId, CompanyPrefix, GTIN, GTIN12, GTIN13, BrandName, Brand1Language, ProductDescription, Desc1Language, ProductIndustry, PackagingLevel, IsVariable, IsPurchasable, StatusLabel, DateAvailableforReuse, Height, Width, Depth, DimensionMeasure, GrossWeight, NetWeight, WeightMeasure, SKU, Comments, HasImage, CCPEnhanced, SubBrandName, ProductDescriptionShort, LabelDescription, NetContent1Count, NetContent1UnitOfMeasure, NetContent2Count, NetContent2UnitOfMeasure, NetContent3Count, NetContent3UnitOfMeasure, BrandName2, Brand2Language, Description2, GlobalProductClassification, ImageURL, ImageURLValidation, TargetMarket, LastModifiedDate, ProductFamily
    FROM Product WHERE RecordId = @RecordID;
END
GO

CREATE PROCEDURE EmptyTableMaster_DataSet
AS
BEGIN
    SELECT RecordId, TableName, TableEntry, [Description], [STATUS], [TimeStamp] FROM TableMaster ORDER BY RecordId;
END
GO
