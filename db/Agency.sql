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
    DefaultHomePath varchar(255) NULL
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
    Password varchar(50) NULL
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
