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
    HouseAccount bit NOT NULL DEFAULT 0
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
    Email varchar(100) NULL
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
    ProfileID int NULL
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
    CSETName varchar(50) NULL
)
GO

CREATE VIEW vSYS_CompanyGroup AS SELECT CompanyGroupID, ProfileID, CSETName FROM CompanyGroup
GO

CREATE TABLE CompanyNAIC (
    CompanyNAICID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProfileID int NULL,
    CompanyGroupID int NULL,
    NAICCode varchar(10) NULL
)
GO

-- Lines of business, and the policies of clients (one row per policy; its versions in PolTracking).
CREATE TABLE PolLOB (
    PolLOBID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LOBCd varchar(10) NOT NULL,
    LOBDescription varchar(100) NULL,
    WebInd bit NOT NULL DEFAULT 0
)
GO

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
    CSR_EmployeeID int NULL
)
GO

CREATE TABLE PolTracking (
    PolTrackingID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PolicyID int NOT NULL,
    TrnTS datetime NOT NULL,
    TrnEffTS datetime NULL
)
GO
-- The document store (TFile): documents (TFDocument) filed as versions (TFItem) into dated folders
-- (TFFolder) of a purge cycle (008's enumTFPurgeCycles: 0 normal, 1 policy, 2 permanent, 3 logs,
-- 4 cache), each folder on a storage medium (TFMedia: a path on the server). A version kept in its
-- folder's archive has the archive's index in TFileIndex; NULL while it lies in the media directory.
-- Documents belong to an owner (OwnerID, e.g. a client's ProfileID) and refer to an object of the owner
-- (ObjectType, ObjectTypeID, e.g. 3 and a PolicyID); TFObjectType names the class of each object type.
CREATE TABLE TFMedia (
    TFMediaID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    MediaName varchar(50) NOT NULL,
    Path varchar(255) NOT NULL,
    IsDefault bit NOT NULL DEFAULT 0
)
GO

CREATE TABLE TFFolder (
    TFFolderID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PurgeCycle tinyint NOT NULL,
    FolderDt datetime NOT NULL,
    TFMediaID int NOT NULL,
    ClosedDt datetime NULL
)
GO

CREATE TABLE TFGroup (
    TFGroupID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    GroupName varchar(255) NOT NULL
)
GO

CREATE TABLE TFCategory (
    TFCategoryID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Description varchar(100) NOT NULL,
    Archived bit NOT NULL DEFAULT 0
)
GO

-- 001 CTFileSystem's enumTFObjectTypes and the class (enumTFObjectClass: 1 vendor, 2 claim, 3 policy,
-- 4 employee, 5 client) whose object each type's ObjectTypeID names.
CREATE TABLE TFObjectType (
    ObjectType tinyint NOT NULL PRIMARY KEY,
    Description varchar(50) NOT NULL,
    ClassType tinyint NOT NULL
)
GO

INSERT INTO TFObjectType (ObjectType, Description, ClassType) VALUES (0, 'Client', 5)
INSERT INTO TFObjectType (ObjectType, Description, ClassType) VALUES (1, 'Vendor', 1)
INSERT INTO TFObjectType (ObjectType, Description, ClassType) VALUES (2, 'Claim', 2)
INSERT INTO TFObjectType (ObjectType, Description, ClassType) VALUES (3, 'Policy', 3)
INSERT INTO TFObjectType (ObjectType, Description, ClassType) VALUES (4, 'Comparison', 3)
INSERT INTO TFObjectType (ObjectType, Description, ClassType) VALUES (5, 'Application', 3)
INSERT INTO TFObjectType (ObjectType, Description, ClassType) VALUES (6, 'Change Request', 3)
INSERT INTO TFObjectType (ObjectType, Description, ClassType) VALUES (7, 'Auto ID Card', 3)
INSERT INTO TFObjectType (ObjectType, Description, ClassType) VALUES (8, 'Employee Documents', 4)
INSERT INTO TFObjectType (ObjectType, Description, ClassType) VALUES (9, 'Full Image AL3', 3)
INSERT INTO TFObjectType (ObjectType, Description, ClassType) VALUES (10, 'Partial Image AL3', 3)
INSERT INTO TFObjectType (ObjectType, Description, ClassType) VALUES (11, 'Profile Document', 5)
INSERT INTO TFObjectType (ObjectType, Description, ClassType) VALUES (12, 'Policy Document', 3)
INSERT INTO TFObjectType (ObjectType, Description, ClassType) VALUES (13, 'Claim Document', 2)
INSERT INTO TFObjectType (ObjectType, Description, ClassType) VALUES (14, 'Contact', 5)
INSERT INTO TFObjectType (ObjectType, Description, ClassType) VALUES (15, 'Individual', 5)
INSERT INTO TFObjectType (ObjectType, Description, ClassType) VALUES (16, 'Prospect', 5)
INSERT INTO TFObjectType (ObjectType, Description, ClassType) VALUES (17, 'Submission', 3)
INSERT INTO TFObjectType (ObjectType, Description, ClassType) VALUES (18, 'Marketing', 5)
GO

CREATE TABLE TFDocument (
    TFDocumentID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    FileName varchar(255) NOT NULL,
    DocDesc varchar(255) NOT NULL,
    Ext varchar(20) NOT NULL,
    TFGroupID int NULL,
    OwnerID int NOT NULL,
    ObjectType tinyint NOT NULL,
    ObjectTypeID int NULL,
    VersionRefID int NULL,
    TFCategoryID int NULL,
    Curr_TFItemID int NULL,
    LockedBy_EmployeeID smallint NULL,
    LastUpdatedDt datetime NOT NULL,
    LastUpdatedBy_EmployeeID smallint NULL,
    LastPrintedDt datetime NULL
)
GO

-- The versions of the documents: Previous_TFItemID links each to the one it replaced.
CREATE TABLE TFItem (
    TFItemID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TFDocumentID int NOT NULL,
    TFFolderID int NOT NULL,
    Previous_TFItemID int NULL,
    EmployeeID smallint NOT NULL,
    FiledDt datetime NOT NULL,
    TFileIndex int NULL,
    FileSize int NOT NULL
)
GO

-- One row per version with its document, folder and medium, as the document store's readers take
-- them (a missing group, object or archive index reads 0).
CREATE VIEW vTF_Document AS
SELECT D.TFDocumentID, D.FileName, D.DocDesc, D.Ext, D.OwnerID, D.ObjectType, ISNULL(D.ObjectTypeID, 0) AS ObjectTypeID,
    ISNULL(D.TFGroupID, 0) AS TFGroupID, ISNULL(G.GroupName, '') AS GroupName, F.PurgeCycle, D.LockedBy_EmployeeID,
    D.LastUpdatedDt, (SELECT COUNT(*) FROM TFItem V WHERE V.TFDocumentID = D.TFDocumentID) AS VersionCount,
    I.TFItemID, I.TFFolderID, F.FolderDt, I.FiledDt, I.EmployeeID, ISNULL(I.TFileIndex, 0) AS TFileIndex, F.ClosedDt,
    F.TFMediaID, M.MediaName, M.Path, D.Curr_TFItemID, D.VersionRefID, I.Previous_TFItemID, I.FileSize,
    D.TFCategoryID, D.LastPrintedDt, OT.ClassType
FROM TFItem I
INNER JOIN TFDocument D ON D.TFDocumentID = I.TFDocumentID
INNER JOIN TFFolder F ON F.TFFolderID = I.TFFolderID
INNER JOIN TFMedia M ON M.TFMediaID = F.TFMediaID
LEFT JOIN TFGroup G ON G.TFGroupID = D.TFGroupID
LEFT JOIN TFObjectType OT ON OT.ObjectType = D.ObjectType
GO

-- The activity log: one row per activity of a user in a module of an application (001 CActivities'
-- enums), children naming their parent in ParentActivityID (0 for none). A download or import logs
-- what it did with each policy, claim and company message in the rows below under its activity.
CREATE TABLE LOGActivity (
    ActivityID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ParentActivityID int NOT NULL DEFAULT 0,
    ActivityType smallint NOT NULL,
    StartTime datetime NULL,
    EndTime datetime NULL,
    UserID int NOT NULL,
    Status smallint NOT NULL,
    Description varchar(4000) NULL,
    ModuleID smallint NOT NULL,
    ApplicationID smallint NOT NULL,
    ObjectID int NULL,
    ObjectType smallint NULL,
    ModuleName varchar(100) NULL
)
GO

-- PolicyActivityType is 001's enumPolicyActivityType (1 success, 2 warning, 3 failure, 4 debug, 5 DPA,
-- 6 billing, 7 company message).
CREATE TABLE LOGPolicyActivity (
    PolicyActivityID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ActivityID int NOT NULL,
    PolicyStatus varchar(50) NULL,
    PolicyNumber varchar(50) NULL,
    TransactionType varchar(20) NULL,
    InsuredName varchar(100) NULL,
    EffectiveDate datetime NULL,
    ExpirationDate datetime NULL,
    MatchStatus int NULL,
    TransactionEffectiveDate datetime NULL,
    CompanyNAICID int NULL,
    PolicyTrackingID int NULL,
    NetChangePremium money NULL,
    FileName varchar(255) NULL,
    ErrorDescription varchar(4000) NULL,
    MessageNumber int NULL,
    TransactionNumber int NULL,
    PolicyActivityType smallint NOT NULL,
    CompanyGroupProfileID int NULL,
    ContractNo varchar(50) NULL,
    ProdSubCode varchar(50) NULL
)
GO

CREATE TABLE LOGClaimActivity (
    ClaimActivityID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ActivityID int NOT NULL,
    ClaimCd varchar(50) NULL,
    CoClaimCd varchar(50) NULL,
    LossDt datetime NULL,
    ReportDt datetime NULL,
    PolicyNumber varchar(50) NULL,
    InsuredName varchar(100) NULL,
    MatchStatus int NULL,
    CompanyNAICID int NULL,
    PolTrackingID int NULL,
    PolClaimTrackingID int NULL,
    FileName varchar(255) NULL,
    ClaimActivityType smallint NOT NULL,
    ErrorDescription varchar(4000) NULL,
    CompanyGroupProfileID int NULL,
    BusinessPurposeTCd varchar(20) NULL
)
GO

CREATE TABLE LOGEDocMsgActivity (
    EDocMsgActivityID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ActivityID int NOT NULL,
    PolClaimID int NULL,
    ClaimCode varchar(50) NULL,
    CoClaimCd varchar(50) NULL,
    LossDt datetime NULL,
    PolicyNumber varchar(50) NULL,
    InsuredName varchar(100) NULL,
    CompanyNAICID int NULL,
    PolTrackingID int NULL,
    FileName varchar(255) NULL,
    EDocMsgActivityType smallint NOT NULL,
    ErrorDescription varchar(4000) NULL,
    CompanyGroupProfileID int NULL,
    RemarkText varchar(4000) NULL,
    NoteID int NULL
)
GO

-- Application settings: one value per path at a context level (001 CAppSettings'
-- enumAppSettingContextLevel: 1 default, 2 application, 4 enterprise, 8 branch, 16 machine, 32 user) and
-- the key of that context (the enterprise, branch or employee ID; -1 for the defaults).
CREATE TABLE XESetting (
    XESettingID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ContextLevel int NOT NULL,
    ContextKey int NOT NULL,
    Path varchar(255) NOT NULL,
    Value varchar(4000) NOT NULL
)
GO

-- An employee's permissions in a branch: ACList holds the permission slots (001 CPermission), in the
-- encoded form that CEncryption.Decode reads; RoleList the role bits.
CREATE TABLE SECEmployeeBranchPermission (
    EmployeeID smallint NOT NULL,
    BranchID int NOT NULL,
    ACList varchar(1000) NOT NULL,
    RoleList int NOT NULL
)
GO

-- Read by 001 CPermission.GetACLs and 008 CACL. No row when the employee has none in the branch.
CREATE PROCEDURE sSEC_EmployeeBranchPermissions_Get
    @BranchID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT ACList, RoleList FROM SECEmployeeBranchPermission WHERE BranchID = @BranchID AND EmployeeID = @EmployeeID
END
GO
-- ===== END shared tables =====
