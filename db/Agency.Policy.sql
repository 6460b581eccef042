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


-- ===== Policies: the header, saving, versions, locks =====

-- The header of each version of a policy: the policy's values with the version's transaction,
-- activity and XSet, and the names the client shows (009 PolicyHeaderFields).
CREATE VIEW vPOL_Header AS
SELECT P.PolicyID, P.EntityID AS Entity_AgencyID, P.Term_PolicyID, P.BranchID AS Branch_AgencyID,
    BP.Name AS Branch_AgencyName, P.Status, P.Client_ProfileID, C.Code AS ClientID, P.CompanyNAICID,
    G.ProfileID AS Company, CP.Name AS CompanyName, P.PolLOBID, T.PolTrackingID, P.CanPurgeInd, P.POLState AS PolState,
    P.EffDt, P.ExpDt, P.InceptionDt, P.InceptionDtLock, P.PolicyNo, P.LOBSubCode, P.CoProductCode, P.BillTypeCode,
    P.ContractID, K.ContractNo, P.ProdSubCode, P.Comments, T.TrnStatus, T.TrnEffTS AS TrnEffTs,
    (SELECT TOP 1 PT.TrnEffTS FROM PolTracking PT WHERE PT.PolicyID = T.PolicyID AND PT.PolTrackingID < T.PolTrackingID
        ORDER BY PT.PolTrackingID DESC) AS PrevTrnEffTS,
    T.Premium, T.PolActivityID, T.PolActivityStatus, T.ActivityDesc, T.XSETHeaderID, T.TrnTS,
    P.Prod_EmployeeID, P.Prod_EmployeeID2, P.Prod_EmployeeID3, P.Prod_EmployeeID4, P.Prod_EmployeeID5,
    P.Prod_LockInd2, P.Prod_LockInd3, P.Prod_LockInd4, P.Prod_LockInd5,
    P.Prod_Commission, P.Prod_Commission2, P.Prod_Commission3, P.Prod_Commission4, P.Prod_Commission5,
    P.Prod_CommType1, P.Prod_CommType2, P.Prod_CommType3, P.Prod_CommType4, P.Prod_CommType5,
    P.Prod_CommLockInd1, P.Prod_CommLockInd2, P.Prod_CommLockInd3, P.Prod_CommLockInd4, P.Prod_CommLockInd5,
    P.CSR_EmployeeID, P.ActBranchID, P.ActDivisionID, P.ActDepartmentID,
    P.POLDescriptionID, P.POLDescription, P.POLDescRenewalInd, P.SubmissionID, P.SalesStageID, P.SubmissionDescriptionID,
    P.SubmissionDescription, P.CloseDt, P.SubmittedDt, P.PipelineInd, P.DetailsInd
FROM Policy P
    JOIN PolTracking T ON T.PolicyID = P.PolicyID
    LEFT JOIN Profile C ON C.ProfileID = P.Client_ProfileID
    LEFT JOIN Branch B ON B.BranchID = P.BranchID
    LEFT JOIN Profile BP ON BP.ProfileID = B.ProfileID
    LEFT JOIN CompanyNAIC N ON N.CompanyNAICID = P.CompanyNAICID
    LEFT JOIN Profile CP ON CP.ProfileID = N.ProfileID
    LEFT JOIN CompanyGroup G ON G.CompanyGroupID = N.CompanyGroupID
    LEFT JOIN CompanyContractNo K ON K.CompanyContractNoID = P.ContractID
GO

-- The header of a version; with no version (0), a new policy's header for the client in the
-- agency's entity (Branch_AgencyID names the entity): its entity, branch and the client's own
-- branch, division and department.
CREATE PROCEDURE sPOL_Header
    @PolTrackingID int,
    @Client_ProfileID int,
    @Branch_AgencyID int
AS
BEGIN
    SET NOCOUNT ON
    IF @PolTrackingID > 0
        SELECT * FROM vPOL_Header WHERE PolTrackingID = @PolTrackingID
    ELSE
    BEGIN
        DECLARE @EntityID int, @BranchID int
        SELECT @EntityID = COALESCE(NULLIF(@Branch_AgencyID, 0), EntityID) FROM Profile WHERE ProfileID = @Client_ProfileID
        SELECT TOP 1 @BranchID = BranchID FROM Branch WHERE EntityID = @EntityID ORDER BY BranchID
        SELECT H.PolicyID, @EntityID AS Entity_AgencyID, H.Term_PolicyID, @BranchID AS Branch_AgencyID, BP.Name AS Branch_AgencyName,
            H.Status, C.ProfileID AS Client_ProfileID, C.Code AS ClientID, H.CompanyNAICID, H.Company, H.CompanyName, H.PolLOBID,
            H.PolTrackingID, H.CanPurgeInd, H.PolState, H.EffDt, H.ExpDt, H.InceptionDt, H.InceptionDtLock, H.PolicyNo,
            H.LOBSubCode, H.CoProductCode, H.BillTypeCode, H.ContractID, H.ContractNo, H.ProdSubCode, H.Comments, H.TrnStatus,
            H.TrnEffTs, H.PrevTrnEffTS, H.Premium, H.PolActivityID, H.PolActivityStatus, H.ActivityDesc, H.XSETHeaderID, H.TrnTS,
            C.Prod_EmployeeID, H.Prod_EmployeeID2, H.Prod_EmployeeID3, H.Prod_EmployeeID4, H.Prod_EmployeeID5,
            H.Prod_LockInd2, H.Prod_LockInd3, H.Prod_LockInd4, H.Prod_LockInd5,
            H.Prod_Commission, H.Prod_Commission2, H.Prod_Commission3, H.Prod_Commission4, H.Prod_Commission5,
            H.Prod_CommType1, H.Prod_CommType2, H.Prod_CommType3, H.Prod_CommType4, H.Prod_CommType5,
            H.Prod_CommLockInd1, H.Prod_CommLockInd2, H.Prod_CommLockInd3, H.Prod_CommLockInd4, H.Prod_CommLockInd5,
            C.CSR_EmployeeID, C.ActBranchID, C.ActDivisionID, C.ActDepartmentID,
            H.POLDescriptionID, H.POLDescription, H.POLDescRenewalInd, H.SubmissionID, H.SalesStageID, H.SubmissionDescriptionID,
            H.SubmissionDescription, H.CloseDt, H.SubmittedDt, H.PipelineInd, H.DetailsInd
        FROM Profile C
            LEFT JOIN vPOL_Header H ON 1 = 0
            LEFT JOIN Branch B ON B.BranchID = @BranchID
            LEFT JOIN Profile BP ON BP.ProfileID = B.ProfileID
        WHERE C.ProfileID = @Client_ProfileID
    END
END
GO

-- A new policy and its first version, with the stored XSet; the saver keeps the lock unless told
-- otherwise. A numbered policy of the entity, company and effective date that is there already is
-- not saved again (Result 2, its IDs). Result 1: saved.
CREATE PROCEDURE sPOL_InsertPolicy
    @Entity_AgencyID int, @EmployeeId int, @PolicyID int, @Term_PolicyID int, @Branch_AgencyID int, @Client_ProfileID int,
    @Prod_EmployeeID int, @CompanyNAICID int, @ContractID int, @CoProductCode varchar(10), @ProdSubCode varchar(10),
    @CSR_EmployeeID int, @PolicyNo varchar(25), @EffDt datetime, @ExpDt datetime, @Status varchar(3), @PolLOBID int,
    @LOBSubCode varchar(6), @PolState varchar(2), @TrnEffTs datetime, @TrnStatus varchar(6), @InceptionDt datetime,
    @PolActivityStatus varchar(3), @CanPurgeInd bit, @BillTypeCode varchar(10), @Comments varchar(255), @Premium money,
    @PolFormat varchar(1), @PolActivityID int, @ActivityDesc varchar(255), @KeepLock bit, @XSETHeaderID int,
    @Prod_EmployeeID2 int, @Prod_EmployeeID3 int, @Prod_EmployeeID4 int, @Prod_EmployeeID5 int,
    @Prod_LockInd2 bit, @Prod_LockInd3 bit, @Prod_LockInd4 bit, @Prod_LockInd5 bit,
    @Prod_Commission decimal(9,4), @Prod_Commission2 decimal(9,4), @Prod_Commission3 decimal(9,4), @Prod_Commission4 decimal(9,4),
    @Prod_Commission5 decimal(9,4), @Prod_CommType1 varchar(1), @Prod_CommType2 varchar(1), @Prod_CommType3 varchar(1),
    @Prod_CommType4 varchar(1), @Prod_CommType5 varchar(1), @Prod_CommLockInd1 bit, @Prod_CommLockInd2 bit,
    @Prod_CommLockInd3 bit, @Prod_CommLockInd4 bit, @Prod_CommLockInd5 bit,
    @ActBranchID int, @ActDivisionID int, @ActDepartmentID int, @POLDescriptionID int, @POLDescription varchar(80),
    @POLDescRenewalInd bit, @SubmissionID int, @SalesStageID int, @SubmissionDescriptionID int, @CloseDt datetime,
    @SubmittedDt datetime, @PipelineInd bit, @DetailsInd bit, @SubmissionDescription varchar(255), @InceptionDtLock bit
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @NewPolicyID int, @NewPolTrackingID int
    SELECT TOP 1 @NewPolicyID = PolicyID FROM Policy
    WHERE @PolicyNo IS NOT NULL AND PolicyNo = @PolicyNo AND EntityID = @Entity_AgencyID AND CompanyNAICID = @CompanyNAICID
      AND EffDt = @EffDt AND DeletedInd = 0
    IF @NewPolicyID IS NOT NULL
    BEGIN
        SELECT 2 AS Result, @NewPolicyID AS PolicyID, PolTrackingID AS PolTrackingId, 'The policy exists already.' AS Message
        FROM Policy WHERE PolicyID = @NewPolicyID
        RETURN
    END

    INSERT INTO Policy (Client_ProfileID, EntityID, BranchID, PolLOBID, CompanyNAICID, PolicyNo, POLState, EffDt, ExpDt, Premium,
        Prod_EmployeeID, CSR_EmployeeID, Term_PolicyID, Status, InceptionDt, InceptionDtLock, LOBSubCode, ContractID, CoProductCode,
        ProdSubCode, BillTypeCode, CanPurgeInd, Comments, Prod_EmployeeID2, Prod_EmployeeID3, Prod_EmployeeID4, Prod_EmployeeID5,
        Prod_LockInd2, Prod_LockInd3, Prod_LockInd4, Prod_LockInd5, Prod_Commission, Prod_Commission2, Prod_Commission3,
        Prod_Commission4, Prod_Commission5, Prod_CommType1, Prod_CommType2, Prod_CommType3, Prod_CommType4, Prod_CommType5,
        Prod_CommLockInd1, Prod_CommLockInd2, Prod_CommLockInd3, Prod_CommLockInd4, Prod_CommLockInd5, ActBranchID, ActDivisionID,
        ActDepartmentID, POLDescriptionID, POLDescription, POLDescRenewalInd, SubmissionID, SalesStageID, SubmissionDescriptionID,
        SubmissionDescription, CloseDt, SubmittedDt, PipelineInd, DetailsInd)
    VALUES (@Client_ProfileID, @Entity_AgencyID, @Branch_AgencyID, @PolLOBID, @CompanyNAICID, @PolicyNo, @PolState, @EffDt, @ExpDt,
        @Premium, @Prod_EmployeeID, @CSR_EmployeeID, NULLIF(@Term_PolicyID, 0), @Status, @InceptionDt, ISNULL(@InceptionDtLock, 0),
        @LOBSubCode, @ContractID, @CoProductCode, @ProdSubCode, @BillTypeCode, ISNULL(@CanPurgeInd, 0), @Comments,
        @Prod_EmployeeID2, @Prod_EmployeeID3, @Prod_EmployeeID4, @Prod_EmployeeID5, ISNULL(@Prod_LockInd2, 0), ISNULL(@Prod_LockInd3, 0),
        ISNULL(@Prod_LockInd4, 0), ISNULL(@Prod_LockInd5, 0), @Prod_Commission, @Prod_Commission2, @Prod_Commission3, @Prod_Commission4,
        @Prod_Commission5, @Prod_CommType1, @Prod_CommType2, @Prod_CommType3, @Prod_CommType4, @Prod_CommType5,
        ISNULL(@Prod_CommLockInd1, 0), ISNULL(@Prod_CommLockInd2, 0), ISNULL(@Prod_CommLockInd3, 0), ISNULL(@Prod_CommLockInd4, 0),
        ISNULL(@Prod_CommLockInd5, 0), @ActBranchID, @ActDivisionID, @ActDepartmentID, @POLDescriptionID, @POLDescription,
        ISNULL(@POLDescRenewalInd, 0), @SubmissionID, @SalesStageID, @SubmissionDescriptionID, @SubmissionDescription, @CloseDt,
        @SubmittedDt, ISNULL(@PipelineInd, 0), ISNULL(@DetailsInd, 0))
    SET @NewPolicyID = SCOPE_IDENTITY()

    INSERT INTO PolTracking (PolicyID, TrnTS, TrnEffTS, XSETHeaderID, TrnStatus, Premium, PolActivityID, PolActivityStatus,
        ActivityDesc, PolFormat, EmployeeID)
    VALUES (@NewPolicyID, GETDATE(), ISNULL(@TrnEffTs, GETDATE()), @XSETHeaderID, @TrnStatus, @Premium, @PolActivityID,
        @PolActivityStatus, @ActivityDesc, @PolFormat, @EmployeeId)
    SET @NewPolTrackingID = SCOPE_IDENTITY()
    UPDATE Policy SET PolTrackingID = @NewPolTrackingID WHERE PolicyID = @NewPolicyID
    UPDATE XSETHeader SET PolicyTrackingID = @NewPolTrackingID WHERE XSETHeaderID = @XSETHeaderID
    IF @KeepLock = 1
        INSERT INTO PolicyLock (PolicyID, EmployeeID, LockTime) VALUES (@NewPolicyID, @EmployeeId, GETDATE())

    SELECT 1 AS Result, @NewPolicyID AS PolicyID, @NewPolTrackingID AS PolTrackingId, 'Saved.' AS Message
END
GO

-- A new version of a policy the employee holds locked: the policy takes the header's values, the
-- version its transaction and stored XSet; the lock is released unless kept. Result -1: locked by
-- another employee, 0: not locked, 1: saved.
CREATE PROCEDURE sPOL_UpdatePolicyHeader
    @Entity_AgencyID int, @EmployeeId int, @PolicyID int, @Prod_EmployeeID int, @CompanyNAICID int, @ContractID int,
    @CoProductCode varchar(10), @ProdSubCode varchar(10), @CSR_EmployeeID int, @PolicyNo varchar(25), @EffDt datetime,
    @ExpDt datetime, @Status varchar(3), @LOBSubCode varchar(6), @TrnEffTs datetime, @TrnStatus varchar(6), @InceptionDt datetime,
    @PolActivityStatus varchar(3), @Premium money, @PolFormat varchar(1), @PolActivityID int, @ActivityDesc varchar(255),
    @Client_ProfileID int, @KeepLock bit, @XSETHeaderID int,
    @Prod_EmployeeID2 int, @Prod_EmployeeID3 int, @Prod_EmployeeID4 int, @Prod_EmployeeID5 int,
    @Prod_LockInd2 bit, @Prod_LockInd3 bit, @Prod_LockInd4 bit, @Prod_LockInd5 bit,
    @Prod_Commission decimal(9,4), @Prod_Commission2 decimal(9,4), @Prod_Commission3 decimal(9,4), @Prod_Commission4 decimal(9,4),
    @Prod_Commission5 decimal(9,4), @Prod_CommType1 varchar(1), @Prod_CommType2 varchar(1), @Prod_CommType3 varchar(1),
    @Prod_CommType4 varchar(1), @Prod_CommType5 varchar(1), @Prod_CommLockInd1 bit, @Prod_CommLockInd2 bit,
    @Prod_CommLockInd3 bit, @Prod_CommLockInd4 bit, @Prod_CommLockInd5 bit,
    @ActBranchID int, @ActDivisionID int, @ActDepartmentID int, @POLDescriptionID int, @POLDescription varchar(80),
    @POLDescRenewalInd bit, @InceptionDtLock bit
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @LockEmployeeID int, @NewPolTrackingID int
    SELECT @LockEmployeeID = EmployeeID FROM PolicyLock WHERE PolicyID = @PolicyID
    IF @LockEmployeeID IS NULL
    BEGIN
        SELECT 0 AS Result, NULL AS PolTrackingId, 'The policy is not locked for the save.' AS Message
        RETURN
    END
    IF @LockEmployeeID <> @EmployeeId
    BEGIN
        SELECT -1 AS Result, NULL AS PolTrackingId, 'The policy is locked by ' + ISNULL((SELECT FullName FROM vSYS_Employee
            WHERE EmployeeID = @LockEmployeeID), 'another user') + '.' AS Message
        RETURN
    END

    INSERT INTO PolTracking (PolicyID, TrnTS, TrnEffTS, XSETHeaderID, TrnStatus, Premium, PolActivityID, PolActivityStatus,
        ActivityDesc, PolFormat, EmployeeID)
    VALUES (@PolicyID, GETDATE(), ISNULL(@TrnEffTs, GETDATE()), @XSETHeaderID, @TrnStatus, @Premium, @PolActivityID,
        @PolActivityStatus, @ActivityDesc, @PolFormat, @EmployeeId)
    SET @NewPolTrackingID = SCOPE_IDENTITY()
    UPDATE Policy SET PolTrackingID = @NewPolTrackingID, EntityID = @Entity_AgencyID, Client_ProfileID = @Client_ProfileID,
        Prod_EmployeeID = @Prod_EmployeeID, CompanyNAICID = @CompanyNAICID, ContractID = @ContractID, CoProductCode = @CoProductCode,
        ProdSubCode = @ProdSubCode, CSR_EmployeeID = @CSR_EmployeeID, PolicyNo = @PolicyNo, EffDt = @EffDt, ExpDt = @ExpDt,
        Status = @Status, LOBSubCode = @LOBSubCode, InceptionDt = @InceptionDt, Premium = @Premium,
        Prod_EmployeeID2 = @Prod_EmployeeID2, Prod_EmployeeID3 = @Prod_EmployeeID3, Prod_EmployeeID4 = @Prod_EmployeeID4,
        Prod_EmployeeID5 = @Prod_EmployeeID5, Prod_LockInd2 = ISNULL(@Prod_LockInd2, 0), Prod_LockInd3 = ISNULL(@Prod_LockInd3, 0),
        Prod_LockInd4 = ISNULL(@Prod_LockInd4, 0), Prod_LockInd5 = ISNULL(@Prod_LockInd5, 0), Prod_Commission = @Prod_Commission,
        Prod_Commission2 = @Prod_Commission2, Prod_Commission3 = @Prod_Commission3, Prod_Commission4 = @Prod_Commission4,
        Prod_Commission5 = @Prod_Commission5, Prod_CommType1 = @Prod_CommType1, Prod_CommType2 = @Prod_CommType2,
        Prod_CommType3 = @Prod_CommType3, Prod_CommType4 = @Prod_CommType4, Prod_CommType5 = @Prod_CommType5,
        Prod_CommLockInd1 = ISNULL(@Prod_CommLockInd1, 0), Prod_CommLockInd2 = ISNULL(@Prod_CommLockInd2, 0),
        Prod_CommLockInd3 = ISNULL(@Prod_CommLockInd3, 0), Prod_CommLockInd4 = ISNULL(@Prod_CommLockInd4, 0),
        Prod_CommLockInd5 = ISNULL(@Prod_CommLockInd5, 0), ActBranchID = @ActBranchID, ActDivisionID = @ActDivisionID,
        ActDepartmentID = @ActDepartmentID, POLDescriptionID = @POLDescriptionID, POLDescription = @POLDescription,
        POLDescRenewalInd = ISNULL(@POLDescRenewalInd, 0), InceptionDtLock = ISNULL(@InceptionDtLock, 0)
    WHERE PolicyID = @PolicyID
    UPDATE XSETHeader SET PolicyTrackingID = @NewPolTrackingID WHERE XSETHeaderID = @XSETHeaderID
    IF @KeepLock = 0
        DELETE FROM PolicyLock WHERE PolicyID = @PolicyID

    SELECT 1 AS Result, @NewPolTrackingID AS PolTrackingId, 'Saved.' AS Message
END
GO

-- Locks the policy for the employee (a lock the employee holds already stays). One row: the
-- policy's current header with LockFlag 1 and the lock (WIPID), or LockFlag 0 and who holds it;
-- no row for a policy that is not there.
CREATE PROCEDURE sPOL_PolicyLock
    @PolicyID int,
    @LockEmployeeID int,
    @SuppressResults int = 0
AS
BEGIN
    SET NOCOUNT ON
    IF NOT EXISTS (SELECT 1 FROM Policy WHERE PolicyID = @PolicyID AND DeletedInd = 0)
    BEGIN
        IF ISNULL(@SuppressResults, 0) = 0
            SELECT * FROM vPOL_Header WHERE 1 = 0
        RETURN
    END
    IF NOT EXISTS (SELECT 1 FROM PolicyLock WHERE PolicyID = @PolicyID)
        INSERT INTO PolicyLock (PolicyID, EmployeeID, LockTime) VALUES (@PolicyID, @LockEmployeeID, GETDATE())
    IF ISNULL(@SuppressResults, 0) = 0
        SELECT CAST(CASE WHEN L.EmployeeID = @LockEmployeeID THEN 1 ELSE 0 END AS smallint) AS LockFlag,
            CASE WHEN L.EmployeeID = @LockEmployeeID THEN 'Locked.'
                 ELSE 'The policy is locked by ' + ISNULL(E.FullName, 'another user') + '.' END AS LockResult,
            L.PolicyLockID AS WIPID, L.EmployeeID AS LockEmployeeID, E.FullName AS LockUser, L.LockTime, H.*
        FROM PolicyLock L
            JOIN Policy P ON P.PolicyID = L.PolicyID
            JOIN vPOL_Header H ON H.PolTrackingID = P.PolTrackingID
            LEFT JOIN vSYS_Employee E ON E.EmployeeID = L.EmployeeID
        WHERE L.PolicyID = @PolicyID
END
GO

CREATE PROCEDURE sPOL_CheckPolicyLock
    @PolicyID int,
    @PolicyLocked bit OUTPUT,
    @LockUser varchar(150) OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @PolicyLocked = 0
    SET @LockUser = NULL
    SELECT @PolicyLocked = 1, @LockUser = E.FullName
    FROM PolicyLock L LEFT JOIN vSYS_Employee E ON E.EmployeeID = L.EmployeeID
    WHERE L.PolicyID = @PolicyID
END
GO

-- Releases the employee's lock (any employee's with Override); Result 1 and the policy number, or
-- 0 and why not.
CREATE PROCEDURE sPOL_CancelPolicyLock
    @PolicyID int,
    @EmployeeID int,
    @Override int = 0
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @LockEmployeeID int
    SELECT @LockEmployeeID = EmployeeID FROM PolicyLock WHERE PolicyID = @PolicyID
    IF @LockEmployeeID IS NULL
        SELECT 0 AS Result, 'The policy is not locked.' AS Message
    ELSE IF @LockEmployeeID <> @EmployeeID AND ISNULL(@Override, 0) = 0
        SELECT 0 AS Result, 'The policy is locked by ' + ISNULL((SELECT FullName FROM vSYS_Employee WHERE EmployeeID = @LockEmployeeID),
            'another user') + '.' AS Message
    ELSE
    BEGIN
        DELETE FROM PolicyLock WHERE PolicyID = @PolicyID
        SELECT 1 AS Result, ISNULL(PolicyNo, '') AS Message FROM Policy WHERE PolicyID = @PolicyID
    END
END
GO

CREATE PROCEDURE sPol_ForceUnlock
    @PolicyID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM PolicyLock WHERE PolicyID = @PolicyID
END
GO

-- The versions of a policy, newest first.
CREATE PROCEDURE sPOL_GetPolicyHistory
    @PolicyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT T.PolTrackingID, T.PolicyID, T.TrnTS, T.TrnEffTS, T.TrnStatus, T.Premium, T.PolActivityID, T.PolActivityStatus,
        T.ActivityDesc, T.XSETHeaderID, T.EmployeeID, E.FullName AS EmployeeName
    FROM PolTracking T LEFT JOIN vSYS_Employee E ON E.EmployeeID = T.EmployeeID
    WHERE T.PolicyID = @PolicyID
    ORDER BY T.PolTrackingID DESC
END
GO

CREATE PROCEDURE sPOL_GetLatestPolTrackingID
    @PolicyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT PolTrackingID FROM Policy WHERE PolicyID = @PolicyID AND PolTrackingID IS NOT NULL
END
GO

-- The version saved before this one.
CREATE PROCEDURE sPOL_GetPolicyPriorVersion
    @PolTrackingID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 P.PolTrackingID FROM PolTracking T JOIN PolTracking P ON P.PolicyID = T.PolicyID AND P.PolTrackingID < T.PolTrackingID
    WHERE T.PolTrackingID = @PolTrackingID
    ORDER BY P.PolTrackingID DESC
END
GO

-- The earliest version saved before this one on the same day.
CREATE PROCEDURE sPOL_GetPolicyPriorDayVersion
    @PolTrackingID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 P.PolTrackingID FROM PolTracking T JOIN PolTracking P ON P.PolicyID = T.PolicyID AND P.PolTrackingID < T.PolTrackingID
    WHERE T.PolTrackingID = @PolTrackingID AND CONVERT(varchar(10), P.TrnTS, 112) = CONVERT(varchar(10), T.TrnTS, 112)
    ORDER BY P.PolTrackingID
END
GO

CREATE PROCEDURE sPOL_GetPolicyIDForPolTrackingID
    @PolTrackingID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT PolicyID FROM PolTracking WHERE PolTrackingID = @PolTrackingID
END
GO

CREATE PROCEDURE sPOL_GetPolicyXSetHeaderID
    @PolTrackingID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT XSETHeaderID AS XSetHeaderID FROM PolTracking WHERE PolTrackingID = @PolTrackingID AND XSETHeaderID IS NOT NULL
END
GO

-- The activity status of a version.
CREATE PROCEDURE sPOL_GetPolTrackingDetails
    @PolTrackingID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT PolTrackingID, PolicyID, TrnTS, TrnEffTS, TrnStatus, PolActivityID, PolActivityStatus, ActivityDesc, XSETHeaderID
    FROM PolTracking WHERE PolTrackingID = @PolTrackingID
END
GO

-- Sets the activity and its status on the policy's current version.
CREATE PROCEDURE sPOL_SetActivityStatus
    @PolicyID int,
    @ActivityID tinyint,
    @ActivityStatus varchar(3)
AS
BEGIN
    SET NOCOUNT ON
    UPDATE PolTracking SET PolActivityID = @ActivityID, PolActivityStatus = @ActivityStatus
    WHERE PolTrackingID = (SELECT PolTrackingID FROM Policy WHERE PolicyID = @PolicyID)
END
GO

-- The policy of the entity, company, number and effective date (and expiration date when given).
CREATE PROCEDURE sPOL_PolicyExists
    @Entity_AgencyID int,
    @CompanyNAICID int,
    @PolicyNo varchar(25),
    @EffDt datetime,
    @ExpDt datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT PolicyID, PolTrackingID FROM Policy
    WHERE EntityID = @Entity_AgencyID AND CompanyNAICID = @CompanyNAICID AND PolicyNo = @PolicyNo AND EffDt = @EffDt
      AND (@ExpDt IS NULL OR ExpDt = @ExpDt) AND DeletedInd = 0
    ORDER BY PolicyID DESC
END
GO

-- The policy of the number and effective date (and expiration date when given), of the NAIC
-- code's companies when asked; the newest first.
CREATE PROCEDURE sPOL_PolicyExistsByKeyFields
    @PolicyNo varchar(30),
    @NAICCode varchar(30),
    @EffDt datetime,
    @ExpDt datetime,
    @MatchNAICCode int
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 P.PolicyID, P.CompanyNAICID, P.EntityID FROM Policy P LEFT JOIN CompanyNAIC N ON N.CompanyNAICID = P.CompanyNAICID
    WHERE P.PolicyNo = @PolicyNo AND P.EffDt = @EffDt AND (@ExpDt IS NULL OR P.ExpDt = @ExpDt) AND P.DeletedInd = 0
      AND (ISNULL(@MatchNAICCode, 0) = 0 OR N.NAICCode = @NAICCode)
    ORDER BY P.PolicyID DESC
END
GO

-- Marks the policy deleted and releases its lock.
CREATE PROCEDURE sPOL_DeletePolicy
    @PolicyID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE Policy SET DeletedInd = 1, DeletedBy = @EmployeeID, DeletedDate = GETDATE() WHERE PolicyID = @PolicyID
    DELETE FROM PolicyLock WHERE PolicyID = @PolicyID
END
GO

-- What became of an object (a move, or with no destination a delete), by whom and when.
CREATE TABLE ObjectHistory (
    ObjectHistoryID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SourceObjectID int NOT NULL,
    SourceObjectTypeID int NOT NULL,
    DestObjectID int NULL,
    DestObjectTypeID int NULL,
    EmployeeID int NULL,
    HistoryDate datetime NOT NULL
)
GO

CREATE PROCEDURE sPOL_RecordHistory
    @SourceObjectId int,
    @SourceObjectTypeId int,
    @DestObjectId int,
    @DestObjectTypeId int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO ObjectHistory (SourceObjectID, SourceObjectTypeID, DestObjectID, DestObjectTypeID, EmployeeID, HistoryDate)
    VALUES (@SourceObjectId, @SourceObjectTypeId, @DestObjectId, @DestObjectTypeId, @EmployeeID, GETDATE())
END
GO
