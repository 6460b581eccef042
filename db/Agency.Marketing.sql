-- ===== BEGIN marketing, reports, desktop and the scheduler: agency database =====
-- Serves 008 PhxCompS CMarketing.vb (object 30), CReport.vb (37), CDeskTop.vb (29), CScheduler.vb (31)
-- and 001 PhxLibS CMarketingTaskManager.vb / CMarketingTask.vb, CSchedulerTaskManager.vb / CSchedulerTask.vb
-- (the task managers the server runs). The scheduler's tables and sSCH_GetScheduledTasks are also in
-- PHXSYS.sql (the central database the scheduler searches first). Shared tables (Profile, Note,
-- MktTask, PolClaim, TFDocument, Certificate, ActAROpen ...) are in Agency.sql; ActProducerComm and the
-- balance function fACT_AROpenBalance are the accounting area's.

-- Splits a list into its items, numbered from 1 and trimmed (an empty list gives one empty item).
CREATE PROCEDURE sMKT_SplitList
    @List varchar(max),
    @Delimiter varchar(5)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Items TABLE (Pos int, Value varchar(max))
    DECLARE @Pos int = 0, @At int
    WHILE @List IS NOT NULL
    BEGIN
        SET @Pos = @Pos + 1
        SET @At = CHARINDEX(@Delimiter, @List)
        IF @At = 0
        BEGIN
            INSERT INTO @Items (Pos, Value) VALUES (@Pos, @List)
            SET @List = NULL
        END
        ELSE
        BEGIN
            INSERT INTO @Items (Pos, Value) VALUES (@Pos, LEFT(@List, @At - 1))
            SET @List = SUBSTRING(@List, @At + LEN(@Delimiter), LEN(@List))
        END
    END
    SELECT Pos, LTRIM(RTRIM(Value)) AS Value FROM @Items
END
GO

-- ===== Marketing campaigns =====
-- A campaign (marketing list) of an entity: its clients (items), the employees assigned to it and
-- its to-do steps (letters, e-mails, text messages, notes, to-do lists), each of which becomes a
-- marketing task (MktTask) that comes due at the step's send date.
CREATE TABLE MarketingList (
    MarketingListID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    Name varchar(100) NULL,
    Description varchar(255) NULL,
    ActiveInd bit NOT NULL DEFAULT 1,
    StartDt datetime NULL,
    EndDt datetime NULL,
    QueryType varchar(10) NULL,
    Criteria varchar(500) NULL,
    NoteText varchar(1000) NULL,
    Added_EmployeeID smallint NULL,
    AddedDt datetime NOT NULL
)
GO

CREATE TABLE MarketingListItem (
    MarketingListItemID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    MarketingListID int NOT NULL,
    ProfileID int NOT NULL,
    NoteID int NULL
)
GO

CREATE TABLE MarketingListEmployee (
    MarketingListID int NOT NULL,
    EmployeeID smallint NOT NULL
)
GO

-- TaskType: L letter, E e-mail, T text message, N note, D to-do list.
CREATE TABLE MarketingListToDoStep (
    MarketingListToDoStepID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    MarketingListID int NOT NULL,
    StepNo int NOT NULL,
    TaskType varchar(1) NOT NULL,
    SendDt datetime NOT NULL,
    Title varchar(100) NULL,
    TemplateID int NULL,
    Subject varchar(255) NULL,
    CustomText varchar(1000) NULL
)
GO

-- The clients a campaign can select, with their first address and phone; vMKT_ClientPolicy adds
-- their policies (a client without a policy has none of its rows).
CREATE VIEW vMKT_Client AS
SELECT P.ProfileID, P.EntityID, P.Code, P.Name, P.FName, P.LName, P.Email, P.ProfileTypeID, P.ProfileStatusID,
    A.Addr1, A.Addr2, A.City, A.State, A.ZipCode, A.County,
    (SELECT MIN(PH.Phone) FROM Phone PH WHERE PH.ProfileID = P.ProfileID) AS Phone
FROM Profile P
LEFT JOIN Address A ON A.AddressID = (SELECT MIN(A2.AddressID) FROM Address A2 WHERE A2.ProfileID = P.ProfileID)
WHERE P.ProfileClassID = 1
GO

CREATE VIEW vMKT_ClientPolicy AS
SELECT C.*, PO.PolicyID, PO.PolicyNo, PO.EffDt, PO.ExpDt, PO.Premium, PO.Status AS StatusCode, PO.CompanyNAICID,
    PO.Prod_EmployeeID, PO.CSR_EmployeeID, L.LOBCd
FROM vMKT_Client C
INNER JOIN Policy PO ON PO.Client_ProfileID = C.ProfileID
LEFT JOIN PolLOB L ON L.PolLOBID = PO.PolLOBID
GO

-- The clients of the entity that meet the criteria: @Para is a condition on the columns of
-- vMKT_Client (@QueryType 'P': of vMKT_ClientPolicy, a client's policy columns too); empty selects all.
CREATE PROCEDURE sMKT_MarketingList_SELECT
    @EntityID int,
    @Para varchar(max),
    @QueryType varchar(10)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @SQL varchar(max)
    SET @SQL = 'SELECT DISTINCT ProfileID, Name, Email, Phone, City, State, ZipCode FROM '
        + CASE WHEN @QueryType = 'P' THEN 'vMKT_ClientPolicy' ELSE 'vMKT_Client' END
        + ' WHERE EntityID = ' + CAST(@EntityID AS varchar(10))
        + CASE WHEN LTRIM(ISNULL(@Para, '')) = '' THEN '' ELSE ' AND (' + @Para + ')' END
        + ' ORDER BY Name'
    EXEC(@SQL)
END
GO

-- The clients (items) of a campaign.
CREATE PROCEDURE sMKT_MarketingList_GET
    @EntityID int,
    @ListID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT I.MarketingListItemID, I.MarketingListID, L.Name AS CampaignName, I.ProfileID, C.Name, C.Email, C.Phone,
        C.Addr1, C.City, C.State, C.ZipCode, I.NoteID
    FROM MarketingListItem I
    INNER JOIN MarketingList L ON L.MarketingListID = I.MarketingListID
    LEFT JOIN vMKT_Client C ON C.ProfileID = I.ProfileID
    WHERE I.MarketingListID = @ListID AND L.EntityID = @EntityID
    ORDER BY C.Name
END
GO

CREATE PROCEDURE sMKT_MarketingListToDoSteps_GET
    @EntityID int,
    @ListID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT S.MarketingListToDoStepID, S.MarketingListID, S.StepNo, S.TaskType, S.SendDt, S.Title, S.TemplateID,
        S.Subject, S.CustomText
    FROM MarketingListToDoStep S
    INNER JOIN MarketingList L ON L.MarketingListID = S.MarketingListID
    WHERE S.MarketingListID = @ListID AND L.EntityID = @EntityID
    ORDER BY S.StepNo
END
GO

-- Adds an empty campaign to the entity (the caller counts the row added).
CREATE PROCEDURE sMKT_MarketingList_INSERT
    @EntityID int
AS
BEGIN
    INSERT INTO MarketingList (EntityID, ActiveInd, AddedDt) VALUES (@EntityID, 1, GETDATE())
END
GO

-- Makes the marketing tasks of a campaign's to-do steps for its clients: OwnerIDList holds the
-- clients as CNotes reads them ("ProfileID~Name~C|...", P for a prospect), RolodexValueList their
-- e-mail addresses (e-mail) or phone numbers (text message); a to-do list step's TemplateID is its
-- to-do list title (NoteTitleID).
CREATE PROCEDURE sMKT_MakeCampaignTasks
    @MarketingListID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Owners varchar(max) = '', @Emails varchar(max) = '', @Phones varchar(max) = ''
    DECLARE @ItemID int = 0, @ProfileID int, @Email varchar(100), @Phone varchar(20), @Name varchar(100), @Prospect bit
    WHILE 1 = 1
    BEGIN
        SELECT @ItemID = MIN(MarketingListItemID) FROM MarketingListItem
        WHERE MarketingListID = @MarketingListID AND MarketingListItemID > @ItemID
        IF @ItemID IS NULL BREAK
        SELECT @ProfileID = I.ProfileID, @Email = C.Email, @Phone = C.Phone, @Name = C.Name, @Prospect = CL.Prospect
        FROM MarketingListItem I LEFT JOIN vMKT_Client C ON C.ProfileID = I.ProfileID
            LEFT JOIN Client CL ON CL.ProfileID = I.ProfileID
        WHERE I.MarketingListItemID = @ItemID
        SET @Owners = @Owners + CASE WHEN @Owners = '' THEN '' ELSE '|' END + CAST(@ProfileID AS varchar(10)) + '~'
            + ISNULL(@Name, '') + '~' + CASE WHEN @Prospect = 1 THEN 'P' ELSE 'C' END
        IF ISNULL(@Email, '') <> '' SET @Emails = @Emails + CASE WHEN @Emails = '' THEN '' ELSE ';' END + @Email
        IF ISNULL(@Phone, '') <> '' SET @Phones = @Phones + CASE WHEN @Phones = '' THEN '' ELSE ';' END + @Phone
    END

    INSERT INTO MktTask (EntityID, MarketingListID, MarketingListToDoStepID, TaskType, ProcessName, ClassName, SendDt,
        OwnerIDList, EmployeeID, Name, Title, CustomTitle, CustomText, Subject, TemplateID, NoteTitleID, RolodexValueList,
        StartDt, ReoccurringInd, Status)
    SELECT L.EntityID, L.MarketingListID, S.MarketingListToDoStepID, S.TaskType,
        CASE S.TaskType WHEN 'L' THEN 'Create Letter' WHEN 'E' THEN 'Send E-mail' WHEN 'T' THEN 'Send Text Message'
            WHEN 'N' THEN 'Create Notes' ELSE 'Create To-Do List' END,
        CASE S.TaskType WHEN 'L' THEN 'SELRENORTasks.CCreateLetterTask' WHEN 'E' THEN 'SELRENORTasks.CSendEmailTask'
            WHEN 'T' THEN 'SELRENORTasks.CSendTextMessageTask' WHEN 'N' THEN 'SELRENORTasks.CCreateNotesTask'
            ELSE 'SELRENORTasks.CCreateToDoListsTask' END,
        S.SendDt, @Owners, L.Added_EmployeeID, L.Name, S.Title, L.Name, S.CustomText, S.Subject, S.TemplateID,
        CASE WHEN S.TaskType = 'D' THEN S.TemplateID END,
        CASE S.TaskType WHEN 'E' THEN @Emails WHEN 'T' THEN @Phones ELSE NULL END, S.SendDt, 0, 0
    FROM MarketingListToDoStep S
    INNER JOIN MarketingList L ON L.MarketingListID = S.MarketingListID
    WHERE S.MarketingListID = @MarketingListID
END
GO

-- Adds (@ActionType 'A'), changes ('U') or deletes ('D') a campaign; @Result is 1 when it did.
--   @sCampaign         Name|Description|ActiveInd|StartDt|EndDt|QueryType|Criteria
--   @sCampaignItem     the clients' ProfileIDs, comma-separated
--   @sNote             the campaign's note
--   @sToDoList         the to-do steps, separated by '~', each TaskType|SendDt|Title|TemplateID|Subject|Text
--   @sAssignedEmpsOrg  the assigned employees' IDs, comma-separated
-- A change replaces the clients, employees, steps and the tasks not yet run.
CREATE PROCEDURE sMKT_MarketingList_MOD
    @EntityID int,
    @EmployeeID int,
    @sCampaign varchar(500),
    @sCampaignItem text,
    @sNote varchar(1000),
    @sToDoList varchar(1000),
    @sAssignedEmpsOrg varchar(100),
    @ActionType varchar(1),
    @MarketingID int,
    @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 0
    IF @ActionType IN ('U', 'D')
    BEGIN
        IF NOT EXISTS (SELECT 1 FROM MarketingList WHERE MarketingListID = @MarketingID AND EntityID = @EntityID) RETURN 0
        DELETE FROM MktTask WHERE MarketingListID = @MarketingID AND Status = 0
        DELETE FROM MarketingListToDoStep WHERE MarketingListID = @MarketingID
        DELETE FROM MarketingListItem WHERE MarketingListID = @MarketingID
        DELETE FROM MarketingListEmployee WHERE MarketingListID = @MarketingID
        IF @ActionType = 'D'
        BEGIN
            DELETE FROM MarketingList WHERE MarketingListID = @MarketingID
            SET @Result = 1
            RETURN 0
        END
    END
    ELSE IF @ActionType <> 'A' RETURN 0

    DECLARE @F TABLE (Pos int, Value varchar(max))
    INSERT INTO @F (Pos, Value) EXEC sMKT_SplitList @sCampaign, '|'
    DECLARE @Name varchar(100), @Description varchar(255), @ActiveInd varchar(10), @StartDt varchar(30), @EndDt varchar(30),
        @QueryType varchar(10), @Criteria varchar(500)
    SELECT @Name = Value FROM @F WHERE Pos = 1
    SELECT @Description = Value FROM @F WHERE Pos = 2
    SELECT @ActiveInd = Value FROM @F WHERE Pos = 3
    SELECT @StartDt = Value FROM @F WHERE Pos = 4
    SELECT @EndDt = Value FROM @F WHERE Pos = 5
    SELECT @QueryType = Value FROM @F WHERE Pos = 6
    SELECT @Criteria = Value FROM @F WHERE Pos = 7

    IF @ActionType = 'A'
    BEGIN
        INSERT INTO MarketingList (EntityID, Added_EmployeeID, AddedDt) VALUES (@EntityID, @EmployeeID, GETDATE())
        SET @MarketingID = SCOPE_IDENTITY()
    END
    UPDATE MarketingList
    SET Name = @Name, Description = NULLIF(@Description, ''),
        ActiveInd = CASE WHEN @ActiveInd IN ('0', 'False', 'N') THEN 0 ELSE 1 END,
        StartDt = CASE WHEN ISNULL(@StartDt, '') = '' THEN NULL ELSE CAST(@StartDt AS datetime) END,
        EndDt = CASE WHEN ISNULL(@EndDt, '') = '' THEN NULL ELSE CAST(@EndDt AS datetime) END,
        QueryType = NULLIF(@QueryType, ''), Criteria = NULLIF(@Criteria, ''), NoteText = NULLIF(@sNote, '')
    WHERE MarketingListID = @MarketingID

    DELETE FROM @F
    INSERT INTO @F (Pos, Value) EXEC sMKT_SplitList @sCampaignItem, ','
    INSERT INTO MarketingListItem (MarketingListID, ProfileID)
    SELECT @MarketingID, CAST(Value AS int) FROM @F WHERE Value <> '' ORDER BY Pos

    DELETE FROM @F
    INSERT INTO @F (Pos, Value) EXEC sMKT_SplitList @sAssignedEmpsOrg, ','
    INSERT INTO MarketingListEmployee (MarketingListID, EmployeeID)
    SELECT @MarketingID, CAST(Value AS int) FROM @F WHERE Value <> ''

    DELETE FROM @F
    INSERT INTO @F (Pos, Value) EXEC sMKT_SplitList @sToDoList, '~'
    DECLARE @G TABLE (Pos int, Value varchar(max))
    DECLARE @Step int = 0, @StepText varchar(1000)
    WHILE 1 = 1
    BEGIN
        SELECT @Step = MIN(Pos) FROM @F WHERE Pos > @Step AND Value <> ''
        IF @Step IS NULL BREAK
        SELECT @StepText = Value FROM @F WHERE Pos = @Step
        DELETE FROM @G
        INSERT INTO @G (Pos, Value) EXEC sMKT_SplitList @StepText, '|'
        INSERT INTO MarketingListToDoStep (MarketingListID, StepNo, TaskType, SendDt, Title, TemplateID, Subject, CustomText)
        SELECT @MarketingID, @Step,
            UPPER((SELECT Value FROM @G WHERE Pos = 1)),
            CAST((SELECT Value FROM @G WHERE Pos = 2) AS datetime),
            (SELECT Value FROM @G WHERE Pos = 3),
            CAST(NULLIF((SELECT Value FROM @G WHERE Pos = 4), '') AS int),
            (SELECT Value FROM @G WHERE Pos = 5),
            (SELECT Value FROM @G WHERE Pos = 6)
    END

    EXEC sMKT_MakeCampaignTasks @MarketingID
    SET @Result = 1
END
GO

-- Records the note made for a campaign client's to-do step (the caller counts the row changed).
CREATE PROCEDURE sMKT_MarketingListToDoSteps_MOD
    @EntityID int,
    @ListItemID int,
    @NewNoteID int
AS
BEGIN
    UPDATE MarketingListItem SET NoteID = @NewNoteID
    WHERE MarketingListItemID = @ListItemID
        AND MarketingListID IN (SELECT MarketingListID FROM MarketingList WHERE EntityID = @EntityID)
END
GO

-- A campaign's clients with their details (one client when @CampaignItemID is given).
CREATE PROCEDURE sLST_MarketingQuickView
    @EntityID int,
    @CampaginID int,
    @CampaignItemID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT L.MarketingListID, L.Name AS CampaignName, L.Description, L.ActiveInd, L.StartDt, L.EndDt,
        I.MarketingListItemID, I.ProfileID, C.Code, C.Name, C.Email, C.Phone, C.Addr1, C.Addr2, C.City, C.State,
        C.ZipCode, I.NoteID
    FROM MarketingList L
    INNER JOIN MarketingListItem I ON I.MarketingListID = L.MarketingListID
    LEFT JOIN vMKT_Client C ON C.ProfileID = I.ProfileID
    WHERE L.MarketingListID = @CampaginID AND L.EntityID = @EntityID
        AND (@CampaignItemID = 0 OR I.MarketingListItemID = @CampaignItemID)
    ORDER BY C.Name
END
GO

-- The entity's campaigns whose name begins with @Para (all for an empty @Para).
CREATE PROCEDURE sLST_MarketingCampaign
    @EntityID int,
    @Para varchar(1000)
AS
BEGIN
    SET NOCOUNT ON
    SELECT L.MarketingListID, L.Name, L.Description, L.ActiveInd, L.StartDt, L.EndDt, L.QueryType, L.Criteria,
        L.Added_EmployeeID, L.AddedDt,
        (SELECT COUNT(*) FROM MarketingListItem I WHERE I.MarketingListID = L.MarketingListID) AS ClientCount
    FROM MarketingList L
    WHERE L.EntityID = @EntityID AND L.Name LIKE ISNULL(@Para, '') + '%'
    ORDER BY L.Name
END
GO

-- A campaign's reminders: its marketing tasks not yet run.
CREATE PROCEDURE sMKT_GetCampaignReminder
    @EntityID int,
    @ListID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT T.MktTaskID, T.MarketingListID, T.TaskType, T.ProcessName, T.Title, T.Subject, T.SendDt, T.ReminderDesc,
        T.ReoccurringInd
    FROM MktTask T
    WHERE T.MarketingListID = @ListID AND T.EntityID = @EntityID AND T.Status = 0
    ORDER BY T.SendDt
END
GO

CREATE PROCEDURE sMKT_DeleteCampaignReminder
    @EntityID int,
    @ListID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM MktTask WHERE MarketingListID = @ListID AND EntityID = @EntityID AND Status = 0
END
GO

-- The employees a marketing task's notes and to-do lists are assigned to, as CNotes reads them
-- ("EmployeeID~Name|..."): its campaign's employees, or else the task's employee.
CREATE FUNCTION fMKT_TaskEmployees (@MktTaskID int)
RETURNS varchar(max)
AS
BEGIN
    DECLARE @List varchar(max), @EmployeeID int, @ListID int
    SET @List = ''
    SET @EmployeeID = 0
    SELECT @ListID = MarketingListID FROM MktTask WHERE MktTaskID = @MktTaskID
    WHILE 1 = 1
    BEGIN
        SET @EmployeeID = (SELECT MIN(EmployeeID) FROM MarketingListEmployee
            WHERE MarketingListID = @ListID AND EmployeeID > @EmployeeID)
        IF @EmployeeID IS NULL BREAK
        SET @List = @List + CASE WHEN @List = '' THEN '' ELSE '|' END + CAST(@EmployeeID AS varchar(10)) + '~'
            + ISNULL((SELECT FullName FROM vSYS_Employee WHERE EmployeeID = @EmployeeID), '')
    END
    IF @List = ''
        SET @List = (SELECT CAST(T.EmployeeID AS varchar(10)) + '~' + ISNULL(E.FullName, '')
            FROM MktTask T LEFT JOIN vSYS_Employee E ON E.EmployeeID = T.EmployeeID WHERE T.MktTaskID = @MktTaskID)
    RETURN @List
END
GO

-- The marketing tasks waiting to be run, the earliest first (CMarketingTask reads every column).
CREATE PROCEDURE sSCH_GetMarketingTasks
AS
BEGIN
    SET NOCOUNT ON
    SELECT T.MktTaskID, T.ProcessName, T.ClassName, T.SendDt, T.OwnerIDList, T.EmployeeID,
        dbo.fMKT_TaskEmployees(T.MktTaskID) AS EmployeeName,
        T.CustomText, T.CustomTitle, T.NoteTitleID, T.EntityID, T.Name, T.Subject, T.ReplyToAddress, T.CC, T.BCC,
        T.RolodexValueList, T.TFDocumentList, T.PhoneNo_EmployeeID, T.TaskType, T.Title, T.TemplateID,
        CONVERT(varchar(10), T.StartDt, 101) AS StartDt, CONVERT(varchar(10), T.LastRemindedDt, 101) AS LastRemindedDt,
        T.ReoccurringInd, T.PatternCde, T.DayFlags, T.IterationCde, T.IntervalCde, T.DayNo, T.MonthNo, T.Every,
        T.ReminderDesc
    FROM MktTask T
    WHERE T.Status = 0
    ORDER BY T.SendDt, T.MktTaskID
END
GO

-- Marks a marketing task handed to the Process Manager, and run.
CREATE PROCEDURE sSYS_SetTaskAsInProcess
    @MktTaskID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE MktTask SET Status = 1 WHERE MktTaskID = @MktTaskID
END
GO

CREATE PROCEDURE sSYS_SetTaskAsProcessed
    @MktTaskID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE MktTask SET Status = 2, ProcessedDt = GETDATE() WHERE MktTaskID = @MktTaskID
END
GO

-- ===== Marketing imports =====
-- An import loads a client's file into an import table whose columns are the fields of
-- vMKT_PartnerXEField that the file's columns were matched to, then makes a profile of each row.
-- The matching is kept as an import criteria (unsaved until it is given a name).
CREATE VIEW vMKT_PartnerXEField AS
SELECT 'Code' AS FieldName, 'Code' AS Caption, 1 AS SortOrder
UNION ALL SELECT 'Name', 'Name', 2
UNION ALL SELECT 'FName', 'First Name', 3
UNION ALL SELECT 'MName', 'Middle Name', 4
UNION ALL SELECT 'LName', 'Last Name', 5
UNION ALL SELECT 'Email', 'E-mail', 6
UNION ALL SELECT 'Addr1', 'Address 1', 7
UNION ALL SELECT 'Addr2', 'Address 2', 8
UNION ALL SELECT 'City', 'City', 9
UNION ALL SELECT 'State', 'State', 10
UNION ALL SELECT 'ZipCode', 'Zip Code', 11
UNION ALL SELECT 'County', 'County', 12
UNION ALL SELECT 'Phone', 'Phone', 13
GO

CREATE TABLE MktImportCriteria (
    MktImportCriteriaID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    TableName varchar(50) NULL,
    ProfileClassID int NULL,
    CriteriaName varchar(60) NULL,
    SavedInd bit NOT NULL DEFAULT 0,
    EmployeeID smallint NULL,
    AddedDt datetime NOT NULL
)
GO

CREATE TABLE MktImportCriteriaField (
    MktImportCriteriaFieldID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    MktImportCriteriaID int NOT NULL,
    ImportFieldName varchar(100) NOT NULL,
    FieldName varchar(50) NOT NULL
)
GO

CREATE TABLE MktImportHistory (
    MktImportHistoryID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    TableName varchar(50) NOT NULL,
    ProfileClassID int NULL,
    ProfileTypeID int NULL,
    ProfileStatusID int NULL,
    EmployeeID smallint NULL,
    ImportDt datetime NOT NULL,
    RecordCount int NOT NULL
)
GO

CREATE PROCEDURE sMKT_GetPartnerXEFields
    @EntityID int,
    @ProfileClassID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT FieldName, Caption FROM vMKT_PartnerXEField ORDER BY SortOrder
END
GO

CREATE PROCEDURE sMKT_GetProfileClasses
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT ProfileClassID, Description FROM ProfileClass ORDER BY ProfileClassID
END
GO

CREATE PROCEDURE sMKT_GetProfileStatuses
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT ProfileStatusID, Description FROM ProfileStatus ORDER BY Description
END
GO

CREATE PROCEDURE sMKT_GetProfileTypes
    @EntityID int,
    @ProfileClassID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT ProfileTypeID, ProfileClassID, Description FROM ProfileType WHERE ProfileClassID = @ProfileClassID
    ORDER BY Description
END
GO

-- Creates the import table: an ImportRowID and one text column per field. @FieldList pairs each
-- column of the client's file with the field it fills, "FileColumn=Field,..." (a bare name is both);
-- the pairs are kept as a new unsaved import criteria of the table.
CREATE PROCEDURE sMKT_CreateImportTable
    @EntityID int,
    @ImportTableName varchar(50),
    @FieldList varchar(4000)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @F TABLE (Pos int, Value varchar(max))
    INSERT INTO @F (Pos, Value) EXEC sMKT_SplitList @FieldList, ','
    DECLARE @Pairs TABLE (Pos int, ImportFieldName varchar(100), FieldName varchar(50))
    INSERT INTO @Pairs (Pos, ImportFieldName, FieldName)
    SELECT Pos, LTRIM(RTRIM(CASE WHEN CHARINDEX('=', Value) > 0 THEN LEFT(Value, CHARINDEX('=', Value) - 1) ELSE Value END)),
        LTRIM(RTRIM(CASE WHEN CHARINDEX('=', Value) > 0 THEN SUBSTRING(Value, CHARINDEX('=', Value) + 1, 100) ELSE Value END))
    FROM @F WHERE Value <> ''
    IF EXISTS (SELECT 1 FROM @Pairs WHERE FieldName NOT IN (SELECT FieldName FROM vMKT_PartnerXEField))
    BEGIN
        RAISERROR('The import fields must be among the fields of sMKT_GetPartnerXEFields.', 16, 1)
        RETURN 1
    END

    DECLARE @SQL varchar(max) = 'CREATE TABLE ' + QUOTENAME(@ImportTableName) + ' (ImportRowID int IDENTITY(1,1) NOT NULL PRIMARY KEY'
    DECLARE @Pos int = 0
    WHILE 1 = 1
    BEGIN
        SELECT @Pos = MIN(Pos) FROM @Pairs WHERE Pos > @Pos
        IF @Pos IS NULL BREAK
        SELECT @SQL = @SQL + ', ' + QUOTENAME(FieldName) + ' varchar(255) NULL' FROM @Pairs WHERE Pos = @Pos
    END
    SET @SQL = @SQL + ')'
    EXEC(@SQL)

    DECLARE @CriteriaID int
    INSERT INTO MktImportCriteria (EntityID, TableName, SavedInd, AddedDt) VALUES (@EntityID, @ImportTableName, 0, GETDATE())
    SET @CriteriaID = SCOPE_IDENTITY()
    INSERT INTO MktImportCriteriaField (MktImportCriteriaID, ImportFieldName, FieldName)
    SELECT @CriteriaID, ImportFieldName, FieldName FROM @Pairs ORDER BY Pos
END
GO

-- Runs the caller's INSERT into an import table (its column list, then its VALUES or SELECT) and
-- returns the number of rows added.
CREATE PROCEDURE sMKT_PopulateImportTable
    @EntityID int,
    @InsertStatement varchar(1000),
    @ValueStatement varchar(3000),
    @Result int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    EXEC(@InsertStatement + ' ' + @ValueStatement)
    SET @Result = @@ROWCOUNT
END
GO

CREATE PROCEDURE sMKT_GetImportTable
    @EntityID int,
    @ImportTableName varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    EXEC('SELECT * FROM ' + QUOTENAME(@ImportTableName) + ' ORDER BY ImportRowID')
END
GO

-- Drops the import table and its unsaved criteria.
CREATE PROCEDURE sMKT_DeleteImportTable
    @EntityID int,
    @ImportTableName varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM MktImportCriteriaField WHERE MktImportCriteriaID IN
        (SELECT MktImportCriteriaID FROM MktImportCriteria WHERE TableName = @ImportTableName AND SavedInd = 0)
    DELETE FROM MktImportCriteria WHERE TableName = @ImportTableName AND SavedInd = 0
    EXEC('DROP TABLE ' + QUOTENAME(@ImportTableName))
END
GO

-- Refuses an import table none of whose rows may lack a name: each needs a Name or an LName.
CREATE PROCEDURE sMKT_ValidateImportData
    @EntityID int,
    @TableName varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @HasName int, @HasLName int, @Missing int
    SELECT @HasName = COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @TableName AND COLUMN_NAME = 'Name'
    SELECT @HasLName = COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @TableName AND COLUMN_NAME = 'LName'
    IF @HasName = 0 AND @HasLName = 0
    BEGIN
        RAISERROR('The import table has neither a Name nor an LName column.', 16, 1)
        RETURN 1
    END
    CREATE TABLE #MktMissing (Missing int)
    EXEC('INSERT INTO #MktMissing (Missing) SELECT COUNT(*) FROM ' + QUOTENAME(@TableName) + ' WHERE '
        + CASE WHEN @HasName = 1 THEN 'ISNULL(Name, '''') = ''''' ELSE '1 = 1' END + ' AND '
        + CASE WHEN @HasLName = 1 THEN 'ISNULL(LName, '''') = ''''' ELSE '1 = 1' END)
    SELECT @Missing = Missing FROM #MktMissing
    DROP TABLE #MktMissing
    IF @Missing > 0
    BEGIN
        DECLARE @Message varchar(200) = CAST(@Missing AS varchar(10)) + ' row(s) of the import table have no name.'
        RAISERROR(@Message, 16, 1)
        RETURN 1
    END
END
GO

-- Makes a profile (with its address and phone) of each row of the import table, of the class, type
-- and status given, and records the import in MktImportHistory.
CREATE PROCEDURE sMKT_ImportMarketingData
    @EntityID int,
    @TableName varchar(50),
    @EmployeeID int,
    @ProfileClassID int,
    @ProfileTypeID int,
    @ProfileStatusID int
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #MktImport (ImportRowID int, Code varchar(255), Name varchar(255), FName varchar(255), MName varchar(255),
        LName varchar(255), Email varchar(255), Addr1 varchar(255), Addr2 varchar(255), City varchar(255), State varchar(255),
        ZipCode varchar(255), County varchar(255), Phone varchar(255))
    DECLARE @Columns varchar(1000) = 'ImportRowID', @Column varchar(50) = ''
    WHILE 1 = 1
    BEGIN
        SELECT @Column = MIN(COLUMN_NAME) FROM INFORMATION_SCHEMA.COLUMNS
        WHERE TABLE_NAME = @TableName AND COLUMN_NAME > @Column AND COLUMN_NAME IN (SELECT FieldName FROM vMKT_PartnerXEField)
        IF @Column IS NULL BREAK
        SET @Columns = @Columns + ', ' + @Column
    END
    EXEC('INSERT INTO #MktImport (' + @Columns + ') SELECT ' + @Columns + ' FROM ' + QUOTENAME(@TableName))

    DECLARE @HistoryID int, @RowID int = 0, @ProfileID int
    INSERT INTO MktImportHistory (EntityID, TableName, ProfileClassID, ProfileTypeID, ProfileStatusID, EmployeeID, ImportDt, RecordCount)
    VALUES (@EntityID, @TableName, @ProfileClassID, NULLIF(@ProfileTypeID, 0), NULLIF(@ProfileStatusID, 0), @EmployeeID, GETDATE(),
        (SELECT COUNT(*) FROM #MktImport))
    SET @HistoryID = SCOPE_IDENTITY()
    WHILE 1 = 1
    BEGIN
        SELECT @RowID = MIN(ImportRowID) FROM #MktImport WHERE ImportRowID > @RowID
        IF @RowID IS NULL BREAK
        INSERT INTO Profile (ProfileClassID, ProfileTypeID, ProfileStatusID, EntityID, Code, Name, FName, MName, LName, Email,
            MktImportHistoryID)
        SELECT @ProfileClassID, NULLIF(@ProfileTypeID, 0), NULLIF(@ProfileStatusID, 0), @EntityID, Code,
            ISNULL(NULLIF(Name, ''), LTRIM(RTRIM(ISNULL(FName, '') + ' ' + ISNULL(LName, '')))), FName, MName, LName, Email,
            @HistoryID
        FROM #MktImport WHERE ImportRowID = @RowID
        SET @ProfileID = SCOPE_IDENTITY()
        INSERT INTO Address (ProfileID, Addr1, Addr2, City, State, ZipCode, County)
        SELECT @ProfileID, Addr1, Addr2, City, State, ZipCode, County FROM #MktImport
        WHERE ImportRowID = @RowID AND COALESCE(Addr1, Addr2, City, State, ZipCode, County) IS NOT NULL
        INSERT INTO Phone (ProfileID, Phone) SELECT @ProfileID, Phone FROM #MktImport WHERE ImportRowID = @RowID AND Phone IS NOT NULL
    END
    UPDATE MktImportCriteria SET ProfileClassID = @ProfileClassID WHERE TableName = @TableName AND EntityID = @EntityID
    DROP TABLE #MktImport
END
GO

CREATE PROCEDURE sMKT_LoadImportHistory
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT H.MktImportHistoryID, H.TableName, H.ProfileClassID, C.Description AS ProfileClass, H.ProfileTypeID,
        H.ProfileStatusID, H.EmployeeID, E.FullName AS EmployeeName, H.ImportDt, H.RecordCount
    FROM MktImportHistory H
    LEFT JOIN ProfileClass C ON C.ProfileClassID = H.ProfileClassID
    LEFT JOIN vSYS_Employee E ON E.EmployeeID = H.EmployeeID
    WHERE H.EntityID = @EntityID
    ORDER BY H.ImportDt DESC
END
GO

-- The number of the import's profiles that are still there.
CREATE PROCEDURE sMKT_GetImportHistoryRecordCount
    @EntityID int,
    @ImportHistoryID int,
    @Result int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @Result = COUNT(*) FROM Profile WHERE MktImportHistoryID = @ImportHistoryID
END
GO

-- Undoes an import: deletes its profiles (with their addresses and phones) and its history row,
-- and returns the number of profiles deleted.
CREATE PROCEDURE sMKT_DeleteImportHistory
    @EntityID int,
    @ImportHistoryID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Deleted int
    DELETE FROM Address WHERE ProfileID IN (SELECT ProfileID FROM Profile WHERE MktImportHistoryID = @ImportHistoryID)
    DELETE FROM Phone WHERE ProfileID IN (SELECT ProfileID FROM Profile WHERE MktImportHistoryID = @ImportHistoryID)
    DELETE FROM Profile WHERE MktImportHistoryID = @ImportHistoryID
    SET @Deleted = @@ROWCOUNT
    DELETE FROM MktImportHistory WHERE MktImportHistoryID = @ImportHistoryID AND EntityID = @EntityID
    SELECT @ImportHistoryID AS MktImportHistoryID, @Deleted AS DeletedCount
END
GO

-- The entity's import criteria: the saved ones of the profile class, and the unsaved ones.
CREATE PROCEDURE sMKT_LoadImportCriteria
    @EntityID int,
    @ProfileClassID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT MktImportCriteriaID, CriteriaName, TableName, ProfileClassID, SavedInd, AddedDt
    FROM MktImportCriteria
    WHERE EntityID = @EntityID AND (SavedInd = 0 OR ISNULL(ProfileClassID, @ProfileClassID) = @ProfileClassID)
    ORDER BY SavedInd DESC, CriteriaName
END
GO

-- The file columns of the criteria and the fields they were matched to.
CREATE PROCEDURE sMKT_LoadMatchedData
    @EntityID int,
    @ImportCriteriaID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT F.MktImportCriteriaFieldID, F.ImportFieldName, F.FieldName, X.Caption
    FROM MktImportCriteriaField F
    INNER JOIN MktImportCriteria C ON C.MktImportCriteriaID = F.MktImportCriteriaID
    LEFT JOIN vMKT_PartnerXEField X ON X.FieldName = F.FieldName
    WHERE F.MktImportCriteriaID = @ImportCriteriaID AND C.EntityID = @EntityID
    ORDER BY F.MktImportCriteriaFieldID
END
GO

-- Every field, with the file column the criteria matched to it (NULL when none): the choices of
-- the matching combo boxes.
CREATE PROCEDURE sMKT_LoadComboData
    @EntityID int,
    @ImportCriteriaID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT X.FieldName, X.Caption,
        (SELECT MIN(F.ImportFieldName) FROM MktImportCriteriaField F
         WHERE F.MktImportCriteriaID = @ImportCriteriaID AND F.FieldName = X.FieldName) AS ImportFieldName
    FROM vMKT_PartnerXEField X
    ORDER BY X.SortOrder
END
GO

-- For a criteria to be saved under @CriteriaName: how many other saved criteria of the entity
-- have that name (NameCount), and how many fields the criteria matches (FieldCount).
CREATE PROCEDURE sMKT_GetImportCriteriaCounts
    @EntityID int,
    @CriteriaName varchar(60),
    @ImportCriteriaID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT
        (SELECT COUNT(*) FROM MktImportCriteria WHERE EntityID = @EntityID AND SavedInd = 1
         AND CriteriaName = @CriteriaName AND MktImportCriteriaID <> @ImportCriteriaID) AS NameCount,
        (SELECT COUNT(*) FROM MktImportCriteriaField WHERE MktImportCriteriaID = @ImportCriteriaID) AS FieldCount
END
GO

CREATE PROCEDURE sMKT_SaveImportCriteria
    @EntityID int,
    @ImportCriteriaID int,
    @CriteriaName varchar(60)
AS
BEGIN
    SET NOCOUNT ON
    UPDATE MktImportCriteria SET CriteriaName = @CriteriaName, SavedInd = 1
    WHERE MktImportCriteriaID = @ImportCriteriaID AND EntityID = @EntityID
END
GO

-- Saves the criteria under a name that another saved criteria has, which it replaces.
CREATE PROCEDURE sMKT_OverwriteImportCriteria
    @EntityID int,
    @ImportCriteriaID int,
    @CriteriaName varchar(60)
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM MktImportCriteriaField WHERE MktImportCriteriaID IN (SELECT MktImportCriteriaID FROM MktImportCriteria
        WHERE EntityID = @EntityID AND CriteriaName = @CriteriaName AND MktImportCriteriaID <> @ImportCriteriaID)
    DELETE FROM MktImportCriteria
    WHERE EntityID = @EntityID AND CriteriaName = @CriteriaName AND MktImportCriteriaID <> @ImportCriteriaID
    EXEC sMKT_SaveImportCriteria @EntityID, @ImportCriteriaID, @CriteriaName
END
GO

CREATE PROCEDURE sMKT_DeleteImportCriteria
    @EntityID int,
    @ImportCriteriaID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM MktImportCriteriaField WHERE MktImportCriteriaID IN
        (SELECT MktImportCriteriaID FROM MktImportCriteria WHERE MktImportCriteriaID = @ImportCriteriaID AND EntityID = @EntityID)
    DELETE FROM MktImportCriteria WHERE MktImportCriteriaID = @ImportCriteriaID AND EntityID = @EntityID
END
GO

CREATE PROCEDURE sMKT_DeleteUnsavedCriteria
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM MktImportCriteriaField WHERE MktImportCriteriaID IN
        (SELECT MktImportCriteriaID FROM MktImportCriteria WHERE EntityID = @EntityID AND SavedInd = 0)
    DELETE FROM MktImportCriteria WHERE EntityID = @EntityID AND SavedInd = 0
END
GO

-- ===== Reports =====
-- The report list: each report's select statement (without its WHERE and ORDER BY, which the
-- handler adds) is data. A saved report is a copy of a report (Parent_RptReportListID) with its
-- own name, criteria and order. The *Ind columns after IncludeYEEntriesInd say which criteria the
-- report's screen offers.
CREATE TABLE RptCategory (
    RptCategoryID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Description varchar(100) NOT NULL,
    SortOrder int NULL
)
GO

CREATE TABLE RptReportList (
    RptReportListID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    RptCategoryID int NULL,
    Parent_RptReportListID int NULL,
    ReportName varchar(255) NOT NULL,
    RPXName varchar(60) NULL,
    DefaultSelectStatement varchar(max) NULL,
    DefaultOrderByClause varchar(300) NULL,
    ReportCriteria varchar(200) NULL,
    AllOrAnyInd int NOT NULL DEFAULT 0,
    MonthEndInd bit NOT NULL DEFAULT 0,
    HideDetailsInd bit NOT NULL DEFAULT 0,
    IncludeYEEntriesInd bit NOT NULL DEFAULT 0,
    DateRangeInd bit NOT NULL DEFAULT 0,
    EffDtInd bit NOT NULL DEFAULT 0,
    ExpDtInd bit NOT NULL DEFAULT 0,
    CompanyInd bit NOT NULL DEFAULT 0,
    PolStatusInd bit NOT NULL DEFAULT 0,
    LOBInd bit NOT NULL DEFAULT 0,
    ProducerInd bit NOT NULL DEFAULT 0,
    CSRInd bit NOT NULL DEFAULT 0,
    BranchInd bit NOT NULL DEFAULT 0
)
GO

-- The fields a report can be filtered on, and the operators of a filter.
CREATE TABLE RptReportFilter (
    RptReportFilterID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    RptReportListID int NOT NULL,
    FieldName varchar(100) NOT NULL,
    Caption varchar(100) NULL,
    DataType varchar(20) NULL
)
GO

CREATE TABLE RptOperatorList (
    RptOperatorListID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Operator varchar(20) NOT NULL,
    Description varchar(50) NULL
)
GO

CREATE TABLE RptReportCriteria (
    RptReportCriteriaID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    RptReportListID int NOT NULL,
    RptReportFilterID int NOT NULL,
    RptOperatorListID int NULL,
    Value1 varchar(300) NULL,
    Value2 varchar(300) NULL,
    Value3 varchar(300) NULL,
    Value4 varchar(300) NULL,
    Value5 varchar(300) NULL
)
GO

-- Print settings of a report: an employee's own, or the default (no EmployeeID).
CREATE TABLE RptPrintSetting (
    RptPrintSettingID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    RptReportListID int NOT NULL,
    RptName varchar(20) NULL,
    EmployeeID smallint NULL,
    PrinterName varchar(100) NULL,
    Orientation tinyint NULL,
    Copies smallint NULL
)
GO

-- The operators of a filter, and the one report a fresh agency has: the list of the entity's clients
-- (vMKT_Client), filtered on their name and address.
INSERT INTO RptOperatorList (Operator, Description) VALUES ('=', 'Equal to'), ('<>', 'Not equal to'), ('<', 'Less than'),
    ('<=', 'Less than or equal to'), ('>', 'Greater than'), ('>=', 'Greater than or equal to'), ('LIKE', 'Like'),
    ('BETWEEN', 'Between'), ('IN', 'In list')
DECLARE @ReportID int
INSERT INTO RptCategory (Description, SortOrder) VALUES ('Clients', 1)
INSERT INTO RptReportList (RptCategoryID, ReportName, RPXName, DefaultSelectStatement, DefaultOrderByClause)
VALUES (SCOPE_IDENTITY(), 'Client list', 'ClientList', 'SELECT * FROM (SELECT ProfileID, Name, Addr1, City, State, ZipCode, Phone, ' +
    'Email FROM vMKT_Client WHERE EntityID = @EntityID) C', 'ORDER BY Name')
SET @ReportID = SCOPE_IDENTITY()
INSERT INTO RptReportFilter (RptReportListID, FieldName, Caption, DataType) VALUES (@ReportID, 'Name', 'Name', 'String'),
    (@ReportID, 'City', 'City', 'String'), (@ReportID, 'State', 'State', 'String'), (@ReportID, 'ZipCode', 'Zip code', 'String')
GO

-- What the agency's mailings name as their sender, per entity and mailing type.
CREATE TABLE SYSMailingInfo (
    SYSMailingInfoID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    MailingType varchar(10) NOT NULL,
    SenderName varchar(100) NULL,
    Addr1 varchar(100) NULL,
    Addr2 varchar(100) NULL,
    City varchar(50) NULL,
    State varchar(2) NULL,
    ZipCode varchar(10) NULL,
    Phone varchar(20) NULL,
    Email varchar(100) NULL
)
GO

CREATE PROCEDURE sRPT_LoadReportCategories
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT RptCategoryID, Description FROM RptCategory ORDER BY SortOrder, Description
END
GO

CREATE PROCEDURE sRPT_LoadReportListForCategory
    @EntityID int,
    @RptCategoryID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT RptReportListID, ReportName, RPXName, Parent_RptReportListID
    FROM RptReportList WHERE RptCategoryID = @RptCategoryID
    ORDER BY ReportName
END
GO

CREATE PROCEDURE sRPT_LoadReportSettings
    @EntityID int,
    @RptReportListID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT RptReportListID, Parent_RptReportListID, ReportName, RPXName, DefaultOrderByClause, ReportCriteria, AllOrAnyInd,
        MonthEndInd, HideDetailsInd, IncludeYEEntriesInd
    FROM RptReportList WHERE RptReportListID = @RptReportListID
END
GO

CREATE PROCEDURE sRPT_LoadReportSettingsByName
    @EntityID int,
    @RPXName varchar(60)
AS
BEGIN
    SET NOCOUNT ON
    SELECT RptReportListID, Parent_RptReportListID, ReportName, RPXName, DefaultOrderByClause, ReportCriteria, AllOrAnyInd,
        MonthEndInd, HideDetailsInd, IncludeYEEntriesInd
    FROM RptReportList WHERE RPXName = @RPXName AND Parent_RptReportListID IS NULL
END
GO

CREATE PROCEDURE sRPT_LoadScreenSettings
    @EntityID int,
    @RptReportListID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT RptReportListID, DateRangeInd, EffDtInd, ExpDtInd, CompanyInd, PolStatusInd, LOBInd, ProducerInd, CSRInd, BranchInd,
        MonthEndInd, IncludeYEEntriesInd
    FROM RptReportList WHERE RptReportListID = @RptReportListID
END
GO

CREATE PROCEDURE sRPT_LoadReportPrintSettings
    @EntityID int,
    @EmployeeID int,
    @RptReportListID int,
    @RptName varchar(20)
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 RptPrintSettingID, RptReportListID, RptName, EmployeeID, PrinterName, Orientation, Copies
    FROM RptPrintSetting
    WHERE RptReportListID = @RptReportListID AND (ISNULL(@RptName, '') = '' OR RptName = @RptName)
        AND (EmployeeID = @EmployeeID OR EmployeeID IS NULL)
    ORDER BY EmployeeID DESC
END
GO

-- The fields a report (a saved report: its parent) can be filtered on.
CREATE PROCEDURE sRPT_LoadCriteriaFieldList
    @EntityID int,
    @RptReportListID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT F.RptReportFilterID, F.FieldName, F.Caption, F.DataType
    FROM RptReportFilter F
    WHERE F.RptReportListID = ISNULL((SELECT Parent_RptReportListID FROM RptReportList WHERE RptReportListID = @RptReportListID),
        @RptReportListID)
    ORDER BY F.Caption
END
GO

CREATE PROCEDURE sRPT_ReportCriteria_Get
    @EntityID int,
    @RptReportListID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT C.RptReportCriteriaID, L.RptReportListID, L.ReportName, L.ReportCriteria, L.AllOrAnyInd, L.DefaultOrderByClause,
        C.RptReportFilterID, F.FieldName, F.Caption, C.RptOperatorListID, O.Operator, C.Value1, C.Value2, C.Value3, C.Value4, C.Value5
    FROM RptReportList L
    INNER JOIN RptReportCriteria C ON C.RptReportListID = L.RptReportListID
    LEFT JOIN RptReportFilter F ON F.RptReportFilterID = C.RptReportFilterID
    LEFT JOIN RptOperatorList O ON O.RptOperatorListID = C.RptOperatorListID
    WHERE L.RptReportListID = @RptReportListID
    ORDER BY C.RptReportCriteriaID
END
GO

-- Saves a report's criteria. With a @ReportName, a saved report is made of the report under that
-- name (in its category, with its select statement) and takes the criteria; without, the report's
-- own criteria text is changed. A filter line (@RptReportFilterID) is added to the report saved to.
-- Returns the report saved to and the filter line added.
CREATE PROCEDURE sRPT_ReportCriteria_Save
    @EntityID int,
    @RptReportListID int,
    @ReportCriteria varchar(200),
    @ReportName varchar(255),
    @DefaultOrderByClause varchar(300),
    @AllOrAnyInd int,
    @RptReportFilterID int,
    @RptOperatorListID int,
    @Value1 varchar(300),
    @Value2 varchar(300),
    @Value3 varchar(300),
    @Value4 varchar(300),
    @Value5 varchar(300)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @ReportID int = @RptReportListID, @CriteriaID int
    IF @ReportName IS NOT NULL
    BEGIN
        INSERT INTO RptReportList (RptCategoryID, Parent_RptReportListID, ReportName, RPXName, DefaultSelectStatement,
            DefaultOrderByClause, ReportCriteria, AllOrAnyInd, MonthEndInd, HideDetailsInd, IncludeYEEntriesInd, DateRangeInd,
            EffDtInd, ExpDtInd, CompanyInd, PolStatusInd, LOBInd, ProducerInd, CSRInd, BranchInd)
        SELECT RptCategoryID, ISNULL(Parent_RptReportListID, RptReportListID), @ReportName, RPXName, DefaultSelectStatement,
            ISNULL(@DefaultOrderByClause, DefaultOrderByClause), @ReportCriteria, @AllOrAnyInd, MonthEndInd, HideDetailsInd,
            IncludeYEEntriesInd, DateRangeInd, EffDtInd, ExpDtInd, CompanyInd, PolStatusInd, LOBInd, ProducerInd, CSRInd, BranchInd
        FROM RptReportList WHERE RptReportListID = @RptReportListID
        IF @@ROWCOUNT = 0
        BEGIN
            RAISERROR('No report has that RptReportListID.', 16, 1)
            RETURN 1
        END
        SET @ReportID = SCOPE_IDENTITY()
    END
    ELSE
        UPDATE RptReportList
        SET ReportCriteria = @ReportCriteria, AllOrAnyInd = @AllOrAnyInd,
            DefaultOrderByClause = ISNULL(@DefaultOrderByClause, DefaultOrderByClause)
        WHERE RptReportListID = @RptReportListID
    IF @RptReportFilterID > 0
    BEGIN
        INSERT INTO RptReportCriteria (RptReportListID, RptReportFilterID, RptOperatorListID, Value1, Value2, Value3, Value4, Value5)
        VALUES (@ReportID, @RptReportFilterID, NULLIF(@RptOperatorListID, 0), @Value1, @Value2, @Value3, @Value4, @Value5)
        SET @CriteriaID = SCOPE_IDENTITY()
    END
    SELECT RptReportListID, ReportName, @CriteriaID AS RptReportCriteriaID FROM RptReportList WHERE RptReportListID = @ReportID
END
GO

-- Deletes a saved report with its criteria; of a report of the list, only its criteria.
CREATE PROCEDURE sRPT_ReportCriteria_Delete
    @EntityID int,
    @RptReportListID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM RptReportCriteria WHERE RptReportListID = @RptReportListID
    DELETE FROM RptReportList WHERE RptReportListID = @RptReportListID AND Parent_RptReportListID IS NOT NULL
    UPDATE RptReportList SET ReportCriteria = NULL WHERE RptReportListID = @RptReportListID
END
GO

CREATE PROCEDURE sRPT_UpdateMonthEndInd
    @EntityID int,
    @RptReportListID int,
    @NewValue varchar(5)
AS
BEGIN
    SET NOCOUNT ON
    UPDATE RptReportList SET MonthEndInd = CASE WHEN @NewValue IN ('1', 'True', 'Y', 'Yes') THEN 1 ELSE 0 END
    WHERE RptReportListID = @RptReportListID
END
GO

CREATE PROCEDURE sRPT_UpdateHideDetailsInd
    @EntityID int,
    @RptReportListID int,
    @NewValue varchar(5)
AS
BEGIN
    SET NOCOUNT ON
    UPDATE RptReportList SET HideDetailsInd = CASE WHEN @NewValue IN ('1', 'True', 'Y', 'Yes') THEN 1 ELSE 0 END
    WHERE RptReportListID = @RptReportListID
END
GO

CREATE PROCEDURE sRPT_UpdateIncludeYEEntriesInd
    @EntityID int,
    @RptReportListID int,
    @NewValue varchar(5)
AS
BEGIN
    SET NOCOUNT ON
    UPDATE RptReportList SET IncludeYEEntriesInd = CASE WHEN @NewValue IN ('1', 'True', 'Y', 'Yes') THEN 1 ELSE 0 END
    WHERE RptReportListID = @RptReportListID
END
GO

-- The report's select statement and order, its @names replaced by the values given (dates as
-- quoted yyyy-mm-dd hh:mi:ss.mmm text), for the handler to add its WHERE and ORDER BY to.
CREATE PROCEDURE sRPT_PrepareSQLForReport
    @EntityID int,
    @EmployeeID int,
    @RptReportListID int,
    @IncludeYEEntriesInd tinyint,
    @FromDt datetime,
    @ToDt datetime,
    @FromEffDt datetime,
    @ToEffDt datetime,
    @FromExpDt datetime,
    @ToExpDt datetime,
    @FiscalStartDt datetime,
    @ProfileID int,
    @ActAROpenID int,
    @ActChartOfAcctID int,
    @ActBranchID int,
    @ActDivisionID int,
    @ActDepartmentID int,
    @ActAPPaymentID int,
    @ChkTypeRef char(2)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Select varchar(max), @OrderBy varchar(300)
    SELECT @Select = ISNULL(L.DefaultSelectStatement, P.DefaultSelectStatement), @OrderBy = ISNULL(L.DefaultOrderByClause, '')
    FROM RptReportList L
    LEFT JOIN RptReportList P ON P.RptReportListID = L.Parent_RptReportListID
    WHERE L.RptReportListID = @RptReportListID
    IF @Select IS NULL
    BEGIN
        RAISERROR('The report has no select statement.', 16, 1)
        RETURN 1
    END
    SET @Select = REPLACE(@Select, '@FromEffDt', '''' + CONVERT(varchar(23), @FromEffDt, 121) + '''')
    SET @Select = REPLACE(@Select, '@ToEffDt', '''' + CONVERT(varchar(23), @ToEffDt, 121) + '''')
    SET @Select = REPLACE(@Select, '@FromExpDt', '''' + CONVERT(varchar(23), @FromExpDt, 121) + '''')
    SET @Select = REPLACE(@Select, '@ToExpDt', '''' + CONVERT(varchar(23), @ToExpDt, 121) + '''')
    SET @Select = REPLACE(@Select, '@FiscalStartDt', '''' + CONVERT(varchar(23), @FiscalStartDt, 121) + '''')
    SET @Select = REPLACE(@Select, '@FromDt', '''' + CONVERT(varchar(23), @FromDt, 121) + '''')
    SET @Select = REPLACE(@Select, '@ToDt', '''' + CONVERT(varchar(23), @ToDt, 121) + '''')
    SET @Select = REPLACE(@Select, '@IncludeYEEntriesInd', CAST(@IncludeYEEntriesInd AS varchar(3)))
    SET @Select = REPLACE(@Select, '@EntityID', CAST(@EntityID AS varchar(10)))
    SET @Select = REPLACE(@Select, '@EmployeeID', CAST(@EmployeeID AS varchar(10)))
    SET @Select = REPLACE(@Select, '@ProfileID', CAST(@ProfileID AS varchar(10)))
    SET @Select = REPLACE(@Select, '@ActAROpenID', CAST(@ActAROpenID AS varchar(10)))
    SET @Select = REPLACE(@Select, '@ActChartOfAcctID', CAST(@ActChartOfAcctID AS varchar(10)))
    SET @Select = REPLACE(@Select, '@ActBranchID', CAST(@ActBranchID AS varchar(10)))
    SET @Select = REPLACE(@Select, '@ActDivisionID', CAST(@ActDivisionID AS varchar(10)))
    SET @Select = REPLACE(@Select, '@ActDepartmentID', CAST(@ActDepartmentID AS varchar(10)))
    SET @Select = REPLACE(@Select, '@ActAPPaymentID', CAST(@ActAPPaymentID AS varchar(10)))
    SET @Select = REPLACE(@Select, '@ChkTypeRef', '''' + REPLACE(ISNULL(@ChkTypeRef, ''), '''', '''''') + '''')
    SELECT @Select AS DefaultSelectStatement, @OrderBy AS DefaultOrderByClause
END
GO

-- Resolves a date word: TODAY, YESTERDAY, TOMORROW, BOM/EOM (this month), BOLM/EOLM (last month),
-- BONM/EONM (next month), BOY/EOY (this year), BOLY/EOLY (last year), +n/-n (days from today), or a date.
CREATE PROCEDURE sRPT_ResolveDateText
    @EntityID int,
    @DateText varchar(30)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Text varchar(30) = UPPER(LTRIM(RTRIM(@DateText)))
    DECLARE @Today datetime = DATEADD(day, DATEDIFF(day, 0, GETDATE()), 0)
    DECLARE @Month datetime = DATEADD(month, DATEDIFF(month, 0, GETDATE()), 0)
    DECLARE @Year datetime = DATEADD(year, DATEDIFF(year, 0, GETDATE()), 0)
    DECLARE @Resolved datetime
    SET @Resolved = CASE @Text
        WHEN 'TODAY' THEN @Today
        WHEN 'YESTERDAY' THEN DATEADD(day, -1, @Today)
        WHEN 'TOMORROW' THEN DATEADD(day, 1, @Today)
        WHEN 'BOM' THEN @Month
        WHEN 'EOM' THEN DATEADD(day, -1, DATEADD(month, 1, @Month))
        WHEN 'BOLM' THEN DATEADD(month, -1, @Month)
        WHEN 'EOLM' THEN DATEADD(day, -1, @Month)
        WHEN 'BONM' THEN DATEADD(month, 1, @Month)
        WHEN 'EONM' THEN DATEADD(day, -1, DATEADD(month, 2, @Month))
        WHEN 'BOY' THEN @Year
        WHEN 'EOY' THEN DATEADD(day, -1, DATEADD(year, 1, @Year))
        WHEN 'BOLY' THEN DATEADD(year, -1, @Year)
        WHEN 'EOLY' THEN DATEADD(day, -1, @Year)
        END
    IF @Resolved IS NULL AND LEFT(@Text, 1) IN ('+', '-') AND ISNUMERIC(SUBSTRING(@Text, 2, 29)) = 1
        SET @Resolved = DATEADD(day, CAST(@Text AS int), @Today)
    IF @Resolved IS NULL AND ISDATE(@Text) = 1
        SET @Resolved = CAST(@Text AS datetime)
    IF @Resolved IS NULL
    BEGIN
        RAISERROR('The date text cannot be resolved.', 16, 1)
        RETURN 1
    END
    SELECT @DateText AS DateText, @Resolved AS ResolvedDt
END
GO

CREATE PROCEDURE sRPT_LoadCompanyList
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT CG.CompanyGroupID, CG.ProfileID AS Group_ProfileID, P.Name
    FROM CompanyGroup CG LEFT JOIN Profile P ON P.ProfileID = CG.ProfileID
    ORDER BY P.Name
END
GO

CREATE PROCEDURE sRPT_LoadPolicyStatusList
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT DISTINCT Status AS StatusCode FROM Policy WHERE Status IS NOT NULL ORDER BY Status
END
GO

CREATE PROCEDURE sRPT_LoadLOBList
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT PolLOBID, LOBCd AS LOBCode, LOBDescription FROM PolLOB ORDER BY LOBCd
END
GO

-- The entity's branches, after an (All) entry unless @RemoveAllInd.
CREATE PROCEDURE sRPT_LoadBranchList
    @EntityID int,
    @RemoveAllInd bit
AS
BEGIN
    SET NOCOUNT ON
    SELECT BranchID, Name FROM (
        SELECT 0 AS BranchID, '(All)' AS Name, 0 AS SortOrder WHERE @RemoveAllInd = 0
        UNION ALL
        SELECT B.BranchID, P.Name, 1 FROM Branch B LEFT JOIN Profile P ON P.ProfileID = B.ProfileID WHERE B.EntityID = @EntityID
    ) X
    ORDER BY SortOrder, Name
END
GO

CREATE PROCEDURE sRPT_LoadDivisionList
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT DivisionID, Description FROM Division ORDER BY Description
END
GO

CREATE PROCEDURE sRPT_LoadDepartmentList
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT DepartmentID, Description FROM Department ORDER BY Description
END
GO

-- A list the report screens cache, by name.
CREATE PROCEDURE sRPT_LoadCachedList
    @EntityID int,
    @ListName varchar(30)
AS
BEGIN
    SET NOCOUNT ON
    IF @ListName = 'Company' EXEC sRPT_LoadCompanyList @EntityID
    ELSE IF @ListName = 'PolicyStatus' EXEC sRPT_LoadPolicyStatusList @EntityID
    ELSE IF @ListName = 'LOB' EXEC sRPT_LoadLOBList @EntityID
    ELSE IF @ListName = 'Branch' EXEC sRPT_LoadBranchList @EntityID, 1
    ELSE IF @ListName = 'Division' EXEC sRPT_LoadDivisionList @EntityID
    ELSE IF @ListName = 'Department' EXEC sRPT_LoadDepartmentList @EntityID
    ELSE IF @ListName = 'Category' EXEC sRPT_LoadReportCategories @EntityID
    ELSE IF @ListName = 'Employee' SELECT EmployeeID, FullName FROM vSYS_Employee ORDER BY FullName
    ELSE RAISERROR('There is no cached list of that name.', 16, 1)
END
GO

-- A client's receivable items between two dates (only those still open with @OpenItem).
CREATE PROCEDURE sRPT_StatementOfAccount
    @EntityID int,
    @EmployeeID int,
    @FromDate datetime,
    @ToDate datetime,
    @ClientID int,
    @OpenItem bit,
    @ActBranchID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT A.ActAROpenID, A.ClientID, P.Name, A.TrnDt, A.DueDt, A.InvNo, A.Description, A.Amount,
        dbo.fACT_AROpenBalance(A.ActAROpenID) AS Balance
    FROM ActAROpen A
    LEFT JOIN Profile P ON P.ProfileID = A.ClientID
    WHERE A.ClientID = @ClientID AND A.TrnDt >= @FromDate AND A.TrnDt < DATEADD(day, 1, @ToDate)
        AND (@OpenItem = 0 OR dbo.fACT_AROpenBalance(A.ActAROpenID) <> 0)
        AND (@ActBranchID = 0 OR EXISTS (SELECT 1 FROM Client C WHERE C.ProfileID = A.ClientID AND C.BranchID = @ActBranchID))
    ORDER BY A.TrnDt, A.ActAROpenID
END
GO

-- A posting group's producer commissions posted up to a date, per producer.
CREATE PROCEDURE sRPT_ProducerReconciliation
    @EntityID int,
    @PostGroup int,
    @TrnDt datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT C.ProducerID AS Producer_EmployeeID, E.FullName AS ProducerName, COUNT(*) AS ItemCount, SUM(C.Amount) AS Amount
    FROM ActProducerComm C
    LEFT JOIN vSYS_Employee E ON E.EmployeeID = C.ProducerID
    WHERE C.EntityID = @EntityID AND C.PostGrp = @PostGroup AND C.PostDt < DATEADD(day, 1, @TrnDt)
    GROUP BY C.ProducerID, E.FullName
    ORDER BY E.FullName
END
GO

CREATE PROCEDURE sSYS_SelMailingInfo
    @EntityID int,
    @MailingType varchar(10)
AS
BEGIN
    SET NOCOUNT ON
    SELECT SYSMailingInfoID, MailingType, SenderName, Addr1, Addr2, City, State, ZipCode, Phone, Email
    FROM SYSMailingInfo WHERE EntityID = @EntityID AND MailingType = @MailingType
END
GO

-- ===== Desktop =====
-- The list queries of the desktop (LSTQuery) and the employees' own versions of them
-- (LSTQueryCustomer): QryInd 'P' private, 'S' shared with the employees of SharedEmpList.
CREATE TABLE LSTQuery (
    LSTQueryID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Caption varchar(80) NOT NULL,
    SPName varchar(100) NULL,
    QueryType varchar(50) NULL
)
GO

CREATE TABLE LSTQueryCustomer (
    LSTQueryCustomerID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    LSTQueryID int NULL,
    EmployeeID smallint NOT NULL,
    DisplayName varchar(80) NOT NULL,
    ParamInd int NULL,
    [Values] varchar(5000) NULL,
    QueryType varchar(50) NULL,
    QryInd char(1) NOT NULL DEFAULT 'P',
    SharedEmpList varchar(1000) NULL
)
GO

-- The panels of an employee's desktop, and the employee's other desktop preferences.
CREATE TABLE DSKPanel (
    DSKPanelID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EmployeeID smallint NOT NULL,
    PanelName varchar(50) NOT NULL,
    SortOrder int NOT NULL DEFAULT 0,
    VisibleInd bit NOT NULL DEFAULT 1
)
GO

CREATE TABLE DSKUserPreference (
    DSKUserPreferenceID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EmployeeID smallint NOT NULL,
    PreferenceName varchar(50) NOT NULL,
    PreferenceValue varchar(255) NULL
)
GO

-- The generic XML of a saved XSet (CDeskTop inserts its rows without a column list).
CREATE TABLE GenericXML (
    XML varchar(max) NULL,
    XSetHeaderID int NOT NULL,
    TFDocumentID int NULL
)
GO

-- The employee's desktop: its panels (in order), then its preferences.
CREATE PROCEDURE sDSK_UserPreferences_GET
    @EntityID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT DSKPanelID, PanelName, SortOrder, VisibleInd FROM DSKPanel WHERE EmployeeID = @EmployeeID ORDER BY SortOrder, PanelName
    SELECT PreferenceName, PreferenceValue FROM DSKUserPreference WHERE EmployeeID = @EmployeeID ORDER BY PreferenceName
END
GO

-- The employee's own list queries.
CREATE PROCEDURE sLST_GetEmpListQuery
    @EntityID int,
    @EmpID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT C.LSTQueryCustomerID, C.LSTQueryID, Q.Caption, Q.SPName, C.DisplayName, C.ParamInd, C.[Values], C.QueryType,
        C.QryInd, C.SharedEmpList
    FROM LSTQueryCustomer C LEFT JOIN LSTQuery Q ON Q.LSTQueryID = C.LSTQueryID
    WHERE C.EmployeeID = @EmpID
    ORDER BY C.DisplayName
END
GO

-- Saves the employee's version of a list query under a display name; returns it.
CREATE PROCEDURE sLST_QueryCustomer
    @EmpID int,
    @QryID int,
    @DisplayName varchar(80),
    @ParamInd int,
    @Values varchar(5000),
    @QueryType varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO LSTQueryCustomer (LSTQueryID, EmployeeID, DisplayName, ParamInd, [Values], QueryType, QryInd)
    VALUES (NULLIF(@QryID, 0), @EmpID, @DisplayName, @ParamInd, @Values, @QueryType, 'P')
    SELECT LSTQueryCustomerID, LSTQueryID, EmployeeID, DisplayName, ParamInd, [Values], QueryType, QryInd
    FROM LSTQueryCustomer WHERE LSTQueryCustomerID = SCOPE_IDENTITY()
END
GO

-- Of the employees listed (comma-separated IDs), those that already have a query of the same
-- display name as the query given.
CREATE PROCEDURE sLST_QueryCustomerDuplicateCheck
    @QryCustID int,
    @EmpList varchar(1000)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @F TABLE (Pos int, Value varchar(max))
    INSERT INTO @F (Pos, Value) EXEC sMKT_SplitList @EmpList, ','
    SELECT C.EmployeeID, E.FullName, C.LSTQueryCustomerID, C.DisplayName
    FROM LSTQueryCustomer C
    INNER JOIN @F F ON CAST(F.Value AS int) = C.EmployeeID
    LEFT JOIN vSYS_Employee E ON E.EmployeeID = C.EmployeeID
    WHERE F.Value <> '' AND C.LSTQueryCustomerID <> @QryCustID
        AND C.DisplayName = (SELECT DisplayName FROM LSTQueryCustomer WHERE LSTQueryCustomerID = @QryCustID)
    ORDER BY C.EmployeeID
END
GO

-- Shares a query with the employees listed (@QryInd 'S'), makes it private ('P'), or deletes it ('D').
CREATE PROCEDURE sLST_UpdateQueryCustomer
    @QryCustID int,
    @EmpList varchar(1000),
    @QryInd char(1)
AS
BEGIN
    SET NOCOUNT ON
    IF @QryInd = 'D'
        DELETE FROM LSTQueryCustomer WHERE LSTQueryCustomerID = @QryCustID
    ELSE
        UPDATE LSTQueryCustomer SET QryInd = @QryInd, SharedEmpList = CASE WHEN @QryInd = 'S' THEN @EmpList ELSE NULL END
        WHERE LSTQueryCustomerID = @QryCustID
END
GO

-- The queries shared with the user (one of them when @QueryCustomerID is given).
CREATE PROCEDURE sLST_GetEmpSharedQuery
    @EntityID int,
    @UserID int,
    @QueryCustomerID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT C.LSTQueryCustomerID, C.LSTQueryID, C.EmployeeID, E.FullName AS SharedBy, C.DisplayName, C.ParamInd, C.[Values],
        C.QueryType
    FROM LSTQueryCustomer C LEFT JOIN vSYS_Employee E ON E.EmployeeID = C.EmployeeID
    WHERE C.QryInd = 'S' AND ',' + REPLACE(ISNULL(C.SharedEmpList, ''), ' ', '') + ',' LIKE '%,' + CAST(@UserID AS varchar(10)) + ',%'
        AND (@QueryCustomerID = 0 OR C.LSTQueryCustomerID = @QueryCustomerID)
    ORDER BY C.DisplayName
END
GO

-- The rows of a lookup table, by its name.
CREATE PROCEDURE sLST_LookupTable
    @EntityID int,
    @TableName varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    EXEC('SELECT * FROM ' + QUOTENAME(@TableName))
END
GO

-- The campaigns assigned to the employee (or added by it), active or not.
CREATE PROCEDURE sLST_GetEmpMarketingListQuery
    @EntityID int,
    @EmpID int,
    @ActiveInd bit
AS
BEGIN
    SET NOCOUNT ON
    SELECT L.MarketingListID, L.Name, L.Description, L.ActiveInd, L.StartDt, L.EndDt,
        (SELECT COUNT(*) FROM MarketingListItem I WHERE I.MarketingListID = L.MarketingListID) AS ClientCount
    FROM MarketingList L
    WHERE L.EntityID = @EntityID AND L.ActiveInd = @ActiveInd
        AND (L.Added_EmployeeID = @EmpID
            OR EXISTS (SELECT 1 FROM MarketingListEmployee M WHERE M.MarketingListID = L.MarketingListID AND M.EmployeeID = @EmpID))
    ORDER BY L.Name
END
GO

-- The entity's company messages not cleared, the newest first (titles containing @Para); NoteText is the
-- message's first history entry.
CREATE PROCEDURE sLST_CompanyMessages
    @EntityID int,
    @Para varchar(1000)
AS
BEGIN
    SET NOCOUNT ON
    SELECT N.NoteID, N.SubTitle AS Title,
        (SELECT TOP 1 H.Content FROM NoteHistory H WHERE H.NoteID = N.NoteID ORDER BY H.AddedTS, H.NoteHistoryID) AS NoteText,
        N.AddedTS, N.Added_EmployeeID, E.FullName AS AddedBy
    FROM Note N LEFT JOIN vSYS_Employee E ON E.EmployeeID = N.Added_EmployeeID
    WHERE N.CompanyMsgInd = 1 AND N.EntityID = @EntityID AND COALESCE(N.SubTitle, '') LIKE '%' + ISNULL(@Para, '') + '%'
    ORDER BY N.AddedTS DESC, N.NoteID DESC
END
GO

CREATE PROCEDURE sNOTE_ClearCompanyMessage
    @EntityID int,
    @NoteID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE Note SET CompanyMsgInd = 0, Cleared_EmployeeID = @EmployeeID, ClearedTS = GETUTCDATE()
    WHERE NoteID = @NoteID AND CompanyMsgInd = 1
END
GO

-- Copies a company message, with its history, into a note of the owner; @NoteID returns the new note.
CREATE PROCEDURE sNOTE_ConvertCompanyMsgToNote
    @EntityID int,
    @NoteID int OUTPUT,
    @OwnerID int,
    @RefID int,
    @NoteTypeID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @MessageID int
    SET @MessageID = @NoteID
    INSERT INTO Note (EntityID, OwnerID, RefID, NoteTypeID, SubTitle, Added_EmployeeID, AddedTS)
    SELECT EntityID, @OwnerID, NULLIF(@RefID, 0), @NoteTypeID, SubTitle, @EmployeeID, GETUTCDATE()
    FROM Note WHERE NoteID = @MessageID AND CompanyMsgInd = 1
    IF @@ROWCOUNT = 0
    BEGIN
        RAISERROR('The note is not a company message.', 16, 1)
        RETURN 1
    END
    SET @NoteID = SCOPE_IDENTITY()
    INSERT INTO NoteHistory (NoteID, Added_EmployeeID, NoteActionTypeID, Content, AddedTS)
    SELECT @NoteID, Added_EmployeeID, NoteActionTypeID, Content, AddedTS FROM NoteHistory WHERE NoteID = @MessageID
END
GO

CREATE PROCEDURE sNOTE_GetNoteContent
    @EntityID int,
    @NoteID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT N.NoteID, N.OwnerID, N.RefID, N.NoteTypeID, N.SubTitle AS Title,
        (SELECT TOP 1 H.Content FROM NoteHistory H WHERE H.NoteID = N.NoteID ORDER BY H.AddedTS, H.NoteHistoryID) AS NoteText,
        N.CompanyMsgInd, N.Added_EmployeeID, N.AddedTS
    FROM Note N WHERE N.NoteID = @NoteID
END
GO

-- The quick view of a search result: @ViewType CLIENT (ViewID a client's ProfileID: the client,
-- its addresses, phones, policies), POLICY (the policy, its claims), NOTE (the note) or DOCUMENT.
CREATE PROCEDURE sSearch_QuickView
    @EntityID int,
    @ViewID int,
    @ViewType varchar(20),
    @OwnerID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    IF @ViewType = 'CLIENT'
    BEGIN
        SELECT ProfileID, Code, Name, FName, LName, Email, ProfileTypeID, ProfileStatusID FROM Profile WHERE ProfileID = @ViewID
        SELECT AddressID, AddressTypeID, Addr1, Addr2, City, State, ZipCode FROM Address WHERE ProfileID = @ViewID ORDER BY AddressID
        SELECT PhoneID, PhoneTypeID, Phone, Ext FROM Phone WHERE ProfileID = @ViewID ORDER BY PhoneID
        SELECT PO.PolicyID, PO.PolicyNo, L.LOBCd, PO.EffDt, PO.ExpDt, PO.Premium, PO.Status AS StatusCode
        FROM Policy PO LEFT JOIN PolLOB L ON L.PolLOBID = PO.PolLOBID WHERE PO.Client_ProfileID = @ViewID ORDER BY PO.EffDt DESC
    END
    ELSE IF @ViewType = 'POLICY'
    BEGIN
        SELECT PO.PolicyID, PO.PolicyNo, L.LOBCd, PO.EffDt, PO.ExpDt, PO.Premium, PO.Status AS StatusCode, PO.Client_ProfileID, P.Name
        FROM Policy PO LEFT JOIN PolLOB L ON L.PolLOBID = PO.PolLOBID LEFT JOIN Profile P ON P.ProfileID = PO.Client_ProfileID
        WHERE PO.PolicyID = @ViewID
        SELECT C.PolClaimID, C.ClaimCode, C.LossDt, C.LossDesc, C.WIPInd
        FROM PolClaim C INNER JOIN PolTracking T ON T.PolTrackingID = C.PolTrackingID WHERE T.PolicyID = @ViewID ORDER BY C.LossDt
    END
    ELSE IF @ViewType = 'NOTE'
        EXEC sNOTE_GetNoteContent @EntityID, @ViewID
    ELSE IF @ViewType = 'DOCUMENT'
        SELECT D.TFDocumentID, D.FileName, D.DocDesc, D.OwnerID, D.ObjectType, D.ObjectTypeID, V.EmployeeID, V.FolderDt,
            D.LastPrintedDt
        FROM TFDocument D LEFT JOIN vTF_Document V ON V.TFItemID = D.Curr_TFItemID WHERE D.TFDocumentID = @ViewID
    ELSE
        RAISERROR('Unknown view type.', 16, 1)
END
GO

-- The owner (client ProfileID) of a search result of the view type (see sSearch_QuickView).
CREATE PROCEDURE sSEARCH_Resolve
    @EntityID int,
    @ViewID int,
    @ViewType varchar(20)
AS
BEGIN
    SET NOCOUNT ON
    SELECT @ViewID AS ViewID, @ViewType AS ViewType,
        CASE @ViewType
            WHEN 'CLIENT' THEN @ViewID
            WHEN 'POLICY' THEN (SELECT Client_ProfileID FROM Policy WHERE PolicyID = @ViewID)
            WHEN 'NOTE' THEN (SELECT OwnerID FROM Note WHERE NoteID = @ViewID)
            WHEN 'DOCUMENT' THEN (SELECT OwnerID FROM TFDocument WHERE TFDocumentID = @ViewID)
        END AS OwnerID
END
GO

-- The tree of a profile: the profile, then the profiles under it (individuals, contacts ...).
CREATE PROCEDURE sDoC_GetProfileStructure
    @EntityID int,
    @IDType char(3),
    @ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT P.ProfileID, P.ProfileClassID, P.ProfileTypeID, P.Code, P.Name FROM Profile P WHERE P.ProfileID = @ProfileID
    SELECT P.ProfileID, P.ProfileClassID, C.Description AS ProfileClass, P.Name, P.FName, P.LName
    FROM Profile P LEFT JOIN ProfileClass C ON C.ProfileClassID = P.ProfileClassID
    WHERE P.ParentProfileID = @ProfileID
    ORDER BY P.ProfileClassID, P.Name
END
GO

-- A client's policies in force (not expired), then the claims of its policies.
CREATE PROCEDURE sDOC_GetActivePolicyAndClaims
    @EntityID int,
    @ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT PO.PolicyID, PO.PolicyNo, L.LOBCd, PO.EffDt, PO.ExpDt, PO.Status AS StatusCode
    FROM Policy PO LEFT JOIN PolLOB L ON L.PolLOBID = PO.PolLOBID
    WHERE PO.Client_ProfileID = @ProfileID AND (PO.ExpDt IS NULL OR PO.ExpDt >= DATEADD(day, DATEDIFF(day, 0, GETDATE()), 0))
    ORDER BY PO.EffDt DESC
    SELECT C.PolClaimID, T.PolicyID, C.ClaimCode, C.LossDt, C.LossDesc, C.WIPInd
    FROM PolClaim C
    INNER JOIN PolTracking T ON T.PolTrackingID = C.PolTrackingID
    INNER JOIN Policy PO ON PO.PolicyID = T.PolicyID
    WHERE PO.Client_ProfileID = @ProfileID
    ORDER BY C.LossDt DESC
END
GO

CREATE PROCEDURE sDOC_UpdatePrintTS
    @TFDocumentID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE TFDocument SET LastPrintedDt = GETDATE() WHERE TFDocumentID = @TFDocumentID
END
GO

-- Claims: the policy's header, its claims, and a claim's contacts, payments and payment details
-- (each one row when its ID is given, else all of its parent's).
CREATE PROCEDURE sPOL_GetPolicyClaimHeader
    @PolicyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT PO.PolicyID, PO.PolicyNo, L.LOBCd, L.LOBDescription, PO.EffDt, PO.ExpDt, PO.CompanyNAICID, PO.Client_ProfileID,
        P.Name AS ClientName
    FROM Policy PO LEFT JOIN PolLOB L ON L.PolLOBID = PO.PolLOBID LEFT JOIN Profile P ON P.ProfileID = PO.Client_ProfileID
    WHERE PO.PolicyID = @PolicyID
END
GO

CREATE PROCEDURE sPOL_GetClaims
    @ClaimID int,
    @PolicyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT C.PolClaimID, C.PolTrackingID, T.PolicyID, C.PolClaimTrackingID, C.ClaimCode, C.LossDt, C.LossDesc, C.WIPInd
    FROM PolClaim C INNER JOIN PolTracking T ON T.PolTrackingID = C.PolTrackingID
    WHERE (@ClaimID <> 0 AND C.PolClaimID = @ClaimID) OR (@ClaimID = 0 AND T.PolicyID = @PolicyID)
    ORDER BY C.LossDt, C.PolClaimID
END
GO

CREATE PROCEDURE sPOL_GetContacts
    @ContactID int,
    @ClaimID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT PolClaimContactID, PolClaimID, ContactName, ContactType, Phone FROM PolClaimContact
    WHERE (@ContactID <> 0 AND PolClaimContactID = @ContactID) OR (@ContactID = 0 AND PolClaimID = @ClaimID)
    ORDER BY PolClaimContactID
END
GO

CREATE PROCEDURE sPOL_GetPayments
    @PaymentID int,
    @ClaimID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT PolClaimPaymentID, PolClaimID, PaymentDt, Payee, Amount FROM PolClaimPayment
    WHERE (@PaymentID <> 0 AND PolClaimPaymentID = @PaymentID) OR (@PaymentID = 0 AND PolClaimID = @ClaimID)
    ORDER BY PaymentDt, PolClaimPaymentID
END
GO

-- A payment's details (of the coverage given, or all for an empty one).
CREATE PROCEDURE sPOL_GetPaymentDetails
    @PaymentID int,
    @Coverage varchar(5)
AS
BEGIN
    SET NOCOUNT ON
    SELECT PolClaimPaymentDetailID, PolClaimPaymentID, Coverage, Amount FROM PolClaimPaymentDetail
    WHERE PolClaimPaymentID = @PaymentID AND (ISNULL(@Coverage, '') = '' OR Coverage = @Coverage)
    ORDER BY PolClaimPaymentDetailID
END
GO

-- Deletes a claim with its contacts, payments and tracking (the caller counts the rows deleted).
CREATE PROCEDURE sPOL_DeleteClaim
    @ClaimID int
AS
BEGIN
    DELETE FROM PolClaimPaymentDetail WHERE PolClaimPaymentID IN (SELECT PolClaimPaymentID FROM PolClaimPayment WHERE PolClaimID = @ClaimID)
    DELETE FROM PolClaimPayment WHERE PolClaimID = @ClaimID
    DELETE FROM PolClaimContact WHERE PolClaimID = @ClaimID
    DELETE FROM PolClaimTracking WHERE PolClaimID = @ClaimID
    DELETE FROM PolClaim WHERE PolClaimID = @ClaimID
END
GO

-- Marks a claim as being worked on (1) or not (0) (the caller counts the row changed).
CREATE PROCEDURE sPOL_SetWIPClaim
    @ClaimID int,
    @WIPInd bit
AS
BEGIN
    UPDATE PolClaim SET WIPInd = @WIPInd WHERE PolClaimID = @ClaimID
END
GO

-- ===== The scheduler =====
-- Processes that can be scheduled (ClassName: the Process Manager task the scheduler queues, with
-- InitParameters as its parameter), their schedules, and the recurrence of a repeating schedule
-- (CSchedulerTask's enumCal* codes). StartTime holds the time of day on 1/1/1900; an EndDt of
-- 1/1/1900 means no end. SCHProcessHistory has a row per run (the scheduler adds it).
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

-- Every schedule with its process, recurrence and last run (CSchedulerTask reads every column).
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

-- The enterprise's schedules, as CScheduler's save reads them back: SIS_MODFLAG (-1, unchanged)
-- is for the client to set to 0 (update), 1 (insert) or 2 (delete).
CREATE PROCEDURE sSCH_GetSchedule
    @EnterpriseID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT -1 AS SIS_MODFLAG, S.SCHSchedulesID, S.SCHProcessesID, P.ProcessName, S.EnterpriseID, S.EmployeeID, S.ProcessType,
        S.StartTime, S.RecurrenceIndicator, S.SCHRecurrenceID, R.PatternCde, R.DayFlags, R.IterationCde, R.IntervalCde, R.DayNo,
        R.MonthNo, R.Every, S.StartDt, S.EndDt,
        (SELECT MAX(H.RunTime) FROM SCHProcessHistory H WHERE H.SCHProcessesID = S.SCHProcessesID) AS LastRunTime
    FROM SCHSchedules S
    INNER JOIN SCHProcesses P ON P.SCHProcessesID = S.SCHProcessesID
    LEFT JOIN SCHRecurrence R ON R.SCHRecurrenceID = S.SCHRecurrenceID
    WHERE S.EnterpriseID = @EnterpriseID
    ORDER BY S.SCHSchedulesID
END
GO

-- Adds (@SCHSchedulesID 0 or NULL) or changes a schedule; its recurrence is kept while
-- @RecurrenceIndicator is set and dropped when not. @RowCount returns the schedules changed; the
-- result is one row, Saved.
CREATE PROCEDURE sSCH_ModifySchedule
    @SCHSchedulesID int,
    @SCHProcessesID int,
    @EnterPriseID int,
    @EmployeeID int,
    @ProcessType bit,
    @StartTime datetime,
    @RecurrenceIndicator bit,
    @PatternCde tinyint,
    @DayFlags tinyint,
    @IterationCde tinyint,
    @IntervalCde tinyint,
    @DayNo tinyint,
    @MonthNo tinyint,
    @Every tinyint,
    @StartDt datetime,
    @EndDt datetime,
    @SCHRecurrenceID int,
    @RowCount int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    IF ISNULL(@SCHSchedulesID, 0) <> 0
        SELECT @SCHRecurrenceID = SCHRecurrenceID FROM SCHSchedules WHERE SCHSchedulesID = @SCHSchedulesID
    IF @RecurrenceIndicator = 1
    BEGIN
        IF ISNULL(@SCHRecurrenceID, 0) = 0
        BEGIN
            INSERT INTO SCHRecurrence (PatternCde, DayFlags, IterationCde, IntervalCde, DayNo, MonthNo, Every)
            VALUES (ISNULL(@PatternCde, 0), ISNULL(@DayFlags, 0), ISNULL(@IterationCde, 0), ISNULL(@IntervalCde, 0), ISNULL(@DayNo, 0),
                ISNULL(@MonthNo, 0), ISNULL(@Every, 0))
            SET @SCHRecurrenceID = SCOPE_IDENTITY()
        END
        ELSE
            UPDATE SCHRecurrence
            SET PatternCde = ISNULL(@PatternCde, 0), DayFlags = ISNULL(@DayFlags, 0), IterationCde = ISNULL(@IterationCde, 0),
                IntervalCde = ISNULL(@IntervalCde, 0), DayNo = ISNULL(@DayNo, 0), MonthNo = ISNULL(@MonthNo, 0), Every = ISNULL(@Every, 0)
            WHERE SCHRecurrenceID = @SCHRecurrenceID
    END
    ELSE
    BEGIN
        DELETE FROM SCHRecurrence WHERE SCHRecurrenceID = @SCHRecurrenceID
        SET @SCHRecurrenceID = NULL
    END

    IF ISNULL(@SCHSchedulesID, 0) = 0
    BEGIN
        INSERT INTO SCHSchedules (SCHProcessesID, EnterpriseID, EmployeeID, ProcessType, StartTime, RecurrenceIndicator, SCHRecurrenceID,
            StartDt, EndDt)
        VALUES (@SCHProcessesID, @EnterPriseID, @EmployeeID, ISNULL(@ProcessType, 1), @StartTime, ISNULL(@RecurrenceIndicator, 0),
            @SCHRecurrenceID, @StartDt, @EndDt)
        SET @RowCount = @@ROWCOUNT
    END
    ELSE
    BEGIN
        UPDATE SCHSchedules
        SET SCHProcessesID = @SCHProcessesID, EnterpriseID = @EnterPriseID, EmployeeID = @EmployeeID, ProcessType = ISNULL(@ProcessType, 1),
            StartTime = @StartTime, RecurrenceIndicator = ISNULL(@RecurrenceIndicator, 0), SCHRecurrenceID = @SCHRecurrenceID,
            StartDt = @StartDt, EndDt = @EndDt
        WHERE SCHSchedulesID = @SCHSchedulesID
        SET @RowCount = @@ROWCOUNT
    END
    DECLARE @Result TABLE (Saved bit)
    INSERT INTO @Result (Saved) VALUES (CASE WHEN @RowCount > 0 THEN 1 ELSE 0 END)
    SELECT Saved FROM @Result
END
GO

CREATE PROCEDURE sSCH_DELETESCHEDULE
    @SCHSchedulesID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM SCHRecurrence WHERE SCHRecurrenceID = (SELECT SCHRecurrenceID FROM SCHSchedules WHERE SCHSchedulesID = @SCHSchedulesID)
    DELETE FROM SCHSchedules WHERE SCHSchedulesID = @SCHSchedulesID
END
GO
-- ===== END marketing, reports, desktop and the scheduler =====
