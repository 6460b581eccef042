-- ===== Policies: storing, reading, saving, copying, locking, history, configuration and code lists =====
-- Serves 008 PhxCompS CPolicy (object 12), 009 PhxPolenv CPolicy (CPolicy.vb ... CPolicy.9.vb), CCodeList,
-- CXForm, CConversion, CAL3, CPolicySummarizer and CPolicyImportLogic, 005 JaltaVo (CXSETData,
-- CBuildXSETStream, CLOBInfo) and 010 PHXPolicyCfg (CPolConfig, CPolConfigAL3). The policies, their
-- versions and locks and the stored XSets are in db/Agency.sql; the data files the configuration rows
-- name are made from Server/PolicyData.xml.

-- The seeded agency's home folder: the server's folder, where its data files are made.
INSERT INTO Enterprise (DefaultHomePath) VALUES ('.')
GO

-- ===== Configuration: the engine's items, code lists and AL3 rules =====

-- Each configuration item (a process's document for a line, state and company) names its document
-- in the conversion archive (Global\Config\CONVERSION.SDB), or for ACORDPRINT in the printing one.
CREATE TABLE PolConfig (
    PolConfigID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProcessName varchar(20) NOT NULL,
    LOBCd varchar(10) NOT NULL,
    StateCd varchar(2) NULL,
    CompanyCd varchar(10) NULL,
    AssociatedFileName varchar(100) NOT NULL,
    FormName varchar(50) NULL,
    FormType int NULL,
    RowType char(1) NULL
)
GO

-- The plainest configuration that the engine runs on: one line, personal auto.
INSERT INTO PolLOB (LOBCd, LOBDescription, PolLOBTypeID, XFormInd, Active, SystemCode) VALUES ('AUTOP', 'Personal Auto', 1, 1, 1, 1)
INSERT INTO PolConfig (ProcessName, LOBCd, AssociatedFileName) VALUES ('XMLStruct', 'AUTOP', 'AUTOP.xsr')
INSERT INTO PolConfig (ProcessName, LOBCd, AssociatedFileName) VALUES ('AL3Struct', 'AUTOP', 'AUTOP.AL3')
INSERT INTO PolConfig (ProcessName, LOBCd, AssociatedFileName) VALUES ('AL3Conv', 'AUTOP', 'AUTOP.MAP')
INSERT INTO PolConfig (ProcessName, LOBCd, AssociatedFileName) VALUES ('AL3Hier', 'AUTOP', 'AUTOP.HIR')
GO

-- Rows for process, line and state (with '%' any state); with a company the company's own rows,
-- without one the rows of no company.
CREATE PROCEDURE sPol_GetPolConfig
    @ProcessName varchar(20),
    @LOBCd varchar(10),
    @StateCd varchar(2) = NULL,
    @CompanyCd varchar(10) = NULL
AS
BEGIN
    SET NOCOUNT ON
    SELECT PolConfigID, ProcessName, LOBCd, StateCd, CompanyCd, AssociatedFileName, FormName, FormType, RowType
    FROM PolConfig
    WHERE ProcessName = @ProcessName AND LOBCd = @LOBCd
      AND (@StateCd IS NULL OR ISNULL(StateCd, '') LIKE @StateCd)
      AND ((@CompanyCd IS NULL AND ISNULL(CompanyCd, '') = '') OR CompanyCd = @CompanyCd)
    ORDER BY PolConfigID
END
GO

-- A line's code names: the alias a conversion uses (LOB + alias) and the code list it stands for.
CREATE TABLE POLLOBCodeMapping (
    POLLOBCodeMappingID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LOBCd varchar(6) NOT NULL,
    LOBAliasKey varchar(30) NOT NULL,
    VELTEVIKCdName varchar(30) NOT NULL
)
GO

INSERT INTO POLLOBCodeMapping (LOBCd, LOBAliasKey, VELTEVIKCdName) VALUES ('AUTOP', 'AUTOPStatus', 'STATUS')
GO

CREATE PROCEDURE sPOL_LOBCodeMapping
    @LOBCode varchar(6)
AS
BEGIN
    SET NOCOUNT ON
    SELECT LOBAliasKey, VELTEVIKCdName FROM POLLOBCodeMapping WHERE LOBCd = @LOBCode ORDER BY LOBAliasKey
END
GO

-- The code lists the conversions translate with: each code of a list (CodeName) as the system keeps
-- it (Code), as AL3 and as XML write it; for a line, or all lines (NULL), a state or all, a company
-- or all. SourceInd 'S' writes the system code as is.
CREATE TABLE POLCode (
    POLCodeID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CodeName varchar(30) NOT NULL,
    Alias varchar(30) NULL,
    LOBCd varchar(6) NULL,
    StateCd varchar(2) NULL,
    CompanyCd varchar(4) NULL,
    Code varchar(30) NOT NULL,
    AL3Code varchar(30) NULL,
    XMLCode varchar(60) NULL,
    Description varchar(100) NULL,
    SourceInd char(1) NULL
)
GO

INSERT INTO POLCode (CodeName, Alias, LOBCd, Code, AL3Code, XMLCode, Description) VALUES ('STATUS', 'Status', 'AUTOP', 'N', 'NBS', 'New', 'New business')
GO

-- The columns are read by position (MelnoZa CCodeList): CodeId, CodeName, Alias, LOB, state, code,
-- outbound code, description, company, source; grouped by code name.
CREATE PROCEDURE sPOL_AL3CodeList
    @LOBCode varchar(6),
    @StateCode char(2),
    @CompanyCode varchar(4) = NULL
AS
BEGIN
    SET NOCOUNT ON
    SELECT POLCodeID AS CodeId, CodeName, Alias, LOBCd, StateCd, Code, AL3Code AS OutCode, Description, CompanyCd, SourceInd
    FROM POLCode
    WHERE (LOBCd IS NULL OR LOBCd = @LOBCode) AND (StateCd IS NULL OR StateCd = @StateCode)
      AND (CompanyCd IS NULL OR CompanyCd = @CompanyCode)
    ORDER BY CodeName, POLCodeID
END
GO

CREATE PROCEDURE sPOL_LOBCodeList
    @LOBCode varchar(6),
    @StateCode char(2),
    @CompanyCode varchar(4) = NULL
AS
BEGIN
    SET NOCOUNT ON
    SELECT POLCodeID AS CodeId, CodeName, Alias, LOBCd, StateCd, Code, Code AS OutCode, Description, CompanyCd, SourceInd
    FROM POLCode
    WHERE (LOBCd IS NULL OR LOBCd = @LOBCode) AND (StateCd IS NULL OR StateCd = @StateCode)
      AND (CompanyCd IS NULL OR CompanyCd = @CompanyCode)
    ORDER BY CodeName, POLCodeID
END
GO

CREATE PROCEDURE sPOL_XMLCodeList
    @LOBCode varchar(6),
    @StateCode char(2),
    @CompanyCode varchar(4) = NULL
AS
BEGIN
    SET NOCOUNT ON
    SELECT POLCodeID AS CodeId, CodeName, Alias, LOBCd, StateCd, Code, XMLCode AS OutCode, Description, CompanyCd, SourceInd
    FROM POLCode
    WHERE (LOBCd IS NULL OR LOBCd = @LOBCode) AND (StateCd IS NULL OR StateCd = @StateCode)
      AND (CompanyCd IS NULL OR CompanyCd = @CompanyCode)
    ORDER BY CodeName, POLCodeID
END
GO

-- AL3 rules of a company group per transaction type (ZENNEZO CAL3Config): groups it protects from
-- a download, fields with flags (1 protected, 2 key), and reference items per line.
CREATE TABLE POLAL3ProtectedGroup (
    POLAL3ProtectedGroupID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CompanyGroupProfileID int NOT NULL,
    PolAL3TransactionTypeID int NOT NULL,
    AL3Group varchar(4) NOT NULL
)
GO

CREATE TABLE POLAL3FieldFlag (
    POLAL3FieldFlagID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CompanyGroupProfileID int NOT NULL,
    PolAL3TransactionTypeID int NOT NULL,
    PolAL3FlagTypeID int NOT NULL,
    AL3Group varchar(4) NOT NULL,
    FieldSequence int NOT NULL
)
GO

CREATE TABLE POLAL3RefItem (
    POLAL3RefItemID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LOBCd varchar(6) NULL,
    LOBTypeCd varchar(1) NULL,
    StateCd varchar(2) NULL,
    CompanyCd varchar(10) NULL,
    NAICCd varchar(10) NULL,
    AL3Group varchar(4) NOT NULL,
    FieldSequence int NULL,
    RefItem varchar(100) NULL
)
GO

CREATE PROCEDURE sPOL_GetAL3ProtectedGroups
    @CompanyGroupProfileID int,
    @PolAL3TransactionTypeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT PolAL3TransactionTypeID, AL3Group FROM POLAL3ProtectedGroup
    WHERE CompanyGroupProfileID = @CompanyGroupProfileID AND PolAL3TransactionTypeID = @PolAL3TransactionTypeID
    ORDER BY AL3Group
END
GO

CREATE PROCEDURE sPOL_GetAL3FieldFlags
    @CompanyGroupProfileID int,
    @PolAL3TransactionTypeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT PolAL3TransactionTypeID, PolAL3FlagTypeID, AL3Group, FieldSequence FROM POLAL3FieldFlag
    WHERE CompanyGroupProfileID = @CompanyGroupProfileID AND PolAL3TransactionTypeID = @PolAL3TransactionTypeID
    ORDER BY AL3Group, FieldSequence
END
GO

-- The items of the line that hold for the state, company and NAIC code (an empty column: any).
CREATE PROCEDURE sPOL_GetAL3RefItems
    @LOB varchar(50),
    @LOBType varchar(50),
    @StateCd varchar(50),
    @CompanyCd varchar(50),
    @NAICCd varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    SELECT AL3Group, FieldSequence, RefItem FROM POLAL3RefItem
    WHERE ISNULL(LOBCd, '') IN ('', ISNULL(@LOB, '')) AND ISNULL(LOBTypeCd, '') IN ('', ISNULL(@LOBType, ''))
      AND ISNULL(StateCd, '') IN ('', ISNULL(@StateCd, '')) AND ISNULL(CompanyCd, '') IN ('', ISNULL(@CompanyCd, ''))
      AND ISNULL(NAICCd, '') IN ('', ISNULL(@NAICCd, ''))
    ORDER BY AL3Group, FieldSequence
END
GO

-- The code lists that 009 CCodeList.FetchCodes hands a client: each names its document in
-- global\data\CODE.TFL (TFileId). CodeType G general, S state (OverrideInd A appends, O overrides),
-- C company.
CREATE TABLE POLCodeList (
    POLCodeListID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LOBCd varchar(6) NULL,
    Subline varchar(10) NULL,
    SourceType varchar(2) NULL,
    SISCdName varchar(30) NOT NULL,
    SISAliasCdName varchar(30) NOT NULL,
    StateCd varchar(2) NULL,
    CompanyId varchar(10) NULL,
    CodeType char(1) NOT NULL,
    OverrideInd char(1) NULL,
    TFileId int NOT NULL
)
GO

-- Names a layout field gives a name type (person, company) for a company group's line.
CREATE TABLE POLNameType (
    POLNameTypeID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Group_ProfileID int NULL,
    LOBCd varchar(6) NULL,
    LayoutName varchar(50) NOT NULL,
    FieldName varchar(50) NOT NULL,
    NameTCd varchar(10) NOT NULL
)
GO

-- The company group's own row first, then one for every group (NULL).
CREATE PROCEDURE sPOL_GetNameTypeCd
    @Group_ProfileID int,
    @LOBCd varchar(6),
    @LayoutName varchar(50),
    @FieldName varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 NameTCd FROM POLNameType
    WHERE (Group_ProfileID = @Group_ProfileID OR Group_ProfileID IS NULL)
      AND (LOBCd = @LOBCd OR LOBCd IS NULL) AND LayoutName = @LayoutName AND FieldName = @FieldName
    ORDER BY CASE WHEN Group_ProfileID IS NULL THEN 1 ELSE 0 END, CASE WHEN LOBCd IS NULL THEN 1 ELSE 0 END
END
GO

-- The line's details (005 CLOBInfo): by ID, by code, or both.
CREATE PROCEDURE sPOL_GetLOBInfo
    @LOBId int,
    @LOBCd varchar(10)
AS
BEGIN
    SET NOCOUNT ON
    SELECT L.PolLOBID AS PolLOBId, L.LOBCd AS LOBCode, T.LOBTypeCd AS LOBTypeCode, T.PolLOBTypeID AS LOBTypeCodeId,
        ISNULL(L.LOBDescription, '') AS Description, L.BaseLOB, L.XFormInd, L.Active, L.SystemCode
    FROM PolLOB L JOIN PolLOBType T ON T.PolLOBTypeID = L.PolLOBTypeID
    WHERE (@LOBId IS NULL OR L.PolLOBID = @LOBId) AND (@LOBCd IS NULL OR L.LOBCd = @LOBCd)
      AND (@LOBId IS NOT NULL OR @LOBCd IS NOT NULL)
    ORDER BY L.PolLOBID
END
GO

CREATE PROCEDURE sPOL_GetLOBCode
    @LOBID smallint
AS
BEGIN
    SET NOCOUNT ON
    SELECT LOBCd FROM PolLOB WHERE PolLOBID = @LOBID
END
GO

CREATE PROCEDURE sPOL_GetLOBId
    @LOBCd varchar(10)
AS
BEGIN
    SET NOCOUNT ON
    SELECT PolLOBID AS LOBId FROM PolLOB WHERE LOBCd = @LOBCd
END
GO

-- The description of the policy's line.
CREATE PROCEDURE sPOL_GetLOBDesc
    @PolicyID varchar(20)
AS
BEGIN
    SET NOCOUNT ON
    SELECT L.LOBDescription AS Description FROM Policy P JOIN PolLOB L ON L.PolLOBID = P.PolLOBID
    WHERE P.PolicyID = CAST(@PolicyID AS int)
END
GO

-- The active lines an employee may open; the web lines left out when asked. (An employee's line
-- restrictions are the permissions' business: every active line here.)
CREATE PROCEDURE sPOL_GetLOBsWithUP
    @EmployeeID int,
    @ExcludeWebInd int
AS
BEGIN
    SET NOCOUNT ON
    SELECT L.PolLOBID, L.LOBCd, L.LOBDescription, T.LOBTypeCd, L.WebInd
    FROM PolLOB L JOIN PolLOBType T ON T.PolLOBTypeID = L.PolLOBTypeID
    WHERE L.Active = 1 AND (@ExcludeWebInd = 0 OR L.WebInd = 0)
    ORDER BY L.LOBCd
END
GO

-- ===== The stored XSets (005 CXSETData, CBuildXSETStream) =====

-- A new stored XSet's header; its ID is the scalar result.
CREATE PROCEDURE sPOL_InsertXSetHeader
    @CompanyID varchar(20),
    @ControllingStateCd char(2),
    @DatabaseKey int,
    @FileDateTime datetime,
    @LastXSetID int,
    @LOB varchar(6),
    @LOBType char(1),
    @NAICCode varchar(15),
    @SourceType char(2),
    @TransDTS datetime,
    @TransStatus varchar(6),
    @XSetVersion smallint
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO XSETHeader (CompanyID, ControllingStateCd, DatabaseKey, FileDateTime, LastXSETID, LOB, LOBType, NAICCode,
        SourceType, TransDTS, TransStatus, XSETVersion)
    VALUES (@CompanyID, @ControllingStateCd, @DatabaseKey, @FileDateTime, @LastXSetID, @LOB, @LOBType, @NAICCode,
        @SourceType, @TransDTS, @TransStatus, @XSetVersion)
    SELECT CAST(SCOPE_IDENTITY() AS int) AS XSETHeaderID
END
GO

-- Removes a stored XSet that could not be written whole: its rows of every node and its header.
CREATE PROCEDURE sXSET_RollBack
    @XSetHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM XSETPolicyInfo WHERE XSETHeaderID = @XSetHeaderID
    DELETE FROM XSETProducer WHERE XSETHeaderID = @XSetHeaderID
    DELETE FROM XSETInsured WHERE XSETHeaderID = @XSetHeaderID
    DELETE FROM XSETAddress WHERE XSETHeaderID = @XSetHeaderID
    DELETE FROM XSETCommunication WHERE XSETHeaderID = @XSetHeaderID
    DELETE FROM XSETOtherOrPriorPolicy WHERE XSETHeaderID = @XSetHeaderID
    DELETE FROM XSETDriver WHERE XSETHeaderID = @XSetHeaderID
    DELETE FROM XSETAccidentViolation WHERE XSETHeaderID = @XSetHeaderID
    DELETE FROM XSETVehicle WHERE XSETHeaderID = @XSetHeaderID
    DELETE FROM XSETVehCoverage WHERE XSETHeaderID = @XSetHeaderID
    DELETE FROM XSETLocation WHERE XSETHeaderID = @XSetHeaderID
    DELETE FROM XSETHazard WHERE XSETHeaderID = @XSetHeaderID
    DELETE FROM XSETAddlInterest WHERE XSETHeaderID = @XSetHeaderID
    DELETE FROM XSETRemarks WHERE XSETHeaderID = @XSetHeaderID
    DELETE FROM XSETIdRef WHERE XSETHeaderID = @XSetHeaderID
    DELETE FROM XSETCompanyUnique WHERE XSETHeaderID = @XSetHeaderID
    DELETE FROM XSETHeader WHERE XSETHeaderID = @XSetHeaderID
END
GO

-- One procedure per node: the node's rows of a stored XSet (CBuildXSETStream runs "sXSET_<Node> id").
CREATE PROCEDURE sXSET_PolicyInfo
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM XSETPolicyInfo WHERE XSETHeaderID = @XSETHeaderID ORDER BY XSETID
END
GO

CREATE PROCEDURE sXSET_Producer
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM XSETProducer WHERE XSETHeaderID = @XSETHeaderID ORDER BY XSETID
END
GO

CREATE PROCEDURE sXSET_Insured
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM XSETInsured WHERE XSETHeaderID = @XSETHeaderID ORDER BY XSETID
END
GO

CREATE PROCEDURE sXSET_Address
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM XSETAddress WHERE XSETHeaderID = @XSETHeaderID ORDER BY XSETID
END
GO

CREATE PROCEDURE sXSET_Communication
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM XSETCommunication WHERE XSETHeaderID = @XSETHeaderID ORDER BY XSETID
END
GO

CREATE PROCEDURE sXSET_OtherOrPriorPolicy
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM XSETOtherOrPriorPolicy WHERE XSETHeaderID = @XSETHeaderID ORDER BY XSETID
END
GO

CREATE PROCEDURE sXSET_Driver
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM XSETDriver WHERE XSETHeaderID = @XSETHeaderID ORDER BY XSETID
END
GO

CREATE PROCEDURE sXSET_AccidentViolation
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM XSETAccidentViolation WHERE XSETHeaderID = @XSETHeaderID ORDER BY XSETID
END
GO

CREATE PROCEDURE sXSET_Vehicle
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM XSETVehicle WHERE XSETHeaderID = @XSETHeaderID ORDER BY XSETID
END
GO

CREATE PROCEDURE sXSET_VehCoverage
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM XSETVehCoverage WHERE XSETHeaderID = @XSETHeaderID ORDER BY XSETID
END
GO

CREATE PROCEDURE sXSET_Location
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM XSETLocation WHERE XSETHeaderID = @XSETHeaderID ORDER BY XSETID
END
GO

CREATE PROCEDURE sXSET_Hazard
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM XSETHazard WHERE XSETHeaderID = @XSETHeaderID ORDER BY XSETID
END
GO

CREATE PROCEDURE sXSET_AddlInterest
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM XSETAddlInterest WHERE XSETHeaderID = @XSETHeaderID ORDER BY XSETID
END
GO

CREATE PROCEDURE sXSET_Remarks
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM XSETRemarks WHERE XSETHeaderID = @XSETHeaderID ORDER BY XSETID
END
GO

CREATE PROCEDURE sXSET_IdRef
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM XSETIdRef WHERE XSETHeaderID = @XSETHeaderID ORDER BY XSETID
END
GO

CREATE PROCEDURE sXSET_CompanyUnique
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM XSETCompanyUnique WHERE XSETHeaderID = @XSETHeaderID ORDER BY XSETID
END
GO

