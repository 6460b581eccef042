-- ===== BEGIN 001 PhxLibS / the start: agency database (version, enterprise, licence slots, login, activity) =====
-- The database of one agency (any catalog other than PHXSYS). Times are stored in UTC.

-- The database version; sSYS_GetDatabaseVersion must answer the server assembly's version
-- (PhxLibS 1.0.0.0: Major 1, Minor 0, Build = the fourth part, 0).
CREATE TABLE SYSVersion (
    Major int NOT NULL,
    Minor int NOT NULL,
    Build int NOT NULL
)
GO

INSERT INTO SYSVersion (Major, Minor, Build) VALUES (1, 0, 0)
GO

CREATE PROCEDURE sSYS_GetDatabaseVersion
AS
BEGIN
    SET NOCOUNT ON
    SELECT Major, Minor, Build FROM SYSVersion
END
GO

-- The agency's own settings: the passwords and keys a station registers with, and the folder its
-- files live in.
CREATE TABLE Enterprise (
    EnterpriseID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AdminPWD varchar(50) NULL,
    InstallPWD varchar(50) NULL,
    CDKey varchar(50) NULL,
    LicenseKey varchar(50) NULL,
    DefaultHomePath varchar(255) NULL,
    ProfileID int NULL
)
GO

-- The licence slots: one row per slot a station holds (StationCode) or roams into (RoamingStationCode).
CREATE TABLE LICKEY (
    LicKeyID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SlotNo smallint NOT NULL,
    StationCode varchar(50) NULL,
    RoamingStationCode varchar(50) NULL,
    MachineName varchar(50) NULL,
    RoamingName varchar(50) NULL,
    Value varchar(50) NULL
)
GO

-- Users. Password holds the hash the client also makes of the user's password.
CREATE TABLE Employee (
    EmployeeID smallint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UserName varchar(50) NOT NULL,
    Password varchar(50) NULL,
    ProfileID int NULL,
    EntityID int NULL,
    BranchID int NULL,
    Signature_TFDocumentID int NULL,
    -- Told when a download cannot be placed in an entity.
    DownloadManagerInd bit NOT NULL DEFAULT 0
)
GO


-- Returns the user's ID and password hash, or no row for an unknown user.
CREATE PROCEDURE sSYS_Login
    @UserName varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    SELECT EmployeeID, Password FROM Employee WHERE UserName = @UserName
END
GO

-- One row per request answered for a session of this agency.
CREATE TABLE zSYS_Activity (
    ActivityID bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AgencyID int NOT NULL,
    RequestSize int NOT NULL,
    ResponseSize int NOT NULL,
    ResponseTime int NOT NULL,
    IsLoginRequest smallint NOT NULL,
    Status smallint NOT NULL,
    EmployeeID smallint NOT NULL,
    ObjectType tinyint NOT NULL,
    MethodType tinyint NOT NULL,
    RequestParams varchar(200) NULL,
    ActivityTime datetime NOT NULL
)
GO

CREATE PROCEDURE sSYS_LogActivity
    @AgencyID int,
    @RequestSize int,
    @ResponseSize int,
    @ResponseTime int,
    @IsLoginRequest smallint,
    @Status smallint,
    @EmployeeID smallint,
    @ObjectType tinyint,
    @MethodType tinyint,
    @RequestParams varchar(200)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO zSYS_Activity (AgencyID, RequestSize, ResponseSize, ResponseTime, IsLoginRequest, Status, EmployeeID,
        ObjectType, MethodType, RequestParams, ActivityTime)
    VALUES (@AgencyID, @RequestSize, @ResponseSize, @ResponseTime, @IsLoginRequest, @Status, @EmployeeID,
        @ObjectType, @MethodType, @RequestParams, GETUTCDATE())
END
GO
-- ===== END 001 PhxLibS / the start =====
-- ===== BEGIN shared tables: the parties, the agency's structure and the policies =====
-- Used by several areas; each area adds the columns its procedures need to these definitions.

-- Every party is a Profile: ProfileClassID is 008 CProfile's enumProfileClassType (1 client, 2 contact,
-- 3 individual, 4 vendor, 5 bank, 6 company group, 7 employee, 8 contact individual, 9 client individual,
-- 10 branch, 11 entity, 12 enterprise, 13 company NAIC, 14 sub-contact); ProfileTypeID one of the class's
-- types (ProfileType). An individual, contact or sub-contact names its client in ParentProfileID.
CREATE TABLE ProfileType (
    ProfileTypeID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProfileClassID int NOT NULL,
    Description varchar(50) NOT NULL
)
GO

CREATE TABLE Profile (
    ProfileID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProfileClassID int NOT NULL,
    ProfileTypeID int NULL,
    ParentProfileID int NULL,
    EntityID int NULL,
    Code varchar(20) NULL,
    Name varchar(100) NULL,
    FName varchar(50) NULL,
    MName varchar(50) NULL,
    LName varchar(50) NULL,
    Email varchar(100) NULL,
    Prefix varchar(10) NULL,
    SortName varchar(100) NULL,
    TaxID varchar(20) NULL,
    -- A client's producer and service representative, and the branch, division and department
    -- its business is booked in.
    Prod_EmployeeID int NULL,
    CSR_EmployeeID int NULL,
    ActBranchID int NULL,
    ActDivisionID int NULL,
    ActDepartmentID int NULL,
    CreatedBy int NULL,
    CreatedDate datetime NULL
)
GO

CREATE TABLE Address (
    AddressID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProfileID int NOT NULL,
    AddressTypeID int NULL,
    Addr1 varchar(100) NULL,
    Addr2 varchar(100) NULL,
    City varchar(50) NULL,
    State varchar(2) NULL,
    ZipCode varchar(10) NULL,
    County varchar(50) NULL
)
GO

-- The employee's name is its profile's.
CREATE VIEW vSYS_Employee AS
SELECT E.EmployeeID, E.UserName, E.ProfileID, E.EntityID, E.BranchID,
    COALESCE(P.Name, LTRIM(RTRIM(COALESCE(P.FName, '') + ' ' + COALESCE(P.LName, '')))) AS FullName
FROM Employee E LEFT JOIN Profile P ON P.ProfileID = E.ProfileID
GO

CREATE TABLE Phone (
    PhoneID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProfileID int NOT NULL,
    PhoneTypeID int NULL,
    Phone varchar(20) NULL,
    Ext varchar(10) NULL
)
GO

-- The agency's structure: entities (agency locations), their branches, departments and divisions.
CREATE TABLE Entity (
    EntityID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProfileID int NULL,
    -- The agency's logo (a file in the agency's Icons or Logos folder).
    LogoPath varchar(255) NULL
)
GO

CREATE TABLE Branch (
    BranchID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    ProfileID int NULL
)
GO

CREATE TABLE Department (
    DepartmentID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Description varchar(50) NOT NULL
)
GO

CREATE TABLE Division (
    DivisionID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Description varchar(50) NOT NULL
)
GO

CREATE TABLE State (
    StateCode varchar(2) NOT NULL PRIMARY KEY,
    StateName varchar(50) NOT NULL
)
GO

CREATE VIEW vSYS_State AS SELECT StateCode, StateName FROM State
GO

-- Insurance companies (by NAIC code) and the groups they are downloaded under.
CREATE TABLE CompanyGroup (
    CompanyGroupID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProfileID int NULL,
    CSETName varchar(50) NULL,
    -- The group wants partial image AL3 files of changed policies.
    AllowPartialULInd bit NOT NULL DEFAULT 0,
    -- The group's icons (file names in the agency's or the server's Icons folder) and whether its
    -- policies come through a web link.
    ImagePath varchar(255) NULL,
    TSImagePath varchar(255) NULL,
    WebLink bit NOT NULL DEFAULT 0,
    DownloadActiveInd bit NOT NULL DEFAULT 0
)
GO

CREATE VIEW vSYS_CompanyGroup AS SELECT CompanyGroupID, ProfileID, CSETName FROM CompanyGroup
GO

CREATE TABLE CompanyNAIC (
    CompanyNAICID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProfileID int NULL,
    CompanyGroupID int NULL,
    NAICCode varchar(10) NULL,
    -- The entity (agency location) the company is set up for; NULL: every entity.
    EntityID int NULL
)
GO

-- The agency's contract numbers with a company group, per entity (the AL3 downloads name them).
CREATE TABLE CompanyContractNo (
    CompanyContractNoID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CompanyGroupID int NOT NULL,
    EntityID int NULL,
    BranchID int NULL,
    ContractNo varchar(20) NOT NULL,
    SubContractNo varchar(10) NULL
)
GO

-- The producer sub codes of a contract and the employees they stand for.
CREATE TABLE ContractProdCode (
    ContractProdCodeID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CompanyContractNoID int NOT NULL,
    ProdSubCode varchar(10) NOT NULL,
    Prod_EmployeeID int NULL
)
GO

-- Lines of business, and the policies of clients (one row per policy; its versions in PolTracking).
-- The kinds of lines (personal, commercial): lookup rows.
CREATE TABLE PolLOBType (
    PolLOBTypeID int NOT NULL PRIMARY KEY,
    LOBTypeCd char(1) NOT NULL,
    Description varchar(50) NOT NULL
)
GO

INSERT INTO PolLOBType (PolLOBTypeID, LOBTypeCd, Description) VALUES (1, 'P', 'Personal')
INSERT INTO PolLOBType (PolLOBTypeID, LOBTypeCd, Description) VALUES (2, 'C', 'Commercial')
GO

CREATE TABLE PolLOB (
    PolLOBID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LOBCd varchar(10) NOT NULL,
    LOBDescription varchar(100) NULL,
    WebInd bit NOT NULL DEFAULT 0,
    -- A line stored in the structure of another (BaseLOB), its kind, whether it has forms (XForm)
    -- and whether it is active and one the system defines.
    BaseLOB varchar(10) NULL,
    PolLOBTypeID int NOT NULL DEFAULT 1,
    XFormInd bit NOT NULL DEFAULT 0,
    Active bit NOT NULL DEFAULT 1,
    SystemCode bit NOT NULL DEFAULT 0
)
GO

-- The policy's current values; PolTrackingID names its current version.
CREATE TABLE Policy (
    PolicyID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Client_ProfileID int NOT NULL,
    EntityID int NULL,
    BranchID int NULL,
    PolLOBID int NULL,
    CompanyNAICID int NULL,
    PolicyNo varchar(25) NULL,
    POLState varchar(2) NULL,
    EffDt datetime NULL,
    ExpDt datetime NULL,
    Premium money NULL,
    Prod_EmployeeID int NULL,
    CSR_EmployeeID int NULL,
    PolTrackingID int NULL,
    Term_PolicyID int NULL,
    Status varchar(3) NULL,
    InceptionDt datetime NULL,
    InceptionDtLock bit NOT NULL DEFAULT 0,
    LOBSubCode varchar(6) NULL,
    ContractID int NULL,
    CoProductCode varchar(10) NULL,
    ProdSubCode varchar(10) NULL,
    BillTypeCode varchar(10) NULL,
    CanPurgeInd bit NOT NULL DEFAULT 0,
    Comments varchar(255) NULL,
    Prod_EmployeeID2 int NULL,
    Prod_EmployeeID3 int NULL,
    Prod_EmployeeID4 int NULL,
    Prod_EmployeeID5 int NULL,
    Prod_LockInd2 bit NOT NULL DEFAULT 0,
    Prod_LockInd3 bit NOT NULL DEFAULT 0,
    Prod_LockInd4 bit NOT NULL DEFAULT 0,
    Prod_LockInd5 bit NOT NULL DEFAULT 0,
    Prod_Commission decimal(9,4) NULL,
    Prod_Commission2 decimal(9,4) NULL,
    Prod_Commission3 decimal(9,4) NULL,
    Prod_Commission4 decimal(9,4) NULL,
    Prod_Commission5 decimal(9,4) NULL,
    Prod_CommType1 varchar(1) NULL,
    Prod_CommType2 varchar(1) NULL,
    Prod_CommType3 varchar(1) NULL,
    Prod_CommType4 varchar(1) NULL,
    Prod_CommType5 varchar(1) NULL,
    Prod_CommLockInd1 bit NOT NULL DEFAULT 0,
    Prod_CommLockInd2 bit NOT NULL DEFAULT 0,
    Prod_CommLockInd3 bit NOT NULL DEFAULT 0,
    Prod_CommLockInd4 bit NOT NULL DEFAULT 0,
    Prod_CommLockInd5 bit NOT NULL DEFAULT 0,
    ActBranchID int NULL,
    ActDivisionID int NULL,
    ActDepartmentID int NULL,
    POLDescriptionID int NULL,
    POLDescription varchar(80) NULL,
    POLDescRenewalInd bit NOT NULL DEFAULT 0,
    SubmissionID int NULL,
    SalesStageID int NULL,
    SubmissionDescriptionID int NULL,
    SubmissionDescription varchar(255) NULL,
    CloseDt datetime NULL,
    SubmittedDt datetime NULL,
    PipelineInd bit NOT NULL DEFAULT 0,
    DetailsInd bit NOT NULL DEFAULT 0,
    -- A deleted policy stays, marked.
    DeletedInd bit NOT NULL DEFAULT 0,
    DeletedBy int NULL,
    DeletedDate datetime NULL
)
GO

-- One row per saved version of a policy: its XSet (XSETHeaderID), transaction and activity.
CREATE TABLE PolTracking (
    PolTrackingID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PolicyID int NOT NULL,
    TrnTS datetime NOT NULL,
    TrnEffTS datetime NULL,
    XSETHeaderID int NULL,
    TrnStatus varchar(6) NULL,
    Premium money NULL,
    PolActivityID int NULL,
    PolActivityStatus varchar(3) NULL,
    ActivityDesc varchar(255) NULL,
    PolFormat char(1) NULL,
    EmployeeID int NULL
)
GO

-- The policy's lock: one row while an employee holds it (the work in progress, WIPID).
CREATE TABLE PolicyLock (
    PolicyLockID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PolicyID int NOT NULL,
    EmployeeID int NOT NULL,
    LockTime datetime NOT NULL
)
GO
-- Notes of a client (OwnerID) that refer to an object (RefType an enumObjectTypes value, RefID its ID),
-- with a reminder that a download may clear.
CREATE TABLE Note (
    NoteID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    OwnerID int NULL,
    RefID int NULL,
    RefType int NULL,
    EmployeeID int NULL,
    SubTitle varchar(100) NULL,
    Content text NULL,
    Reminder datetime NULL,
    AllowClearOnDownload bit NOT NULL DEFAULT 0,
    CreatedBy int NULL,
    CreatedDate datetime NULL
)
GO

-- The documents in the TFile store: a client's (OwnerID) documents that refer to an object
-- (ObjectType an enumTFObjectTypes value, ObjectTypeID its ID) and a version of it (VersionRefID).
CREATE TABLE TFDocument (
    TFDocumentID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TFItemID int NULL,
    OwnerID int NULL,
    ObjectType int NULL,
    ObjectTypeID int NULL,
    VersionRefID int NULL,
    EmployeeID int NULL,
    FileName varchar(255) NULL,
    Ext varchar(10) NULL,
    DocDesc varchar(255) NULL,
    FiledDt datetime NULL,
    TFCategoryID int NULL,
    LastUpdatedDt datetime NULL,
    LastUpdatedBy int NULL,
    LastPrintedDate datetime NULL
)
GO

-- Claims on policies, numbered by ClaimCode.
CREATE TABLE PolClaim (
    PolClaimID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PolicyID int NOT NULL,
    ClaimCode int NULL,
    LossDt datetime NULL,
    Description varchar(255) NULL,
    XSetDriverID int NULL,
    XSetVehicleID int NULL
)
GO
-- ===== END shared tables =====
-- ===== BEGIN XSet storage (005 JaltaVo CXSETData, CBuildXSETStream) =====
-- A stored XSet: one XSETHeader row, and its rows of each node in XSET<NodeName>, a table per node
-- of the shipped node definition (Server/PolicyData.xml): the header's ID, the five link columns
-- and the node's fields. A line's nodes are added as tables here.
CREATE TABLE XSETHeader (
    XSETHeaderID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PolicyTrackingID int NULL,
    CompanyID varchar(20) NULL,
    ControllingStateCd char(2) NULL,
    DatabaseKey int NULL,
    FileDateTime datetime NULL,
    LastXSETID int NULL,
    LOB varchar(6) NULL,
    LOBType char(1) NULL,
    NAICCode varchar(15) NULL,
    SourceType char(2) NULL,
    TransDTS datetime NULL,
    TransStatus varchar(6) NULL,
    XSETVersion smallint NULL
)
GO

CREATE TABLE XSETPolicyInfo (
    XSETHeaderID int NOT NULL,
    XSETID int NOT NULL,
    ParentXSETID int NULL,
    RefXSETID int NULL,
    PKGRefXSETID int NULL,
    LinkInd bit NULL,
    PolicyNo varchar(25) NULL,
    LOBCd varchar(6) NULL,
    LOBSubCd varchar(6) NULL,
    NAICCd varchar(10) NULL,
    PolicyStatusCd varchar(3) NULL,
    ProducerSubCd varchar(10) NULL,
    ProdCd varchar(10) NULL,
    InceptionDt datetime NULL,
    EffDt datetime NULL,
    ExpDt datetime NULL,
    BilMethodCd varchar(10) NULL,
    PaymentPlanCd varchar(10) NULL,
    CurTermAmt money NULL
)
GO

CREATE TABLE XSETProducer (
    XSETHeaderID int NOT NULL,
    XSETID int NOT NULL,
    ParentXSETID int NULL,
    RefXSETID int NULL,
    PKGRefXSETID int NULL,
    LinkInd bit NULL,
    ContractNo varchar(20) NULL,
    ProducerSubCd varchar(10) NULL
)
GO

CREATE TABLE XSETInsured (
    XSETHeaderID int NOT NULL,
    XSETID int NOT NULL,
    ParentXSETID int NULL,
    RefXSETID int NULL,
    PKGRefXSETID int NULL,
    LinkInd bit NULL,
    InsuredCd varchar(20) NULL,
    NameTcd varchar(10) NULL,
    FName varchar(50) NULL,
    MName varchar(50) NULL,
    LName varchar(50) NULL,
    TaxId varchar(20) NULL
)
GO

CREATE TABLE XSETAddress (
    XSETHeaderID int NOT NULL,
    XSETID int NOT NULL,
    ParentXSETID int NULL,
    RefXSETID int NULL,
    PKGRefXSETID int NULL,
    LinkInd bit NULL,
    Addr1 varchar(60) NULL,
    Addr2 varchar(60) NULL,
    City varchar(50) NULL,
    StateCd varchar(2) NULL,
    ZIPCd varchar(10) NULL,
    County varchar(50) NULL
)
GO

CREATE TABLE XSETCommunication (
    XSETHeaderID int NOT NULL,
    XSETID int NOT NULL,
    ParentXSETID int NULL,
    RefXSETID int NULL,
    PKGRefXSETID int NULL,
    LinkInd bit NULL,
    CommunicationTcd varchar(10) NULL,
    CommunicationUseCd varchar(10) NULL,
    URL varchar(100) NULL,
    Extension varchar(10) NULL
)
GO

CREATE TABLE XSETOtherOrPriorPolicy (
    XSETHeaderID int NOT NULL,
    XSETID int NOT NULL,
    ParentXSETID int NULL,
    RefXSETID int NULL,
    PKGRefXSETID int NULL,
    LinkInd bit NULL,
    PolicyNo varchar(25) NULL,
    ExpDt datetime NULL,
    InsurerName varchar(60) NULL
)
GO

CREATE TABLE XSETDriver (
    XSETHeaderID int NOT NULL,
    XSETID int NOT NULL,
    ParentXSETID int NULL,
    RefXSETID int NULL,
    PKGRefXSETID int NULL,
    LinkInd bit NULL,
    CompanyDrvNo int NULL,
    FName varchar(50) NULL,
    LName varchar(50) NULL,
    BirthDt datetime NULL,
    LicenseNo varchar(25) NULL,
    LicenseStateCd varchar(2) NULL
)
GO

CREATE TABLE XSETAccidentViolation (
    XSETHeaderID int NOT NULL,
    XSETID int NOT NULL,
    ParentXSETID int NULL,
    RefXSETID int NULL,
    PKGRefXSETID int NULL,
    LinkInd bit NULL,
    AccidentViolationDt datetime NULL,
    AccidentViolationCd varchar(10) NULL,
    AccidentViolationDesc varchar(100) NULL
)
GO

CREATE TABLE XSETVehicle (
    XSETHeaderID int NOT NULL,
    XSETID int NOT NULL,
    ParentXSETID int NULL,
    RefXSETID int NULL,
    PKGRefXSETID int NULL,
    LinkInd bit NULL,
    VehNo int NULL,
    ModelYear varchar(4) NULL,
    Manufacturer varchar(30) NULL,
    Model varchar(30) NULL,
    VIN varchar(25) NULL
)
GO

CREATE TABLE XSETVehCoverage (
    XSETHeaderID int NOT NULL,
    XSETID int NOT NULL,
    ParentXSETID int NULL,
    RefXSETID int NULL,
    PKGRefXSETID int NULL,
    LinkInd bit NULL,
    CovCd varchar(10) NULL,
    LimitAmt money NULL,
    DeductibleAmt money NULL,
    PremiumAmt money NULL
)
GO

CREATE TABLE XSETLocation (
    XSETHeaderID int NOT NULL,
    XSETID int NOT NULL,
    ParentXSETID int NULL,
    RefXSETID int NULL,
    PKGRefXSETID int NULL,
    LinkInd bit NULL,
    LocationNo int NULL,
    Addr1 varchar(60) NULL,
    City varchar(50) NULL,
    StateCd varchar(2) NULL,
    ZIPCd varchar(10) NULL
)
GO

CREATE TABLE XSETHazard (
    XSETHeaderID int NOT NULL,
    XSETID int NOT NULL,
    ParentXSETID int NULL,
    RefXSETID int NULL,
    PKGRefXSETID int NULL,
    LinkInd bit NULL,
    ClassCd varchar(10) NULL,
    HazardDesc varchar(100) NULL,
    ExposureAmt money NULL
)
GO

CREATE TABLE XSETAddlInterest (
    XSETHeaderID int NOT NULL,
    XSETID int NOT NULL,
    ParentXSETID int NULL,
    RefXSETID int NULL,
    PKGRefXSETID int NULL,
    LinkInd bit NULL,
    NatureInterestCd varchar(10) NULL,
    Name varchar(60) NULL,
    Addr1 varchar(60) NULL,
    City varchar(50) NULL,
    StateCd varchar(2) NULL,
    ZIPCd varchar(10) NULL,
    AccountNo varchar(25) NULL
)
GO

CREATE TABLE XSETRemarks (
    XSETHeaderID int NOT NULL,
    XSETID int NOT NULL,
    ParentXSETID int NULL,
    RefXSETID int NULL,
    PKGRefXSETID int NULL,
    LinkInd bit NULL,
    RemarkTypeCd varchar(10) NULL,
    RemarkText varchar(255) NULL
)
GO

CREATE TABLE XSETPackageInfo (
    XSETHeaderID int NOT NULL,
    XSETID int NOT NULL,
    ParentXSETID int NULL,
    RefXSETID int NULL,
    PKGRefXSETID int NULL,
    LinkInd bit NULL,
    LOBCd varchar(6) NULL
)
GO

CREATE TABLE XSETIdRef (
    XSETHeaderID int NOT NULL,
    XSETID int NOT NULL,
    ParentXSETID int NULL,
    RefXSETID int NULL,
    PKGRefXSETID int NULL,
    LinkInd bit NULL,
    IDNodeName varchar(30) NULL,
    IDXSetID int NULL,
    IDRefNodeName varchar(30) NULL,
    IDRefXSetID int NULL
)
GO

CREATE TABLE XSETCompanyUnique (
    XSETHeaderID int NOT NULL,
    XSETID int NOT NULL,
    ParentXSETID int NULL,
    RefXSETID int NULL,
    PKGRefXSETID int NULL,
    LinkInd bit NULL,
    GroupName varchar(30) NULL,
    RawData varchar(255) NULL
)
GO

-- ===== END XSet storage =====
