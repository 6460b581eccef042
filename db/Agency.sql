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
    ReminderDays smallint NOT NULL DEFAULT 0,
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
    SigPassword varchar(50) NULL,
    Settings varchar(max) NULL,
    HouseAccount bit NOT NULL DEFAULT 0,
    DepartmentID int NULL,
    DivisionID int NULL,
    CRMUserInd bit NOT NULL DEFAULT 0,
    InactiveInd bit NOT NULL DEFAULT 0,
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
    ProfileStatusID int NULL,
    MktImportHistoryID int NULL,
    Web varchar(100) NULL,
    Salutation varchar(20) NULL,
    Title varchar(50) NULL,
    DOB datetime NULL,
    TaxID varchar(20) NULL,
    Relation varchar(50) NULL,
    LicenseNo varchar(30) NULL,
    UpdatedBy int NULL,
    UpdatedTS datetime NULL,
    Prefix varchar(10) NULL,
    SortName varchar(100) NULL,
    CreatedBy int NULL,
    CreatedDate datetime NULL
)
GO

-- The profile classes: the ids are enumProfileClassType's, which the code uses as fixed ids.
CREATE TABLE ProfileClass (
    ProfileClassID int NOT NULL PRIMARY KEY,
    Description varchar(50) NOT NULL
)
GO

INSERT INTO ProfileClass (ProfileClassID, Description) VALUES (1, 'Client')
INSERT INTO ProfileClass (ProfileClassID, Description) VALUES (2, 'Contact')
INSERT INTO ProfileClass (ProfileClassID, Description) VALUES (3, 'Individual')
INSERT INTO ProfileClass (ProfileClassID, Description) VALUES (4, 'Vendor')
INSERT INTO ProfileClass (ProfileClassID, Description) VALUES (5, 'Bank')
INSERT INTO ProfileClass (ProfileClassID, Description) VALUES (6, 'Company Group')
INSERT INTO ProfileClass (ProfileClassID, Description) VALUES (7, 'Employee')
INSERT INTO ProfileClass (ProfileClassID, Description) VALUES (8, 'Contact Individual')
INSERT INTO ProfileClass (ProfileClassID, Description) VALUES (9, 'Client Individual')
INSERT INTO ProfileClass (ProfileClassID, Description) VALUES (10, 'Branch')
INSERT INTO ProfileClass (ProfileClassID, Description) VALUES (11, 'Entity')
INSERT INTO ProfileClass (ProfileClassID, Description) VALUES (12, 'Enterprise')
INSERT INTO ProfileClass (ProfileClassID, Description) VALUES (13, 'Company NAIC')
INSERT INTO ProfileClass (ProfileClassID, Description) VALUES (14, 'Sub-Contact')
GO

-- The statuses a profile can have (prospect, active ...).
CREATE TABLE ProfileStatus (
    ProfileStatusID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Description varchar(50) NOT NULL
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

-- The agency's structure: entities (agency locations), their branches, departments and divisions.
CREATE TABLE Entity (
    EntityID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProfileID int NULL,
    -- The agency's logo (a file in the agency's Icons or Logos folder).
    LogoFileName varchar(100) NULL
)
GO

CREATE TABLE Branch (
    BranchID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    ProfileID int NULL,
    -- Forms (ACORD printing) show the branch's name and address for the policy's producer.
    DefaultInd bit NOT NULL DEFAULT 0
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

-- The states (the US states and the District of Columbia) by their postal codes.
INSERT INTO State (StateCode, StateName) VALUES
    ('AL', 'Alabama'), ('AK', 'Alaska'), ('AZ', 'Arizona'), ('AR', 'Arkansas'), ('CA', 'California'),
    ('CO', 'Colorado'), ('CT', 'Connecticut'), ('DE', 'Delaware'), ('DC', 'District of Columbia'),
    ('FL', 'Florida'), ('GA', 'Georgia'), ('HI', 'Hawaii'), ('ID', 'Idaho'), ('IL', 'Illinois'),
    ('IN', 'Indiana'), ('IA', 'Iowa'), ('KS', 'Kansas'), ('KY', 'Kentucky'), ('LA', 'Louisiana'),
    ('ME', 'Maine'), ('MD', 'Maryland'), ('MA', 'Massachusetts'), ('MI', 'Michigan'), ('MN', 'Minnesota'),
    ('MS', 'Mississippi'), ('MO', 'Missouri'), ('MT', 'Montana'), ('NE', 'Nebraska'), ('NV', 'Nevada'),
    ('NH', 'New Hampshire'), ('NJ', 'New Jersey'), ('NM', 'New Mexico'), ('NY', 'New York'),
    ('NC', 'North Carolina'), ('ND', 'North Dakota'), ('OH', 'Ohio'), ('OK', 'Oklahoma'), ('OR', 'Oregon'),
    ('PA', 'Pennsylvania'), ('RI', 'Rhode Island'), ('SC', 'South Carolina'), ('SD', 'South Dakota'),
    ('TN', 'Tennessee'), ('TX', 'Texas'), ('UT', 'Utah'), ('VT', 'Vermont'), ('VA', 'Virginia'),
    ('WA', 'Washington'), ('WV', 'West Virginia'), ('WI', 'Wisconsin'), ('WY', 'Wyoming')
GO

-- Insurance companies (by NAIC code) and the groups they are downloaded under.
CREATE TABLE CompanyGroup (
    CompanyGroupID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProfileID int NULL,
    CSETName varchar(50) NULL,
    GroupType varchar(1) NULL,
    SystemGroupInd bit NOT NULL DEFAULT 0,
    ProgressiveInd bit NOT NULL DEFAULT 0,
    -- The group wants partial image AL3 files of changed policies.
    AllowPartialULInd bit NOT NULL DEFAULT 0,
    -- The group's icons (file names in the agency's or the server's Icons folder) and whether its
    -- policies come through a web link (a group's downloads are switched on per entity in CompanyDownload).
    ImagePath varchar(255) NULL,
    TSImagePath varchar(255) NULL,
    WebLink bit NOT NULL DEFAULT 0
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

-- Claims of a policy version; PolClaimTrackingID names the claim's current tracking row, whose
-- XSetHeaderID holds the claim form's XSet. The notes, documents and history rows kept on clients,
-- policies, claims and other objects name them by ObjectTypeID/NoteTypeID (001 PhxLibS enumObjectTypes,
-- 1 client, 5 claim, 16 policy ...; TFDocument.ObjectTypeID: CTFileSystem.enumTFObjectTypes).
CREATE TABLE PolClaim (
    PolClaimID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PolTrackingID int NOT NULL,
    PolClaimTrackingID int NULL,
    ClaimCode varchar(25) NULL,
    -- The company's number of the claim (a carrier's claim file names it).
    CoClaimCode varchar(25) NULL,
    Status varchar(20) NULL,
    LossDt datetime NULL,
    LossDesc varchar(255) NULL,
    ReportDt datetime NULL,
    WIPInd bit NOT NULL DEFAULT 0,
    -- The driver and vehicle rows (of the policy version's XSet) the claim is about.
    XSetDriverID int NULL,
    XSetVehicleID int NULL
)
GO

CREATE TABLE PolClaimTracking (
    PolClaimTrackingID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PolClaimID int NULL,
    XSetHeaderID int NULL
)
GO

-- The contacts (adjusters, witnesses ...) involved in a claim: a contact profile or a name.
CREATE TABLE PolClaimContact (
    PolClaimContactID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PolClaimID int NOT NULL,
    Contact_ProfileID int NULL,
    ContactName varchar(100) NULL,
    ContactType varchar(30) NULL,
    Phone varchar(20) NULL
)
GO

CREATE TABLE PolClaimPayment (
    PolClaimPaymentID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PolClaimID int NOT NULL,
    PaymentDt datetime NULL,
    Payee varchar(100) NULL,
    Amount money NULL
)
GO

CREATE TABLE PolClaimPaymentDetail (
    PolClaimPaymentDetailID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PolClaimPaymentID int NOT NULL,
    Coverage varchar(5) NULL,
    Amount money NULL
)
GO
-- What was done to an object (moves, deletes ...), by whom and when.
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

-- Certificates of insurance a client issues to its certificate holders (profiles), on a form (a form with
-- a ClientID is that client's template), with the holders' contacts and the certificates' versions.
CREATE TABLE CertificateForm (
    CertificateFormID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    FormName varchar(100) NULL,
    ClientID int NULL,
    TFDocumentID int NULL,
    XSetHeaderID int NULL
)
GO

CREATE TABLE CertificateContact (
    CertificateContactID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ContactName varchar(100) NULL
)
GO

CREATE TABLE Certificate (
    CertificateID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ClientID int NOT NULL,
    CertHolderID int NULL,
    CertificateFormID int NULL,
    CertificateContactID int NULL,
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

CREATE TABLE CertificateTracking (
    CertificateTrackingID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CertificateID int NOT NULL,
    Added_EmployeeID int NULL,
    XSetHeaderID int NULL
)
GO

-- Marketing tasks that come due at SendDt (made from a campaign's to-do steps; run by the Process
-- Manager task that ClassName names). Status: 0 waiting, 1 in process, 2 processed.
CREATE TABLE MktTask (
    MktTaskID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    MarketingListID int NULL,
    MarketingListToDoStepID int NULL,
    TaskType varchar(1) NOT NULL,
    ProcessName varchar(50) NOT NULL,
    ClassName varchar(100) NOT NULL,
    SendDt datetime NOT NULL,
    OwnerIDList varchar(max) NOT NULL,
    EmployeeID smallint NULL,
    Name varchar(100) NULL,
    Title varchar(100) NULL,
    CustomTitle varchar(100) NULL,
    CustomText varchar(1000) NULL,
    NoteTitleID int NULL,
    Subject varchar(255) NULL,
    ReplyToAddress varchar(100) NULL,
    CC varchar(255) NULL,
    BCC varchar(255) NULL,
    RolodexValueList varchar(max) NULL,
    TFDocumentList varchar(255) NULL,
    PhoneNo_EmployeeID smallint NULL,
    TemplateID int NULL,
    StartDt datetime NULL,
    LastRemindedDt datetime NULL,
    ReoccurringInd bit NULL,
    PatternCde smallint NULL,
    DayFlags tinyint NULL,
    IterationCde tinyint NULL,
    IntervalCde tinyint NULL,
    DayNo tinyint NULL,
    MonthNo tinyint NULL,
    Every tinyint NULL,
    ReminderDesc varchar(255) NULL,
    Status tinyint NOT NULL DEFAULT 0,
    ProcessedDt datetime NULL
)
GO

-- What a client owes: an invoice's receivable, a beginning balance or a finance charge. What is
-- still owed is Amount less what ActARApply applied to it.
CREATE TABLE ActAROpen (
    ActAROpenID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    ClientID int NOT NULL,
    TypeRef char(2) NOT NULL,
    ActARSaleID int NULL,
    InvNo varchar(10) NULL,
    TrnDt datetime NOT NULL,
    DueDt datetime NULL,
    Amount money NOT NULL,
    Description varchar(255) NULL,
    PolTrackingID int NULL,
    ActGLTransactionID int NULL,
    EmployeeID int NULL,
    EnteredDt datetime NOT NULL
)
GO

-- Access lists: the permission items (by ordinal position in an ACList) and, per employee and
-- entity (BranchID holds the entity, as CPermission.GetACLs' callers pass it), the encoded ACList and
-- the role bits (RoleList) of 001 CPermission.
CREATE TABLE SecACLItem (
    OrdinalPos int NOT NULL PRIMARY KEY,
    Description varchar(100) NOT NULL
)
GO

CREATE TABLE SecEmployeeBranch (
    EmployeeID int NOT NULL,
    BranchID int NOT NULL,
    ACList varchar(1000) NULL,
    RoleList int NOT NULL DEFAULT 0,
    PRIMARY KEY (EmployeeID, BranchID)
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
    LastPrintedDt datetime NULL,
    HideInd bit NOT NULL DEFAULT 0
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
-- the key of that context (the enterprise, branch or employee ID; -1 for the defaults). The template manager
-- keeps MultiEntity\LE\MoveAgencyTemplates here (0 the agency's templates are still to be moved into the
-- entities' folders, -1 being moved, 1 moved).
CREATE TABLE XESetting (
    XESettingID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ContextLevel int NOT NULL,
    ContextKey int NOT NULL,
    Path varchar(255) NOT NULL,
    Value varchar(4000) NOT NULL
)
GO

-- Read by 001 CPermission.GetACLs and 008 CACL. No row when the employee has none in the branch.
CREATE PROCEDURE sSEC_EmployeeBranchPermissions_Get
    @BranchID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT ACList, RoleList FROM SecEmployeeBranch WHERE BranchID = @BranchID AND EmployeeID = @EmployeeID
END
GO
-- The comment of an item (one per item): ItemType is a profile class code, 'P' policy or 'L' claim.
CREATE TABLE Comment (
    CommentID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ItemID int NOT NULL,
    ItemType varchar(2) NOT NULL,
    Comments varchar(4000) NULL,
    AutoOpen int NULL,
    UpdatedBy int NULL,
    UpdatedTS datetime NULL
)
GO

-- The contract numbers an entity holds with a company (its group's or NAIC's profile).
CREATE TABLE CompanyContract (
    CompanyContractID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NULL,
    Group_ProfileID int NOT NULL,
    ContractNo varchar(30) NULL,
    SubCode varchar(25) NULL,
    Description varchar(100) NULL
)
GO
-- ===== END shared tables =====
-- ===== BEGIN shared: notes, to-do lists and reminders (008 CNotes and CCalendar; the desktop, marketing and the
-- policy imports read and copy notes too) =====

-- Note types. The code reads 'Client' and 'Prospect' by description; NoteTypeCd is the one-letter code
-- the note list is filtered on.
CREATE TABLE NoteType (
    NoteTypeID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    NoteTypeCd char(1) NULL,
    NoteTypeDescription varchar(50) NOT NULL
)
GO

INSERT INTO NoteType (NoteTypeCd, NoteTypeDescription) VALUES ('C', 'Client')
INSERT INTO NoteType (NoteTypeCd, NoteTypeDescription) VALUES ('P', 'Prospect')
GO

-- Titles of to-do lists (by source), each with the steps a new list of that title starts with.
CREATE TABLE NoteTitle (
    NoteTitleID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    Title varchar(80) NOT NULL,
    NoteSteps int NULL,
    Source int NULL
)
GO

CREATE TABLE NoteStepTemplate (
    NoteStepTemplateID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    NoteTitleID int NOT NULL,
    StepDescription varchar(50) NULL,
    SortOrder tinyint NULL
)
GO

-- A note or to-do list (NoteTitleID set) of a party (OwnerID: a client's or prospect's ProfileID, a company
-- group ...), about RefID (the owner itself, a policy ...). A company message (CompanyMsgInd) is shown on the
-- desktops until an employee clears it; its text is its history.
CREATE TABLE Note (
    NoteID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NULL,
    NoteTitleID int NULL,
    OwnerID int NULL,
    RefID int NULL,
    NoteTypeID int NULL,
    NoteSubType varchar(10) NULL,
    SubTitle varchar(80) NULL,
    AllowClearOnDownload int NOT NULL DEFAULT 0,
    Added_EmployeeID int NULL,
    AddedTS datetime NOT NULL,
    Updated_EmployeeID int NULL,
    UpdatedTS datetime NULL,
    CompanyMsgInd bit NOT NULL DEFAULT 0,
    Cleared_EmployeeID int NULL,
    ClearedTS datetime NULL
)
GO

-- The steps of a to-do list: StatusID 1 completed, 2 open.
CREATE TABLE NoteStep (
    NoteStepID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    NoteID int NOT NULL,
    NoteStepTemplateID int NULL,
    StepDescription varchar(50) NULL,
    StatusID tinyint NOT NULL DEFAULT 2,
    Comments varchar(255) NULL,
    SortOrder tinyint NULL,
    CompletedTS datetime NULL
)
GO

-- The employees a note is assigned to, each with a reminder: an appointment on the employee's calendar
-- (the employees notified of an appointment are assigned to the appointment's note).
CREATE TABLE NoteAssignment (
    NoteAssignmentID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    NoteID int NOT NULL,
    Assigned_EmployeeID int NOT NULL,
    AppointmentID int NULL,
    ReminderDesc varchar(80) NULL,
    PriorityInd tinyint NOT NULL DEFAULT 0,
    AssignTS datetime NULL
)
GO

-- The note's history: its text and what was done to it (NoteActionTypeID 1 assigned employees, 6 text).
CREATE TABLE NoteHistory (
    NoteHistoryID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    NoteID int NOT NULL,
    Added_EmployeeID int NULL,
    NoteActionTypeID int NULL,
    Content varchar(5000) NULL,
    AddedTS datetime NOT NULL
)
GO
-- ===== END shared: notes =====
-- ===== BEGIN shared: unique data and unique coverage codes =====

-- The unique data fields an entity defines (008 CAdmin's UniqueData section), and each party's values of them
-- (008 CProfile saves a party's unique data; the letter editor merges it).
CREATE TABLE UniqueDataField (
    UniqueDataFieldID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    Code varchar(50) NULL,
    FieldName varchar(50) NOT NULL,
    SortOrder int NULL
)
GO

CREATE TABLE ProfileUniqueData (
    ProfileUniqueDataID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProfileID int NOT NULL,
    UniqueDataFieldID int NOT NULL,
    FieldValue varchar(255) NULL
)
GO

-- A company's own coverage codes by line of business and state, with their descriptions (008 CTemplateManager
-- keeps them; 009's policy summaries look the descriptions up through sPOL_LookupCovDesc).
CREATE TABLE UniqueCovCd (
    UniqueCovCdID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LOBCd varchar(10) NOT NULL,
    CovCd varchar(10) NOT NULL,
    CovDesc varchar(100) NULL,
    CompanyProfileID int NOT NULL DEFAULT 0,
    StateCd varchar(2) NULL
)
GO
-- ===== END shared: unique data and unique coverage codes =====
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
    CurTermAmt money NULL,
    NetChangeAmt money NULL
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
    ProducerSubCd varchar(10) NULL,
    ProducerRoleCd varchar(20) NULL
)
GO

-- A party's names (a producer's: the holder row refers to the party, vrefXSetID of each name too; a name's
-- address and communications are XSETAddress and XSETCommunication rows under it).
CREATE TABLE XSETNameInfos (
    XSETHeaderID int NOT NULL,
    XSETID int NOT NULL,
    ParentXSETID int NULL,
    RefXSETID int NULL,
    PKGRefXSETID int NULL,
    LinkInd bit NULL
)
GO

CREATE TABLE XSETNameInfo (
    XSETHeaderID int NOT NULL,
    XSETID int NOT NULL,
    ParentXSETID int NULL,
    RefXSETID int NULL,
    PKGRefXSETID int NULL,
    LinkInd bit NULL,
    vrefXSetID int NULL,
    NameTcd varchar(10) NULL,
    FName varchar(100) NULL,
    MName varchar(50) NULL,
    LName varchar(50) NULL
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
    TaxId varchar(20) NULL,
    InsTCd varchar(1) NULL,
    AgencyKey varchar(20) NULL,
    NamePrefix varchar(10) NULL,
    NameSuffix varchar(10) NULL,
    IndexName varchar(20) NULL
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
