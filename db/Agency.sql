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
    ProfileID int NULL,
    VendorID varchar(50) NULL,
    FTP_UID varchar(50) NULL,
    FTP_PWD varchar(50) NULL,
    CRMUsers int NOT NULL DEFAULT 0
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
    DepartmentID int NULL,
    DivisionID int NULL,
    CRMUserInd bit NOT NULL DEFAULT 0,
    InactiveInd bit NOT NULL DEFAULT 0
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
    ProfileID int NULL,
    LogoFileName varchar(100) NULL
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
    Description varchar(50) NOT NULL,
    EntityID int NULL
)
GO

CREATE TABLE Division (
    DivisionID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Description varchar(50) NOT NULL,
    EntityID int NULL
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
    GroupType varchar(1) NULL,
    SystemGroupInd bit NOT NULL DEFAULT 0,
    ProgressiveInd bit NOT NULL DEFAULT 0,
    IconFileName varchar(100) NULL
)
GO

CREATE VIEW vSYS_CompanyGroup AS SELECT CompanyGroupID, ProfileID, CSETName FROM CompanyGroup
GO

CREATE TABLE CompanyNAIC (
    CompanyNAICID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProfileID int NULL,
    CompanyGroupID int NULL,
    NAICCode varchar(10) NULL,
    CompanyType varchar(1) NULL,
    EntityID int NULL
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

-- Claims of a policy version; PolClaimTrackingID names the claim's current tracking row, whose
-- XSetHeaderID holds the claim form's XSet.
CREATE TABLE PolClaim (
    PolClaimID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PolTrackingID int NOT NULL,
    PolClaimTrackingID int NULL,
    ClaimNo varchar(30) NULL,
    LossDt datetime NULL,
    Description varchar(255) NULL,
    WIPInd bit NOT NULL DEFAULT 0
)
GO
CREATE TABLE PolClaimTracking (
    PolClaimTrackingID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PolClaimID int NULL,
    XSetHeaderID int NULL
)
GO

CREATE TABLE ProfileStatus (
    ProfileStatusID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Description varchar(50) NOT NULL
)
GO
-- ===== END shared tables =====
