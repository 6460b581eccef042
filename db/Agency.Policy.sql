-- ===== Policies: storing, reading, saving, copying, locking, history, configuration and code lists =====
-- Serves 008 PhxCompS CPolicy (object 12), 009 PhxPolenv CPolicy (CPolicy.vb and its partial files CPolicy.*.vb), CCodeList,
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
INSERT INTO PolConfig (ProcessName, LOBCd, AssociatedFileName) VALUES ('XSETSplit', 'AUTOP', 'AUTOP.SPL')
-- What CPrintAcord prints for the line in every state ('XX'): its form and its ID card (IDCD), each the
-- printing archive's one template (Global\Config\SISPRINT.SDB), a primary form of FormType 1.
INSERT INTO PolConfig (ProcessName, LOBCd, StateCd, AssociatedFileName, FormName, FormType, RowType) VALUES
    ('ACORDPRINT', 'AUTOP', 'XX', 'IDCARD.PDF', 'IDCARD', 1, 'P'), ('ACORDPRINT', 'IDCD', 'XX', 'IDCARD.PDF', 'IDCARD', 1, 'P')
-- The AL3 layouts of what a download holds besides policies (009 CCommissionImportLogic and
-- CCompanyMessageImportLogic): direct bill commission statements, and company messages (no line).
INSERT INTO PolConfig (ProcessName, LOBCd, AssociatedFileName) VALUES ('AL3DBillStruct', '', 'DBILL.AL3')
INSERT INTO PolConfig (ProcessName, LOBCd, AssociatedFileName) VALUES ('AL3Struct', '', 'MESSAGE.AL3')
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

-- The codes the forms print with (009 CPrintAcord adds the states to them by these names): each list
-- (SISCDName) with its codes as the system keeps them (SISCode).
CREATE PROCEDURE sPOL_LOBCodeList
    @LOBCode varchar(6),
    @StateCode char(2),
    @CompanyCode varchar(4) = NULL
AS
BEGIN
    SET NOCOUNT ON
    SELECT POLCodeID AS CodeId, CodeName AS SISCDName, Alias, LOBCd, StateCd, Code AS SISCode, Description, CompanyCd, SourceInd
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
    DELETE FROM XSETPackageInfo WHERE XSETHeaderID = @XSetHeaderID
    DELETE FROM XSETNameInfos WHERE XSETHeaderID = @XSetHeaderID
    DELETE FROM XSETNameInfo WHERE XSETHeaderID = @XSetHeaderID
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

CREATE PROCEDURE sXSET_NameInfos
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM XSETNameInfos WHERE XSETHeaderID = @XSETHeaderID ORDER BY XSETID
END
GO

CREATE PROCEDURE sXSET_NameInfo
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM XSETNameInfo WHERE XSETHeaderID = @XSETHeaderID ORDER BY XSETID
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

CREATE PROCEDURE sXSET_PackageInfo
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM XSETPackageInfo WHERE XSETHeaderID = @XSETHeaderID ORDER BY XSETID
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
    P.SubmissionDescription, P.CloseDt, P.SubmittedDt, P.PipelineInd, P.DetailsInd,
    P.Status AS StatusCode, CP.Name AS WritingCompanyName, CSR.FullName AS CSRName, E1.FullName AS ProdName,
    E2.FullName AS ProdName2, E3.FullName AS ProdName3, E4.FullName AS ProdName4, E5.FullName AS ProdName5
FROM Policy P
    JOIN PolTracking T ON T.PolicyID = P.PolicyID
    LEFT JOIN vSYS_Employee CSR ON CSR.EmployeeID = P.CSR_EmployeeID
    LEFT JOIN vSYS_Employee E1 ON E1.EmployeeID = P.Prod_EmployeeID
    LEFT JOIN vSYS_Employee E2 ON E2.EmployeeID = P.Prod_EmployeeID2
    LEFT JOIN vSYS_Employee E3 ON E3.EmployeeID = P.Prod_EmployeeID3
    LEFT JOIN vSYS_Employee E4 ON E4.EmployeeID = P.Prod_EmployeeID4
    LEFT JOIN vSYS_Employee E5 ON E5.EmployeeID = P.Prod_EmployeeID5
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
            CL.Prod_EmployeeID, H.Prod_EmployeeID2, H.Prod_EmployeeID3, H.Prod_EmployeeID4, H.Prod_EmployeeID5,
            H.Prod_LockInd2, H.Prod_LockInd3, H.Prod_LockInd4, H.Prod_LockInd5,
            H.Prod_Commission, H.Prod_Commission2, H.Prod_Commission3, H.Prod_Commission4, H.Prod_Commission5,
            H.Prod_CommType1, H.Prod_CommType2, H.Prod_CommType3, H.Prod_CommType4, H.Prod_CommType5,
            H.Prod_CommLockInd1, H.Prod_CommLockInd2, H.Prod_CommLockInd3, H.Prod_CommLockInd4, H.Prod_CommLockInd5,
            CL.CSR_EmployeeID, CL.BranchID AS ActBranchID, CL.DivisionID AS ActDivisionID, CL.DepartmentID AS ActDepartmentID,
            H.POLDescriptionID, H.POLDescription, H.POLDescRenewalInd, H.SubmissionID, H.SalesStageID, H.SubmissionDescriptionID,
            H.SubmissionDescription, H.CloseDt, H.SubmittedDt, H.PipelineInd, H.DetailsInd, H.StatusCode, H.WritingCompanyName,
            H.CSRName, H.ProdName, H.ProdName2, H.ProdName3, H.ProdName4, H.ProdName5
        FROM Profile C
            LEFT JOIN Client CL ON CL.ProfileID = C.ProfileID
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
        SELECT CAST(2 AS int) AS Result, @NewPolicyID AS PolicyID, PolTrackingID AS PolTrackingId, 'The policy exists already.' AS Message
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

    SELECT CAST(1 AS int) AS Result, @NewPolicyID AS PolicyID, @NewPolTrackingID AS PolTrackingId, 'Saved.' AS Message
END
GO

-- A new version of a policy the employee holds locked: the policy takes the header's values, the
-- version its transaction and stored XSet; the lock is released unless kept. Result -1: locked by
-- another employee, 0: not locked (both with the current version), 1: saved.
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
    SELECT @NewPolTrackingID = PolTrackingID FROM Policy WHERE PolicyID = @PolicyID
    IF @LockEmployeeID IS NULL
    BEGIN
        SELECT CAST(0 AS int) AS Result, @NewPolTrackingID AS PolTrackingId, 'The policy is not locked for the save.' AS Message
        RETURN
    END
    IF @LockEmployeeID <> @EmployeeId
    BEGIN
        SELECT CAST(-1 AS int) AS Result, @NewPolTrackingID AS PolTrackingId, 'The policy is locked by ' + ISNULL((SELECT FullName FROM vSYS_Employee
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

    SELECT CAST(1 AS int) AS Result, @NewPolTrackingID AS PolTrackingId, 'Saved.' AS Message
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
        SELECT CAST(0 AS int) AS Result, 'The policy is not locked.' AS Message
    ELSE IF @LockEmployeeID <> @EmployeeID AND ISNULL(@Override, 0) = 0
        SELECT CAST(0 AS int) AS Result, 'The policy is locked by ' + ISNULL((SELECT FullName FROM vSYS_Employee WHERE EmployeeID = @LockEmployeeID),
            'another user') + '.' AS Message
    ELSE
    BEGIN
        DELETE FROM PolicyLock WHERE PolicyID = @PolicyID
        SELECT CAST(1 AS int) AS Result, ISNULL(PolicyNo, '') AS Message FROM Policy WHERE PolicyID = @PolicyID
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

-- ===== Companies, groups, contracts and producers =====

-- "CompanyGroupID" in the results below is the group's profile (what the callers keep as the group).
CREATE PROCEDURE sPOL_GetCompanyGroup
    @ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT G.CompanyGroupID, G.ProfileID, G.CSETName, G.AllowPartialULInd AS ALLOWPARTIALULIND, P.Name AS GroupCompanyName
    FROM CompanyGroup G LEFT JOIN Profile P ON P.ProfileID = G.ProfileID
    WHERE G.ProfileID = @ProfileID
END
GO

CREATE PROCEDURE sPOL_GetCompanyGroupByCompanyNAICID
    @CompanyNAICID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT G.ProfileID FROM CompanyNAIC N JOIN CompanyGroup G ON G.CompanyGroupID = N.CompanyGroupID
    WHERE N.CompanyNAICID = @CompanyNAICID
END
GO

CREATE PROCEDURE sPOL_GetNAICCd
    @CompanyNAICID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT NAICCode AS NAICCd FROM CompanyNAIC WHERE CompanyNAICID = @CompanyNAICID
END
GO

-- The group of the code that has a company of the entity (or of every entity).
CREATE PROCEDURE sPOL_GetCompanyGroupID
    @SelectedEntityID int,
    @CompanyGroupCode varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 G.ProfileID AS CompanyGroupID FROM CompanyGroup G
    WHERE G.CSETName = @CompanyGroupCode
      AND EXISTS (SELECT 1 FROM CompanyNAIC N WHERE N.CompanyGroupID = G.CompanyGroupID AND (N.EntityID = @SelectedEntityID OR N.EntityID IS NULL))
    ORDER BY G.CompanyGroupID
END
GO

-- The companies of the entity, with their groups.
CREATE PROCEDURE sPOL_GetCompanyNAIC
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT N.CompanyNAICID, N.NAICCode, P.Name AS CompanyName, G.ProfileID AS Group_ProfileID, G.CSETName
    FROM CompanyNAIC N JOIN CompanyGroup G ON G.CompanyGroupID = N.CompanyGroupID LEFT JOIN Profile P ON P.ProfileID = N.ProfileID
    WHERE N.EntityID = @EntityID OR N.EntityID IS NULL
    ORDER BY N.CompanyNAICID
END
GO

-- The entity's company of the NAIC code in the group (a given company first).
CREATE PROCEDURE sPOL_NAICCompanyExists
    @EntityID int,
    @NAICCode varchar(10),
    @GroupProfileID int,
    @CompanyNAICID int = NULL
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 G.ProfileID AS GroupProfileId, N.CompanyNAICID AS CompanyNAICId, P.Name AS CompanyName, N.NAICCode, N.ProfileID
    FROM CompanyNAIC N JOIN CompanyGroup G ON G.CompanyGroupID = N.CompanyGroupID LEFT JOIN Profile P ON P.ProfileID = N.ProfileID
    WHERE N.NAICCode = @NAICCode AND (N.EntityID = @EntityID OR N.EntityID IS NULL)
      AND (ISNULL(@GroupProfileID, 0) = 0 OR G.ProfileID = @GroupProfileID)
    ORDER BY CASE WHEN N.CompanyNAICID = @CompanyNAICID THEN 0 ELSE 1 END, CASE WHEN N.EntityID IS NULL THEN 1 ELSE 0 END
END
GO

-- The company a download names: by NAIC code in the entity, in the contract's group when a
-- contract is known, else in the given group.
CREATE PROCEDURE sPOL_NAICCompany_DownloadInfo
    @EntityID int,
    @NAICCode varchar(10),
    @GroupProfileID int,
    @ContractID int,
    @IsImport bit
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @GroupID int
    SELECT @GroupID = CompanyGroupID FROM CompanyContractNo WHERE CompanyContractNoID = @ContractID
    IF @GroupID IS NULL SELECT @GroupID = CompanyGroupID FROM CompanyGroup WHERE ProfileID = @GroupProfileID
    SELECT TOP 1 N.ProfileID, G.ProfileID AS GroupProfileID, P.Name AS CompanyName, N.CompanyNAICID
    FROM CompanyNAIC N JOIN CompanyGroup G ON G.CompanyGroupID = N.CompanyGroupID LEFT JOIN Profile P ON P.ProfileID = N.ProfileID
    WHERE N.NAICCode = @NAICCode AND N.CompanyGroupID = @GroupID AND (N.EntityID = @EntityID OR N.EntityID IS NULL)
    ORDER BY CASE WHEN N.EntityID IS NULL THEN 1 ELSE 0 END
END
GO

-- A company of the NAIC code in the group for the entity (its profile named after the code).
CREATE PROCEDURE sPOL_CreateNewNAICCompany
    @EntityId int,
    @NAICCode varchar(10),
    @GroupProfileID int,
    @EmployeeId int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @ProfileID int
    INSERT INTO Profile (ProfileClassID, EntityID, Code, Name, CreatedBy, CreatedDate) VALUES (13, @EntityId, @NAICCode, @NAICCode, @EmployeeId, GETDATE())
    SET @ProfileID = SCOPE_IDENTITY()
    INSERT INTO CompanyNAIC (ProfileID, CompanyGroupID, NAICCode, EntityID)
    SELECT @ProfileID, CompanyGroupID, @NAICCode, @EntityId FROM CompanyGroup WHERE ProfileID = @GroupProfileID
    SELECT CAST(SCOPE_IDENTITY() AS int) AS CompanyNAICId
END
GO

-- The group's icons and name for the policy's company.
CREATE PROCEDURE sPOL_GetCompanyGroupIcon
    @PolicyId int
AS
BEGIN
    SET NOCOUNT ON
    SELECT G.ImagePath, G.TSImagePath, G.WebLink, GP.Name AS CompanyName
    FROM Policy P JOIN CompanyNAIC N ON N.CompanyNAICID = P.CompanyNAICID JOIN CompanyGroup G ON G.CompanyGroupID = N.CompanyGroupID
        LEFT JOIN Profile GP ON GP.ProfileID = G.ProfileID
    WHERE P.PolicyID = @PolicyId
END
GO

CREATE PROCEDURE sPOL_GetCompanyGroupCodeFromPolicyID
    @PolicyId int
AS
BEGIN
    SET NOCOUNT ON
    SELECT G.CSETName FROM Policy P JOIN CompanyNAIC N ON N.CompanyNAICID = P.CompanyNAICID
        JOIN CompanyGroup G ON G.CompanyGroupID = N.CompanyGroupID
    WHERE P.PolicyID = @PolicyId
END
GO

-- The contract of the number (and sub number) with the group or the NAIC code's group, the
-- entity's own first.
CREATE PROCEDURE sCMH_GetCompanyContractID
    @ContractNo varchar(20),
    @SubContractNo varchar(10),
    @NAICCode varchar(10),
    @CompanyGroupID int,
    @PolActivity int,
    @IsCompanyMessage int,
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 G.ProfileID AS CompanyGroupID, K.CompanyContractNoID
    FROM CompanyContractNo K JOIN CompanyGroup G ON G.CompanyGroupID = K.CompanyGroupID
    WHERE K.ContractNo = @ContractNo AND ISNULL(K.SubContractNo, '') = ISNULL(@SubContractNo, '')
      AND (G.ProfileID = @CompanyGroupID OR EXISTS (SELECT 1 FROM CompanyNAIC N WHERE N.CompanyGroupID = G.CompanyGroupID AND N.NAICCode = @NAICCode))
      AND (ISNULL(@EntityID, 0) = 0 OR K.EntityID = @EntityID OR K.EntityID IS NULL)
    ORDER BY CASE WHEN G.ProfileID = @CompanyGroupID THEN 0 ELSE 1 END, CASE WHEN K.EntityID IS NULL THEN 1 ELSE 0 END
END
GO

CREATE PROCEDURE sPOL_GetContractID
    @PolicyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT ISNULL(ContractID, 0) FROM Policy WHERE PolicyID = @PolicyID
END
GO

CREATE PROCEDURE sPOL_GetContractNo
    @PolicyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT K.ContractNo FROM Policy P JOIN CompanyContractNo K ON K.CompanyContractNoID = P.ContractID WHERE P.PolicyID = @PolicyID
END
GO

-- The branch and entity a download is booked in: the contract's, else the employee's.
CREATE PROCEDURE sPOL_GetAgencyBranchID
    @EmployeeID int,
    @ContractID int
AS
BEGIN
    SET NOCOUNT ON
    IF EXISTS (SELECT 1 FROM CompanyContractNo WHERE CompanyContractNoID = @ContractID AND EntityID IS NOT NULL)
        SELECT CAST(ISNULL(K.BranchID, (SELECT MIN(BranchID) FROM Branch WHERE EntityID = K.EntityID)) AS smallint) AS BranchID,
            CAST(K.EntityID AS smallint) AS EntityID
        FROM CompanyContractNo K WHERE K.CompanyContractNoID = @ContractID
    ELSE
        SELECT CAST(ISNULL(E.BranchID, (SELECT MIN(BranchID) FROM Branch WHERE EntityID = E.EntityID)) AS smallint) AS BranchID,
            CAST(E.EntityID AS smallint) AS EntityID
        FROM Employee E WHERE E.EmployeeID = @EmployeeID
END
GO

-- The entity, branch and group of a contract number (in the given group when one is given).
CREATE PROCEDURE sPOL_GetAgencyBranchIDWithContractNo
    @EmployeeID int,
    @CurrentCompanyGroupID int = NULL,
    @ContractNo varchar(20)
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 CAST(K.EntityID AS smallint) AS EntityID,
        CAST(ISNULL(K.BranchID, (SELECT MIN(BranchID) FROM Branch WHERE EntityID = K.EntityID)) AS smallint) AS BranchID,
        G.ProfileID AS CompanyGroupID
    FROM CompanyContractNo K JOIN CompanyGroup G ON G.CompanyGroupID = K.CompanyGroupID
    WHERE K.ContractNo = @ContractNo AND K.EntityID IS NOT NULL AND (ISNULL(@CurrentCompanyGroupID, 0) = 0 OR G.ProfileID = @CurrentCompanyGroupID)
    ORDER BY K.CompanyContractNoID
END
GO

-- The entity, branch and group of the newest policy of the number in the group.
CREATE PROCEDURE sPOL_GetEntityIDWithPolicyNo
    @PolicyNo varchar(25),
    @GroupCode varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 CAST(P.EntityID AS smallint) AS EntityID, CAST(P.BranchID AS smallint) AS BranchID, G.ProfileID AS CompanyGroupID
    FROM Policy P JOIN CompanyNAIC N ON N.CompanyNAICID = P.CompanyNAICID JOIN CompanyGroup G ON G.CompanyGroupID = N.CompanyGroupID
    WHERE P.PolicyNo = @PolicyNo AND G.CSETName = @GroupCode AND P.DeletedInd = 0
    ORDER BY P.PolicyID DESC
END
GO

-- The employee a producer sub code of the contract stands for; else the policy's producer.
CREATE PROCEDURE sPOL_GetProdEmployeeID
    @GroupProfileID int,
    @ContractID int,
    @ProdSubCode varchar(10),
    @PolicyID int = NULL
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @EmployeeID int
    SELECT TOP 1 @EmployeeID = C.Prod_EmployeeID FROM ContractProdCode C JOIN CompanyContractNo K ON K.CompanyContractNoID = C.CompanyContractNoID
        JOIN CompanyGroup G ON G.CompanyGroupID = K.CompanyGroupID
    WHERE C.CompanyContractNoID = @ContractID AND C.ProdSubCode = @ProdSubCode AND G.ProfileID = @GroupProfileID
    IF @EmployeeID IS NULL SELECT @EmployeeID = Prod_EmployeeID FROM Policy WHERE PolicyID = @PolicyID
    SELECT @EmployeeID AS Prod_EmployeeID
END
GO

-- The producer sub codes on the group's contracts and the employees they stand for.
CREATE PROCEDURE sPOL_PMGetContractProdCodes
    @GroupProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT K.CompanyContractNoID AS ContractID, K.ContractNo, C.ProdSubCode, C.Prod_EmployeeID, E.FullName AS ProducerName
    FROM CompanyContractNo K JOIN CompanyGroup G ON G.CompanyGroupID = K.CompanyGroupID
        JOIN ContractProdCode C ON C.CompanyContractNoID = K.CompanyContractNoID
        LEFT JOIN vSYS_Employee E ON E.EmployeeID = C.Prod_EmployeeID
    WHERE G.ProfileID = @GroupProfileID
    ORDER BY K.ContractNo, C.ProdSubCode
END
GO

-- The producer of a contract's sub code, recorded, then given to the clients that have the
-- group's policies of the contract and sub code; the count of clients changed.
CREATE PROCEDURE sPOL_PMUpdateClientProducerCodes
    @Group_ProfileID int,
    @ContractID int,
    @ProdSubcode varchar(10),
    @Prod_EmployeeID int
AS
BEGIN
    IF EXISTS (SELECT 1 FROM ContractProdCode WHERE CompanyContractNoID = @ContractID AND ProdSubCode = @ProdSubcode)
        UPDATE ContractProdCode SET Prod_EmployeeID = @Prod_EmployeeID WHERE CompanyContractNoID = @ContractID AND ProdSubCode = @ProdSubcode
    ELSE
        INSERT INTO ContractProdCode (CompanyContractNoID, ProdSubCode, Prod_EmployeeID) VALUES (@ContractID, @ProdSubcode, @Prod_EmployeeID)
    UPDATE Client SET Prod_EmployeeID = @Prod_EmployeeID
    WHERE ProfileID IN (SELECT P.Client_ProfileID FROM Policy P JOIN CompanyNAIC N ON N.CompanyNAICID = P.CompanyNAICID
        JOIN CompanyGroup G ON G.CompanyGroupID = N.CompanyGroupID
        WHERE P.ContractID = @ContractID AND P.ProdSubCode = @ProdSubcode AND G.ProfileID = @Group_ProfileID AND P.DeletedInd = 0)
END
GO

-- The producer given to the group's policies of the contract and sub code (with NoOverwrite only
-- where none is set); the count of policies changed.
CREATE PROCEDURE sPOL_PMUpdatePolicyProducerCodes
    @Group_ProfileID int,
    @ContractID int,
    @ProdSubcode varchar(10),
    @Prod_EmployeeID int,
    @NoOverwrite bit
AS
BEGIN
    UPDATE Policy SET Prod_EmployeeID = @Prod_EmployeeID
    WHERE ContractID = @ContractID AND ProdSubCode = @ProdSubcode AND DeletedInd = 0
      AND (@NoOverwrite = 0 OR Prod_EmployeeID IS NULL)
      AND CompanyNAICID IN (SELECT N.CompanyNAICID FROM CompanyNAIC N JOIN CompanyGroup G ON G.CompanyGroupID = N.CompanyGroupID
          WHERE G.ProfileID = @Group_ProfileID)
END
GO

-- Removes the clients made since the time that have no policy (unless only the work list is
-- to be cleared: there is none kept); the count removed.
CREATE PROCEDURE sPOL_PMPurgeEmptyClients
    @Timestamp datetime,
    @OnlyDeleteTempTable bit,
    @DeletedBy int
AS
BEGIN
    IF @OnlyDeleteTempTable = 1 RETURN
    DELETE FROM Profile
    WHERE ProfileClassID = 1 AND CreatedDate >= @Timestamp
      AND NOT EXISTS (SELECT 1 FROM Policy P WHERE P.Client_ProfileID = Profile.ProfileID)
    DELETE FROM Client WHERE NOT EXISTS (SELECT 1 FROM Profile P WHERE P.ProfileID = Client.ProfileID)
END
GO

CREATE PROCEDURE sPOL_GetClientProducerEmployeeID
    @Client_ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT Prod_EmployeeID FROM Client WHERE ProfileID = @Client_ProfileID AND Prod_EmployeeID IS NOT NULL
END
GO

CREATE PROCEDURE sPOL_GetClientCSREmployeeID
    @Client_ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT CSR_EmployeeID FROM Client WHERE ProfileID = @Client_ProfileID AND CSR_EmployeeID IS NOT NULL
END
GO

-- A producer's commission per entity, company, line and transaction (an empty column: any).
CREATE TABLE EmployeeCommission (
    EmployeeCommissionID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NULL,
    EmployeeID int NOT NULL,
    Company_ProfileID int NULL,
    PolLOBID int NULL,
    TrnStatus varchar(6) NULL,
    CommissionPct decimal(9,4) NOT NULL,
    CommType varchar(1) NULL
)
GO

-- The producer's commission that fits best: the most columns given, then the newest.
CREATE PROCEDURE sPOL_GetEmpCommission
    @EntityID int,
    @EmployeeID int,
    @Company_ProfileID int,
    @PolLOBID int,
    @TrnStatus varchar(6)
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 EmployeeID, CommissionPct, CommType, EntityID, Company_ProfileID, PolLOBID, TrnStatus
    FROM EmployeeCommission
    WHERE EmployeeID = @EmployeeID AND (EntityID IS NULL OR EntityID = @EntityID)
      AND (Company_ProfileID IS NULL OR Company_ProfileID = @Company_ProfileID) AND (PolLOBID IS NULL OR PolLOBID = @PolLOBID)
      AND (TrnStatus IS NULL OR TrnStatus = @TrnStatus)
    ORDER BY CASE WHEN EntityID IS NULL THEN 0 ELSE 1 END + CASE WHEN Company_ProfileID IS NULL THEN 0 ELSE 1 END
        + CASE WHEN PolLOBID IS NULL THEN 0 ELSE 1 END + CASE WHEN TrnStatus IS NULL THEN 0 ELSE 1 END DESC, EmployeeCommissionID DESC
END
GO

-- ===== Clients, the agency's entities and branches =====

-- A client of the entity with its address and phones; its ID.
CREATE PROCEDURE sPOL_CreateNewClient
    @EntityId int, @Code varchar(20), @EnableClientMatch bit, @FName varchar(100), @ActBranchID int, @ActDivisionID int,
    @ActDepartmentID int, @SortName varchar(100), @Addr1 varchar(100), @Addr2 varchar(100), @City varchar(50), @State varchar(2),
    @Zipcode varchar(10), @County varchar(50), @Phone1 varchar(20), @Phone1Ext varchar(10), @Phone2 varchar(20),
    @Phone2Ext varchar(10), @EmployeeId int, @Email varchar(100), @Fax varchar(20), @FaxExt varchar(10), @WebAddress varchar(100)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @ProfileID int
    INSERT INTO Profile (ProfileClassID, EntityID, Code, Name, SortName, Email, CreatedBy, CreatedDate)
    VALUES (1, @EntityId, NULLIF(@Code, ''), @FName, @SortName, NULLIF(@Email, ''), @EmployeeId, GETDATE())
    SET @ProfileID = SCOPE_IDENTITY()
    INSERT INTO Client (ProfileID, BranchID, DivisionID, DepartmentID, OpenDt)
    VALUES (@ProfileID, NULLIF(@ActBranchID, -1), NULLIF(@ActDivisionID, -1), NULLIF(@ActDepartmentID, -1), GETDATE())
    IF ISNULL(@Addr1, '') <> '' OR ISNULL(@City, '') <> ''
        INSERT INTO Address (ProfileID, Addr1, Addr2, City, State, ZipCode, County) VALUES (@ProfileID, @Addr1, @Addr2, @City, @State, @Zipcode, @County)
    IF ISNULL(@Phone1, '') <> '' INSERT INTO Phone (ProfileID, PhoneTypeID, Phone, Ext) VALUES (@ProfileID, 1, @Phone1, @Phone1Ext)
    IF ISNULL(@Phone2, '') <> '' INSERT INTO Phone (ProfileID, PhoneTypeID, Phone, Ext) VALUES (@ProfileID, 2, @Phone2, @Phone2Ext)
    IF ISNULL(@Fax, '') <> '' INSERT INTO Phone (ProfileID, PhoneTypeID, Phone, Ext) VALUES (@ProfileID, 3, @Fax, @FaxExt)
    SELECT @ProfileID AS ProfileID
END
GO

-- The entity's client of the code, else (with matching) of the name and first address line; 0 when
-- there is none.
CREATE PROCEDURE sPOL_MatchClient
    @EntityId int,
    @Code varchar(20),
    @FName varchar(100),
    @Addr1 varchar(100)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @ProfileID int
    SELECT TOP 1 @ProfileID = ProfileID FROM Profile WHERE ProfileClassID = 1 AND EntityID = @EntityId AND Code = @Code AND ISNULL(@Code, '') <> ''
    IF @ProfileID IS NULL
        SELECT TOP 1 @ProfileID = P.ProfileID FROM Profile P
        WHERE P.ProfileClassID = 1 AND P.EntityID = @EntityId AND P.Name = @FName
          AND (ISNULL(@Addr1, '') = '' OR EXISTS (SELECT 1 FROM Address A WHERE A.ProfileID = P.ProfileID AND A.Addr1 = @Addr1))
        ORDER BY P.ProfileID
    SELECT ISNULL(@ProfileID, 0) AS ProfileID
END
GO

-- The client a download names: the matching one when matching is on, else a new one.
CREATE PROCEDURE sPOL_FindClient
    @EntityId int, @Code varchar(20), @EnableClientMatch bit, @FName varchar(100), @SortName varchar(100), @Addr1 varchar(100),
    @Addr2 varchar(100), @City varchar(50), @State varchar(2), @Zipcode varchar(10), @County varchar(50), @Phone1 varchar(20),
    @Phone1Ext varchar(10), @Phone2 varchar(20), @Phone2Ext varchar(10), @EmployeeId int, @Email varchar(100), @Fax varchar(20),
    @FaxExt varchar(10), @WebAddress varchar(100), @Group_ProfileID int, @CompanyGroupCode varchar(20), @ContractNumber varchar(20),
    @InsuredName varchar(100), @TransactionType varchar(3), @PolicyNumber varchar(30), @FileName varchar(255), @EffDt varchar(20),
    @ExpDt varchar(20), @ErrorFile varchar(255), @LOBCode varchar(10), @PolicyID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @ProfileID int
    IF @EnableClientMatch = 1
    BEGIN
        SELECT TOP 1 @ProfileID = ProfileID FROM Profile WHERE ProfileClassID = 1 AND EntityID = @EntityId AND Code = @Code AND ISNULL(@Code, '') <> ''
        IF @ProfileID IS NULL
            SELECT TOP 1 @ProfileID = P.ProfileID FROM Profile P
            WHERE P.ProfileClassID = 1 AND P.EntityID = @EntityId AND P.Name = @FName
              AND (ISNULL(@Addr1, '') = '' OR EXISTS (SELECT 1 FROM Address A WHERE A.ProfileID = P.ProfileID AND A.Addr1 = @Addr1))
            ORDER BY P.ProfileID
    END
    IF @ProfileID IS NULL
    BEGIN
        INSERT INTO Profile (ProfileClassID, EntityID, Code, Name, SortName, Email, CreatedBy, CreatedDate)
        VALUES (1, @EntityId, NULLIF(@Code, ''), @FName, @SortName, NULLIF(@Email, ''), @EmployeeId, GETDATE())
        SET @ProfileID = SCOPE_IDENTITY()
        INSERT INTO Client (ProfileID, BranchID, DivisionID, DepartmentID, OpenDt)
        VALUES (@ProfileID, NULLIF(@ActBranchID, -1), NULLIF(@ActDivisionID, -1), NULLIF(@ActDepartmentID, -1), GETDATE())
        IF ISNULL(@Addr1, '') <> '' OR ISNULL(@City, '') <> ''
            INSERT INTO Address (ProfileID, Addr1, Addr2, City, State, ZipCode, County) VALUES (@ProfileID, @Addr1, @Addr2, @City, @State, @Zipcode, @County)
        IF ISNULL(@Phone1, '') <> '' INSERT INTO Phone (ProfileID, PhoneTypeID, Phone, Ext) VALUES (@ProfileID, 1, @Phone1, @Phone1Ext)
        IF ISNULL(@Phone2, '') <> '' INSERT INTO Phone (ProfileID, PhoneTypeID, Phone, Ext) VALUES (@ProfileID, 2, @Phone2, @Phone2Ext)
        IF ISNULL(@Fax, '') <> '' INSERT INTO Phone (ProfileID, PhoneTypeID, Phone, Ext) VALUES (@ProfileID, 3, @Fax, @FaxExt)
    END
    SELECT @ProfileID AS ProfileID
END
GO

-- Removes a client just made, with its address and phones.
CREATE PROCEDURE sPOL_RollbackCreateNewClient
    @ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM Address WHERE ProfileID = @ProfileID
    DELETE FROM Phone WHERE ProfileID = @ProfileID
    DELETE FROM Profile WHERE ProfileID = @ProfileID AND ProfileClassID = 1
END
GO

CREATE PROCEDURE sPOL_GetClientID
    @Code varchar(20)
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 ProfileID FROM Profile WHERE ProfileClassID = 1 AND Code = @Code ORDER BY ProfileID
END
GO

-- A profile's name parts (an organization's whole name is its first name).
CREATE PROCEDURE sPOL_GetProfileName
    @ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT COALESCE(FName, Name) AS FNAME, MName AS MNAME, LName AS LNAME, Prefix AS PREFIX, COALESCE(SortName, Name) AS SORTNAME
    FROM Profile WHERE ProfileID = @ProfileID
END
GO

CREATE PROCEDURE sPOL_GetTaxID
    @ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT TaxID FROM Profile WHERE ProfileID = @ProfileID
END
GO

-- A profile's name (whole, and in parts: an organization's whole name is its first name), first address,
-- phones (1 primary, 3 fax), e-mail and web address.
CREATE VIEW vPOL_ProfileData AS
SELECT P.ProfileID, COALESCE(P.Name, LTRIM(RTRIM(ISNULL(P.FName, '') + ' ' + ISNULL(P.LName, '')))) AS FullName,
    COALESCE(P.FName, P.Name) AS FName, P.MName, P.LName,
    A.Addr1, A.Addr2, A.City, A.State, A.ZipCode,
    (SELECT TOP 1 Phone FROM Phone H WHERE H.ProfileID = P.ProfileID AND ISNULL(H.PhoneTypeID, 1) <> 3 ORDER BY H.PhoneTypeID, H.PhoneID) AS PrimaryPhone,
    (SELECT TOP 1 Phone FROM Phone H WHERE H.ProfileID = P.ProfileID AND H.PhoneTypeID = 3 ORDER BY H.PhoneID) AS Fax,
    P.Email, (SELECT TOP 1 Phone FROM Phone H WHERE H.ProfileID = P.ProfileID AND H.Type = 'Web' ORDER BY H.PhoneID) AS Web
FROM Profile P LEFT JOIN Address A ON A.AddressID = (SELECT MIN(AddressID) FROM Address X WHERE X.ProfileID = P.ProfileID)
GO

CREATE PROCEDURE sPOL_GetProfileData
    @ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM vPOL_ProfileData WHERE ProfileID = @ProfileID
END
GO

CREATE PROCEDURE sPOL_GetEntityData
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT E.EntityID, D.* FROM Entity E JOIN vPOL_ProfileData D ON D.ProfileID = E.ProfileID WHERE E.EntityID = @EntityID
END
GO

CREATE PROCEDURE sPOL_GetDefaultBranchForEntity
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 CAST(BranchID AS smallint) AS BranchID FROM Branch WHERE EntityID = @EntityID ORDER BY BranchID
END
GO

-- The branch, division and department a client's business is booked in: the client's own, else
-- the entity's first branch and the first division and department.
CREATE PROCEDURE sSYS_GetDefaultBranch
    @EntityID int,
    @Client_ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT COALESCE((SELECT BranchID FROM Client WHERE ProfileID = @Client_ProfileID),
        (SELECT MIN(BranchID) FROM Branch WHERE EntityID = @EntityID)) AS ActBranchID
END
GO

CREATE PROCEDURE sSYS_GetDefaultDivision
    @EntityID int,
    @Client_ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT COALESCE((SELECT DivisionID FROM Client WHERE ProfileID = @Client_ProfileID), (SELECT MIN(DivisionID) FROM Division)) AS ActDivisionID
END
GO

CREATE PROCEDURE sSYS_GetDefaultDepartment
    @EntityID int,
    @Client_ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT COALESCE((SELECT DepartmentID FROM Client WHERE ProfileID = @Client_ProfileID), (SELECT MIN(DepartmentID) FROM Department)) AS ActDepartmentID
END
GO

-- The branch's name, address (both lines in one, as 009 CPrintAcord splits it for a form) and contacts,
-- and whether forms print it for the producer (DefaultInd).
CREATE PROCEDURE sPOL_GetBranchAddress
    @ActBranchID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT B.BranchID, B.EntityID, B.DefaultInd, D.FullName AS Name, LTRIM(RTRIM(ISNULL(D.Addr1, '') + ' ' + ISNULL(D.Addr2, ''))) AS Address,
        D.City, D.State AS StateCode, D.ZipCode, D.PrimaryPhone AS Phone, D.Fax, D.Email,
        (SELECT TOP 1 H.Phone FROM Phone H WHERE H.ProfileID = B.ProfileID AND H.Type = 'Web' ORDER BY H.PhoneID) AS Web
    FROM Branch B JOIN vPOL_ProfileData D ON D.ProfileID = B.ProfileID WHERE B.BranchID = @ActBranchID
END
GO

-- The branch a policy version is booked in (its activity branch, else its branch).
CREATE PROCEDURE sPOL_GetBranchSettings
    @PolTrackingID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT B.BranchID, B.EntityID, D.FullName AS BranchName, D.Addr1, D.Addr2, D.City, D.State, D.ZipCode, D.PrimaryPhone, D.Fax, D.Email
    FROM PolTracking T JOIN Policy P ON P.PolicyID = T.PolicyID JOIN Branch B ON B.BranchID = COALESCE(P.ActBranchID, P.BranchID)
        JOIN vPOL_ProfileData D ON D.ProfileID = B.ProfileID
    WHERE T.PolTrackingID = @PolTrackingID
END
GO

-- The agency's name and contact for the summary: the branch's when given, else the entity's.
CREATE PROCEDURE sADM_AgencyContact_GET
    @EntityID int,
    @ActBranchID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 D.FullName AS AgencyName, D.Addr1, D.Addr2, D.City, D.State, D.ZipCode, D.PrimaryPhone, D.Fax, D.Email
    FROM vPOL_ProfileData D
    WHERE D.ProfileID IN (SELECT ProfileID FROM Branch WHERE BranchID = @ActBranchID UNION SELECT ProfileID FROM Entity WHERE EntityID = @EntityID)
    ORDER BY CASE WHEN D.ProfileID = (SELECT ProfileID FROM Branch WHERE BranchID = @ActBranchID) THEN 0 ELSE 1 END
END
GO

CREATE PROCEDURE sADM_AgencyLogo_GET
    @EntityId int
AS
BEGIN
    SET NOCOUNT ON
    SELECT E.EntityID, E.LogoFileName AS ImagePath, P.Name AS AgencyName FROM Entity E LEFT JOIN Profile P ON P.ProfileID = E.ProfileID
    WHERE E.EntityID = @EntityId
END
GO

-- ===== Lists =====

-- The client's addresses.
CREATE PROCEDURE sPOL_ClientAddresslList
    @ClientID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT AddressID, ProfileID, AddressTypeID, Addr1, Addr2, City, State, ZipCode, County FROM Address
    WHERE ProfileID = @ClientID ORDER BY AddressID
END
GO

-- The contacts whose name starts with the search name.
CREATE PROCEDURE sPOL_ContactList
    @SearchName varchar(60)
AS
BEGIN
    SET NOCOUNT ON
    SELECT P.ProfileID, P.Code, P.Name, P.FName, P.LName, D.Addr1, D.City, D.State, D.ZipCode, D.PrimaryPhone
    FROM Profile P JOIN vPOL_ProfileData D ON D.ProfileID = P.ProfileID
    WHERE P.ProfileClassID IN (2, 8) AND P.Name LIKE ISNULL(@SearchName, '') + '%'
    ORDER BY P.Name
END
GO

-- The individuals of a client.
CREATE PROCEDURE sPOL_IndividualList
    @ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT P.ProfileID, P.ParentProfileID, P.Name, P.FName, P.MName, P.LName, P.Prefix, P.Email
    FROM Profile P WHERE P.ProfileClassID IN (3, 9) AND P.ParentProfileID = @ProfileID
    ORDER BY P.LName, P.FName
END
GO

-- Policies kept aside before they are saved (a client's quote in the making).
CREATE TABLE TmpPolicy (
    TmpPolicyID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Client_ProfileID int NULL,
    LOBCd varchar(10) NULL,
    PolicyNo varchar(25) NULL,
    EffDt datetime NULL,
    ExpDt datetime NULL,
    EmployeeID int NULL,
    CreatedDate datetime NULL
)
GO

CREATE PROCEDURE sPOL_SELECTTMPPOLICIES
AS
BEGIN
    SET NOCOUNT ON
    SELECT T.TmpPolicyID, T.Client_ProfileID, P.Name AS ClientName, T.LOBCd, T.PolicyNo, T.EffDt, T.ExpDt, T.EmployeeID, T.CreatedDate
    FROM TmpPolicy T LEFT JOIN Profile P ON P.ProfileID = T.Client_ProfileID
    ORDER BY T.TmpPolicyID
END
GO

-- The coverages a new policy of a line starts with, per state (NULL: any) and usage.
CREATE TABLE CoverageDefault (
    CoverageDefaultID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LOBCd varchar(5) NOT NULL,
    StateProvCd varchar(2) NULL,
    UsageType int NULL,
    CovCd varchar(10) NOT NULL,
    LimitAmt money NULL,
    DeductibleAmt money NULL
)
GO

CREATE PROCEDURE sPOL_CoverageDefault
    @LOBCd varchar(5),
    @StateProvCd varchar(2),
    @UsageType int
AS
BEGIN
    SET NOCOUNT ON
    SELECT CoverageDefaultID, LOBCd, StateProvCd, UsageType, CovCd, LimitAmt, DeductibleAmt FROM CoverageDefault
    WHERE LOBCd = @LOBCd AND (StateProvCd IS NULL OR StateProvCd = @StateProvCd) AND (UsageType IS NULL OR UsageType = @UsageType)
    ORDER BY CovCd
END
GO

-- The supplemental forms of a line, per state (NULL: any).
CREATE TABLE SupplementalForm (
    SupplementalFormID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LOBCd varchar(5) NOT NULL,
    StateProvCd varchar(2) NULL,
    FormName varchar(50) NOT NULL,
    FormDesc varchar(100) NULL
)
GO

CREATE PROCEDURE sPOL_SupplimentalForm
    @LOBCd varchar(5),
    @StateProvCd varchar(2)
AS
BEGIN
    SET NOCOUNT ON
    SELECT SupplementalFormID, LOBCd, StateProvCd, FormName, FormDesc FROM SupplementalForm
    WHERE LOBCd = @LOBCd AND (StateProvCd IS NULL OR StateProvCd = @StateProvCd)
    ORDER BY FormName
END
GO

-- A client's policies.
CREATE PROCEDURE sPOL_GetPolicyList
    @ProfileId int
AS
BEGIN
    SET NOCOUNT ON
    SELECT H.PolicyID, H.PolTrackingID, H.PolicyNo, L.LOBCd, L.LOBDescription, H.CompanyName, H.EffDt, H.ExpDt, H.Status, H.Premium
    FROM Policy P JOIN vPOL_Header H ON H.PolTrackingID = P.PolTrackingID LEFT JOIN PolLOB L ON L.PolLOBID = P.PolLOBID
    WHERE P.Client_ProfileID = @ProfileId AND P.DeletedInd = 0
    ORDER BY H.EffDt DESC, H.PolicyID DESC
END
GO

-- The client's policies of the number that take effect later.
CREATE PROCEDURE sPOL_GetFuturePolicyHeader
    @PolicyNo varchar(30),
    @Client_ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT H.* FROM Policy P JOIN vPOL_Header H ON H.PolTrackingID = P.PolTrackingID
    WHERE P.PolicyNo = @PolicyNo AND P.Client_ProfileID = @Client_ProfileID AND P.EffDt > GETDATE() AND P.DeletedInd = 0
    ORDER BY P.EffDt
END
GO

-- A new policy's header for a company group's download into a branch.
CREATE PROCEDURE sPOL_HeaderForCompanyGroup
    @BranchID int,
    @Group_ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT H.PolicyID, B.EntityID AS Entity_AgencyID, H.Term_PolicyID, B.BranchID AS Branch_AgencyID, BP.Name AS Branch_AgencyName,
        H.Status, H.Client_ProfileID, H.ClientID, H.CompanyNAICID, G.ProfileID AS Company, GP.Name AS CompanyName, H.PolLOBID,
        H.PolTrackingID, H.CanPurgeInd, H.PolState, H.EffDt, H.ExpDt, H.InceptionDt, H.InceptionDtLock, H.PolicyNo, H.LOBSubCode,
        H.CoProductCode, H.BillTypeCode, H.ContractID, H.ContractNo, H.ProdSubCode, H.Comments, H.TrnStatus, H.TrnEffTs,
        H.PrevTrnEffTS, H.Premium, H.PolActivityID, H.PolActivityStatus, H.ActivityDesc, H.XSETHeaderID, H.TrnTS,
        H.Prod_EmployeeID, H.Prod_EmployeeID2, H.Prod_EmployeeID3, H.Prod_EmployeeID4, H.Prod_EmployeeID5,
        H.Prod_LockInd2, H.Prod_LockInd3, H.Prod_LockInd4, H.Prod_LockInd5,
        H.Prod_Commission, H.Prod_Commission2, H.Prod_Commission3, H.Prod_Commission4, H.Prod_Commission5,
        H.Prod_CommType1, H.Prod_CommType2, H.Prod_CommType3, H.Prod_CommType4, H.Prod_CommType5,
        H.Prod_CommLockInd1, H.Prod_CommLockInd2, H.Prod_CommLockInd3, H.Prod_CommLockInd4, H.Prod_CommLockInd5,
        H.CSR_EmployeeID, B.BranchID AS ActBranchID, H.ActDivisionID, H.ActDepartmentID,
        H.POLDescriptionID, H.POLDescription, H.POLDescRenewalInd, H.SubmissionID, H.SalesStageID, H.SubmissionDescriptionID,
        H.SubmissionDescription, H.CloseDt, H.SubmittedDt, H.PipelineInd, H.DetailsInd, H.StatusCode, H.WritingCompanyName,
        H.CSRName, H.ProdName, H.ProdName2, H.ProdName3, H.ProdName4, H.ProdName5
    FROM Branch B
        LEFT JOIN vPOL_Header H ON 1 = 0
        LEFT JOIN Profile BP ON BP.ProfileID = B.ProfileID
        LEFT JOIN CompanyGroup G ON G.ProfileID = @Group_ProfileID
        LEFT JOIN Profile GP ON GP.ProfileID = G.ProfileID
    WHERE B.BranchID = @BranchID
END
GO

-- The XSet a list reads: by IDType P the policy's current version, C the claim's policy's, else
-- the ID is the stored XSet's header.
CREATE FUNCTION fPOL_XSetHeaderID (@ID int, @IDType char(1))
RETURNS int
AS
BEGIN
    RETURN CASE @IDType
        WHEN 'P' THEN (SELECT T.XSETHeaderID FROM Policy P JOIN PolTracking T ON T.PolTrackingID = P.PolTrackingID WHERE P.PolicyID = @ID)
        WHEN 'C' THEN (SELECT T.XSETHeaderID FROM PolClaim C JOIN PolTracking T ON T.PolTrackingID = C.PolTrackingID WHERE C.PolClaimID = @ID)
        ELSE @ID END
END
GO

CREATE PROCEDURE sPOL_GetLocationList
    @ID int,
    @IDType char(1)
AS
BEGIN
    SET NOCOUNT ON
    SELECT XSETHeaderID, XSETID, LocationNo, Addr1, City, StateCd, ZIPCd FROM XSETLocation
    WHERE XSETHeaderID = dbo.fPOL_XSetHeaderID(@ID, @IDType) ORDER BY LocationNo, XSETID
END
GO

CREATE PROCEDURE sPOL_GetAdditionalInterestList
    @ID int,
    @IDType char(1)
AS
BEGIN
    SET NOCOUNT ON
    SELECT XSETHeaderID, XSETID, NatureInterestCd, Name, Addr1, City, StateCd, ZIPCd, AccountNo FROM XSETAddlInterest
    WHERE XSETHeaderID = dbo.fPOL_XSetHeaderID(@ID, @IDType) ORDER BY XSETID
END
GO

-- The drivers of the policy's current version (of the claim's policy when no policy is given); one
-- driver when its XSet ID is given.
CREATE PROCEDURE sPOL_GetDriverInfo
    @XSetDriverID int,
    @ClaimID int,
    @PolicyID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @XSETHeaderID int
    SET @XSETHeaderID = CASE WHEN ISNULL(@PolicyID, 0) > 0 THEN dbo.fPOL_XSetHeaderID(@PolicyID, 'P') ELSE dbo.fPOL_XSetHeaderID(@ClaimID, 'C') END
    SELECT XSETHeaderID, XSETID, CompanyDrvNo, FName, LName, BirthDt, LicenseNo, LicenseStateCd FROM XSETDriver
    WHERE XSETHeaderID = @XSETHeaderID AND (ISNULL(@XSetDriverID, 0) = 0 OR XSETID = @XSetDriverID)
    ORDER BY CompanyDrvNo, XSETID
END
GO

-- The vehicles of a stored XSet (else of the policy's current version, else of the claim's
-- policy's); one vehicle when its XSet ID is given.
CREATE PROCEDURE sPOL_GetVehicleInfo
    @XSetVehicleID int,
    @ClaimID int,
    @PolicyID int,
    @XSetHeaderID int,
    @CertificateID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @HeaderID int
    SET @HeaderID = CASE WHEN ISNULL(@XSetHeaderID, 0) > 0 THEN @XSetHeaderID
        WHEN ISNULL(@PolicyID, 0) > 0 THEN dbo.fPOL_XSetHeaderID(@PolicyID, 'P') ELSE dbo.fPOL_XSetHeaderID(@ClaimID, 'C') END
    SELECT XSETHeaderID, XSETID, VehNo, ModelYear, Manufacturer, Model, VIN FROM XSETVehicle
    WHERE XSETHeaderID = @HeaderID AND (ISNULL(@XSetVehicleID, 0) = 0 OR XSETID = @XSetVehicleID)
    ORDER BY VehNo, XSETID
END
GO

-- The company's number of a driver of a stored XSet.
CREATE PROCEDURE sPOL_GetDriverNumber
    @XSETHeader varchar(20),
    @XSETID varchar(20)
AS
BEGIN
    SET NOCOUNT ON
    SELECT CompanyDrvNo FROM XSETDriver WHERE XSETHeaderID = CAST(@XSETHeader AS int) AND XSETID = CAST(@XSETID AS int)
END
GO

-- The accidents and violations of the drivers of a stored XSet.
CREATE PROCEDURE sPOL_GetAccidentViolations
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT D.CompanyDrvNo, D.FName, D.LName, A.AccidentViolationDt, A.AccidentViolationCd, A.AccidentViolationDesc
    FROM XSETAccidentViolation A JOIN XSETDriver D ON D.XSETHeaderID = A.XSETHeaderID AND D.XSETID = A.ParentXSETID
    WHERE A.XSETHeaderID = @XSETHeaderID
    ORDER BY D.CompanyDrvNo, A.AccidentViolationDt
END
GO

-- The hazards of each location of a stored XSet, and the schedule of all its hazards.
CREATE PROCEDURE sPOL_GetLocationHazards
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT L.LocationNo, L.Addr1, L.City, L.StateCd, L.ZIPCd, H.ClassCd, H.HazardDesc, H.ExposureAmt
    FROM XSETLocation L LEFT JOIN XSETHazard H ON H.XSETHeaderID = L.XSETHeaderID AND H.ParentXSETID = L.XSETID
    WHERE L.XSETHeaderID = @XSETHeaderID
    ORDER BY L.LocationNo, H.ClassCd
END
GO

CREATE PROCEDURE sPOL_GetScheduleOfHazards
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT H.ClassCd, H.HazardDesc, H.ExposureAmt, L.LocationNo
    FROM XSETHazard H JOIN XSETLocation L ON L.XSETHeaderID = H.XSETHeaderID AND L.XSETID = H.ParentXSETID
    WHERE H.XSETHeaderID = @XSETHeaderID
    ORDER BY H.ClassCd, L.LocationNo
END
GO

-- The internal remarks (type INT) of a stored XSet.
CREATE PROCEDURE sPOL_GetInternalRemarks
    @XSETHeaderID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT XSETID, RemarkText FROM XSETRemarks WHERE XSETHeaderID = @XSETHeaderID AND RemarkTypeCd = 'INT' ORDER BY XSETID
END
GO

-- A version's internal remarks copied to another version (only where it has none, unless forced).
CREATE PROCEDURE sPOL_CopyInternalRemarks
    @Old_PolTrackingID int,
    @New_PolTrackingID int,
    @ForceCopy bit
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @OldHeaderID int, @NewHeaderID int
    SELECT @OldHeaderID = XSETHeaderID FROM PolTracking WHERE PolTrackingID = @Old_PolTrackingID
    SELECT @NewHeaderID = XSETHeaderID FROM PolTracking WHERE PolTrackingID = @New_PolTrackingID
    IF @ForceCopy = 1
        DELETE FROM XSETRemarks WHERE XSETHeaderID = @NewHeaderID AND RemarkTypeCd = 'INT'
    IF NOT EXISTS (SELECT 1 FROM XSETRemarks WHERE XSETHeaderID = @NewHeaderID AND RemarkTypeCd = 'INT')
        INSERT INTO XSETRemarks (XSETHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, RemarkTypeCd, RemarkText)
        SELECT @NewHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, RemarkTypeCd, RemarkText
        FROM XSETRemarks WHERE XSETHeaderID = @OldHeaderID AND RemarkTypeCd = 'INT'
END
GO

-- The version's policy keeps the inception date of the term it continues, unless its own is locked.
CREATE PROCEDURE sPOL_CopyInceptionDt
    @PolTrackingID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE Policy SET InceptionDt = (SELECT T.InceptionDt FROM Policy T WHERE T.PolicyID = Policy.Term_PolicyID)
    WHERE PolicyID = (SELECT PolicyID FROM PolTracking WHERE PolTrackingID = @PolTrackingID) AND InceptionDtLock = 0
      AND EXISTS (SELECT 1 FROM Policy T WHERE T.PolicyID = Policy.Term_PolicyID AND T.InceptionDt IS NOT NULL)
END
GO

-- The XSet IDs of a line's rows in a stored package XSet (the rows of its policy row).
CREATE PROCEDURE sPOL_GetLOBXSetIDs
    @XSETHeaderID int,
    @LOB varchar(10)
AS
BEGIN
    SET NOCOUNT ON
    SELECT XSETID FROM XSETPolicyInfo WHERE XSETHeaderID = @XSETHeaderID AND LOBCd = @LOB
    UNION SELECT X.XSETID FROM XSETDriver X JOIN XSETPolicyInfo P ON P.XSETHeaderID = X.XSETHeaderID AND P.XSETID = X.PKGRefXSETID
        WHERE X.XSETHeaderID = @XSETHeaderID AND P.LOBCd = @LOB
    UNION SELECT X.XSETID FROM XSETVehicle X JOIN XSETPolicyInfo P ON P.XSETHeaderID = X.XSETHeaderID AND P.XSETID = X.PKGRefXSETID
        WHERE X.XSETHeaderID = @XSETHeaderID AND P.LOBCd = @LOB
    UNION SELECT X.XSETID FROM XSETLocation X JOIN XSETPolicyInfo P ON P.XSETHeaderID = X.XSETHeaderID AND P.XSETID = X.PKGRefXSETID
        WHERE X.XSETHeaderID = @XSETHeaderID AND P.LOBCd = @LOB
END
GO

-- ===== Documents, notes, claims, objects =====

-- The documents filed to the policy (of every kind that refers to a policy).
CREATE PROCEDURE sPOL_GetPolicyAttachments
    @PoilcyId int
AS
BEGIN
    SET NOCOUNT ON
    SELECT D.TFDocumentID, D.OwnerID, D.ObjectType, D.ObjectTypeID, D.VersionRefID, D.FileName, D.Ext, D.DocDesc, V.FiledDt, V.EmployeeID,
        D.TFCategoryID
    FROM TFDocument D LEFT JOIN vTF_Document V ON V.TFItemID = D.Curr_TFItemID
    WHERE D.ObjectTypeID = @PoilcyId AND D.ObjectType IN (3, 4, 5, 6, 7, 9, 10, 12)
    ORDER BY V.FiledDt DESC, D.TFDocumentID DESC
END
GO

CREATE PROCEDURE sPOL_GetClaimAttachments
    @ClaimId int
AS
BEGIN
    SET NOCOUNT ON
    SELECT D.TFDocumentID, D.OwnerID, D.ObjectType, D.ObjectTypeID, D.VersionRefID, D.FileName, D.Ext, D.DocDesc, V.FiledDt, V.EmployeeID,
        D.TFCategoryID
    FROM TFDocument D LEFT JOIN vTF_Document V ON V.TFItemID = D.Curr_TFItemID
    WHERE D.ObjectTypeID = @ClaimId AND D.ObjectType IN (2, 13)
    ORDER BY V.FiledDt DESC, D.TFDocumentID DESC
END
GO

-- The employees with a signature document.
CREATE PROCEDURE sPOL_GetEmployeeSignatureList
AS
BEGIN
    SET NOCOUNT ON
    SELECT E.EmployeeID, V.FullName, E.Signature_TFDocumentID FROM Employee E JOIN vSYS_Employee V ON V.EmployeeID = E.EmployeeID
    WHERE E.Signature_TFDocumentID IS NOT NULL ORDER BY V.FullName
END
GO

-- The signature document of the producer of a client ('C') or of a policy (else).
CREATE PROCEDURE sPOL_GetEmployeeSignatureTFID
    @ClientPolicyType varchar(10),
    @ID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT ISNULL(E.Signature_TFDocumentID, 0) FROM Employee E
    WHERE E.EmployeeID = CASE WHEN @ClientPolicyType = 'C' THEN (SELECT Prod_EmployeeID FROM Client WHERE ProfileID = @ID)
        ELSE (SELECT Prod_EmployeeID FROM Policy WHERE PolicyID = @ID) END
END
GO

CREATE PROCEDURE sPOL_GetNextClaimCode
AS
BEGIN
    SET NOCOUNT ON
    SELECT ISNULL(MAX(CAST(ClaimCode AS int)), 0) + 1 FROM PolClaim WHERE ISNUMERIC(ClaimCode) = 1
END
GO

-- The claim, with its driver and vehicle rows of the stored XSets, as the ACORD claim form's XML.
CREATE PROCEDURE sFORM_GetClaimInfo
    @ClaimID int,
    @DriverID int,
    @DriverHeaderID int,
    @VehicleID int,
    @VehicleHeaderID int,
    @Enterprise bit
AS
BEGIN
    SET NOCOUNT ON
    SELECT '<Claim><ClaimCode>' + ISNULL(K.ClaimCode, '') + '</ClaimCode><PolicyNo>' + ISNULL(P.PolicyNo, '')
        + '</PolicyNo><LossDt>' + ISNULL(CONVERT(varchar(10), K.LossDt, 101), '') + '</LossDt><Description>' + ISNULL(K.LossDesc, '')
        + '</Description><Driver>' + ISNULL((SELECT ISNULL(D.FName, '') + ' ' + ISNULL(D.LName, '') FROM XSETDriver D
            WHERE D.XSETHeaderID = @DriverHeaderID AND D.XSETID = @DriverID), '')
        + '</Driver><Vehicle>' + ISNULL((SELECT ISNULL(V.ModelYear, '') + ' ' + ISNULL(V.Manufacturer, '') + ' ' + ISNULL(V.Model, '')
            FROM XSETVehicle V WHERE V.XSETHeaderID = @VehicleHeaderID AND V.XSETID = @VehicleID), '')
        + '</Vehicle></Claim>' AS ClaimInfo
    FROM PolClaim K JOIN PolTracking T ON T.PolTrackingID = K.PolTrackingID JOIN Policy P ON P.PolicyID = T.PolicyID
    WHERE K.PolClaimID = @ClaimID
END
GO

-- The notes that refer to the policy.
CREATE PROCEDURE sPOL_GetPolicyNotes
    @PolicyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT NoteID FROM Note WHERE NoteTypeID = 16 AND RefID = @PolicyID ORDER BY NoteID
END
GO

-- A copy of the note that refers to another policy.
CREATE PROCEDURE sPOL_CopyNote
    @NoteID int,
    @PolicyID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @CopyID int
    INSERT INTO Note (EntityID, NoteTitleID, OwnerID, RefID, NoteTypeID, NoteSubType, SubTitle, AllowClearOnDownload, Added_EmployeeID, AddedTS)
    SELECT EntityID, NoteTitleID, (SELECT Client_ProfileID FROM Policy WHERE PolicyID = @PolicyID), @PolicyID, 16, NoteSubType, SubTitle,
        AllowClearOnDownload, Added_EmployeeID, AddedTS
    FROM Note WHERE NoteID = @NoteID
    SET @CopyID = SCOPE_IDENTITY()
    INSERT INTO NoteHistory (NoteID, Added_EmployeeID, NoteActionTypeID, Content, AddedTS)
    SELECT @CopyID, Added_EmployeeID, NoteActionTypeID, Content, AddedTS FROM NoteHistory WHERE NoteID = @NoteID
    INSERT INTO NoteAssignment (NoteID, Assigned_EmployeeID, AppointmentID, ReminderDesc, PriorityInd, AssignTS)
    SELECT @CopyID, Assigned_EmployeeID, AppointmentID, ReminderDesc, PriorityInd, AssignTS FROM NoteAssignment WHERE NoteID = @NoteID
END
GO

-- A download of the policy clears the reminders its notes allow it to.
CREATE PROCEDURE sNOTE_ClearReminderOnDownload
    @PolicyID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE NoteAssignment SET AppointmentID = NULL, ReminderDesc = NULL
    WHERE NoteID IN (SELECT NoteID FROM Note WHERE NoteTypeID = 16 AND RefID = @PolicyID AND AllowClearOnDownload = 1)
END
GO

-- A reminder note for a download manager that a download waits for its entity; its ID.
CREATE PROCEDURE sNOTE_SetDownloadManagerReminder
    @EmployeeID int,
    @CreatedBy int,
    @NoteID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO Note (SubTitle, Added_EmployeeID, AddedTS) VALUES ('Download Entity Assignment', @CreatedBy, GETUTCDATE())
    SET @NoteID = SCOPE_IDENTITY()
    INSERT INTO NoteHistory (NoteID, Added_EmployeeID, NoteActionTypeID, Content, AddedTS)
    VALUES (@NoteID, @CreatedBy, 6, 'A download waits to be assigned to an entity.', GETUTCDATE())
    INSERT INTO NoteAssignment (NoteID, Assigned_EmployeeID, ReminderDesc, AssignTS)
    VALUES (@NoteID, @EmployeeID, 'Download Entity Assignment', GETUTCDATE())
END
GO

CREATE PROCEDURE sSec_GetDownloadManager
AS
BEGIN
    SET NOCOUNT ON
    SELECT CAST(EmployeeID AS smallint) AS EmployeeID FROM Employee WHERE DownloadManagerInd = 1 ORDER BY EmployeeID
END
GO

-- Downloads that wait to be assigned to an entity (Download Entity Assignment).
CREATE TABLE MultipleEntityDownload (
    MultipleEntityDownloadID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Group_ProfileID int NULL,
    CompanyGroupCode varchar(20) NULL,
    ContractNumber varchar(15) NULL,
    InsuredName varchar(60) NULL,
    PolicyNumber varchar(30) NULL,
    FileName varchar(255) NOT NULL,
    EffectiveDate datetime NULL,
    ExpirationDate datetime NULL,
    ProducerSubCode varchar(30) NULL,
    SavedDate datetime NOT NULL
)
GO

-- The removals of waiting downloads that were logged, by whom.
CREATE TABLE MultipleEntityDownloadLog (
    MultipleEntityDownloadLogID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    FileName varchar(255) NOT NULL,
    EmployeeID int NULL,
    DeletedDate datetime NOT NULL
)
GO

CREATE PROCEDURE sPOL_SaveMultipleEntityDownload
    @Group_ProfileID int,
    @CompanyGroupCode varchar(20),
    @ContractNumber varchar(15),
    @InsuredName varchar(60),
    @PolicyNumber varchar(30),
    @FileName varchar(255),
    @EffectiveDate datetime,
    @ExpirationDate datetime,
    @ProducerSubCode varchar(30)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO MultipleEntityDownload (Group_ProfileID, CompanyGroupCode, ContractNumber, InsuredName, PolicyNumber, FileName,
        EffectiveDate, ExpirationDate, ProducerSubCode, SavedDate)
    VALUES (@Group_ProfileID, @CompanyGroupCode, @ContractNumber, @InsuredName, @PolicyNumber, @FileName, @EffectiveDate,
        @ExpirationDate, @ProducerSubCode, GETDATE())
    SELECT CAST(1 AS int) AS Success
END
GO

CREATE PROCEDURE sPOL_GetMultipleEntityDownload
AS
BEGIN
    SET NOCOUNT ON
    SELECT M.MultipleEntityDownloadID, M.Group_ProfileID, P.Name AS CompanyGroupName, M.CompanyGroupCode, M.ContractNumber,
        M.InsuredName, M.PolicyNumber, M.FileName, M.EffectiveDate, M.ExpirationDate, M.ProducerSubCode, M.SavedDate
    FROM MultipleEntityDownload M LEFT JOIN Profile P ON P.ProfileID = M.Group_ProfileID
    ORDER BY M.SavedDate, M.MultipleEntityDownloadID
END
GO

-- A waiting download removed (the removal logged when asked).
CREATE PROCEDURE sPOL_RemoveMultipleEntityDownload
    @FileName varchar(255),
    @LogDelete int = 0,
    @EmployeeID int = NULL
AS
BEGIN
    SET NOCOUNT ON
    IF ISNULL(@LogDelete, 0) = 1 AND EXISTS (SELECT 1 FROM MultipleEntityDownload WHERE FileName = @FileName)
        INSERT INTO MultipleEntityDownloadLog (FileName, EmployeeID, DeletedDate) VALUES (@FileName, @EmployeeID, GETDATE())
    DELETE FROM MultipleEntityDownload WHERE FileName = @FileName
END
GO

-- ===== Policy summary, forms, company unique data, status and code descriptions =====

-- A policy's summary as last built, per template; a new version of the policy drops it.
CREATE TABLE PolicySummary (
    PolicySummaryID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PolicyID int NOT NULL,
    TemplateName varchar(128) NOT NULL,
    SummaryData text NULL,
    SavedDate datetime NOT NULL
)
GO

CREATE PROCEDURE sPOL_GetPolicySummary
    @PolicyID int,
    @TemplateName varchar(128)
AS
BEGIN
    SET NOCOUNT ON
    SELECT S.SummaryData FROM PolicySummary S JOIN Policy P ON P.PolicyID = S.PolicyID
    WHERE S.PolicyID = @PolicyID AND S.TemplateName = ISNULL(@TemplateName, '')
      AND S.SavedDate >= (SELECT TrnTS FROM PolTracking WHERE PolTrackingID = P.PolTrackingID)
END
GO

CREATE PROCEDURE sPOL_SetPolicySummary
    @PolicyID int,
    @TemplateName varchar(128),
    @SummaryData text
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM PolicySummary WHERE PolicyID = @PolicyID AND TemplateName = ISNULL(@TemplateName, '')
    INSERT INTO PolicySummary (PolicyID, TemplateName, SummaryData, SavedDate) VALUES (@PolicyID, ISNULL(@TemplateName, ''), @SummaryData, GETDATE())
END
GO

-- The ACORD forms appended for a line in a state (NULL: any).
CREATE TABLE AppendedForm (
    AppendedFormID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LOBCd varchar(10) NOT NULL,
    StateCd varchar(2) NULL,
    FormName varchar(50) NOT NULL,
    FormDesc varchar(100) NULL
)
GO

CREATE PROCEDURE sPOL_GetAppendedForms
    @StateCode varchar(2),
    @LOBCode varchar(10),
    @PolicyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT AppendedFormID, LOBCd, StateCd, FormName, FormDesc, @PolicyID AS PolicyID FROM AppendedForm
    WHERE LOBCd = @LOBCode AND (StateCd IS NULL OR StateCd = @StateCode)
    ORDER BY FormName
END
GO

-- Company unique data: the file of a company's groups per state and line, and the groups' names.
CREATE TABLE CUFilePath (
    CUFilePathID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CompanyID varchar(20) NOT NULL,
    StateCd varchar(2) NULL,
    LOBCd varchar(6) NULL,
    FilePath varchar(255) NOT NULL
)
GO

CREATE PROCEDURE sPOL_GetCUFilePath
    @CompanyID varchar(20),
    @StateID char(2),
    @LOBID varchar(6)
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 FilePath FROM CUFilePath
    WHERE CompanyID = @CompanyID AND (StateCd IS NULL OR StateCd = @StateID) AND (LOBCd IS NULL OR LOBCd = @LOBID)
    ORDER BY CASE WHEN StateCd IS NULL THEN 1 ELSE 0 END, CASE WHEN LOBCd IS NULL THEN 1 ELSE 0 END
END
GO

CREATE TABLE CUGroup (
    CUGroupID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    GroupName varchar(50) NOT NULL,
    LongDescription varchar(255) NULL
)
GO

CREATE PROCEDURE sPOL_GetCUGroupLongDescription
    @GroupName varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    SELECT GroupName, LongDescription FROM CUGroup WHERE ISNULL(@GroupName, '') = '' OR GroupName = @GroupName ORDER BY GroupName
END
GO

-- The statuses (a policy's, a version's activity ...) by kind, with their descriptions.
CREATE TABLE POLStatus (
    POLStatusID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    StatusType int NOT NULL,
    Status varchar(10) NOT NULL,
    Description varchar(100) NOT NULL
)
GO

CREATE PROCEDURE sPOL_GetFullStatus
    @Status varchar(10),
    @StatusType int
AS
BEGIN
    SET NOCOUNT ON
    SELECT StatusType, Status, Description FROM POLStatus WHERE StatusType = @StatusType AND (ISNULL(@Status, '') = '' OR Status = @Status)
    ORDER BY Status
END
GO

-- The descriptions of codes of the code lists (POLCode): a coverage, an advanced option of a
-- coverage, a nature of interest, a payment plan, a billing method; the code itself when it has
-- none.
CREATE PROCEDURE sPOL_LookupCovDesc
    @CovCd varchar(30),
    @XSETHeaderID int = NULL
AS
BEGIN
    SET NOCOUNT ON
    -- A company's own code (UniqueCovCd, kept by 008 CTemplateManager) first.
    IF EXISTS (SELECT 1 FROM UniqueCovCd WHERE CovCd = @CovCd)
    BEGIN
        SELECT TOP 1 CovDesc AS Description FROM UniqueCovCd WHERE CovCd = @CovCd ORDER BY UniqueCovCdID
        RETURN
    END
    SELECT TOP 1 Description FROM POLCode WHERE CodeName = 'COVERAGE' AND Code = @CovCd
      AND (LOBCd IS NULL OR LOBCd = (SELECT LOB FROM XSETHeader WHERE XSETHeaderID = @XSETHeaderID) OR @XSETHeaderID IS NULL)
    ORDER BY CASE WHEN LOBCd IS NULL THEN 1 ELSE 0 END
END
GO

CREATE PROCEDURE sPOL_GetAdvOptionDesc
    @StateCd varchar(2),
    @CovCd varchar(30),
    @AdvOptCd varchar(30),
    @SISCdName varchar(30)
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 Description FROM POLCode
    WHERE CodeName = ISNULL(NULLIF(@SISCdName, ''), @CovCd) AND Code = @AdvOptCd AND (StateCd IS NULL OR StateCd = @StateCd)
    ORDER BY CASE WHEN StateCd IS NULL THEN 1 ELSE 0 END
END
GO

CREATE PROCEDURE sPOL_GetNatureOfInterest
    @Code varchar(30)
AS
BEGIN
    SET NOCOUNT ON
    SELECT ISNULL((SELECT TOP 1 Description FROM POLCode WHERE CodeName = 'NATUREINTEREST' AND Code = @Code), @Code) AS Description
END
GO

CREATE PROCEDURE sPOL_GetPaymentPlan
    @Code varchar(30)
AS
BEGIN
    SET NOCOUNT ON
    SELECT ISNULL((SELECT TOP 1 Description FROM POLCode WHERE CodeName = 'PAYMENTPLAN' AND Code = @Code), @Code) AS Description
END
GO

CREATE PROCEDURE sPOL_GetBillingMethod
    @Code varchar(30)
AS
BEGIN
    SET NOCOUNT ON
    SELECT ISNULL((SELECT TOP 1 Description FROM POLCode WHERE CodeName = 'BILLINGMETHOD' AND Code = @Code), @Code) AS Description
END
GO

-- The line and the company a header names, for the client to show.
CREATE PROCEDURE sPol_ResolveHeader
    @PolLOBID int,
    @CompanyNAICID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT L.PolLOBID, L.LOBCd, L.LOBDescription, T.LOBTypeCd, N.CompanyNAICID, N.NAICCode, CP.Name AS CompanyName,
        G.ProfileID AS Company, GP.Name AS CompanyGroupName, G.CSETName
    FROM PolLOB L JOIN PolLOBType T ON T.PolLOBTypeID = L.PolLOBTypeID
        LEFT JOIN CompanyNAIC N ON N.CompanyNAICID = @CompanyNAICID
        LEFT JOIN Profile CP ON CP.ProfileID = N.ProfileID
        LEFT JOIN CompanyGroup G ON G.CompanyGroupID = N.CompanyGroupID
        LEFT JOIN Profile GP ON GP.ProfileID = G.ProfileID
    WHERE L.PolLOBID = @PolLOBID
END
GO

-- ===== Copies into a package, matching a download =====

-- A monoline policy copied into a new package policy of the line: the policy with the new number,
-- dates, premium and company, and a copy of its current stored XSet (its policy row taking the
-- package's line and values); the new policy's ID.
CREATE PROCEDURE sPOL_ConvertToPackage
    @PolicyID int,
    @PolicyNo varchar(30),
    @EffDt datetime,
    @ExpDt datetime,
    @Premium money,
    @CompanyNAICID int,
    @EmployeeID int,
    @LOB varchar(5)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @OldHeaderID int, @NewHeaderID int, @NewPolicyID int, @NewPolTrackingID int
    SELECT @OldHeaderID = T.XSETHeaderID FROM Policy P JOIN PolTracking T ON T.PolTrackingID = P.PolTrackingID WHERE P.PolicyID = @PolicyID
    IF @OldHeaderID IS NULL RETURN

    INSERT INTO XSETHeader (CompanyID, ControllingStateCd, DatabaseKey, FileDateTime, LastXSETID, LOB, LOBType, NAICCode, SourceType,
        TransDTS, TransStatus, XSETVersion)
    SELECT CompanyID, ControllingStateCd, DatabaseKey, FileDateTime, LastXSETID, @LOB, LOBType, (SELECT NAICCode FROM CompanyNAIC
        WHERE CompanyNAICID = @CompanyNAICID), SourceType, TransDTS, TransStatus, XSETVersion
    FROM XSETHeader WHERE XSETHeaderID = @OldHeaderID
    SET @NewHeaderID = SCOPE_IDENTITY()
    INSERT INTO XSETPolicyInfo (XSETHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, PolicyNo, LOBCd, LOBSubCd, NAICCd, PolicyStatusCd, ProducerSubCd, ProdCd, InceptionDt, EffDt, ExpDt, BilMethodCd, PaymentPlanCd, CurTermAmt)
    SELECT @NewHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, PolicyNo, LOBCd, LOBSubCd, NAICCd, PolicyStatusCd, ProducerSubCd, ProdCd, InceptionDt, EffDt, ExpDt, BilMethodCd, PaymentPlanCd, CurTermAmt FROM XSETPolicyInfo WHERE XSETHeaderID = @OldHeaderID
    INSERT INTO XSETProducer (XSETHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, ContractNo, ProducerSubCd)
    SELECT @NewHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, ContractNo, ProducerSubCd FROM XSETProducer WHERE XSETHeaderID = @OldHeaderID
    INSERT INTO XSETInsured (XSETHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, InsuredCd, NameTcd, FName, MName, LName, TaxId)
    SELECT @NewHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, InsuredCd, NameTcd, FName, MName, LName, TaxId FROM XSETInsured WHERE XSETHeaderID = @OldHeaderID
    INSERT INTO XSETAddress (XSETHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, Addr1, Addr2, City, StateCd, ZIPCd, County)
    SELECT @NewHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, Addr1, Addr2, City, StateCd, ZIPCd, County FROM XSETAddress WHERE XSETHeaderID = @OldHeaderID
    INSERT INTO XSETCommunication (XSETHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, CommunicationTcd, CommunicationUseCd, URL, Extension)
    SELECT @NewHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, CommunicationTcd, CommunicationUseCd, URL, Extension FROM XSETCommunication WHERE XSETHeaderID = @OldHeaderID
    INSERT INTO XSETOtherOrPriorPolicy (XSETHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, PolicyNo, ExpDt, InsurerName)
    SELECT @NewHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, PolicyNo, ExpDt, InsurerName FROM XSETOtherOrPriorPolicy WHERE XSETHeaderID = @OldHeaderID
    INSERT INTO XSETDriver (XSETHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, CompanyDrvNo, FName, LName, BirthDt, LicenseNo, LicenseStateCd)
    SELECT @NewHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, CompanyDrvNo, FName, LName, BirthDt, LicenseNo, LicenseStateCd FROM XSETDriver WHERE XSETHeaderID = @OldHeaderID
    INSERT INTO XSETAccidentViolation (XSETHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, AccidentViolationDt, AccidentViolationCd, AccidentViolationDesc)
    SELECT @NewHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, AccidentViolationDt, AccidentViolationCd, AccidentViolationDesc FROM XSETAccidentViolation WHERE XSETHeaderID = @OldHeaderID
    INSERT INTO XSETVehicle (XSETHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, VehNo, ModelYear, Manufacturer, Model, VIN)
    SELECT @NewHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, VehNo, ModelYear, Manufacturer, Model, VIN FROM XSETVehicle WHERE XSETHeaderID = @OldHeaderID
    INSERT INTO XSETVehCoverage (XSETHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, CovCd, LimitAmt, DeductibleAmt, PremiumAmt)
    SELECT @NewHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, CovCd, LimitAmt, DeductibleAmt, PremiumAmt FROM XSETVehCoverage WHERE XSETHeaderID = @OldHeaderID
    INSERT INTO XSETLocation (XSETHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, LocationNo, Addr1, City, StateCd, ZIPCd)
    SELECT @NewHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, LocationNo, Addr1, City, StateCd, ZIPCd FROM XSETLocation WHERE XSETHeaderID = @OldHeaderID
    INSERT INTO XSETHazard (XSETHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, ClassCd, HazardDesc, ExposureAmt)
    SELECT @NewHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, ClassCd, HazardDesc, ExposureAmt FROM XSETHazard WHERE XSETHeaderID = @OldHeaderID
    INSERT INTO XSETAddlInterest (XSETHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, NatureInterestCd, Name, Addr1, City, StateCd, ZIPCd, AccountNo)
    SELECT @NewHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, NatureInterestCd, Name, Addr1, City, StateCd, ZIPCd, AccountNo FROM XSETAddlInterest WHERE XSETHeaderID = @OldHeaderID
    INSERT INTO XSETRemarks (XSETHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, RemarkTypeCd, RemarkText)
    SELECT @NewHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, RemarkTypeCd, RemarkText FROM XSETRemarks WHERE XSETHeaderID = @OldHeaderID
    INSERT INTO XSETPackageInfo (XSETHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, LOBCd)
    SELECT @NewHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, LOBCd FROM XSETPackageInfo WHERE XSETHeaderID = @OldHeaderID
    INSERT INTO XSETIdRef (XSETHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, IDNodeName, IDXSetID, IDRefNodeName, IDRefXSetID)
    SELECT @NewHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, IDNodeName, IDXSetID, IDRefNodeName, IDRefXSetID FROM XSETIdRef WHERE XSETHeaderID = @OldHeaderID
    INSERT INTO XSETCompanyUnique (XSETHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, GroupName, RawData)
    SELECT @NewHeaderID, XSETID, ParentXSETID, RefXSETID, PKGRefXSETID, LinkInd, GroupName, RawData FROM XSETCompanyUnique WHERE XSETHeaderID = @OldHeaderID
    UPDATE XSETPolicyInfo SET LOBCd = @LOB, PolicyNo = @PolicyNo, EffDt = @EffDt, ExpDt = @ExpDt, CurTermAmt = @Premium,
        NAICCd = (SELECT NAICCode FROM CompanyNAIC WHERE CompanyNAICID = @CompanyNAICID)
    WHERE XSETHeaderID = @NewHeaderID

    INSERT INTO Policy (Client_ProfileID, EntityID, BranchID, PolLOBID, CompanyNAICID, PolicyNo, POLState, EffDt, ExpDt, Premium,
        Prod_EmployeeID, CSR_EmployeeID, Status, InceptionDt, LOBSubCode, ContractID, CoProductCode, ProdSubCode, BillTypeCode,
        ActBranchID, ActDivisionID, ActDepartmentID)
    SELECT Client_ProfileID, EntityID, BranchID, (SELECT PolLOBID FROM PolLOB WHERE LOBCd = @LOB), @CompanyNAICID, @PolicyNo, POLState,
        @EffDt, @ExpDt, @Premium, Prod_EmployeeID, CSR_EmployeeID, Status, InceptionDt, LOBSubCode, ContractID, CoProductCode,
        ProdSubCode, BillTypeCode, ActBranchID, ActDivisionID, ActDepartmentID
    FROM Policy WHERE PolicyID = @PolicyID
    SET @NewPolicyID = SCOPE_IDENTITY()
    INSERT INTO PolTracking (PolicyID, TrnTS, TrnEffTS, XSETHeaderID, TrnStatus, Premium, PolActivityID, ActivityDesc, PolFormat, EmployeeID)
    VALUES (@NewPolicyID, GETDATE(), @EffDt, @NewHeaderID, 'NBS', @Premium, 2, 'Copied into a package', 'P', @EmployeeID)
    SET @NewPolTrackingID = SCOPE_IDENTITY()
    UPDATE Policy SET PolTrackingID = @NewPolTrackingID WHERE PolicyID = @NewPolicyID
    UPDATE XSETHeader SET PolicyTrackingID = @NewPolTrackingID WHERE XSETHeaderID = @NewHeaderID
    SELECT @NewPolicyID AS PolicyID
END
GO

-- The policy a download matches (its client with it): the entity's policy of the company, number
-- and effective date (1 exact); else the term it renews, by the prior number and expiration (2
-- previous term); with smart matching, the company's newest policy of the number (4); else no
-- policy, and the client of the insured's code or name and address when there is one (0).
CREATE PROCEDURE sPOL_FindAlternateMatch
    @EntityID int,
    @PolicyNumber varchar(30),
    @CompanyNAICID int,
    @EffectiveDate datetime,
    @TransactionType varchar(3),
    @InsuredClientID varchar(20),
    @ProductCode varchar(10),
    @InsuredName varchar(100),
    @InsuredAddr1 varchar(100),
    @PreviousPolicyNumber varchar(30),
    @PreviousExpirationDate datetime,
    @LOBCode varchar(10),
    @SmartMatch bit,
    @EnableDPA bit,
    @DPAErrorFile varchar(255)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @PolicyID int, @MatchType int, @ClientID int
    SELECT TOP 1 @PolicyID = PolicyID, @ClientID = Client_ProfileID, @MatchType = 1 FROM Policy
    WHERE EntityID = @EntityID AND CompanyNAICID = @CompanyNAICID AND PolicyNo = @PolicyNumber AND EffDt = @EffectiveDate AND DeletedInd = 0
    ORDER BY PolicyID DESC
    IF @PolicyID IS NULL AND ISNULL(@PreviousPolicyNumber, '') <> ''
        SELECT TOP 1 @PolicyID = PolicyID, @ClientID = Client_ProfileID, @MatchType = 2 FROM Policy
        WHERE EntityID = @EntityID AND PolicyNo = @PreviousPolicyNumber AND (@PreviousExpirationDate IS NULL OR ExpDt = @PreviousExpirationDate)
          AND DeletedInd = 0
        ORDER BY PolicyID DESC
    IF @PolicyID IS NULL AND @SmartMatch = 1
        SELECT TOP 1 @PolicyID = PolicyID, @ClientID = Client_ProfileID, @MatchType = 4 FROM Policy
        WHERE EntityID = @EntityID AND CompanyNAICID = @CompanyNAICID AND PolicyNo = @PolicyNumber AND DeletedInd = 0
        ORDER BY EffDt DESC, PolicyID DESC
    IF @PolicyID IS NULL
    BEGIN
        SELECT TOP 1 @ClientID = P.ProfileID FROM Profile P
        WHERE P.ProfileClassID = 1 AND P.EntityID = @EntityID
          AND ((ISNULL(@InsuredClientID, '') <> '' AND P.Code = @InsuredClientID)
            OR (P.Name = @InsuredName AND (ISNULL(@InsuredAddr1, '') = '' OR EXISTS (SELECT 1 FROM Address A WHERE A.ProfileID = P.ProfileID AND A.Addr1 = @InsuredAddr1))))
        ORDER BY P.ProfileID
        IF @ClientID IS NULL RETURN
        SET @MatchType = 0
    END
    SELECT ISNULL(@PolicyID, 0) AS PolicyId, @ClientID AS ClientId, @MatchType AS MatchType, '' AS UpdateStatus
END
GO

-- ===== The AL3 message around a policy's groups (009 CAL3: "sPOL_Get" + the group's name) =====
-- Each row's fields, run together, are the group's data after its name, length and version.

-- Message header: the agency (entity code), the company group, the date and time; the version
-- (1MHG06) is the caller's.
CREATE PROCEDURE sPOL_Get1MHG
    @PolicyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT LEFT(ISNULL(EP.Code, '') + SPACE(10), 10) AS [1MHG01], LEFT(ISNULL(G.CSETName, '') + SPACE(10), 10) AS [1MHG02],
        CONVERT(varchar(8), GETDATE(), 112) AS [1MHG03], REPLACE(CONVERT(varchar(8), GETDATE(), 108), ':', '') AS [1MHG04],
        SPACE(10) AS [1MHG05], SPACE(4) AS [1MHG06]
    FROM Policy P LEFT JOIN Entity E ON E.EntityID = P.EntityID LEFT JOIN Profile EP ON EP.ProfileID = E.ProfileID
        LEFT JOIN CompanyNAIC N ON N.CompanyNAICID = P.CompanyNAICID LEFT JOIN CompanyGroup G ON G.CompanyGroupID = N.CompanyGroupID
    WHERE P.PolicyID = @PolicyID
END
GO

-- Transaction header: the policy number, the transaction's effective date and the company's NAIC code.
CREATE PROCEDURE sPOL_Get2TRG
    @PolicyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT SPACE(20) AS [2TRG01], SPACE(3) AS [2TRG02], LEFT(ISNULL(P.PolicyNo, '') + SPACE(25), 25) AS [2TRG03],
        ISNULL(CONVERT(varchar(8), T.TrnEffTS, 112), SPACE(8)) AS [2TRG04], LEFT(ISNULL(N.NAICCode, '') + SPACE(10), 10) AS [2TRG05]
    FROM Policy P LEFT JOIN PolTracking T ON T.PolTrackingID = P.PolTrackingID LEFT JOIN CompanyNAIC N ON N.CompanyNAICID = P.CompanyNAICID
    WHERE P.PolicyID = @PolicyID
END
GO

-- Transaction agency: the contract and the producer sub code.
CREATE PROCEDURE sPOL_Get2TAG
    @PolicyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT LEFT(ISNULL(K.ContractNo, '') + SPACE(20), 20) AS [2TAG01], LEFT(ISNULL(P.ProdSubCode, '') + SPACE(10), 10) AS [2TAG02]
    FROM Policy P LEFT JOIN CompanyContractNo K ON K.CompanyContractNoID = P.ContractID WHERE P.PolicyID = @PolicyID
END
GO

-- Agency contact information: the agency's name and telephone.
CREATE PROCEDURE sPOL_Get2ACI
    @PolicyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT LEFT(ISNULL(D.FullName, '') + SPACE(60), 60) AS [2ACI01], LEFT(ISNULL(D.PrimaryPhone, '') + SPACE(20), 20) AS [2ACI02]
    FROM Policy P LEFT JOIN Entity E ON E.EntityID = P.EntityID LEFT JOIN vPOL_ProfileData D ON D.ProfileID = E.ProfileID
    WHERE P.PolicyID = @PolicyID
END
GO

-- Message trailer: the count kind (0 lines, 1 characters), then the agency and company group codes
-- and the date.
CREATE PROCEDURE sPOL_Get3MTG
    @PolicyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT 0 AS [3MTG01], LEFT(ISNULL(EP.Code, '') + SPACE(10), 10) AS [3MTG02], LEFT(ISNULL(G.CSETName, '') + SPACE(10), 10) AS [3MTG03],
        CONVERT(varchar(8), GETDATE(), 112) AS [3MTG04]
    FROM Policy P LEFT JOIN Entity E ON E.EntityID = P.EntityID LEFT JOIN Profile EP ON EP.ProfileID = E.ProfileID
        LEFT JOIN CompanyNAIC N ON N.CompanyNAICID = P.CompanyNAICID LEFT JOIN CompanyGroup G ON G.CompanyGroupID = N.CompanyGroupID
    WHERE P.PolicyID = @PolicyID
END
GO
