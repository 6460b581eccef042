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
    SigPassword varchar(50) NULL,
    Settings varchar(max) NULL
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
    Web varchar(100) NULL,
    Salutation varchar(20) NULL,
    Title varchar(50) NULL,
    DOB datetime NULL,
    TaxID varchar(20) NULL,
    Relation varchar(50) NULL,
    LicenseNo varchar(30) NULL,
    UpdatedBy int NULL,
    UpdatedTS datetime NULL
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
    County varchar(50) NULL,
    Description varchar(255) NULL
)
GO

-- The employee's name is its profile's.
CREATE VIEW vSYS_Employee AS
SELECT E.EmployeeID, E.UserName, E.ProfileID, E.EntityID, E.BranchID,
    COALESCE(P.Name, LTRIM(RTRIM(COALESCE(P.FName, '') + ' ' + COALESCE(P.LName, '')))) AS FullName
FROM Employee E LEFT JOIN Profile P ON P.ProfileID = E.ProfileID
GO

-- A profile's phone numbers and further e-mail and web addresses (its "Rollodex"), each by the
-- kind (Type) its user names it: 'Phone', 'Fax', 'E-mail' ...; its main e-mail is Profile.Email.
CREATE TABLE Phone (
    PhoneID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProfileID int NOT NULL,
    PhoneTypeID int NULL,
    Phone varchar(100) NULL,
    Ext varchar(10) NULL,
    Type varchar(50) NULL,
    Description varchar(255) NULL
)
GO

-- A client's settings: one row per client profile (ProfileClassID 1), with its producer and CSR.
CREATE TABLE Client (
    ProfileID int NOT NULL PRIMARY KEY,
    ClientTypeID int NULL,
    OpenDt datetime NULL,
    CloseDt datetime NULL,
    AccountNo varchar(50) NULL,
    UseGLAcct int NULL,
    ActPayTermsListID int NULL,
    ActInvMessageListID int NULL,
    Prod_EmployeeID int NULL,
    CSR_EmployeeID int NULL,
    BranchID int NULL,
    DivisionID int NULL,
    DepartmentID int NULL,
    Prospect bit NOT NULL DEFAULT 0
)
GO

-- The user-defined fields of profiles (unique data) and their values.
CREATE TABLE UniqueDataField (
    UniqueDataFieldID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Description varchar(50) NOT NULL
)
GO

CREATE TABLE UniqueData (
    UniqueDataID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProfileID int NOT NULL,
    UniqueDataFieldID int NOT NULL,
    Value varchar(255) NULL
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

-- Claims of a policy version, and the notes, documents and history rows kept on clients, policies,
-- claims and other objects (ObjectTypeID/NoteTypeID: 001 PhxLibS enumObjectTypes, 1 client,
-- 5 claim, 16 policy ...; TFDocument.ObjectTypeID: CTFileSystem.enumTFObjectTypes).
CREATE TABLE PolClaim (
    PolClaimID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PolTrackingID int NOT NULL,
    PolClaimTrackingID int NULL,
    ClaimCode varchar(25) NULL,
    Status varchar(20) NULL,
    LossDt datetime NULL,
    LossDesc varchar(255) NULL,
    ReportDt datetime NULL
)
GO

CREATE TABLE Note (
    NoteID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NULL,
    OwnerID int NULL,
    RefID int NULL,
    NoteTypeID int NULL,
    NoteTitleID int NULL,
    SubTitle varchar(80) NULL,
    UpdatedDate datetime NULL,
    UpdatedBy int NULL
)
GO

CREATE TABLE NoteAssignedEmployee (
    NoteID int NOT NULL,
    EmployeeID int NOT NULL,
    ReminderDate datetime NULL,
    AssignTs datetime NULL
)
GO

CREATE TABLE TFDocument (
    TFDocumentID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    OwnerID int NULL,
    ObjectTypeID int NULL,
    Filename varchar(255) NULL,
    DocDesc varchar(255) NULL,
    TFCategoryID int NULL,
    Filed datetime NULL,
    LastUpdated datetime NULL,
    LastUpdatedBy int NULL,
    HideInd bit NOT NULL DEFAULT 0
)
GO

CREATE TABLE History (
    HistoryID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProfileID int NULL,
    ObjectID int NULL,
    ObjectTypeID int NULL,
    DestObjectID int NULL,
    DestObjectTypeID int NULL,
    Description varchar(255) NULL,
    EmployeeID int NULL,
    HistoryTS datetime NOT NULL
)
GO

-- Certificates of insurance a client issues to its certificate holders (profiles), on a form;
-- a form with a ClientID is that client's template.
CREATE TABLE CertificateForm (
    CertificateFormID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    FormName varchar(100) NULL,
    ClientID int NULL,
    TFDocumentID int NULL,
    XSetHeaderID int NULL
)
GO

CREATE TABLE Certificate (
    CertificateID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ClientID int NOT NULL,
    CertHolderID int NULL,
    CertificateFormID int NULL,
    Policies varchar(500) NULL,
    PolicyIDs varchar(500) NULL,
    DescriptionOfOperation varchar(5000) NULL,
    IssueDate datetime NULL,
    CancellationDays int NULL,
    AdditionalInsured bit NULL,
    SpecialFields varchar(4000) NULL,
    Description varchar(500) NULL,
    DateAdded datetime NULL,
    AddedBy varchar(50) NULL,
    TFDocumentID int NULL,
    CertHolderDisplayAddress varchar(64) NULL,
    CertHolderFullAddress varchar(250) NULL,
    ContactName varchar(200) NULL,
    SignatureID varchar(200) NULL,
    Signature_TFDocumentID int NULL,
    Contact_EmployeeID int NULL,
    Attention varchar(60) NULL,
    Retired bit NOT NULL DEFAULT 0,
    Template bit NULL,
    CertificateTrackingID int NULL
)
GO

-- Access lists: the permission items (by ordinal position in an ACList) and, per employee and
-- branch, the encoded ACList and the role bits (RoleList) of 001 CPermission.
CREATE TABLE SecACLItem (
    OrdinalPos int NOT NULL PRIMARY KEY,
    Description varchar(100) NOT NULL
)
GO

CREATE TABLE SecEmployeeBranch (
    EmployeeID int NOT NULL,
    BranchID int NOT NULL,
    ACList varchar(255) NULL,
    RoleList int NOT NULL DEFAULT 0,
    PRIMARY KEY (EmployeeID, BranchID)
)
GO
-- ===== END shared tables =====
