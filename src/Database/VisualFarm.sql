-- VisualFarm schema for SQL Server: the tables and functions that dbInteraction uses.
-- Columns stand in the order of dbInteraction's positional inserts.

CREATE TABLE dbo.Account_Property (
    PropertyGUID uniqueidentifier NOT NULL PRIMARY KEY,
    PropertyName varchar(100) NOT NULL
);

CREATE TABLE dbo.Setup_Locations (
    LocationGUID uniqueidentifier NOT NULL PRIMARY KEY,
    PropertyGUID uniqueidentifier NOT NULL,
    LocationCode varchar(50) NOT NULL,
    LocationDesc varchar(255) NULL
);

CREATE TABLE dbo.Maps_Properties (
    PropertyGUID uniqueidentifier NOT NULL,
    MapGUID uniqueidentifier NOT NULL,
    MapImage varchar(500) NULL,
    MapEstSize float NULL,
    MapPixelSize float NULL,
    ModifiedDate datetime NULL,
    ModifiedBy varchar(50) NULL,
    AreaUnits varchar(20) NULL
);

CREATE TABLE dbo.Maps_Locations (
    MapLocationGUID uniqueidentifier NOT NULL PRIMARY KEY,
    MapGUID uniqueidentifier NOT NULL,
    PolyGUID uniqueidentifier NOT NULL,
    PaddockRef uniqueidentifier NULL,
    PaddockDesc varchar(255) NULL,
    LabelAnchorX int NULL,
    LabelAnchorY int NULL,
    ColourGroup varchar(20) NULL,
    ModifiedDate datetime NULL,
    ModifiedBy varchar(50) NULL
);

CREATE TABLE dbo.Maps_PolyPoints (
    PolyPointGUID uniqueidentifier NOT NULL PRIMARY KEY,
    PolyGUID uniqueidentifier NOT NULL,
    StartPoint float NOT NULL,
    EndPoint float NOT NULL,
    ModifiedDate datetime NULL,
    ModifiedBy varchar(50) NULL,
    PolyIndex int IDENTITY(1, 1) NOT NULL
);

CREATE TABLE dbo.Maps_POIs (
    MapGUID uniqueidentifier NOT NULL,
    POIGUID uniqueidentifier NOT NULL PRIMARY KEY,
    POI_X float NOT NULL,
    POI_Y float NOT NULL,
    POI_Image varchar(50) NULL,
    POI_Name varchar(100) NULL,
    POI_Desc varchar(255) NULL,
    ModifiedDate datetime NULL,
    ModifiedBy varchar(50) NULL
);

CREATE TABLE dbo.Animal_Animals (
    AnimalGUID uniqueidentifier NOT NULL PRIMARY KEY,
    AnimalTag varchar(50) NOT NULL
);

CREATE TABLE dbo.Animal_Movements (
    MovementGUID uniqueidentifier NOT NULL PRIMARY KEY,
    AnimalGUID uniqueidentifier NOT NULL,
    MovementDate date NOT NULL,
    Note varchar(255) NULL,
    LocationGUID uniqueidentifier NOT NULL,
    SentNLIS bit NOT NULL,
    VendorDec varchar(50) NULL,
    SequenceNo int NOT NULL,
    MobActionGUID uniqueidentifier NULL,
    ModifiedDate datetime NULL,
    ModifiedBy varchar(50) NULL
);

CREATE TABLE dbo.Animal_Withholding (
    AnimalGUID uniqueidentifier NOT NULL,
    FreeDate date NOT NULL
);

CREATE TABLE dbo.Shared_Worksheet (
    WorksheetName varchar(100) NOT NULL,
    Type char(1) NOT NULL,
    AnimalGUID uniqueidentifier NOT NULL
);

CREATE TABLE dbo.Setup_Filter_Header (
    FilterName varchar(100) NOT NULL,
    WhereClause varchar(max) NOT NULL,
    Type char(1) NOT NULL
);
GO

-- The location of the animal's latest movement on or before @Date, NULL when there is none.
CREATE FUNCTION dbo.fn_GetAnimalsCurrentLocation (@AnimalGUID uniqueidentifier, @Date date)
RETURNS uniqueidentifier
AS
BEGIN
    RETURN (SELECT TOP 1 LocationGUID FROM dbo.Animal_Movements
            WHERE AnimalGUID = @AnimalGUID AND MovementDate <= @Date
            ORDER BY MovementDate DESC, SequenceNo DESC);
END
GO

-- The sequence number for the animal's next movement on @Date.
CREATE FUNCTION dbo.fn_NextMovementSequence (@AnimalGUID uniqueidentifier, @Date date)
RETURNS int
AS
BEGIN
    RETURN (SELECT ISNULL(MAX(SequenceNo), 0) + 1 FROM dbo.Animal_Movements
            WHERE AnimalGUID = @AnimalGUID AND MovementDate = @Date);
END
GO

CREATE FUNCTION dbo.fn_GetAnimalsQAFreeDate (@AnimalGUID uniqueidentifier)
RETURNS TABLE
AS
RETURN (SELECT FreeDate FROM dbo.Animal_Withholding WHERE AnimalGUID = @AnimalGUID);
GO

-- Runs @SQLSTATEMENT joined with @INNERJOIN, kept to the animals on worksheet @WORKSHEETNAME and
-- to WHERE @SQLWHERE where those are not empty. @SQLWHERE is a saved filter's WhereClause.
CREATE PROCEDURE dbo.up_AnimalWorksheetFilter
    @SQLSTATEMENT varchar(max),
    @SQLWHERE varchar(max),
    @INNERJOIN varchar(max),
    @WORKSHEETNAME varchar(100)
AS
BEGIN
    DECLARE @SQL nvarchar(max) = @SQLSTATEMENT + ' ' + ISNULL(@INNERJOIN, '');
    DECLARE @WHERE nvarchar(max) = '';
    IF ISNULL(@WORKSHEETNAME, '') <> ''
        SET @WHERE = ' WHERE Animal_Animals.AnimalGUID IN (SELECT AnimalGUID FROM dbo.Shared_Worksheet WHERE Type = ''A'' AND WorksheetName = @Worksheet)';
    IF ISNULL(@SQLWHERE, '') <> ''
        SET @WHERE = CASE WHEN @WHERE = '' THEN ' WHERE (' ELSE @WHERE + ' AND (' END + @SQLWHERE + ')';
    SET @SQL = @SQL + @WHERE;
    EXEC sp_executesql @SQL, N'@Worksheet varchar(100)', @Worksheet = @WORKSHEETNAME;
END
GO
