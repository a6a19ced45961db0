-- GalaxyTrack database: the tables that the core's SQL reads and writes (GalaxyTrackData.vb,
-- DatabasePurgeManager.vb). Apply with sqlcmd -i on the server that GalaxyTrackConnectionString names.

CREATE TABLE dbo.StationMaster (
    Name          nvarchar(20)  NOT NULL PRIMARY KEY,
    Description   nvarchar(100) NULL,
    IPAddress     nvarchar(45)  NULL,
    StationAlias  nvarchar(20)  NULL
);

CREATE TABLE dbo.MidalorTagData (
    Id                  bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ReadTime            datetime      NOT NULL,
    EPCDataString       nvarchar(37)  NOT NULL,
    FilterValue         int           NULL,
    SignificantDigits   int           NULL,
    SerialNumberPrefix  nvarchar(6)   NULL,
    SerialNumberDigits  bigint        NULL,
    SerialNumber        nvarchar(21)  NULL,
    StationName         nvarchar(20)  NOT NULL,
    ReaderId            int           NOT NULL,
    AntennaNbr          int           NOT NULL,
    ObservationType     nchar(1)      NOT NULL,
    ReadStatus          int           NOT NULL,
    ErrorCode           nvarchar(30)  NULL,
    ShopOrderNbr        nvarchar(50)  NULL,
    SalesOrderNbr       nvarchar(50)  NULL,
    LotNbr              nvarchar(50)  NULL,
    CustomerNbr         nvarchar(20)  NULL
);

CREATE TABLE dbo.EventLog (
    Id         bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Timestamp] datetime NOT NULL
);

CREATE TABLE dbo.TagObservationLog (
    Id         bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Timestamp] datetime NOT NULL
);
