-- ===== 001 PhxLibS: the library's own procedures in the agency database =====
-- Serves PhxLibS: the document store (CTFiles.cls.vb CTFileRequest, CTFileSystem.vb, CTFFolder.vb,
-- CTFSearches.vb), the activity log (CActivities.vb), application settings (clsAppSettings.vb), the licence
-- slots (CSlots.vb) and the agency (CAgency.vb). Their tables (TF*, LOG*, XESetting, LICKEY, Employee) are in
-- Agency.sql. Times that these procedures stamp are UTC; times that the callers pass are stored as given.

-- ---------- the agency ----------

-- The database version as text (Major.Minor.Build).
CREATE PROCEDURE sSYS_Version
AS
BEGIN
    SET NOCOUNT ON
    SELECT CAST(Major AS varchar(10)) + '.' + CAST(Minor AS varchar(10)) + '.' + CAST(Build AS varchar(10)) AS Version
    FROM SYSVersion
END
GO

-- The employee that stands for the agency itself (the lowest one marked HouseAccount); no row when none is.
CREATE PROCEDURE sSYS_GetHouseAccountEmployeeId
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 EmployeeID FROM Employee WHERE HouseAccount = 1 ORDER BY EmployeeID
END
GO

-- ---------- licence slots (LICKEY) ----------

CREATE PROCEDURE sSYS_LicenseLoadKeys
AS
BEGIN
    SET NOCOUNT ON
    SELECT LicKeyID, SlotNo, StationCode, RoamingStationCode, MachineName, RoamingName, Value
    FROM LICKEY ORDER BY SlotNo, LicKeyID
END
GO

CREATE PROCEDURE sSYS_LicenseClearKeys
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM LICKEY
END
GO

-- Puts a slot back under its own LicKeyID; a slot without one (0 or less) gets a new ID.
CREATE PROCEDURE sSYS_LicenseAddKey
    @LicKeyID int,
    @SlotNo smallint,
    @StationCode varchar(50),
    @RoamingStationCode varchar(50),
    @MachineName varchar(50),
    @RoamingName varchar(50),
    @Value varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    IF @LicKeyID > 0
    BEGIN
        SET IDENTITY_INSERT LICKEY ON
        INSERT INTO LICKEY (LicKeyID, SlotNo, StationCode, RoamingStationCode, MachineName, RoamingName, Value)
        VALUES (@LicKeyID, @SlotNo, @StationCode, @RoamingStationCode, @MachineName, @RoamingName, @Value)
        SET IDENTITY_INSERT LICKEY OFF
    END
    ELSE
        INSERT INTO LICKEY (SlotNo, StationCode, RoamingStationCode, MachineName, RoamingName, Value)
        VALUES (@SlotNo, @StationCode, @RoamingStationCode, @MachineName, @RoamingName, @Value)
END
GO

-- ---------- application settings (XESetting) ----------

CREATE PROCEDURE sXE_GetSetting
    @ContextLevel int,
    @ContextKey int,
    @Path varchar(255)
AS
BEGIN
    SET NOCOUNT ON
    SELECT Value FROM XESetting WHERE ContextLevel = @ContextLevel AND ContextKey = @ContextKey AND Path = @Path
END
GO

-- Stores the value of a path in one context; a NULL value deletes it.
CREATE PROCEDURE sXE_SetSetting
    @ContextLevel int,
    @ContextKey int,
    @Path varchar(255),
    @Value varchar(4000)
AS
BEGIN
    SET NOCOUNT ON
    IF @Value IS NULL
        DELETE FROM XESetting WHERE ContextLevel = @ContextLevel AND ContextKey = @ContextKey AND Path = @Path
    ELSE IF EXISTS (SELECT 1 FROM XESetting WHERE ContextLevel = @ContextLevel AND ContextKey = @ContextKey AND Path = @Path)
        UPDATE XESetting SET Value = @Value
        WHERE ContextLevel = @ContextLevel AND ContextKey = @ContextKey AND Path = @Path
    ELSE
        INSERT INTO XESetting (ContextLevel, ContextKey, Path, Value) VALUES (@ContextLevel, @ContextKey, @Path, @Value)
END
GO

-- The settings that apply to an employee of a branch of an enterprise: the defaults and application
-- settings, and those of that enterprise, branch and employee.
CREATE PROCEDURE sXE_GetAllSettings
    @EnterpriseId int,
    @BranchId int,
    @EmployeeId int
AS
BEGIN
    SET NOCOUNT ON
    SELECT ContextLevel, ContextKey, Path, Value FROM XESetting
    WHERE ContextLevel IN (1, 2)
        OR (ContextLevel = 4 AND ContextKey = @EnterpriseId)
        OR (ContextLevel = 8 AND ContextKey = @BranchId)
        OR (ContextLevel = 32 AND ContextKey = @EmployeeId)
    ORDER BY ContextLevel, Path
END
GO

-- ---------- the activity log (LOGActivity and the policy, claim and company-message rows) ----------

-- Returns the new ActivityID.
CREATE PROCEDURE sLOG_NewActivity
    @ParentActivityID int,
    @ActivityType smallint,
    @StartTime datetime,
    @EndTime datetime,
    @UserId int,
    @ResultType smallint,
    @Description varchar(4000),
    @ModuleID smallint,
    @ApplicationID smallint,
    @ObjectID int,
    @ObjectType smallint,
    @ModuleName varchar(100) = NULL
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO LOGActivity (ParentActivityID, ActivityType, StartTime, EndTime, UserID, Status, Description, ModuleID,
        ApplicationID, ObjectID, ObjectType, ModuleName)
    VALUES (ISNULL(@ParentActivityID, 0), @ActivityType, @StartTime, @EndTime, @UserId, @ResultType, @Description, @ModuleID,
        @ApplicationID, @ObjectID, @ObjectType, @ModuleName)
    RETURN CAST(SCOPE_IDENTITY() AS int)
END
GO

-- Ends an activity with its result (and a description, when one is given). Returns the ActivityID, 0
-- when there is no such activity.
CREATE PROCEDURE sLOG_UpdateActivity
    @ActivityID int,
    @EndTime datetime,
    @ResultType smallint,
    @Description varchar(4000) = NULL
AS
BEGIN
    SET NOCOUNT ON
    UPDATE LOGActivity
    SET EndTime = @EndTime, Status = @ResultType,
        Description = CASE WHEN ISNULL(@Description, '') = '' THEN Description ELSE @Description END
    WHERE ActivityID = @ActivityID
    IF @@ROWCOUNT = 0 RETURN 0
    RETURN @ActivityID
END
GO

-- Returns the new PolicyActivityID.
CREATE PROCEDURE sLOG_NewPolicyActivity
    @ActivityID int,
    @PolicyStatus varchar(50),
    @PolicyNumber varchar(50),
    @TransactionType varchar(20),
    @InsuredName varchar(100),
    @EffectiveDate datetime,
    @ExpirationDate datetime,
    @MatchStatus int,
    @TransactionEffectiveDate datetime,
    @CompanyNAICID int,
    @PolicyTrackingID int,
    @NetChangePremium money,
    @FileName varchar(255),
    @ErrorDescription varchar(4000),
    @MessageNumber int,
    @TransactionNumber int,
    @PolicyActivityType smallint,
    @CompanyGroupProfileID int,
    @ContractNo varchar(50) = NULL,
    @ProdSubCode varchar(50) = NULL
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO LOGPolicyActivity (ActivityID, PolicyStatus, PolicyNumber, TransactionType, InsuredName, EffectiveDate,
        ExpirationDate, MatchStatus, TransactionEffectiveDate, CompanyNAICID, PolicyTrackingID, NetChangePremium, FileName,
        ErrorDescription, MessageNumber, TransactionNumber, PolicyActivityType, CompanyGroupProfileID, ContractNo, ProdSubCode)
    VALUES (@ActivityID, @PolicyStatus, @PolicyNumber, @TransactionType, @InsuredName, @EffectiveDate,
        @ExpirationDate, @MatchStatus, @TransactionEffectiveDate, @CompanyNAICID, @PolicyTrackingID, @NetChangePremium, @FileName,
        @ErrorDescription, @MessageNumber, @TransactionNumber, @PolicyActivityType, @CompanyGroupProfileID, @ContractNo, @ProdSubCode)
    RETURN CAST(SCOPE_IDENTITY() AS int)
END
GO

-- Returns the new ClaimActivityID.
CREATE PROCEDURE sLOG_NewClaimActivity
    @ActivityID int,
    @ClaimCd varchar(50),
    @CoClaimCd varchar(50),
    @LossDt datetime,
    @ReportDt datetime,
    @PolicyNumber varchar(50),
    @InsuredName varchar(100),
    @MatchStatus int,
    @CompanyNAICID int,
    @PolTrackingID int,
    @PolClaimTrackingID int,
    @FileName varchar(255),
    @ClaimActivityType smallint,
    @ErrorDescription varchar(4000),
    @CompanyGroupProfileID int,
    @BusinessPurposeTCd varchar(20)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO LOGClaimActivity (ActivityID, ClaimCd, CoClaimCd, LossDt, ReportDt, PolicyNumber, InsuredName, MatchStatus,
        CompanyNAICID, PolTrackingID, PolClaimTrackingID, FileName, ClaimActivityType, ErrorDescription, CompanyGroupProfileID,
        BusinessPurposeTCd)
    VALUES (@ActivityID, @ClaimCd, @CoClaimCd, @LossDt, @ReportDt, @PolicyNumber, @InsuredName, @MatchStatus,
        @CompanyNAICID, @PolTrackingID, @PolClaimTrackingID, @FileName, @ClaimActivityType, @ErrorDescription, @CompanyGroupProfileID,
        @BusinessPurposeTCd)
    RETURN CAST(SCOPE_IDENTITY() AS int)
END
GO

-- Returns the new EDocMsgActivityID.
CREATE PROCEDURE sLOG_NewEDocMsgActivity
    @ActivityID int,
    @PolClaimID int,
    @ClaimCode varchar(50),
    @CoClaimCd varchar(50),
    @LossDt datetime,
    @PolicyNumber varchar(50),
    @InsuredName varchar(100),
    @CompanyNAICID int,
    @PolTrackingID int,
    @FileName varchar(255),
    @EDocMsgActivityType smallint,
    @ErrorDescription varchar(4000),
    @CompanyGroupProfileID int,
    @RemarkText varchar(4000),
    @NoteID int
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO LOGEDocMsgActivity (ActivityID, PolClaimID, ClaimCode, CoClaimCd, LossDt, PolicyNumber, InsuredName,
        CompanyNAICID, PolTrackingID, FileName, EDocMsgActivityType, ErrorDescription, CompanyGroupProfileID, RemarkText, NoteID)
    VALUES (@ActivityID, @PolClaimID, @ClaimCode, @CoClaimCd, @LossDt, @PolicyNumber, @InsuredName,
        @CompanyNAICID, @PolTrackingID, @FileName, @EDocMsgActivityType, @ErrorDescription, @CompanyGroupProfileID, @RemarkText, @NoteID)
    RETURN CAST(SCOPE_IDENTITY() AS int)
END
GO

-- The activities under one parent (0: the top-level ones) that started between the two times, of one
-- module and user (0: any).
CREATE PROCEDURE sLOG_GetActivities
    @iParentID int,
    @iModuleID int,
    @iUserID int,
    @dtStartDate datetime,
    @dtEndDate datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT ActivityID, ParentActivityID, ActivityType, StartTime, EndTime, UserID, Status, Description, ModuleID,
        ApplicationID, ObjectID, ObjectType, ModuleName
    FROM LOGActivity
    WHERE ParentActivityID = @iParentID AND (@iModuleID = 0 OR ModuleID = @iModuleID) AND (@iUserID = 0 OR UserID = @iUserID)
        AND StartTime BETWEEN @dtStartDate AND @dtEndDate
    ORDER BY StartTime, ActivityID
END
GO

-- Every activity, at any level, that started between the two times, of one module and user (0: any).
CREATE PROCEDURE sLOG_GetAllActivities
    @iModuleID int,
    @iUserID int,
    @dtStartDate datetime,
    @dtEndDate datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT ActivityID, ParentActivityID, ActivityType, StartTime, EndTime, UserID, Status, Description, ModuleID,
        ApplicationID, ObjectID, ObjectType, ModuleName
    FROM LOGActivity
    WHERE (@iModuleID = 0 OR ModuleID = @iModuleID) AND (@iUserID = 0 OR UserID = @iUserID)
        AND StartTime BETWEEN @dtStartDate AND @dtEndDate
    ORDER BY StartTime, ActivityID
END
GO

-- ---------- the communication history (CActivities.GetCommunicationHistory) ----------
-- Each takes the entity (0: any), the time span of the activities, a module (the handler passes its
-- number of months here; the span already bounds the history) and a company group's profile (0: any).

-- The policy rows with the activity they were logged under and the entity of its user.
CREATE VIEW vLOG_PolicyActivity AS
SELECT P.PolicyActivityID, P.ActivityID, A.StartTime, A.UserID, E.EntityID, P.PolicyStatus, P.PolicyNumber, P.TransactionType,
    P.InsuredName, P.EffectiveDate, P.ExpirationDate, P.MatchStatus, P.TransactionEffectiveDate, P.CompanyNAICID,
    P.PolicyTrackingID, P.NetChangePremium, P.FileName, P.ErrorDescription, P.MessageNumber, P.TransactionNumber,
    P.PolicyActivityType, P.CompanyGroupProfileID, P.ContractNo, P.ProdSubCode
FROM LOGPolicyActivity P
INNER JOIN LOGActivity A ON A.ActivityID = P.ActivityID
LEFT JOIN Employee E ON E.EmployeeID = A.UserID
GO

-- The download sessions (activities of the download module, 1).
CREATE PROCEDURE sCMH_GetSession
    @EntityId int,
    @dtStartDate datetime,
    @dtEndDate datetime,
    @iModuleID int,
    @iCompanyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT A.ActivityID, A.StartTime, A.EndTime, A.UserID, A.Status, A.Description
    FROM LOGActivity A LEFT JOIN Employee E ON E.EmployeeID = A.UserID
    WHERE A.ModuleID = 1 AND A.StartTime BETWEEN @dtStartDate AND @dtEndDate
        AND (@EntityId = 0 OR E.EntityID = @EntityId)
    ORDER BY A.StartTime, A.ActivityID
END
GO

-- Policies logged with a warning or a failure.
CREATE PROCEDURE sCMH_GetExceptionList
    @EntityId int,
    @dtStartDate datetime,
    @dtEndDate datetime,
    @iModuleID int,
    @iCompanyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM vLOG_PolicyActivity
    WHERE PolicyActivityType IN (2, 3) AND StartTime BETWEEN @dtStartDate AND @dtEndDate
        AND (@EntityId = 0 OR EntityID = @EntityId) AND (@iCompanyID = 0 OR CompanyGroupProfileID = @iCompanyID)
    ORDER BY StartTime, PolicyActivityID
END
GO

-- The company groups that policy rows were logged for, with their names.
CREATE PROCEDURE sCMH_GetCompanies
    @EntityId int,
    @dtStartDate datetime,
    @dtEndDate datetime,
    @iModuleID int,
    @iCompanyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT DISTINCT V.CompanyGroupProfileID, P.Name AS CompanyName
    FROM vLOG_PolicyActivity V LEFT JOIN Profile P ON P.ProfileID = V.CompanyGroupProfileID
    WHERE V.CompanyGroupProfileID IS NOT NULL AND V.StartTime BETWEEN @dtStartDate AND @dtEndDate
        AND (@EntityId = 0 OR V.EntityID = @EntityId) AND (@iCompanyID = 0 OR V.CompanyGroupProfileID = @iCompanyID)
    ORDER BY CompanyName
END
GO

-- Policies imported (logged as a success).
CREATE PROCEDURE sCMH_GetPolicyFileList
    @EntityId int,
    @dtStartDate datetime,
    @dtEndDate datetime,
    @iModuleID int,
    @iCompanyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM vLOG_PolicyActivity
    WHERE PolicyActivityType = 1 AND StartTime BETWEEN @dtStartDate AND @dtEndDate
        AND (@EntityId = 0 OR EntityID = @EntityId) AND (@iCompanyID = 0 OR CompanyGroupProfileID = @iCompanyID)
    ORDER BY StartTime, PolicyActivityID
END
GO

-- Billing (commission) rows.
CREATE PROCEDURE sCMH_GetCommissionList
    @EntityId int,
    @dtStartDate datetime,
    @dtEndDate datetime,
    @iModuleID int,
    @iCompanyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM vLOG_PolicyActivity
    WHERE PolicyActivityType = 6 AND StartTime BETWEEN @dtStartDate AND @dtEndDate
        AND (@EntityId = 0 OR EntityID = @EntityId) AND (@iCompanyID = 0 OR CompanyGroupProfileID = @iCompanyID)
    ORDER BY StartTime, PolicyActivityID
END
GO

-- Company messages.
CREATE PROCEDURE sCMH_GetCompanyMessages
    @EntityId int,
    @dtStartDate datetime,
    @dtEndDate datetime,
    @iModuleID int,
    @iCompanyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM vLOG_PolicyActivity
    WHERE PolicyActivityType = 7 AND StartTime BETWEEN @dtStartDate AND @dtEndDate
        AND (@EntityId = 0 OR EntityID = @EntityId) AND (@iCompanyID = 0 OR CompanyGroupProfileID = @iCompanyID)
    ORDER BY StartTime, PolicyActivityID
END
GO

-- DPA rows.
CREATE PROCEDURE sCMH_GetDPAList
    @EntityId int,
    @dtStartDate datetime,
    @dtEndDate datetime,
    @iModuleID int,
    @iCompanyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM vLOG_PolicyActivity
    WHERE PolicyActivityType = 5 AND StartTime BETWEEN @dtStartDate AND @dtEndDate
        AND (@EntityId = 0 OR EntityID = @EntityId) AND (@iCompanyID = 0 OR CompanyGroupProfileID = @iCompanyID)
    ORDER BY StartTime, PolicyActivityID
END
GO

-- The claim rows.
CREATE PROCEDURE sCMH_GetClaimFileList
    @EntityId int,
    @dtStartDate datetime,
    @dtEndDate datetime,
    @iModuleID int,
    @iCompanyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT C.*, A.StartTime, A.UserID
    FROM LOGClaimActivity C
    INNER JOIN LOGActivity A ON A.ActivityID = C.ActivityID
    LEFT JOIN Employee E ON E.EmployeeID = A.UserID
    WHERE A.StartTime BETWEEN @dtStartDate AND @dtEndDate
        AND (@EntityId = 0 OR E.EntityID = @EntityId) AND (@iCompanyID = 0 OR C.CompanyGroupProfileID = @iCompanyID)
    ORDER BY A.StartTime, C.ClaimActivityID
END
GO

-- ---------- the document store (TF*) ----------

-- The medium at a path (added when new), made the default one when asked. Returns its TFMediaID.
CREATE PROCEDURE sTF_AddMedia
    @MediaName varchar(50),
    @Path varchar(255),
    @IsDefault bit
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @TFMediaID int
    SELECT @TFMediaID = TFMediaID FROM TFMedia WHERE Path = @Path
    IF @TFMediaID IS NULL
    BEGIN
        INSERT INTO TFMedia (MediaName, Path, IsDefault) VALUES (@MediaName, @Path, 0)
        SET @TFMediaID = SCOPE_IDENTITY()
    END
    ELSE
        UPDATE TFMedia SET MediaName = @MediaName WHERE TFMediaID = @TFMediaID
    IF @IsDefault = 1
        UPDATE TFMedia SET IsDefault = CASE WHEN TFMediaID = @TFMediaID THEN 1 ELSE 0 END
    SELECT @TFMediaID AS TFMediaID
END
GO

-- The folder of a purge cycle and day, made on the default medium when the day has none yet. No row
-- when there is no folder and no default medium. A closed folder has its ClosedDt.
CREATE PROCEDURE sTF_OpenFolder
    @PurgeCycle tinyint,
    @FolderDate datetime
AS
BEGIN
    SET NOCOUNT ON
    SET @FolderDate = DATEADD(dd, DATEDIFF(dd, 0, @FolderDate), 0)
    IF NOT EXISTS (SELECT 1 FROM TFFolder WHERE PurgeCycle = @PurgeCycle AND FolderDt = @FolderDate)
        INSERT INTO TFFolder (PurgeCycle, FolderDt, TFMediaID)
        SELECT TOP 1 @PurgeCycle, @FolderDate, TFMediaID FROM TFMedia WHERE IsDefault = 1 ORDER BY TFMediaID
    SELECT F.TFFolderID, M.MediaName, M.Path, F.ClosedDt
    FROM TFFolder F INNER JOIN TFMedia M ON M.TFMediaID = F.TFMediaID
    WHERE F.PurgeCycle = @PurgeCycle AND F.FolderDt = @FolderDate
END
GO

CREATE PROCEDURE sTF_CloseFolder
    @PurgeCycle tinyint,
    @FolderDate datetime
AS
BEGIN
    SET NOCOUNT ON
    SET @FolderDate = DATEADD(dd, DATEDIFF(dd, 0, @FolderDate), 0)
    UPDATE TFFolder SET ClosedDt = GETUTCDATE()
    WHERE PurgeCycle = @PurgeCycle AND FolderDt = @FolderDate AND ClosedDt IS NULL
END
GO

-- The folder's row, its medium and the number of versions filed in it.
CREATE PROCEDURE sTF_FolderDesc
    @PurgeCycle tinyint,
    @FolderDate datetime
AS
BEGIN
    SET NOCOUNT ON
    SET @FolderDate = DATEADD(dd, DATEDIFF(dd, 0, @FolderDate), 0)
    SELECT F.TFFolderID, F.PurgeCycle, F.FolderDt, F.ClosedDt, F.TFMediaID, M.MediaName, M.Path,
        (SELECT COUNT(*) FROM TFItem I WHERE I.TFFolderID = F.TFFolderID) AS ItemCount
    FROM TFFolder F INNER JOIN TFMedia M ON M.TFMediaID = F.TFMediaID
    WHERE F.PurgeCycle = @PurgeCycle AND F.FolderDt = @FolderDate
END
GO

-- The documents filed in a folder: their current versions there, or every version there with
-- @IncVersions 1.
CREATE PROCEDURE sTF_FolderDocuments
    @PurgeCycle tinyint,
    @FolderDate datetime,
    @IncVersions int
AS
BEGIN
    SET NOCOUNT ON
    SET @FolderDate = DATEADD(dd, DATEDIFF(dd, 0, @FolderDate), 0)
    SELECT * FROM vTF_Document
    WHERE PurgeCycle = @PurgeCycle AND FolderDt = @FolderDate AND (@IncVersions = 1 OR TFItemID = Curr_TFItemID)
    ORDER BY TFDocumentID, TFItemID
END
GO

-- Files a new document: the document and its first version in the folder of the purge cycle and day
-- (opened by sTF_OpenFolder). @TFileIndex is its archive index, NULL while it lies in the media
-- directory. Returns TFItemID and TFDocumentID.
CREATE PROCEDURE sTF_AddTFDocument
    @FileName varchar(255),
    @DocDesc varchar(255),
    @Ext varchar(20),
    @TFGroupID int,
    @OwnerID int,
    @ObjectType tinyint,
    @ObjectTypeID int,
    @VersionRefID int,
    @EmployeeID smallint,
    @FolderDate datetime,
    @PurgeCycle tinyint,
    @TFileIndex int,
    @FileSize int,
    @FiledDt datetime,
    @LastPrintedDt datetime,
    @TFCategoryID int,
    @LastUpdatedBy smallint
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @TFFolderID int, @TFDocumentID int, @TFItemID int
    SET @FolderDate = DATEADD(dd, DATEDIFF(dd, 0, @FolderDate), 0)
    SELECT @TFFolderID = TFFolderID FROM TFFolder WHERE PurgeCycle = @PurgeCycle AND FolderDt = @FolderDate
    IF @TFFolderID IS NULL
    BEGIN
        RAISERROR('sTF_AddTFDocument: the folder of the day is not open.', 16, 1)
        RETURN
    END
    INSERT INTO TFDocument (FileName, DocDesc, Ext, TFGroupID, OwnerID, ObjectType, ObjectTypeID, VersionRefID, TFCategoryID,
        LastUpdatedDt, LastUpdatedBy_EmployeeID, LastPrintedDt)
    VALUES (@FileName, ISNULL(@DocDesc, ''), ISNULL(@Ext, ''), @TFGroupID, @OwnerID, @ObjectType, @ObjectTypeID, @VersionRefID,
        NULLIF(@TFCategoryID, 0), GETUTCDATE(), @LastUpdatedBy, @LastPrintedDt)
    SET @TFDocumentID = SCOPE_IDENTITY()
    INSERT INTO TFItem (TFDocumentID, TFFolderID, EmployeeID, FiledDt, TFileIndex, FileSize)
    VALUES (@TFDocumentID, @TFFolderID, @EmployeeID, @FiledDt, @TFileIndex, @FileSize)
    SET @TFItemID = SCOPE_IDENTITY()
    UPDATE TFDocument SET Curr_TFItemID = @TFItemID WHERE TFDocumentID = @TFDocumentID
    SELECT @TFItemID AS TFItemID, @TFDocumentID AS TFDocumentID
END
GO

-- Files a new version of a document in the folder of the purge cycle and day; it becomes the current
-- one. Returns its TFItemID.
CREATE PROCEDURE sTF_AddTFVersion
    @TFDocumentID int,
    @FolderDate datetime,
    @PurgeCycle tinyint,
    @EmployeeID smallint,
    @TFileIndex int,
    @VersionRefID int,
    @FileSize int,
    @LastPrintedDt datetime
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @TFFolderID int, @TFItemID int
    SET @FolderDate = DATEADD(dd, DATEDIFF(dd, 0, @FolderDate), 0)
    SELECT @TFFolderID = TFFolderID FROM TFFolder WHERE PurgeCycle = @PurgeCycle AND FolderDt = @FolderDate
    IF @TFFolderID IS NULL
    BEGIN
        RAISERROR('sTF_AddTFVersion: the folder of the day is not open.', 16, 1)
        RETURN
    END
    INSERT INTO TFItem (TFDocumentID, TFFolderID, Previous_TFItemID, EmployeeID, FiledDt, TFileIndex, FileSize)
    SELECT TFDocumentID, @TFFolderID, Curr_TFItemID, @EmployeeID, GETUTCDATE(), NULLIF(@TFileIndex, 0), @FileSize
    FROM TFDocument WHERE TFDocumentID = @TFDocumentID
    SET @TFItemID = SCOPE_IDENTITY()
    UPDATE TFDocument
    SET Curr_TFItemID = @TFItemID, VersionRefID = ISNULL(NULLIF(@VersionRefID, 0), VersionRefID),
        LastPrintedDt = ISNULL(@LastPrintedDt, LastPrintedDt), LastUpdatedDt = GETUTCDATE(), LastUpdatedBy_EmployeeID = @EmployeeID
    WHERE TFDocumentID = @TFDocumentID
    SELECT @TFItemID AS TFItemID
END
GO

-- Renames a document, records who changed it, or marks it printed (whichever is given).
CREATE PROCEDURE sTF_ModifyTFDocument
    @TFDocumentID int,
    @FileName varchar(255) = NULL,
    @EmployeeID int = NULL,
    @IsPrinted bit = NULL
AS
BEGIN
    SET NOCOUNT ON
    UPDATE TFDocument
    SET FileName = ISNULL(@FileName, FileName),
        LastPrintedDt = CASE WHEN @IsPrinted = 1 THEN GETUTCDATE() ELSE LastPrintedDt END,
        LastUpdatedBy_EmployeeID = ISNULL(@EmployeeID, LastUpdatedBy_EmployeeID), LastUpdatedDt = GETUTCDATE()
    WHERE TFDocumentID = @TFDocumentID
END
GO

-- Removes a document with its versions, or with @OnlyTFItem 1 only its former versions that were
-- still in the media directory (after the document moved into the archive).
CREATE PROCEDURE sTF_DeleteTFDocument
    @TFDocumentID int,
    @OnlyTFItem bit
AS
BEGIN
    SET NOCOUNT ON
    IF @OnlyTFItem = 1
    BEGIN
        DELETE FROM TFItem
        WHERE TFDocumentID = @TFDocumentID AND TFileIndex IS NULL
            AND TFItemID <> (SELECT Curr_TFItemID FROM TFDocument WHERE TFDocumentID = @TFDocumentID)
        UPDATE TFItem SET Previous_TFItemID = NULL
        WHERE TFDocumentID = @TFDocumentID AND Previous_TFItemID NOT IN (SELECT TFItemID FROM TFItem)
    END
    ELSE
    BEGIN
        DELETE FROM TFItem WHERE TFDocumentID = @TFDocumentID
        DELETE FROM TFDocument WHERE TFDocumentID = @TFDocumentID
    END
END
GO

-- Locks a document for an employee unless another one holds it. The row count (1 or 0) tells the caller.
CREATE PROCEDURE sTF_LockDocument
    @TFDocumentID int,
    @EmployeeID smallint
AS
BEGIN
    UPDATE TFDocument SET LockedBy_EmployeeID = @EmployeeID
    WHERE TFDocumentID = @TFDocumentID AND (LockedBy_EmployeeID IS NULL OR LockedBy_EmployeeID = @EmployeeID)
END
GO

-- The row count (1 or 0) tells the caller.
CREATE PROCEDURE sTF_UnlockDocument
    @TFDocumentID int
AS
BEGIN
    UPDATE TFDocument SET LockedBy_EmployeeID = NULL WHERE TFDocumentID = @TFDocumentID
END
GO

-- Records the archive index of a version moved out of the media directory.
CREATE PROCEDURE sTF_UpdateTFItemIndex
    @TFItemID int,
    @TFileIndex int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE TFItem SET TFileIndex = @TFileIndex WHERE TFItemID = @TFItemID
END
GO

-- Gives a document to another owner and object.
CREATE PROCEDURE sTF_MoveOwner
    @TFDocumentID int,
    @NewOwnerID int,
    @NewObjectType tinyint,
    @NewObjectTypeID int,
    @NewVersionID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE TFDocument
    SET OwnerID = @NewOwnerID, ObjectType = @NewObjectType, ObjectTypeID = NULLIF(@NewObjectTypeID, 0),
        VersionRefID = NULLIF(@NewVersionID, 0), LastUpdatedDt = GETUTCDATE()
    WHERE TFDocumentID = @TFDocumentID
END
GO

-- Copies a document and its current version to another owner and object. An archived version's copy
-- reads the same archive index; the copy of one still in the open day's media directory gets its own
-- file there, named by its new TFItemID, from the caller (CTFileRequest.CopyTo). Returns the copy's
-- TFDocumentID.
CREATE PROCEDURE sTF_CopyTFDocument
    @TFDocumentID int,
    @NewOwnerID int,
    @NewObjectType tinyint,
    @NewObjectTypeID int,
    @NewVersionID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @NewTFDocumentID int, @TFItemID int
    INSERT INTO TFDocument (FileName, DocDesc, Ext, TFGroupID, OwnerID, ObjectType, ObjectTypeID, VersionRefID, TFCategoryID,
        LastUpdatedDt, LastUpdatedBy_EmployeeID, LastPrintedDt)
    SELECT FileName, DocDesc, Ext, TFGroupID, @NewOwnerID, @NewObjectType, NULLIF(@NewObjectTypeID, 0), NULLIF(@NewVersionID, 0),
        TFCategoryID, GETUTCDATE(), LastUpdatedBy_EmployeeID, LastPrintedDt
    FROM TFDocument WHERE TFDocumentID = @TFDocumentID
    SET @NewTFDocumentID = SCOPE_IDENTITY()
    INSERT INTO TFItem (TFDocumentID, TFFolderID, EmployeeID, FiledDt, TFileIndex, FileSize)
    SELECT @NewTFDocumentID, I.TFFolderID, I.EmployeeID, I.FiledDt, I.TFileIndex, I.FileSize
    FROM TFItem I INNER JOIN TFDocument D ON D.Curr_TFItemID = I.TFItemID WHERE D.TFDocumentID = @TFDocumentID
    SET @TFItemID = SCOPE_IDENTITY()
    UPDATE TFDocument SET Curr_TFItemID = @TFItemID WHERE TFDocumentID = @NewTFDocumentID
    SELECT @NewTFDocumentID AS TFDocumentID
END
GO

-- Returns the new TFGroupID.
CREATE PROCEDURE sTF_AddTFGroup
    @GroupName varchar(255)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO TFGroup (GroupName) VALUES (@GroupName)
    SELECT CAST(SCOPE_IDENTITY() AS int) AS TFGroupID
END
GO

CREATE PROCEDURE sTF_RenameTFGroup
    @TFGroupID int,
    @GroupName varchar(255)
AS
BEGIN
    SET NOCOUNT ON
    UPDATE TFGroup SET GroupName = @GroupName WHERE TFGroupID = @TFGroupID
END
GO

-- Its documents are left without a group.
CREATE PROCEDURE sTF_DeleteTFGroup
    @TFGroupID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE TFDocument SET TFGroupID = NULL WHERE TFGroupID = @TFGroupID
    DELETE FROM TFGroup WHERE TFGroupID = @TFGroupID
END
GO

-- The row count tells the caller whether the document moved.
CREATE PROCEDURE sTF_MoveTFGroup
    @TFDocumentID int,
    @TFGroupID int
AS
BEGIN
    UPDATE TFDocument SET TFGroupID = NULLIF(@TFGroupID, 0) WHERE TFDocumentID = @TFDocumentID
END
GO

-- The group of a reference (a policy version's tracking ID, a claim's XSet: the VersionRefID of its
-- documents): that of its latest document in a group, 0 when none is.
CREATE FUNCTION dbo.fTF_GetTFGroupID (@RefID int) RETURNS int
AS
BEGIN
    DECLARE @TFGroupID int
    SET @TFGroupID = 0
    SELECT TOP 1 @TFGroupID = TFGroupID FROM TFDocument
    WHERE VersionRefID = @RefID AND TFGroupID IS NOT NULL ORDER BY TFDocumentID DESC
    RETURN @TFGroupID
END
GO

-- The document store's one finder, by whichever identifiers are given (NULL or 0: not given):
--   @TFItemID above 0: that version; @TFItemID -1: every version of @TFDocumentID;
--   else @TFDocumentID: the document's current version;
--   else @OwnerID: the current versions of the owner's documents, of an object type, object and class when
--   given.
CREATE PROCEDURE sTF_FetchTFileFor
    @TFDocumentID int = NULL,
    @TFItemID int = NULL,
    @OwnerID int = NULL,
    @ObjectType int = NULL,
    @ObjectTypeID int = NULL,
    @ClassType int = NULL
AS
BEGIN
    SET NOCOUNT ON
    SET @TFDocumentID = ISNULL(@TFDocumentID, 0)
    SET @TFItemID = ISNULL(@TFItemID, 0)
    SET @OwnerID = ISNULL(@OwnerID, 0)
    SELECT * FROM vTF_Document
    WHERE (@TFItemID > 0 AND TFItemID = @TFItemID)
        OR (@TFItemID = -1 AND TFDocumentID = @TFDocumentID)
        OR (@TFItemID = 0 AND @TFDocumentID > 0 AND TFDocumentID = @TFDocumentID AND TFItemID = Curr_TFItemID)
        OR (@TFItemID = 0 AND @TFDocumentID = 0 AND @OwnerID > 0 AND OwnerID = @OwnerID AND TFItemID = Curr_TFItemID
            AND (ISNULL(@ObjectType, 0) = 0 OR ObjectType = @ObjectType)
            AND (ISNULL(@ObjectTypeID, 0) = 0 OR ObjectTypeID = @ObjectTypeID)
            AND (ISNULL(@ClassType, 0) = 0 OR ClassType = @ClassType))
    ORDER BY TFDocumentID, TFItemID
END
GO

-- The current version of a document.
CREATE PROCEDURE sTF_GetCurrentDocument
    @TFDocumentID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM vTF_Document WHERE TFDocumentID = @TFDocumentID AND TFItemID = Curr_TFItemID
END
GO

-- Every version of a document, the oldest first.
CREATE PROCEDURE sTF_GetAllVersions
    @TFDocumentID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM vTF_Document WHERE TFDocumentID = @TFDocumentID ORDER BY TFItemID
END
GO

-- The owner's current documents.
CREATE PROCEDURE sTF_GetOwnerDocuments
    @OwnerID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM vTF_Document WHERE OwnerID = @OwnerID AND TFItemID = Curr_TFItemID ORDER BY TFDocumentID
END
GO

-- The owner's current documents of an object type.
CREATE PROCEDURE sTF_GetObjectTypesForOwner
    @OwnerID int,
    @ObjectType int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM vTF_Document
    WHERE OwnerID = @OwnerID AND ObjectType = @ObjectType AND TFItemID = Curr_TFItemID ORDER BY TFDocumentID
END
GO

-- The owner's current documents of an object type that refer to one object.
CREATE PROCEDURE sTF_GetRefereals
    @OwnerID int,
    @ObjectType int,
    @ObjectTypeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM vTF_Document
    WHERE OwnerID = @OwnerID AND ObjectType = @ObjectType AND ObjectTypeID = @ObjectTypeID AND TFItemID = Curr_TFItemID
    ORDER BY TFDocumentID
END
GO

-- The owner's current documents of a class.
CREATE PROCEDURE sTF_GetByClassType
    @OwnerID int,
    @ClassType int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM vTF_Document WHERE OwnerID = @OwnerID AND ClassType = @ClassType AND TFItemID = Curr_TFItemID
    ORDER BY TFDocumentID
END
GO

-- The owner's current documents of a class that refer to one object of it (e.g. all of a policy's).
CREATE PROCEDURE sTF_GetByClassReference
    @OwnerID int,
    @ObjectTypeID int,
    @ClassType int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM vTF_Document
    WHERE OwnerID = @OwnerID AND ObjectTypeID = @ObjectTypeID AND ClassType = @ClassType AND TFItemID = Curr_TFItemID
    ORDER BY TFDocumentID
END
GO

-- The document categories, without the archived ones when asked.
CREATE PROCEDURE sDOC_GetCategories
    @HideArchived int
AS
BEGIN
    SET NOCOUNT ON
    SELECT TFCategoryID, Description, Archived FROM TFCategory
    WHERE @HideArchived = 0 OR Archived = 0
    ORDER BY Description
END
GO
-- ===== END 001 PhxLibS =====
