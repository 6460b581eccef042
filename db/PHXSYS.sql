-- ===== BEGIN 001 PhxLibS / the start: system database (agencies, sessions, network logging) =====
-- The system database of the server. Times are stored in UTC; session times are returned in the
-- agency's time zone (TimeZone.Description holds a Windows time zone name).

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

CREATE TABLE TimeZone (
    TimeZoneID int NOT NULL PRIMARY KEY,
    Description varchar(100) NOT NULL
)
GO

INSERT INTO TimeZone (TimeZoneID, Description) VALUES (1, 'UTC')
GO

-- One row per agency mounted on this server. LicenseKey and CDKey hold the agency's keys (empty
-- until the agency is licensed); Server is the database server of the agency database DBName.
CREATE TABLE RegServers (
    AgencyID int NOT NULL PRIMARY KEY,
    AgencyName varchar(100) NOT NULL,
    LicenseKey varchar(50) NOT NULL,
    CDKey varchar(50) NOT NULL,
    Server varchar(100) NULL,
    DBName varchar(100) NOT NULL,
    Sessions smallint NOT NULL,
    DBConnections smallint NOT NULL,
    TimeZoneID int NOT NULL
)
GO

-- The agency a fresh install serves: its database is the catalog Agency on the SQL Server stand-in
-- that the start runs on port 1433.
INSERT INTO RegServers (AgencyID, AgencyName, LicenseKey, CDKey, Server, DBName, Sessions, DBConnections, TimeZoneID)
VALUES (1, 'Agency', '', '', '127.0.0.1,1433', 'Agency', 5, 5, 1)
GO

-- One row per session. The client ID is SESSessionID * 65536 + CommCode.
CREATE TABLE SESSession (
    SESSessionID smallint NOT NULL PRIMARY KEY,
    AgencyID int NOT NULL,
    EmployeeID smallint NOT NULL,
    UserName varchar(50) NULL,
    StationName varchar(50) NULL,
    StationCode varchar(50) NULL,
    LicKeyKeyCode varchar(50) NULL,
    CommCode smallint NOT NULL,
    RemoteIP varchar(40) NULL,
    SessionKey varchar(50) NULL,
    SpecialRole varchar(50) NULL,
    AssignedTime datetime NOT NULL,
    LastUsedTime datetime NOT NULL,
    CallCount int NOT NULL
)
GO

-- A session with a special role may call only the (object type, method type) pairs listed here.
CREATE TABLE SECSpecialRoleAccess (
    SpecialRoleName varchar(50) NOT NULL,
    ObjectType int NOT NULL,
    MethodType int NOT NULL
)
GO

-- One row per method of each request (the login request included).
CREATE TABLE SYS_NetworkRequest (
    SYSNetworkRequestID bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AgencyID int NOT NULL,
    RequestSize int NOT NULL,
    IsLoginRequest bit NOT NULL,
    EmployeeID smallint NOT NULL,
    ObjectType tinyint NOT NULL,
    MethodType tinyint NOT NULL,
    StationName varchar(50) NULL,
    IPAddress varchar(40) NULL,
    RequestTime datetime NOT NULL
)
GO

-- One row per request answered, linked to the request row of its last method.
CREATE TABLE SYS_NetworkStatistics (
    SYSNetworkStatisticsID bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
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
    StationName varchar(50) NULL,
    Atom int NOT NULL,
    SYSNetworkRequestID bigint NOT NULL,
    StatisticsTime datetime NOT NULL
)
GO

-- Returns the new SYSNetworkRequestID.
CREATE PROCEDURE sSYS_InsertNetworkRequest
    @AgencyID int,
    @RequestSize int,
    @IsLoginRequest bit,
    @EmployeeID smallint,
    @ObjectType tinyint,
    @MethodType tinyint,
    @StationName varchar(50),
    @IPAddress varchar(40)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO SYS_NetworkRequest (AgencyID, RequestSize, IsLoginRequest, EmployeeID, ObjectType, MethodType,
        StationName, IPAddress, RequestTime)
    VALUES (@AgencyID, @RequestSize, @IsLoginRequest, @EmployeeID, @ObjectType, @MethodType,
        @StationName, @IPAddress, GETUTCDATE())
    SELECT CAST(SCOPE_IDENTITY() AS bigint)
END
GO

CREATE PROCEDURE sSYS_InsertNetworkStatistics
    @AgencyID int,
    @RequestSize int,
    @ResponseSize int,
    @ResponseTime int,
    @IsLoginRequest smallint,
    @Status smallint,
    @EmployeeID smallint,
    @ObjectType tinyint,
    @MethodType tinyint,
    @RequestParams varchar(200),
    @StationName varchar(50),
    @Atom int,
    @SYSNetworkRequestID bigint
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO SYS_NetworkStatistics (AgencyID, RequestSize, ResponseSize, ResponseTime, IsLoginRequest, Status,
        EmployeeID, ObjectType, MethodType, RequestParams, StationName, Atom, SYSNetworkRequestID, StatisticsTime)
    VALUES (@AgencyID, @RequestSize, @ResponseSize, @ResponseTime, @IsLoginRequest, @Status,
        @EmployeeID, @ObjectType, @MethodType, @RequestParams, @StationName, @Atom, @SYSNetworkRequestID, GETUTCDATE())
END
GO

-- A session row as CSessionManager reads it, its times in the agency's time zone.
CREATE VIEW vSES_Session AS
SELECT SE.SESSessionID, SE.EmployeeID, SE.StationName, SE.StationCode, SE.LicKeyKeyCode, SE.CommCode, SE.AgencyID,
    CAST(SE.AssignedTime AT TIME ZONE 'UTC' AT TIME ZONE TZ.Description AS datetime) AS AssignedTime,
    CAST(SE.LastUsedTime AT TIME ZONE 'UTC' AT TIME ZONE TZ.Description AS datetime) AS LastUsedTime,
    SE.CallCount, SE.UserName, SE.SessionKey, SE.SpecialRole
FROM SESSession SE
INNER JOIN RegServers RS ON RS.AgencyID = SE.AgencyID
INNER JOIN TimeZone TZ ON TZ.TimeZoneID = RS.TimeZoneID
GO

-- Uses the session of a client ID: stamps LastUsedTime, counts the call and returns the session,
-- or no row when no session has that ID and comm code.
CREATE PROCEDURE sSES_UseSessionByIdAndCommCode
    @SESSessionID smallint,
    @CommCode smallint
AS
BEGIN
    SET NOCOUNT ON
    UPDATE SESSession SET LastUsedTime = GETUTCDATE(), CallCount = CallCount + 1
    WHERE SESSessionID = @SESSessionID AND CommCode = @CommCode
    SELECT * FROM vSES_Session WHERE SESSessionID = @SESSessionID AND CommCode = @CommCode
END
GO

-- Uses the session that a licence key holds on a station (its own or its roaming station code) with
-- the same special role; the caller compares the user itself. No row when there is none.
CREATE PROCEDURE sSES_UseSessionByLicKey
    @AgencyID int,
    @LicKeyKeyCode varchar(50),
    @StationCode varchar(50),
    @RoamingCode varchar(50),
    @UserName varchar(50),
    @SpecialRole varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @SESSessionID smallint
    SELECT TOP 1 @SESSessionID = SESSessionID FROM SESSession
    WHERE AgencyID = @AgencyID AND LicKeyKeyCode = @LicKeyKeyCode
        AND (StationCode = @StationCode OR StationCode = @RoamingCode)
        AND ISNULL(SpecialRole, '') = ISNULL(@SpecialRole, '')
    ORDER BY LastUsedTime DESC
    IF @SESSessionID IS NULL RETURN 0
    UPDATE SESSession SET LastUsedTime = GETUTCDATE(), CallCount = CallCount + 1 WHERE SESSessionID = @SESSessionID
    SELECT * FROM vSES_Session WHERE SESSessionID = @SESSessionID
END
GO

-- Gives the lowest free session ID to a new session and returns it. With @EnforceMode 1 an agency
-- whose sessions without a special role already fill RegServers.Sessions gets no row.
CREATE PROCEDURE sSES_AssignNewSession
    @EmployeeID smallint,
    @StationName varchar(50),
    @StationCode varchar(50),
    @LicKeyKeyCode varchar(50),
    @CommCode smallint,
    @AgencyID int,
    @UserName varchar(50),
    @RemoteIP varchar(40),
    @SessionKey varchar(50),
    @SpecialRole varchar(50),
    @EnforceMode bit
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @SESSessionID smallint
    IF @EnforceMode = 1 AND (SELECT COUNT(*) FROM SESSession WHERE AgencyID = @AgencyID AND SpecialRole IS NULL)
            >= (SELECT Sessions FROM RegServers WHERE AgencyID = @AgencyID)
        RETURN 0
    IF NOT EXISTS (SELECT 1 FROM SESSession WHERE SESSessionID = 1)
        SET @SESSessionID = 1
    ELSE
        SELECT @SESSessionID = MIN(S.SESSessionID) + 1 FROM SESSession S
        WHERE NOT EXISTS (SELECT 1 FROM SESSession N WHERE N.SESSessionID = S.SESSessionID + 1)
    INSERT INTO SESSession (SESSessionID, AgencyID, EmployeeID, UserName, StationName, StationCode, LicKeyKeyCode,
        CommCode, RemoteIP, SessionKey, SpecialRole, AssignedTime, LastUsedTime, CallCount)
    VALUES (@SESSessionID, @AgencyID, @EmployeeID, @UserName, @StationName, @StationCode, @LicKeyKeyCode,
        @CommCode, @RemoteIP, @SessionKey, @SpecialRole, GETUTCDATE(), GETUTCDATE(), 0)
    SELECT * FROM vSES_Session WHERE SESSessionID = @SESSessionID
END
GO

-- Returns a row when the agency of the session holds more sessions without a special role than
-- RegServers.Sessions allows.
CREATE PROCEDURE sSES_GetExceededSession
    @SessionKey varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    SELECT SE.SESSessionID FROM SESSession SE
    INNER JOIN RegServers RS ON RS.AgencyID = SE.AgencyID
    WHERE SE.SessionKey = @SessionKey
        AND (SELECT COUNT(*) FROM SESSession X WHERE X.AgencyID = SE.AgencyID AND X.SpecialRole IS NULL) > RS.Sessions
END
GO

CREATE PROCEDURE sSES_DropSessionById
    @SESSessionID smallint
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM SESSession WHERE SESSessionID = @SESSessionID
END
GO

CREATE PROCEDURE sSES_DropAgencySessions
    @AgencyID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM SESSession WHERE AgencyID = @AgencyID
END
GO
-- ===== END 001 PhxLibS / the start =====

-- ===== BEGIN 001 PhxLibS: the agency's licence key and the server manager's network statistics =====
-- Serves PhxLibS/cLicense.vb (CLicense) and ServerManager.vb (CServerManager).

-- Stores an agency's new licence key and the number of sessions it allows.
CREATE PROCEDURE sSYS_LicenseUpdateAgencyKey
    @AgencyID int,
    @LicenseKey varchar(50),
    @SessionCount int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE RegServers SET LicenseKey = @LicenseKey, Sessions = @SessionCount WHERE AgencyID = @AgencyID
END
GO

-- An agency's requests answered between two local times (the rows are stamped in UTC): their number,
-- average response time (ms), request and response bytes, and the number that did not fully succeed
-- (status other than 100).
CREATE PROCEDURE sp_GetNetworkStatistics
    @AgencyId int,
    @StartDate datetime,
    @EndDate datetime
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Offset int
    SET @Offset = DATEDIFF(minute, GETDATE(), GETUTCDATE())
    SET @StartDate = DATEADD(minute, @Offset, @StartDate)
    SET @EndDate = DATEADD(minute, @Offset, @EndDate)
    SELECT CAST(COUNT(*) AS float) AS Requests, CAST(ISNULL(AVG(CAST(ResponseTime AS float)), 0) AS float) AS AverageResponseTime,
        CAST(ISNULL(SUM(RequestSize), 0) AS float) AS RequestBytes, CAST(ISNULL(SUM(ResponseSize), 0) AS float) AS ResponseBytes,
        CAST(ISNULL(SUM(CASE WHEN Status <> 100 THEN 1 ELSE 0 END), 0) AS float) AS Failures
    FROM SYS_NetworkStatistics
    WHERE AgencyID = @AgencyId AND StatisticsTime BETWEEN @StartDate AND @EndDate
END
GO
-- ===== END 001 PhxLibS: licence key and network statistics =====

-- ===== BEGIN 003 ObvaNex: Process Manager queue (PMRequest, PMWorkerServer, sPM_* procedures) =====
-- Times are stored in UTC. Status holds enumRequestStatus: 1 Waiting, 2 Running, 4 Success,
-- 8 Error, 16 Aborted, 32 NotReady.
CREATE TABLE PMRequest (
    PMRequestID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AgencyID int NOT NULL,
    BranchID int NOT NULL,
    EmployeeID int NOT NULL,
    FunctionName varchar(50) NOT NULL,
    Priority int NOT NULL,
    Status int NOT NULL,
    StatusText varchar(256) NULL,
    ParametersInFile bit NOT NULL,
    Parameters image NULL,
    ResultsInFile bit NOT NULL,
    Results image NULL,
    RequestTime datetime NOT NULL,
    LastUpdateTime datetime NOT NULL,
    StartTime datetime NULL,
    FinishTime datetime NULL,
    AssignedServer varchar(50) NULL
)
GO

-- One row per Process Manager worker service.
CREATE TABLE PMWorkerServer (
    PMWorkerServerID int NOT NULL PRIMARY KEY,
    Address varchar(50) NOT NULL,
    ListenerPortNum int NOT NULL
)
GO

-- The service on this machine (ProcessManager.exe): it finds its row by the registry value
-- ProcessManagerListenerAddress and serves on its port, where the server's CPMServerProxy reaches it.
INSERT INTO PMWorkerServer (PMWorkerServerID, Address, ListenerPortNum) VALUES (1, '127.0.0.1', 8501)
GO

-- Returns the new PMRequestID.
CREATE PROCEDURE sPM_AddRequest
    @AgencyID int,
    @BranchID int,
    @EmployeeID int,
    @FunctionName varchar(50),
    @Priority int,
    @Parameters image,
    @ParametersInFile bit,
    @Results image,
    @ResultsInFile bit,
    @Status int,
    @StatusText varchar(256)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO PMRequest (AgencyID, BranchID, EmployeeID, FunctionName, Priority, Status, StatusText,
        ParametersInFile, Parameters, ResultsInFile, Results, RequestTime, LastUpdateTime)
    VALUES (@AgencyID, @BranchID, @EmployeeID, @FunctionName, @Priority, @Status, @StatusText,
        @ParametersInFile, @Parameters, @ResultsInFile, @Results, GETUTCDATE(), GETUTCDATE())
    SELECT CAST(SCOPE_IDENTITY() AS int)
END
GO

-- Returns the PMRequestID, or no row when the request does not exist. A finished status
-- (Success, Error, Aborted) stamps FinishTime; any other status clears it.
CREATE PROCEDURE sPM_UpdateRequest
    @PMRequestID int,
    @Priority int,
    @Results image,
    @ResultsInFile bit,
    @Status int,
    @StatusText varchar(256)
AS
BEGIN
    SET NOCOUNT ON
    UPDATE PMRequest
    SET Priority = @Priority, Results = @Results, ResultsInFile = @ResultsInFile, Status = @Status,
        StatusText = @StatusText, LastUpdateTime = GETUTCDATE(),
        FinishTime = CASE WHEN @Status IN (4, 8, 16) THEN GETUTCDATE() ELSE NULL END
    WHERE PMRequestID = @PMRequestID
    SELECT PMRequestID FROM PMRequest WHERE PMRequestID = @PMRequestID
END
GO

-- Moves one Waiting request to Running. Returns 1 when it did, 0 when the request was not Waiting.
CREATE PROCEDURE sPM_ReserveRequest
    @PMRequestID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE PMRequest
    SET Status = 2, StartTime = GETUTCDATE(), LastUpdateTime = GETUTCDATE()
    WHERE PMRequestID = @PMRequestID AND Status = 1
    SELECT CAST(@@ROWCOUNT AS bit)
END
GO

-- Moves the first Waiting request (highest Priority, then lowest PMRequestID) to Running on the
-- given server. Returns its PMRequestID, or NULL when none is waiting.
CREATE PROCEDURE sPM_ReserveNextPMRequest
    @AssignedServer varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @PMRequestID int
    SELECT TOP 1 @PMRequestID = PMRequestID FROM PMRequest WHERE Status = 1 ORDER BY Priority DESC, PMRequestID
    UPDATE PMRequest
    SET Status = 2, AssignedServer = @AssignedServer, StartTime = GETUTCDATE(), LastUpdateTime = GETUTCDATE()
    WHERE PMRequestID = @PMRequestID AND Status = 1
    IF @@ROWCOUNT = 0 SET @PMRequestID = NULL
    SELECT @PMRequestID
END
GO

-- Used when the registry value ProcessManagerSupportsSpecialTasks is 1. Nothing in the code tells
-- the special tasks apart, so it reserves as sPM_ReserveNextPMRequest does.
CREATE PROCEDURE sPM_ReserveNextRequest
    @AssignedServer varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    EXEC sPM_ReserveNextPMRequest @AssignedServer
END
GO
-- ===== END 003 ObvaNex =====

-- ===== BEGIN the scheduler: the central schedules (001 PhxLibS CSchedulerTaskManager / CSchedulerTask) =====
-- The scheduler searches the system database first (its tasks have AgencyID 0), then each agency's;
-- the tables and sSCH_GetScheduledTasks are those of Agency.Marketing.sql.
CREATE TABLE SCHProcesses (
    SCHProcessesID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProcessName varchar(50) NOT NULL,
    ClassName varchar(100) NOT NULL,
    InitParameters varchar(1000) NULL
)
GO

CREATE TABLE SCHRecurrence (
    SCHRecurrenceID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PatternCde tinyint NOT NULL,
    DayFlags tinyint NOT NULL,
    IterationCde tinyint NOT NULL,
    IntervalCde tinyint NOT NULL,
    DayNo tinyint NOT NULL,
    MonthNo tinyint NOT NULL,
    Every tinyint NOT NULL
)
GO

CREATE TABLE SCHSchedules (
    SCHSchedulesID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SCHProcessesID int NOT NULL,
    EnterpriseID int NOT NULL,
    EmployeeID smallint NOT NULL,
    ProcessType bit NOT NULL,
    StartTime datetime NOT NULL,
    RecurrenceIndicator bit NOT NULL,
    SCHRecurrenceID int NULL,
    StartDt datetime NULL,
    EndDt datetime NULL
)
GO

CREATE TABLE SCHProcessHistory (
    SCHProcessHistoryID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SCHProcessesID int NOT NULL,
    RunTime datetime NOT NULL,
    PMRequestID int NULL
)
GO

CREATE PROCEDURE sSCH_GetScheduledTasks
AS
BEGIN
    SET NOCOUNT ON
    SELECT S.SCHSchedulesID, S.SCHProcessesID, P.ProcessName, P.ClassName, ISNULL(P.InitParameters, '') AS InitParameters,
        S.EmployeeID, S.StartTime, S.StartDt, S.EndDt, S.SCHRecurrenceID, R.PatternCde, R.DayFlags, R.IterationCde,
        R.IntervalCde, R.DayNo, R.MonthNo, R.Every,
        (SELECT MAX(H.RunTime) FROM SCHProcessHistory H WHERE H.SCHProcessesID = S.SCHProcessesID) AS LastRunTime
    FROM SCHSchedules S
    INNER JOIN SCHProcesses P ON P.SCHProcessesID = S.SCHProcessesID
    LEFT JOIN SCHRecurrence R ON R.SCHRecurrenceID = S.SCHRecurrenceID
    ORDER BY S.SCHSchedulesID
END
GO
-- ===== END the scheduler =====

-- ===== 008 CPolicy's policy summary: the HTML templates and the sections of a summary =====
-- Read through the system connection (GetHTMLTemplate, GetHTMLPolicySummary); the rows are the
-- summary's configuration.
CREATE TABLE HTMLTemplate (
    HTMLTemplateID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    TemplateName varchar(128) NOT NULL,
    TemplateHTML text NULL,
    RepeatingInd bit NOT NULL DEFAULT 0,
    FieldMapping text NULL
)
GO

CREATE TABLE HTMLPolicySummary (
    HTMLPolicySummaryID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name varchar(128) NOT NULL,
    ParentName varchar(128) NULL,
    TemplateName varchar(128) NULL,
    sectionheader varchar(255) NULL,
    sectionheaderonly bit NOT NULL DEFAULT 0,
    indentionlevel int NOT NULL DEFAULT 0,
    isfieldlistrecordset bit NOT NULL DEFAULT 0,
    useparentrecordset bit NOT NULL DEFAULT 0,
    parentxmark varchar(50) NULL,
    RelationshipString varchar(1000) NULL,
    fielddefinition varchar(4000) NULL,
    LOBFilter varchar(100) NULL,
    Seq int NOT NULL DEFAULT 0,
    Multiroot bit NOT NULL DEFAULT 0
)
GO

-- The templates: ^^Token^^ is filled from the data row's column at the token's place in FieldMapping
-- (CHTMLTemplate), ^^_sectionheader^^ and ^^_indention^^ from the section; a repeating template repeats
-- its <tbody> part once a row. The sections of 009 CHTMLGenerator (client summary, snapshot, individual):
INSERT INTO HTMLTemplate (TemplateName, RepeatingInd, FieldMapping, TemplateHTML) VALUES
('SectionHeaderOnly', 0, '', '<h3 class=^^_indention^^>^^_sectionheader^^</h3>'),
('WhiteSpace', 0, '', '<p class=^^_indention^^>^^_sectionheader^^</p>'),
('Contacts4A', 0, 'FullName,Addr1,Addr2,City,State,Zip,Phone,Fax,Web,Email,ProfileID,CommentLogo,ProfileType,PhoneExt,FaxExt,OwnerID',
 '<table class=^^_indention^^><tr><th colspan=2>^^_sectionheader^^</th></tr><tr><td>Name</td><td>^^FullName^^</td></tr>' +
 '<tr><td>Address</td><td>^^Addr1^^ ^^Addr2^^<br>^^City^^ ^^State^^ ^^Zip^^</td></tr><tr><td>Phone</td><td>^^Phone^^ ^^PhoneExt^^</td></tr>' +
 '<tr><td>Fax</td><td>^^Fax^^ ^^FaxExt^^</td></tr><tr><td>Web</td><td>^^Web^^</td></tr><tr><td>E-mail</td><td>^^Email^^</td></tr></table>'),
('RollodexList', 1, 'Type,Value,Ext,Description',
 '<table class=^^_indention^^><tr><th colspan=4>^^_sectionheader^^</th></tr><tbody><tr><td>^^Type^^</td><td>^^Value^^</td><td>^^Ext^^</td><td>^^Description^^</td></tr></tbody></table>'),
('AccountingAccountInfo', 0, 'Producer,CSR,AccountingContact,YTDAgencyBill,YTDDirectBill,YTDTotal,CurrBalance,FIAgencyBill,FIDirectBill,FITotal,ACBal30,ACBal60,ACBal90,TotalBalance,ACBal90+,Class0,Class30,Class60,Class90,Class90Plus,ClientType,ClientStatus,ClientSince,ClassTotal,Terms,FinanceCharges,Statements,BalCurrentLabel,Bal30Label,Bal60Label,Bal90Label,Bal90PlusLabel',
 '<table class=^^_indention^^><tr><th colspan=2>^^_sectionheader^^</th></tr><tr><td>Producer</td><td>^^Producer^^</td></tr><tr><td>CSR</td><td>^^CSR^^</td></tr>' +
 '<tr><td>Type</td><td>^^ClientType^^</td></tr><tr><td>Status</td><td>^^ClientStatus^^</td></tr><tr><td>Since</td><td>^^ClientSince^^</td></tr></table>'),
('ClientBranchSettings2', 0, 'BranchName,DivisionName,DepartmentName',
 '<table class=^^_indention^^><tr><th colspan=2>^^_sectionheader^^</th></tr><tr><td>Branch</td><td>^^BranchName^^</td></tr>' +
 '<tr><td>Division</td><td>^^DivisionName^^</td></tr><tr><td>Department</td><td>^^DepartmentName^^</td></tr></table>'),
('ClientCrossReference_null', 1, 'ProfileID', '<table class=^^_indention^^><tr><th>^^_sectionheader^^</th></tr><tbody><tr><td>^^ProfileID^^</td></tr></tbody></table>'),
('ClientCrossReference2', 1, 'ProfileID,RelationID,ClientRefName,ClientRefAddr1,ClientRefAddr2,ClientRefCity,ClientRefState,ClientRefZIP,ClientRefPhone,ClientRefEMail,ReferenceCount',
 '<table class=^^_indention^^><tr><th colspan=4>^^_sectionheader^^</th></tr><tbody><tr><td>^^ClientRefName^^</td>' +
 '<td>^^ClientRefAddr1^^ ^^ClientRefAddr2^^ ^^ClientRefCity^^ ^^ClientRefState^^ ^^ClientRefZIP^^</td><td>^^ClientRefPhone^^</td><td>^^ClientRefEMail^^</td></tr></tbody></table>'),
('NotesList', 1, 'Notes,ReminderDate,NoteID,NoteTitle,RefType,EditorType,LastUpdated,RefDisplayName,AssignedTo',
 '<table class=^^_indention^^><tr><th colspan=5>^^_sectionheader^^</th></tr><tbody><tr><td>^^ReminderDate^^</td><td>^^NoteTitle^^</td>' +
 '<td>^^RefDisplayName^^</td><td>^^AssignedTo^^</td><td>^^LastUpdated^^</td></tr></tbody></table>'),
('NotesList2', 1, 'ReminderDate,NoteID,NoteTitle,RefType,EditorType,LastUpdated',
 '<table class=^^_indention^^><tr><th colspan=3>^^_sectionheader^^</th></tr><tbody><tr><td>^^ReminderDate^^</td><td>^^NoteTitle^^</td><td>^^LastUpdated^^</td></tr></tbody></table>'),
('NotesList3', 1, 'LastUpdated,NoteID,NoteTitle,RefType,EditorType',
 '<table class=^^_indention^^><tr><th colspan=2>^^_sectionheader^^</th></tr><tbody><tr><td>^^LastUpdated^^</td><td>^^NoteTitle^^</td></tr></tbody></table>'),
('Claims', 1, 'PolClaimID,ClaimCode,Status,LossDt,PolicyNo,ProfileID,ProfileID,CommentLogo',
 '<table class=^^_indention^^><tr><th colspan=4>^^_sectionheader^^</th></tr><tbody><tr><td>^^ClaimCode^^</td><td>^^Status^^</td><td>^^LossDt^^</td><td>^^PolicyNo^^</td></tr></tbody></table>'),
('Claims2', 1, 'PolClaimID,ClaimCode,Status,LossDt,PolicyNo,ProfileID,ProfileID,CommentLogo',
 '<table class=^^_indention^^><tr><th colspan=4>^^_sectionheader^^</th></tr><tbody><tr><td>^^ClaimCode^^</td><td>^^Status^^</td><td>^^LossDt^^</td><td>^^PolicyNo^^</td></tr></tbody></table>'),
('Policies2', 1, 'PolicyID,PolicyNo,Premium,Status,EffDt,LOBCode,ProfileID,CommentLogo,Display,CompanyLogo,CompanyName,Producer,CSR,TSImagePath,ICompanyName,POLDescription,BillingMethod,ExpDt',
 '<table class=^^_indention^^><tr><th colspan=8>^^_sectionheader^^</th></tr><tbody><tr><td>^^PolicyNo^^</td><td>^^Status^^</td><td>^^EffDt^^ - ^^ExpDt^^</td>' +
 '<td>^^LOBCode^^ ^^POLDescription^^</td><td>^^CompanyName^^</td><td>^^Premium^^</td><td>^^Producer^^</td><td>^^CSR^^</td></tr></tbody></table>'),
('SubContacts', 1, 'ProfileID,FullName,ProfileType,CommentLogo,OwnerID,Phone,PhoneExt,Email,Title,Relation',
 '<table class=^^_indention^^><tr><th colspan=5>^^_sectionheader^^</th></tr><tbody><tr><td>^^FullName^^</td><td>^^Title^^</td><td>^^Relation^^</td>' +
 '<td>^^Phone^^ ^^PhoneExt^^</td><td>^^Email^^</td></tr></tbody></table>'),
('CompanyContractNo', 1, 'ContractNo,SubCode',
 '<table class=^^_indention^^><tr><th colspan=2>^^_sectionheader^^</th></tr><tbody><tr><td>^^ContractNo^^</td><td>^^SubCode^^</td></tr></tbody></table>'),
('IndividualSummary', 0, 'Salutation,Title,DOB,SSN,Relation,LicenseNo,ProfileID',
 '<table class=^^_indention^^><tr><td>Salutation</td><td>^^Salutation^^</td></tr><tr><td>Title</td><td>^^Title^^</td></tr><tr><td>Date of birth</td><td>^^DOB^^</td></tr>' +
 '<tr><td>Tax ID</td><td>^^SSN^^</td></tr><tr><td>Relation</td><td>^^Relation^^</td></tr><tr><td>Licence</td><td>^^LicenseNo^^</td></tr></table>'),
('ClaimInformation', 0, 'LossDt,ClaimCode,Status,LossDesc,LossDetail,PolicyNo,EffDt,LOBCode,ReportDt,UpdateDt,Update_Employee,ProbableLossAmt,CoReserveAmt,CauseOfLoss,Catastrophe,Comments,polclaimid,ProfileID',
 '<table class=^^_indention^^><tr><th colspan=2>^^_sectionheader^^</th></tr><tr><td>Claim</td><td>^^ClaimCode^^ ^^Status^^</td></tr><tr><td>Loss</td><td>^^LossDt^^ ^^LossDesc^^ ^^LossDetail^^</td></tr>' +
 '<tr><td>Policy</td><td>^^PolicyNo^^ ^^LOBCode^^ ^^EffDt^^</td></tr><tr><td>Reported</td><td>^^ReportDt^^</td></tr><tr><td>Updated</td><td>^^UpdateDt^^ ^^Update_Employee^^</td></tr>' +
 '<tr><td>Probable loss</td><td>^^ProbableLossAmt^^</td></tr><tr><td>Reserve</td><td>^^CoReserveAmt^^</td></tr><tr><td>Cause</td><td>^^CauseOfLoss^^ ^^Catastrophe^^</td></tr><tr><td>Comments</td><td>^^Comments^^</td></tr></table>'),
('CommentOnly', 0, 'Comments,ItemName,CommentType,CommentLogo', '<p class=^^_indention^^>^^Comments^^</p>'),
('LossRun', 1, 'LossDt,ClaimCode,ClaimStatus,TotalPymtAmt,LossDesc,CoReserveAmt,ClientName,PolicyNo,LOBCode,NAICCode',
 '<table class=^^_indention^^><tr><th colspan=10>^^_sectionheader^^</th></tr><tbody><tr><td>^^LossDt^^</td><td>^^ClaimCode^^</td><td>^^ClaimStatus^^</td><td>^^TotalPymtAmt^^</td>' +
 '<td>^^LossDesc^^</td><td>^^CoReserveAmt^^</td><td>^^ClientName^^</td><td>^^PolicyNo^^</td><td>^^LOBCode^^</td><td>^^NAICCode^^</td></tr></tbody></table>')
GO

-- The policy summary of the line AUTOP (CPolicySummarizer): the page SummaryAUTOP, whose FieldMapping
-- names its sections, and each section's data, a link of the policy's XSet.
INSERT INTO HTMLTemplate (TemplateName, RepeatingInd, FieldMapping, TemplateHTML) VALUES
('PageAUTOP', 0, 'PolicyAUTOP,InsuredAUTOP', '<h1>Policy Summary</h1><table>^^PolicyAUTOP^^^^InsuredAUTOP^^</table>'),
('PolicyAUTOP', 0, 'PolicyNo,CurTermAmt', '<tr><td>Policy No.</td><td>^^PolicyNo^^</td></tr><tr><td>Premium</td><td>^^CurTermAmt^^</td></tr>'),
('InsuredAUTOP', 0, 'FName,LName', '<tr><td>Insured</td><td>^^FName^^ ^^LName^^</td></tr>')
GO

INSERT INTO HTMLPolicySummary (Name, ParentName, TemplateName, sectionheader, RelationshipString, fielddefinition, LOBFilter, Seq) VALUES
('SummaryAUTOP', NULL, 'PageAUTOP', '', '', '', '', 0),
('PolicyAUTOP', 'SummaryAUTOP', 'PolicyAUTOP', '', ':PolicyInfo::0', 'PolicyNo.1,CurTermAmt.1', '', 1),
('InsuredAUTOP', 'SummaryAUTOP', 'InsuredAUTOP', '', ':Insured::0', 'FName.1,LName.1', '', 2)
GO
