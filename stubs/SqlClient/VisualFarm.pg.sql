-- Stand-in for SQL Server: src/Database/VisualFarm.sql for PostgreSQL, with dbo as a schema that
-- every session of this database searches first.

CREATE SCHEMA dbo;
DO $$ BEGIN EXECUTE format('ALTER DATABASE %I SET search_path = dbo, public', current_database()); END $$;
SET search_path = dbo, public;

CREATE TABLE Account_Property (
    PropertyGUID uuid NOT NULL PRIMARY KEY,
    PropertyName varchar(100) NOT NULL
);

CREATE TABLE Setup_Locations (
    LocationGUID uuid NOT NULL PRIMARY KEY,
    PropertyGUID uuid NOT NULL,
    LocationCode varchar(50) NOT NULL,
    LocationDesc varchar(255) NULL
);

CREATE TABLE Maps_Properties (
    PropertyGUID uuid NOT NULL,
    MapGUID uuid NOT NULL,
    MapImage varchar(500) NULL,
    MapEstSize float NULL,
    MapPixelSize float NULL,
    ModifiedDate timestamp NULL,
    ModifiedBy varchar(50) NULL,
    AreaUnits varchar(20) NULL
);

CREATE TABLE Maps_Locations (
    MapLocationGUID uuid NOT NULL PRIMARY KEY,
    MapGUID uuid NOT NULL,
    PolyGUID uuid NOT NULL,
    PaddockRef uuid NULL,
    PaddockDesc varchar(255) NULL,
    LabelAnchorX int NULL,
    LabelAnchorY int NULL,
    ColourGroup varchar(20) NULL,
    ModifiedDate timestamp NULL,
    ModifiedBy varchar(50) NULL
);

CREATE TABLE Maps_PolyPoints (
    PolyPointGUID uuid NOT NULL PRIMARY KEY,
    PolyGUID uuid NOT NULL,
    StartPoint float NOT NULL,
    EndPoint float NOT NULL,
    ModifiedDate timestamp NULL,
    ModifiedBy varchar(50) NULL,
    PolyIndex serial NOT NULL
);

CREATE TABLE Maps_POIs (
    MapGUID uuid NOT NULL,
    POIGUID uuid NOT NULL PRIMARY KEY,
    POI_X float NOT NULL,
    POI_Y float NOT NULL,
    POI_Image varchar(50) NULL,
    POI_Name varchar(100) NULL,
    POI_Desc varchar(255) NULL,
    ModifiedDate timestamp NULL,
    ModifiedBy varchar(50) NULL
);

CREATE TABLE Animal_Animals (
    AnimalGUID uuid NOT NULL PRIMARY KEY,
    AnimalTag varchar(50) NOT NULL
);

CREATE TABLE Animal_Movements (
    MovementGUID uuid NOT NULL PRIMARY KEY,
    AnimalGUID uuid NOT NULL,
    MovementDate date NOT NULL,
    Note varchar(255) NULL,
    LocationGUID uuid NOT NULL,
    SentNLIS boolean NOT NULL,
    VendorDec varchar(50) NULL,
    SequenceNo int NOT NULL,
    MobActionGUID uuid NULL,
    ModifiedDate timestamp NULL,
    ModifiedBy varchar(50) NULL
);

CREATE TABLE Animal_Withholding (
    AnimalGUID uuid NOT NULL,
    FreeDate date NOT NULL
);

CREATE TABLE Shared_Worksheet (
    WorksheetName varchar(100) NOT NULL,
    Type char(1) NOT NULL,
    AnimalGUID uuid NOT NULL
);

CREATE TABLE Setup_Filter_Header (
    FilterName varchar(100) NOT NULL,
    WhereClause text NOT NULL,
    Type char(1) NOT NULL
);

-- The location of the animal's latest movement on or before p_date, NULL when there is none.
CREATE FUNCTION fn_GetAnimalsCurrentLocation(p_animal uuid, p_date date) RETURNS uuid
LANGUAGE sql STABLE AS $$
    SELECT LocationGUID FROM Animal_Movements
    WHERE AnimalGUID = p_animal AND MovementDate <= p_date
    ORDER BY MovementDate DESC, SequenceNo DESC LIMIT 1
$$;

-- The sequence number for the animal's next movement on p_date.
CREATE FUNCTION fn_NextMovementSequence(p_animal uuid, p_date date) RETURNS int
LANGUAGE sql STABLE AS $$
    SELECT COALESCE(MAX(SequenceNo), 0) + 1 FROM Animal_Movements
    WHERE AnimalGUID = p_animal AND MovementDate = p_date
$$;

CREATE FUNCTION fn_GetAnimalsQAFreeDate(p_animal uuid) RETURNS TABLE (FreeDate date)
LANGUAGE sql STABLE AS $$
    SELECT w.FreeDate FROM Animal_Withholding w WHERE w.AnimalGUID = p_animal
$$;

-- The stored procedure up_AnimalWorksheetFilter as a function: runs p_statement joined with
-- p_join, kept to the animals on worksheet p_worksheet and to WHERE p_where where those are not
-- empty. p_where is a saved filter's WhereClause.
CREATE FUNCTION up_AnimalWorksheetFilter(p_statement text, p_where text, p_join text, p_worksheet text)
RETURNS TABLE (AnimalTag varchar, AnimalGUID uuid)
LANGUAGE plpgsql AS $$
DECLARE
    v_sql text := p_statement || ' ' || COALESCE(p_join, '');
    v_where text := '';
BEGIN
    IF COALESCE(p_worksheet, '') <> '' THEN
        v_where := ' WHERE Animal_Animals.AnimalGUID IN (SELECT s.AnimalGUID FROM Shared_Worksheet s WHERE s.Type = ''A'' AND s.WorksheetName = $1)';
    END IF;
    IF COALESCE(p_where, '') <> '' THEN
        v_where := CASE WHEN v_where = '' THEN ' WHERE (' ELSE v_where || ' AND (' END || p_where || ')';
    END IF;
    RETURN QUERY EXECUTE v_sql || v_where USING p_worksheet;
END
$$;
