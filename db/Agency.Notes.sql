-- ===== Notes, calendar, letter editor, template manager, coverage templates and the doc box =====
-- Serves 008 PhxCompS CNotes.vb, CCalendar.vb, CLetterEditor.vb, CTemplateManager.vb, CCoverageTemplates.vb and
-- CDocBoxStub.vb. The notes' own tables (Note, NoteType, NoteTitle, NoteStep, NoteStepTemplate, NoteAssignment,
-- NoteHistory), the unique coverage codes and the profiles' unique data are shared: they are in Agency.sql.

-- ===== Notes and to-do lists (CNotes) =====

-- The to-do list titles of a source.
CREATE PROCEDURE sNOTE_GetTitleList
    @EntityID int,
    @Source int
AS
BEGIN
    SET NOCOUNT ON
    SELECT NoteTitleID, Title, NoteSteps, Source
    FROM NoteTitle
    WHERE EntityID = @EntityID AND Source = @Source
    ORDER BY Title
END
GO

-- Saves a title (a new one, or the steps of one the source has) and returns its row.
CREATE PROCEDURE sNOTE_saveNoteTitle
    @EntityID int,
    @NoteTitle varchar(80),
    @NoteSteps varchar(10),
    @Source int
AS
BEGIN
    SET NOCOUNT ON
    IF EXISTS (SELECT * FROM NoteTitle WHERE EntityID = @EntityID AND Source = @Source AND Title = @NoteTitle)
        UPDATE NoteTitle SET NoteSteps = CAST(@NoteSteps AS int)
        WHERE EntityID = @EntityID AND Source = @Source AND Title = @NoteTitle
    ELSE
        INSERT INTO NoteTitle (EntityID, Title, NoteSteps, Source)
        VALUES (@EntityID, @NoteTitle, CAST(@NoteSteps AS int), @Source)
    SELECT NoteTitleID, Title, NoteSteps, Source
    FROM NoteTitle
    WHERE EntityID = @EntityID AND Source = @Source AND Title = @NoteTitle
END
GO

-- The entity's notes of an owner (-1: any), a reference (-1: any) and a type code (a LIKE pattern, '%': any),
-- newest first, each with the reminder the employee has on it.
CREATE PROCEDURE sNOTE_GetNotesListByType
    @EntityID int,
    @OwnerID int,
    @NoteType varchar(1),
    @RefID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT N.NoteID, N.NoteTitleID, T.Title, N.SubTitle, N.NoteTypeID, NT.NoteTypeCd, NT.NoteTypeDescription,
        N.NoteSubType, N.OwnerID, N.RefID, N.Added_EmployeeID, E.FullName AS AddedBy, N.AddedTS, N.UpdatedTS,
        A.ReminderDesc AS Reminder, A.AppointmentID
    FROM Note N
        LEFT JOIN NoteTitle T ON T.NoteTitleID = N.NoteTitleID
        LEFT JOIN NoteType NT ON NT.NoteTypeID = N.NoteTypeID
        LEFT JOIN vSYS_Employee E ON E.EmployeeID = N.Added_EmployeeID
        LEFT JOIN NoteAssignment A ON A.NoteID = N.NoteID AND A.Assigned_EmployeeID = @EmployeeID
    WHERE N.EntityID = @EntityID
        AND (@OwnerID = -1 OR N.OwnerID = @OwnerID)
        AND (@RefID = -1 OR N.RefID = @RefID)
        AND COALESCE(NT.NoteTypeCd, '') LIKE @NoteType
    ORDER BY N.AddedTS DESC, N.NoteID DESC
END
GO

-- The steps of a note as the note window edits them (SIS_MODFlag 0: unchanged/updated, 1 inserted, 2 deleted).
CREATE PROCEDURE sNote_GetNoteSteps
    @EntityID int,
    @NoteID int,
    @StepTemplateID int
AS
BEGIN
    SET NOCOUNT ON
    -- A table variable gives the flags their bit type.
    DECLARE @Steps TABLE (NoteStepID int, StepTemplateID int, Steps varchar(50), Completed bit, Comments varchar(255),
        SortOrder tinyint, CompletedTS datetime, SIS_MODFlag tinyint)
    IF @NoteID > 0
        INSERT INTO @Steps
        SELECT NoteStepID, COALESCE(NoteStepTemplateID, 0), StepDescription, CASE WHEN StatusID = 1 THEN 1 ELSE 0 END,
            Comments, SortOrder, CompletedTS, 0
        FROM NoteStep WHERE NoteID = @NoteID
    ELSE
        -- A new to-do list: the steps of its title.
        INSERT INTO @Steps
        SELECT 0, NoteStepTemplateID, StepDescription, 0, '', SortOrder, NULL, 1
        FROM NoteStepTemplate WHERE NoteTitleID = @StepTemplateID
    SELECT NoteStepID, StepTemplateID, Steps, Completed, Comments, SortOrder, CompletedTS, SIS_MODFlag
    FROM @Steps ORDER BY SortOrder, NoteStepID
END
GO

-- A note: its header, the employees (each with Select set where the note is assigned to them, and the
-- reminder), its steps and its history, as four result sets.
CREATE PROCEDURE sNOTE_GetNote
    @EntityID int,
    @NoteID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT N.NoteID, N.EntityID, N.NoteTitleID, T.Title, N.OwnerID, N.RefID, N.NoteTypeID, NT.NoteTypeDescription,
        N.NoteSubType AS RefSubType, N.SubTitle, N.AllowClearOnDownload, N.Added_EmployeeID, N.AddedTS,
        N.Updated_EmployeeID, N.UpdatedTS
    FROM Note N
        LEFT JOIN NoteTitle T ON T.NoteTitleID = N.NoteTitleID
        LEFT JOIN NoteType NT ON NT.NoteTypeID = N.NoteTypeID
    WHERE N.NoteID = @NoteID

    DECLARE @Emps TABLE (EmployeeID int, AssignedToName varchar(100), [Select] bit, AppointmentID int,
        Reminder varchar(80), Priority tinyint, AppointmentData varchar(8000), ClearReminder bit, SIS_MODFlag tinyint,
        AssignTS datetime)
    INSERT INTO @Emps
    SELECT E.EmployeeID, E.FullName, CASE WHEN A.NoteAssignmentID IS NULL THEN 0 ELSE 1 END,
        COALESCE(A.AppointmentID, 0), A.ReminderDesc, COALESCE(A.PriorityInd, 0), '', 0, 0, A.AssignTS
    FROM vSYS_Employee E
        LEFT JOIN NoteAssignment A ON A.NoteID = @NoteID AND A.Assigned_EmployeeID = E.EmployeeID
    SELECT EmployeeID, AssignedToName, [Select], AppointmentID, Reminder, Priority, AppointmentData, ClearReminder,
        SIS_MODFlag, AssignTS
    FROM @Emps ORDER BY AssignedToName, EmployeeID

    EXEC sNote_GetNoteSteps @EntityID, @NoteID, 0

    SELECT H.NoteHistoryID, H.Added_EmployeeID, E.FullName AS AddedBy, H.NoteActionTypeID, H.Content, H.AddedTS,
        CAST(0 AS tinyint) AS SIS_MODFlag
    FROM NoteHistory H LEFT JOIN vSYS_Employee E ON E.EmployeeID = H.Added_EmployeeID
    WHERE H.NoteID = @NoteID
    ORDER BY H.AddedTS, H.NoteHistoryID
END
GO

-- Adds (@NoteID 0) or changes a note's header; @NoteIDNew is the note's ID.
CREATE PROCEDURE sNOTE_ModNotesHeader
    @EntityID int,
    @NoteID int,
    @NoteTitleID int,
    @OwnerID int,
    @RefID int,
    @NoteTypeID int,
    @NoteSubType varchar(10),
    @EmployeeID int,
    @UpdatedDate datetime,
    @SubTitle varchar(80),
    @AllowClearOnDownload int,
    @NoteIDNew int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    IF COALESCE(@NoteID, 0) = 0
    BEGIN
        INSERT INTO Note (EntityID, NoteTitleID, OwnerID, RefID, NoteTypeID, NoteSubType, SubTitle, AllowClearOnDownload,
            Added_EmployeeID, AddedTS, Updated_EmployeeID, UpdatedTS)
        VALUES (@EntityID, NULLIF(@NoteTitleID, 0), @OwnerID, @RefID, @NoteTypeID, @NoteSubType, @SubTitle,
            COALESCE(@AllowClearOnDownload, 0), @EmployeeID, @UpdatedDate, @EmployeeID, @UpdatedDate)
        SET @NoteIDNew = SCOPE_IDENTITY()
    END
    ELSE
    BEGIN
        UPDATE Note SET NoteTitleID = NULLIF(@NoteTitleID, 0), OwnerID = @OwnerID, RefID = @RefID,
            NoteTypeID = @NoteTypeID, NoteSubType = @NoteSubType, SubTitle = @SubTitle,
            AllowClearOnDownload = COALESCE(@AllowClearOnDownload, 0), Updated_EmployeeID = @EmployeeID,
            UpdatedTS = @UpdatedDate
        WHERE NoteID = @NoteID
        SET @NoteIDNew = @NoteID
    END
END
GO

-- Assigns the note to an employee (@ActionFlag 1; again, it changes the assignment), changes the assignment (0)
-- or takes it away (2).
CREATE PROCEDURE sNOTE_ModNoteAssignedEmployees
    @ActionFlag tinyint,
    @EntityID int,
    @NoteID int,
    @EmployeeID int,
    @AppointmentID int,
    @ReminderDesc varchar(80),
    @PriorityInd tinyint,
    @AssignTs datetime
AS
BEGIN
    SET NOCOUNT ON
    IF @ActionFlag = 2
        DELETE FROM NoteAssignment WHERE NoteID = @NoteID AND Assigned_EmployeeID = @EmployeeID
    ELSE IF EXISTS (SELECT * FROM NoteAssignment WHERE NoteID = @NoteID AND Assigned_EmployeeID = @EmployeeID)
        UPDATE NoteAssignment SET AppointmentID = NULLIF(@AppointmentID, 0), ReminderDesc = @ReminderDesc,
            PriorityInd = COALESCE(@PriorityInd, 0), AssignTS = @AssignTs
        WHERE NoteID = @NoteID AND Assigned_EmployeeID = @EmployeeID
    ELSE IF @ActionFlag = 1
        INSERT INTO NoteAssignment (NoteID, Assigned_EmployeeID, AppointmentID, ReminderDesc, PriorityInd, AssignTS)
        VALUES (@NoteID, @EmployeeID, NULLIF(@AppointmentID, 0), @ReminderDesc, COALESCE(@PriorityInd, 0), @AssignTs)
END
GO

-- Adds (@ActionFlag 1), changes (0) or deletes (2) a step of a to-do list.
CREATE PROCEDURE sNOTE_ModNoteSteps
    @ActionFlag tinyint,
    @EntityID int,
    @NoteID int,
    @NoteStepID int,
    @NoteStepTemplateID int,
    @Completed tinyint,
    @StepDescription varchar(50),
    @Comments varchar(255),
    @SortOrder tinyint,
    @UpdatedDate datetime
AS
BEGIN
    SET NOCOUNT ON
    IF @ActionFlag = 2
        DELETE FROM NoteStep WHERE NoteStepID = @NoteStepID AND NoteID = @NoteID
    ELSE IF @ActionFlag = 1
        INSERT INTO NoteStep (NoteID, NoteStepTemplateID, StepDescription, StatusID, Comments, SortOrder, CompletedTS)
        VALUES (@NoteID, NULLIF(@NoteStepTemplateID, 0), @StepDescription, CASE WHEN @Completed = 1 THEN 1 ELSE 2 END,
            @Comments, @SortOrder, CASE WHEN @Completed = 1 THEN @UpdatedDate END)
    ELSE
        UPDATE NoteStep SET StepDescription = @StepDescription, StatusID = CASE WHEN @Completed = 1 THEN 1 ELSE 2 END,
            Comments = @Comments, SortOrder = @SortOrder,
            CompletedTS = CASE WHEN @Completed = 1 THEN COALESCE(CompletedTS, @UpdatedDate) END
        WHERE NoteStepID = @NoteStepID AND NoteID = @NoteID
END
GO

-- The history only grows: an inserted entry (@ActionFlag 1) is added, the others stand as they are.
CREATE PROCEDURE sNOTE_ModNoteHistory
    @ActionFlag tinyint,
    @EntityID int,
    @NoteID int,
    @Added_EmployeeID int,
    @NoteActionTypeID int,
    @Content varchar(5000),
    @UpdatedDate datetime
AS
BEGIN
    SET NOCOUNT ON
    IF @ActionFlag = 1
        INSERT INTO NoteHistory (NoteID, Added_EmployeeID, NoteActionTypeID, Content, AddedTS)
        VALUES (@NoteID, @Added_EmployeeID, @NoteActionTypeID, @Content, @UpdatedDate)
END
GO

-- Takes the employee's reminder off the note: the assignment goes, and its appointment is deleted.
CREATE PROCEDURE sNOTE_RemoveNoteAssignment
    @EntityID int,
    @NoteID int,
    @AssignedEmpID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE CALAppointment SET DeletedBy_EmployeeID = @AssignedEmpID, DeletedDt = GETUTCDATE()
    WHERE DeletedDt IS NULL AND AppointmentID IN
        (SELECT AppointmentID FROM NoteAssignment WHERE NoteID = @NoteID AND Assigned_EmployeeID = @AssignedEmpID)
    DELETE FROM NoteAssignment WHERE NoteID = @NoteID AND Assigned_EmployeeID = @AssignedEmpID
END
GO

-- Makes a message (a company message, a calendar note ...) a note of the owner, reference and type, with the
-- text in its history.
CREATE PROCEDURE sNOTE_ConvertToNote
    @EntityID int,
    @NoteID int,
    @NoteTypeID int,
    @OwnerID int,
    @RefID int,
    @EmployeeID int,
    @Content varchar(100)
AS
BEGIN
    SET NOCOUNT ON
    UPDATE Note SET NoteTypeID = @NoteTypeID, OwnerID = @OwnerID, RefID = @RefID, Updated_EmployeeID = @EmployeeID,
        UpdatedTS = GETUTCDATE()
    WHERE NoteID = @NoteID
    IF COALESCE(@Content, '') <> ''
        INSERT INTO NoteHistory (NoteID, Added_EmployeeID, NoteActionTypeID, Content, AddedTS)
        VALUES (@NoteID, @EmployeeID, 6, @Content, GETUTCDATE())
END
GO

-- A company message (a note of a company group, as the policy imports save them) with the employee's reminder
-- on it, then its text.
CREATE PROCEDURE sNote_GetCompanyMessage
    @EntityID int,
    @NoteID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT N.NoteID, N.SubTitle, N.OwnerID, P.Name AS CompanyName, N.Added_EmployeeID, N.AddedTS,
        A.ReminderDesc AS Reminder, A.AppointmentID
    FROM Note N
        LEFT JOIN CompanyGroup CG ON CG.CompanyGroupID = N.OwnerID
        LEFT JOIN Profile P ON P.ProfileID = CG.ProfileID
        LEFT JOIN NoteAssignment A ON A.NoteID = N.NoteID AND A.Assigned_EmployeeID = @EmployeeID
    WHERE N.NoteID = @NoteID
    SELECT NoteHistoryID, Added_EmployeeID, NoteActionTypeID, Content, AddedTS
    FROM NoteHistory WHERE NoteID = @NoteID
    ORDER BY AddedTS, NoteHistoryID
END
GO

-- The employee's reminder of an appointment: the note assignment that holds it.
CREATE PROCEDURE sNOTE_GetEmployeeReminder
    @ApptID int,
    @EmpID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT A.NoteAssignmentID, A.NoteID, A.Assigned_EmployeeID, A.AppointmentID, A.ReminderDesc, A.PriorityInd,
        A.AssignTS, N.SubTitle, N.OwnerID, N.RefID, N.NoteTypeID, AP.StartDt AS ReminderDt
    FROM NoteAssignment A
        JOIN Note N ON N.NoteID = A.NoteID
        LEFT JOIN CALAppointment AP ON AP.AppointmentID = A.AppointmentID
    WHERE A.AppointmentID = @ApptID AND A.Assigned_EmployeeID = @EmpID
END
GO

-- The employee's reminders on the entity's notes that fall due by @ToDate, earliest first.
CREATE PROCEDURE sNOTE_GetEmpReminderList
    @EntityID int,
    @EmpID int,
    @ToDate datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT A.NoteAssignmentID, A.NoteID, N.SubTitle, N.OwnerID, N.RefID, N.NoteTypeID, A.ReminderDesc, A.PriorityInd,
        A.AppointmentID, AP.StartDt AS ReminderDt
    FROM NoteAssignment A
        JOIN Note N ON N.NoteID = A.NoteID
        JOIN CALAppointment AP ON AP.AppointmentID = A.AppointmentID
    WHERE A.Assigned_EmployeeID = @EmpID AND N.EntityID = @EntityID AND AP.DeletedDt IS NULL AND AP.StartDt <= @ToDate
    ORDER BY AP.StartDt, A.NoteAssignmentID
END
GO

-- Titles used on the entity's notes of a type (by its description).
CREATE PROCEDURE sNOTE_GetNoteTitles
    @EntityID int,
    @NoteType varchar(20)
AS
BEGIN
    SET NOCOUNT ON
    SELECT DISTINCT N.SubTitle
    FROM Note N JOIN NoteType NT ON NT.NoteTypeID = N.NoteTypeID
    WHERE N.EntityID = @EntityID AND NT.NoteTypeDescription = @NoteType AND COALESCE(N.SubTitle, '') <> ''
    ORDER BY N.SubTitle
END
GO

-- The caption of the notes of a reference: a policy's number and client, or a party's name.
CREATE PROCEDURE sNOTE_GetNotesCaption
    @RefID int,
    @RefType varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    IF @RefType IN ('P', 'Policy')
        SELECT COALESCE(PO.PolicyNo, '') + ' - ' + COALESCE(P.Name, LTRIM(RTRIM(COALESCE(P.FName, '') + ' ' + COALESCE(P.LName, '')))) AS Caption
        FROM Policy PO LEFT JOIN Profile P ON P.ProfileID = PO.Client_ProfileID
        WHERE PO.PolicyID = @RefID
    ELSE
        SELECT COALESCE(Name, LTRIM(RTRIM(COALESCE(FName, '') + ' ' + COALESCE(LName, '')))) AS Caption
        FROM Profile WHERE ProfileID = @RefID
END
GO

-- How many days ahead the agency's note reminders are set.
CREATE PROCEDURE sNOTE_GetEnterpriseData
    @AgencyID int,
    @OwnerID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 ReminderDays FROM Enterprise ORDER BY EnterpriseID
END
GO

-- Copies a note (header, steps and history) to another owner, reference and type; returns the new note's ID.
CREATE PROCEDURE sNOTE_CopyNoteFromExistingNote
    @EntityID int,
    @NoteID int,
    @OwnerID int,
    @RefID int,
    @NoteTypeID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @NewNoteID int
    IF NOT EXISTS (SELECT * FROM Note WHERE NoteID = @NoteID)
    BEGIN
        SELECT 0 AS NoteID
        RETURN
    END
    INSERT INTO Note (EntityID, NoteTitleID, OwnerID, RefID, NoteTypeID, NoteSubType, SubTitle, AllowClearOnDownload,
        Added_EmployeeID, AddedTS, Updated_EmployeeID, UpdatedTS)
    SELECT @EntityID, NoteTitleID, @OwnerID, @RefID, @NoteTypeID, NoteSubType, SubTitle, AllowClearOnDownload,
        @EmployeeID, GETUTCDATE(), @EmployeeID, GETUTCDATE()
    FROM Note WHERE NoteID = @NoteID
    SET @NewNoteID = SCOPE_IDENTITY()
    INSERT INTO NoteStep (NoteID, NoteStepTemplateID, StepDescription, StatusID, Comments, SortOrder, CompletedTS)
    SELECT @NewNoteID, NoteStepTemplateID, StepDescription, StatusID, Comments, SortOrder, CompletedTS
    FROM NoteStep WHERE NoteID = @NoteID ORDER BY SortOrder, NoteStepID
    INSERT INTO NoteHistory (NoteID, Added_EmployeeID, NoteActionTypeID, Content, AddedTS)
    SELECT @NewNoteID, Added_EmployeeID, NoteActionTypeID, Content, AddedTS
    FROM NoteHistory WHERE NoteID = @NoteID ORDER BY NoteHistoryID
    SELECT @NewNoteID AS NoteID
END
GO

-- A user's access to an owner's notes (CNotes.GetUserAccess): 1 when the employee holds an access list in the
-- entity (SecEmployeeBranch, keyed by the entity as sADM_Employee_MOD writes it) and the owner (a client, or another
-- profile) is in a branch of the entity, or in no branch and of the entity (Profile.EntityID); else 0. @RefID is not
-- read: its one caller passes NULL.
CREATE FUNCTION dbo.fSYS_UserPermission (@EntityID int, @EmployeeID int, @OwnerID int, @RefID int) RETURNS bit
AS
BEGIN
    DECLARE @BranchID int, @OwnerEntityID int, @R bit
    SET @R = 0
    SELECT @BranchID = C.BranchID, @OwnerEntityID = P.EntityID FROM Profile P LEFT JOIN Client C ON C.ProfileID = P.ProfileID
    WHERE P.ProfileID = @OwnerID
    IF EXISTS (SELECT 1 FROM SecEmployeeBranch S LEFT JOIN Branch B ON B.BranchID = @BranchID
               WHERE S.EmployeeID = @EmployeeID AND S.BranchID = @EntityID
                   AND ((@BranchID IS NULL AND @OwnerEntityID = @EntityID) OR B.EntityID = @EntityID))
        SET @R = 1
    RETURN @R
END
GO

-- ===== Calendar (CCalendar; CNotes adds reminder appointments) =====
-- Times are UTC. An appointment is deleted by setting DeletedDt. The employees notified of an appointment are
-- assigned to its note (NoteAssignment with the AppointmentID); a note's reminders are appointments the same way.

CREATE TABLE CALAppointment (
    AppointmentID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    OwnerEmployeeID int NOT NULL,
    StartDt datetime NOT NULL,
    Duration int NOT NULL DEFAULT 0,
    AllDayInd bit NOT NULL DEFAULT 0,
    ReoccurringInd bit NOT NULL DEFAULT 0,
    ReminderCde smallint NOT NULL DEFAULT 0,
    ReminderValue int NOT NULL DEFAULT 0,
    LastReminderDt datetime NULL,
    Title varchar(50) NULL,
    Description varchar(1000) NULL,
    NotifiedOthersInd bit NOT NULL DEFAULT 0,
    DisplayAsCde int NOT NULL DEFAULT 0,
    PrivateInd bit NOT NULL DEFAULT 0,
    GUIOptionCde int NOT NULL DEFAULT 0,
    GUIFlags int NOT NULL DEFAULT 0,
    CreatedBy_EmployeeID int NULL,
    DeletedBy_EmployeeID int NULL,
    DeletedDt datetime NULL,
    MeetingInd bit NOT NULL DEFAULT 0,
    Location varchar(50) NULL
)
GO

-- How a recurring appointment repeats (PatternCde 0 daily, 1 weekly, 2 monthly, 3 yearly), until EndDt.
CREATE TABLE CALRecurrence (
    RecurrenceID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AppointmentID int NOT NULL,
    PatternCde tinyint NOT NULL DEFAULT 0,
    DayFlags tinyint NOT NULL DEFAULT 0,
    IterationCde tinyint NOT NULL DEFAULT 0,
    IntervalCde tinyint NOT NULL DEFAULT 0,
    DayNo tinyint NOT NULL DEFAULT 0,
    MonthNo tinyint NOT NULL DEFAULT 0,
    Every int NOT NULL DEFAULT 0,
    EndDt datetime NULL
)
GO

-- The employees attending a meeting.
CREATE TABLE CALAttendee (
    AttendeeID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AppointmentID int NOT NULL,
    EmployeeID int NOT NULL
)
GO

-- An appointment as the calendar reads it: with its recurrence, its note, and the lists of attendees and
-- notified employees that the server fills in.
CREATE VIEW vCAL_Appointment AS
SELECT A.AppointmentID, A.OwnerEmployeeID, A.StartDt, A.Duration, A.AllDayInd, A.ReoccurringInd, A.ReminderCde,
    A.ReminderValue, A.LastReminderDt, A.Title, A.Description, A.NotifiedOthersInd, A.DisplayAsCde, A.PrivateInd,
    A.GUIOptionCde, A.GUIFlags, A.CreatedBy_EmployeeID, A.DeletedBy_EmployeeID, A.DeletedDt, A.MeetingInd, A.Location,
    R.RecurrenceID, R.PatternCde, R.DayFlags, R.IterationCde, R.IntervalCde, R.DayNo, R.MonthNo, R.Every, R.EndDt,
    COALESCE((SELECT MIN(NA.NoteID) FROM NoteAssignment NA WHERE NA.AppointmentID = A.AppointmentID), 0) AS NoteID,
    '' AS AttendeesList, '' AS NotifiedOthersList
FROM CALAppointment A LEFT JOIN CALRecurrence R ON R.AppointmentID = A.AppointmentID
GO

CREATE PROCEDURE sCAL_AddAppointment
    @OwnerEmployeeID smallint,
    @StartDt datetime,
    @Duration int,
    @AllDayInd bit,
    @ReoccurringInd bit,
    @ReminderCde smallint,
    @ReminderValue int,
    @LastReminderDt datetime,
    @Title varchar(50),
    @Description varchar(1000),
    @NotifiedOthersInd bit,
    @DisplayAsCde int,
    @PrivateInd bit,
    @GUIOptionCde int,
    @GUIFlags int,
    @CreatedBy_EmployeeID smallint,
    @DeletedBy_EmployeeID smallint,
    @DeletedDt datetime,
    @MeetingInd tinyint,
    @Location varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO CALAppointment (OwnerEmployeeID, StartDt, Duration, AllDayInd, ReoccurringInd, ReminderCde, ReminderValue,
        LastReminderDt, Title, Description, NotifiedOthersInd, DisplayAsCde, PrivateInd, GUIOptionCde, GUIFlags,
        CreatedBy_EmployeeID, DeletedBy_EmployeeID, DeletedDt, MeetingInd, Location)
    VALUES (@OwnerEmployeeID, @StartDt, @Duration, @AllDayInd, @ReoccurringInd, @ReminderCde, @ReminderValue,
        @LastReminderDt, @Title, @Description, @NotifiedOthersInd, @DisplayAsCde, @PrivateInd, @GUIOptionCde, @GUIFlags,
        NULLIF(@CreatedBy_EmployeeID, 0), NULLIF(@DeletedBy_EmployeeID, 0), @DeletedDt, @MeetingInd, @Location)
    SELECT CAST(SCOPE_IDENTITY() AS int) AS AppointmentID
END
GO

CREATE PROCEDURE sCAL_UpdateAppointment
    @AppointmentID int,
    @OwnerEmployeeID smallint,
    @StartDt datetime,
    @Duration int,
    @AllDayInd bit,
    @ReoccurringInd bit,
    @ReminderCde smallint,
    @ReminderValue int,
    @LastReminderDt datetime,
    @Title varchar(50),
    @Description varchar(1000),
    @NotifiedOthersInd bit,
    @DisplayAsCde int,
    @PrivateInd bit,
    @GUIOptionCde int,
    @GUIFlags int,
    @CreatedBy_EmployeeID smallint,
    @DeletedBy_EmployeeID smallint,
    @DeletedDt datetime,
    @MeetingInd tinyint,
    @Location varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    UPDATE CALAppointment SET OwnerEmployeeID = @OwnerEmployeeID, StartDt = @StartDt, Duration = @Duration,
        AllDayInd = @AllDayInd, ReoccurringInd = @ReoccurringInd, ReminderCde = @ReminderCde,
        ReminderValue = @ReminderValue, LastReminderDt = @LastReminderDt, Title = @Title, Description = @Description,
        NotifiedOthersInd = @NotifiedOthersInd, DisplayAsCde = @DisplayAsCde, PrivateInd = @PrivateInd,
        GUIOptionCde = @GUIOptionCde, GUIFlags = @GUIFlags,
        CreatedBy_EmployeeID = COALESCE(NULLIF(@CreatedBy_EmployeeID, 0), CreatedBy_EmployeeID),
        DeletedBy_EmployeeID = NULLIF(@DeletedBy_EmployeeID, 0), DeletedDt = @DeletedDt, MeetingInd = @MeetingInd,
        Location = @Location
    WHERE AppointmentID = @AppointmentID
END
GO

CREATE PROCEDURE sCAL_AddReccurence
    @AppointmentID int,
    @PatternCde tinyint,
    @DayFlags tinyint,
    @IterationCde tinyint,
    @IntervalCde tinyint,
    @DayNo tinyint,
    @MonthNo tinyint,
    @Every tinyint,
    @EndDt datetime
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO CALRecurrence (AppointmentID, PatternCde, DayFlags, IterationCde, IntervalCde, DayNo, MonthNo, Every, EndDt)
    VALUES (@AppointmentID, @PatternCde, @DayFlags, @IterationCde, @IntervalCde, @DayNo, @MonthNo, @Every, @EndDt)
    SELECT CAST(SCOPE_IDENTITY() AS int) AS RecurrenceID
END
GO

-- Changes the recurrence; an appointment no longer recurring (@ReoccurringInd 0) loses it.
CREATE PROCEDURE sCAL_UpdateReccurence
    @RecurrenceID int,
    @AppointmentID int,
    @PatternCde tinyint,
    @DayFlags tinyint,
    @IterationCde tinyint,
    @IntervalCde tinyint,
    @DayNo tinyint,
    @MonthNo tinyint,
    @Every int,
    @EndDt datetime,
    @ReoccurringInd int
AS
BEGIN
    SET NOCOUNT ON
    IF @ReoccurringInd = 0
        DELETE FROM CALRecurrence WHERE RecurrenceID = @RecurrenceID
    ELSE
        UPDATE CALRecurrence SET AppointmentID = @AppointmentID, PatternCde = @PatternCde, DayFlags = @DayFlags,
            IterationCde = @IterationCde, IntervalCde = @IntervalCde, DayNo = @DayNo, MonthNo = @MonthNo,
            Every = @Every, EndDt = @EndDt
        WHERE RecurrenceID = @RecurrenceID
END
GO

CREATE PROCEDURE sCAL_DeleteAppointment
    @EmployeeID int,
    @AppointmentID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE CALAppointment SET DeletedBy_EmployeeID = @EmployeeID, DeletedDt = GETUTCDATE()
    WHERE AppointmentID = @AppointmentID AND DeletedDt IS NULL
END
GO

-- The employee no longer attends the meeting.
CREATE PROCEDURE sCAL_DeclineMeeting
    @AppointmentID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM CALAttendee WHERE AppointmentID = @AppointmentID AND EmployeeID = @EmployeeID
END
GO

CREATE PROCEDURE sCAL_AddAttendee
    @AppointmentID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO CALAttendee (AppointmentID, EmployeeID) VALUES (@AppointmentID, @EmployeeID)
    SELECT CAST(SCOPE_IDENTITY() AS int) AS AttendeeID
END
GO

CREATE PROCEDURE sCAL_FetchAttendees
    @AppointmentID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT T.AttendeeID, T.AppointmentID, T.EmployeeID, E.ProfileID, E.FullName
    FROM CALAttendee T LEFT JOIN vSYS_Employee E ON E.EmployeeID = T.EmployeeID
    WHERE T.AppointmentID = @AppointmentID
    ORDER BY T.AttendeeID
END
GO

CREATE PROCEDURE sCAL_DeleteAttendee
    @AttendeeID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM CALAttendee WHERE AttendeeID = @AttendeeID
END
GO

CREATE PROCEDURE sCAL_DeleteAttendees
    @AppointmentID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM CALAttendee WHERE AppointmentID = @AppointmentID
END
GO

-- The note of an appointment whose employees are notified of it; returns the note's ID.
CREATE PROCEDURE sCAL_AddNote
    @EmployeeID int,
    @Subtitle varchar(80)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO Note (EntityID, OwnerID, SubTitle, Added_EmployeeID, AddedTS, Updated_EmployeeID, UpdatedTS)
    SELECT E.EntityID, E.ProfileID, @Subtitle, @EmployeeID, GETUTCDATE(), @EmployeeID, GETUTCDATE()
    FROM (SELECT @EmployeeID AS EmployeeID) X LEFT JOIN Employee E ON E.EmployeeID = X.EmployeeID
    SELECT CAST(SCOPE_IDENTITY() AS int) AS NoteID
END
GO

CREATE PROCEDURE sCAL_DeleteNote
    @NoteID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM NoteAssignment WHERE NoteID = @NoteID
    DELETE FROM NoteStep WHERE NoteID = @NoteID
    DELETE FROM NoteHistory WHERE NoteID = @NoteID
    DELETE FROM Note WHERE NoteID = @NoteID
END
GO

-- Notifies an employee of the appointment: assigns the appointment's note to the employee, with the
-- appointment as the reminder. Returns the assignment's ID.
CREATE PROCEDURE sCAL_AddNotifyOther
    @AppointmentID int,
    @EmployeeID int,
    @NoteID int
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO NoteAssignment (NoteID, Assigned_EmployeeID, AppointmentID, ReminderDesc, PriorityInd, AssignTS)
    SELECT @NoteID, @EmployeeID, @AppointmentID, Title, 0, GETUTCDATE()
    FROM CALAppointment WHERE AppointmentID = @AppointmentID
    SELECT CAST(SCOPE_IDENTITY() AS int) AS NotifyOtherID
END
GO

CREATE PROCEDURE sCAL_FetchNotifyOthers
    @AppointmentID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT A.NoteAssignmentID AS NotifyOtherID, A.AppointmentID, A.Assigned_EmployeeID, A.NoteID, E.FullName
    FROM NoteAssignment A LEFT JOIN vSYS_Employee E ON E.EmployeeID = A.Assigned_EmployeeID
    WHERE A.AppointmentID = @AppointmentID
    ORDER BY A.NoteAssignmentID
END
GO

CREATE PROCEDURE sCAL_DeleteNotifyOther
    @NotifyOtherID int,
    @NoteID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM NoteAssignment WHERE NoteAssignmentID = @NotifyOtherID AND NoteID = @NoteID
END
GO

CREATE PROCEDURE sCAL_DeleteNotifyOthers
    @AppointmentID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM NoteAssignment WHERE AppointmentID = @AppointmentID
END
GO

-- The employee's appointments (owned or attended) that start between the two times, and the recurring ones
-- that recur between them.
CREATE PROCEDURE sCAL_FetchAppointments
    @StartDt datetime,
    @EndDt datetime,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM vCAL_Appointment A
    WHERE A.DeletedDt IS NULL
        AND (A.OwnerEmployeeID = @EmployeeID
            OR EXISTS (SELECT * FROM CALAttendee T WHERE T.AppointmentID = A.AppointmentID AND T.EmployeeID = @EmployeeID))
        AND ((A.StartDt >= @StartDt AND A.StartDt <= @EndDt)
            OR (A.ReoccurringInd = 1 AND A.StartDt <= @EndDt AND (A.EndDt IS NULL OR A.EndDt >= @StartDt)))
    ORDER BY A.StartDt, A.AppointmentID
END
GO

-- The appointments of a client's notes.
CREATE PROCEDURE sCAL_FetchAppointmentsByClient
    @ClientID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM vCAL_Appointment A
    WHERE A.DeletedDt IS NULL AND A.AppointmentID IN
        (SELECT NA.AppointmentID FROM NoteAssignment NA JOIN Note N ON N.NoteID = NA.NoteID WHERE N.OwnerID = @ClientID)
    ORDER BY A.StartDt, A.AppointmentID
END
GO

-- The appointments of a note (its reminders, or the appointment its employees are notified of).
CREATE PROCEDURE sCAL_FetchAppointmentsByNote
    @NoteID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM vCAL_Appointment A
    WHERE A.DeletedDt IS NULL AND A.AppointmentID IN (SELECT AppointmentID FROM NoteAssignment WHERE NoteID = @NoteID)
    ORDER BY A.StartDt, A.AppointmentID
END
GO

CREATE PROCEDURE sCAL_FetchAppointment
    @AppointmentID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM vCAL_Appointment WHERE AppointmentID = @AppointmentID
END
GO

-- The employee's recurring appointments that have not ended.
CREATE PROCEDURE sCAL_FetchReccuring
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM vCAL_Appointment A
    WHERE A.DeletedDt IS NULL AND A.ReoccurringInd = 1 AND (A.EndDt IS NULL OR A.EndDt >= GETUTCDATE())
        AND (A.OwnerEmployeeID = @EmployeeID
            OR EXISTS (SELECT * FROM CALAttendee T WHERE T.AppointmentID = A.AppointmentID AND T.EmployeeID = @EmployeeID))
    ORDER BY A.StartDt, A.AppointmentID
END
GO

-- The employee's appointments of today or later whose reminder (ReminderValue minutes, hours or days before
-- the start, by ReminderCde 1, 2, 3) falls due by the end of today.
CREATE PROCEDURE sCAL_FetchReminders
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Today datetime, @Tomorrow datetime
    SET @Today = DATEADD(day, DATEDIFF(day, 0, GETUTCDATE()), 0)
    SET @Tomorrow = DATEADD(day, 1, @Today)
    SELECT * FROM vCAL_Appointment A
    WHERE A.DeletedDt IS NULL AND A.ReminderCde <> 0 AND A.StartDt >= @Today
        AND CASE A.ReminderCde WHEN 1 THEN DATEADD(minute, -A.ReminderValue, A.StartDt)
                               WHEN 2 THEN DATEADD(hour, -A.ReminderValue, A.StartDt)
                               ELSE DATEADD(day, -A.ReminderValue, A.StartDt) END < @Tomorrow
        AND (A.OwnerEmployeeID = @EmployeeID
            OR EXISTS (SELECT * FROM CALAttendee T WHERE T.AppointmentID = A.AppointmentID AND T.EmployeeID = @EmployeeID))
    ORDER BY A.StartDt, A.AppointmentID
END
GO

-- When the employee (an attendee to be) is busy between the two times.
CREATE PROCEDURE sCAL_GetSchedule
    @AttendeeID int,
    @StartDt datetime,
    @EndDt datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT A.AppointmentID, A.OwnerEmployeeID, A.StartDt, A.Duration, A.AllDayInd, A.DisplayAsCde, A.PrivateInd,
        A.Title, A.Location
    FROM CALAppointment A
    WHERE A.DeletedDt IS NULL AND A.StartDt >= @StartDt AND A.StartDt <= @EndDt
        AND (A.OwnerEmployeeID = @AttendeeID
            OR EXISTS (SELECT * FROM CALAttendee T WHERE T.AppointmentID = A.AppointmentID AND T.EmployeeID = @AttendeeID))
    ORDER BY A.StartDt, A.AppointmentID
END
GO

-- ===== Letter editor (CLetterEditor) =====

CREATE TABLE LECategory (
    CategoryID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    Category varchar(20) NOT NULL
)
GO

-- The entity's letter templates (files in its Templates folder), each locked while an employee edits it.
CREATE TABLE LETemplate (
    DocID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    CategoryID int NULL,
    FileName varchar(255) NOT NULL,
    Description varchar(255) NULL,
    ActiveInd bit NOT NULL DEFAULT 1,
    Locked_EmployeeID int NULL,
    LockedTS datetime NULL,
    Updated_EmployeeID int NULL,
    UpdatedTS datetime NULL
)
GO

-- The tags a letter asks the user to fill in when it is merged.
CREATE TABLE LEInputTags (
    InputTagsID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    InputTag varchar(50) NOT NULL
)
GO

-- The merge structure of a letter run (LetID): one row per letter, DocBreak the template's place in the list of
-- templates, LetParam the letter's place in the list of IDs, then the IDs its fields are resolved from.
CREATE TABLE LEMergeDetail (
    LEMergeDetailID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NULL,
    LetID varchar(50) NOT NULL,
    DocID varchar(20) NULL,
    DocBreak int NOT NULL,
    LetParam int NOT NULL,
    ClientID int NOT NULL DEFAULT 0,
    PolicyID int NOT NULL DEFAULT 0,
    ClaimID int NOT NULL DEFAULT 0
)
GO

-- A party as a letter reads it: its name, its first address and its first phone.
CREATE VIEW vLE_Profile AS
SELECT P.ProfileID, P.ProfileClassID, P.Code,
    COALESCE(P.Name, LTRIM(RTRIM(COALESCE(P.FName, '') + ' ' + COALESCE(P.LName, '')))) AS Name,
    P.FName, P.MName, P.LName, P.Email, A.Addr1, A.Addr2, A.City, A.State, A.ZipCode, A.County, PH.Phone
FROM Profile P
    LEFT JOIN Address A ON A.AddressID = (SELECT MIN(A2.AddressID) FROM Address A2 WHERE A2.ProfileID = P.ProfileID)
    LEFT JOIN Phone PH ON PH.PhoneID = (SELECT MIN(PH2.PhoneID) FROM Phone PH2 WHERE PH2.ProfileID = P.ProfileID)
GO

CREATE PROCEDURE sLE_GetCategory
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT CategoryID, EntityID, Category FROM LECategory WHERE EntityID = @EntityID ORDER BY Category
END
GO

-- The entity's templates, of one category (0: all), the active ones only when asked.
CREATE PROCEDURE sLE_GetTemplate
    @EntityID int,
    @CategoryID int = 0,
    @ActiveOnly bit = 0
AS
BEGIN
    SET NOCOUNT ON
    SELECT T.DocID, T.EntityID, T.CategoryID, C.Category, T.FileName, T.Description, T.ActiveInd, T.Locked_EmployeeID,
        E.FullName AS LockedBy, T.LockedTS, T.Updated_EmployeeID, T.UpdatedTS
    FROM LETemplate T
        LEFT JOIN LECategory C ON C.CategoryID = T.CategoryID
        LEFT JOIN vSYS_Employee E ON E.EmployeeID = T.Locked_EmployeeID
    WHERE T.EntityID = @EntityID AND (@CategoryID = 0 OR T.CategoryID = @CategoryID) AND (@ActiveOnly = 0 OR T.ActiveInd = 1)
    ORDER BY C.Category, T.FileName
END
GO

-- Makes the merge structure of a letter run from the templates (@DocIDList, or @DocID alone) and the IDs of
-- @IDType (C clients, P policies, L claims) in @IDList, and returns it: one letter (LetParam, numbered on across
-- the templates) for each template (DocBreak) and ID.
CREATE PROCEDURE sLE_CreateMergeStructure
    @EntityID int,
    @DocID varchar(20),
    @LetID varchar(50),
    @DocIDList varchar(8000),
    @IDType varchar(20),
    @IDList varchar(8000)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Docs varchar(8000), @IDs varchar(8000), @Doc varchar(20), @Pos int, @DocBreak int, @LetParam int, @ID int
    DELETE FROM LEMergeDetail WHERE LetID = @LetID
    SET @Docs = CASE WHEN COALESCE(@DocIDList, '') = '' THEN @DocID ELSE @DocIDList END
    SET @DocBreak = 0
    SET @LetParam = 0
    WHILE LEN(COALESCE(@Docs, '')) > 0
    BEGIN
        SET @Pos = CHARINDEX(',', @Docs)
        IF @Pos = 0 SET @Pos = LEN(@Docs) + 1
        SET @Doc = LTRIM(RTRIM(LEFT(@Docs, @Pos - 1)))
        SET @Docs = SUBSTRING(@Docs, @Pos + 1, 8000)
        SET @DocBreak = @DocBreak + 1
        SET @IDs = @IDList
        WHILE LEN(COALESCE(@IDs, '')) > 0
        BEGIN
            SET @Pos = CHARINDEX(',', @IDs)
            IF @Pos = 0 SET @Pos = LEN(@IDs) + 1
            SET @ID = CAST(LTRIM(RTRIM(LEFT(@IDs, @Pos - 1))) AS int)
            SET @IDs = SUBSTRING(@IDs, @Pos + 1, 8000)
            SET @LetParam = @LetParam + 1
            IF @IDType IN ('P', 'Policy')
                INSERT INTO LEMergeDetail (EntityID, LetID, DocID, DocBreak, LetParam, ClientID, PolicyID)
                SELECT @EntityID, @LetID, @Doc, @DocBreak, @LetParam, COALESCE(PO.Client_ProfileID, 0), @ID
                FROM (SELECT @ID AS PolicyID) X LEFT JOIN Policy PO ON PO.PolicyID = X.PolicyID
            ELSE IF @IDType IN ('L', 'Claim')
                INSERT INTO LEMergeDetail (EntityID, LetID, DocID, DocBreak, LetParam, ClientID, PolicyID, ClaimID)
                SELECT @EntityID, @LetID, @Doc, @DocBreak, @LetParam, COALESCE(PO.Client_ProfileID, 0),
                    COALESCE(PO.PolicyID, 0), @ID
                FROM (SELECT @ID AS PolClaimID) X
                    LEFT JOIN PolClaim PC ON PC.PolClaimID = X.PolClaimID
                    LEFT JOIN PolTracking PT ON PT.PolTrackingID = PC.PolTrackingID
                    LEFT JOIN Policy PO ON PO.PolicyID = PT.PolicyID
            ELSE
                INSERT INTO LEMergeDetail (EntityID, LetID, DocID, DocBreak, LetParam, ClientID)
                VALUES (@EntityID, @LetID, @Doc, @DocBreak, @LetParam, @ID)
        END
    END
    SELECT DocBreak, LetParam, ClientID, PolicyID, ClaimID
    FROM LEMergeDetail WHERE LetID = @LetID
    ORDER BY DocBreak, LetParam
END
GO

-- The fields every letter has: today's date and the employee's name, e-mail and phone.
CREATE PROCEDURE sLE_GeneralField
    @EntityID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT CONVERT(varchar(10), GETDATE(), 101) AS CurrentDate, X.EmployeeID, P.Name AS EmployeeName,
        P.Email AS EmployeeEmail, P.Phone AS EmployeePhone
    FROM (SELECT @EmployeeID AS EmployeeID) X
        LEFT JOIN Employee E ON E.EmployeeID = X.EmployeeID
        LEFT JOIN vLE_Profile P ON P.ProfileID = E.ProfileID
END
GO

-- The agency's fields at a level: the entity, its (first) branch, or the agency itself (Agency, Enterprise).
CREATE PROCEDURE sLE_Agency
    @EntityID int,
    @Level varchar(20)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @ProfileID int
    IF @Level = 'Entity'
        SELECT @ProfileID = ProfileID FROM Entity WHERE EntityID = @EntityID
    ELSE IF @Level = 'Branch'
        SELECT TOP 1 @ProfileID = ProfileID FROM Branch WHERE EntityID = @EntityID ORDER BY BranchID
    ELSE
        SELECT TOP 1 @ProfileID = ProfileID FROM Enterprise ORDER BY EnterpriseID
    SELECT Name, Addr1, Addr2, City, State, ZipCode, County, Phone, Email FROM vLE_Profile WHERE ProfileID = @ProfileID
END
GO

-- The parties of a class (C client, I individual, K contact, B bank, V vendor, G company group, N company,
-- SK sub-contact) in the ID list (and in the search list, when there is one), by ID.
CREATE PROCEDURE sLE_Profile
    @EntityID int,
    @ProfileClass varchar(2),
    @IDList varchar(8000),
    @SearchList varchar(8000) = NULL
AS
BEGIN
    SET NOCOUNT ON
    SELECT P.ProfileID AS ID, P.*
    FROM vLE_Profile P
    WHERE ',' + REPLACE(@IDList, ' ', '') + ',' LIKE '%,' + CAST(P.ProfileID AS varchar(10)) + ',%'
        AND (COALESCE(@SearchList, '') = '' OR ',' + REPLACE(@SearchList, ' ', '') + ',' LIKE '%,' + CAST(P.ProfileID AS varchar(10)) + ',%')
        AND ((@ProfileClass = 'C' AND P.ProfileClassID = 1) OR (@ProfileClass = 'I' AND P.ProfileClassID IN (3, 8, 9))
            OR (@ProfileClass = 'K' AND P.ProfileClassID = 2) OR (@ProfileClass = 'B' AND P.ProfileClassID = 5)
            OR (@ProfileClass = 'V' AND P.ProfileClassID = 4) OR (@ProfileClass = 'G' AND P.ProfileClassID = 6)
            OR (@ProfileClass = 'N' AND P.ProfileClassID = 13) OR (@ProfileClass = 'SK' AND P.ProfileClassID = 14))
END
GO

-- The policies in the ID list (and in the search list, when there is one), by ID, with the latest version (the server
-- fills LastChanges from its comparison).
CREATE PROCEDURE sLE_Policy
    @EntityID int,
    @IDList varchar(8000),
    @SearchList varchar(8000) = NULL
AS
BEGIN
    SET NOCOUNT ON
    SELECT PO.PolicyID AS ID, PO.PolicyID,
        (SELECT MAX(PT.PolTrackingID) FROM PolTracking PT WHERE PT.PolicyID = PO.PolicyID) AS PolTrackingID,
        PO.PolicyNo, PO.EffDt, PO.ExpDt, PO.Premium, PO.POLState, L.LOBCd, L.LOBDescription, PO.Client_ProfileID,
        C.Name AS ClientName, '' AS LastChanges
    FROM Policy PO
        LEFT JOIN PolLOB L ON L.PolLOBID = PO.PolLOBID
        LEFT JOIN vLE_Profile C ON C.ProfileID = PO.Client_ProfileID
    WHERE ',' + REPLACE(@IDList, ' ', '') + ',' LIKE '%,' + CAST(PO.PolicyID AS varchar(10)) + ',%'
        AND (COALESCE(@SearchList, '') = '' OR ',' + REPLACE(@SearchList, ' ', '') + ',' LIKE '%,' + CAST(PO.PolicyID AS varchar(10)) + ',%')
END
GO

-- The policy claims (PolClaim, of the claims area) in the ID list (and in the search list, when there is one), by ID,
-- with their policy.
CREATE PROCEDURE sLE_Claim
    @EntityID int,
    @IDList varchar(8000),
    @SearchList varchar(8000) = NULL
AS
BEGIN
    SET NOCOUNT ON
    SELECT PC.PolClaimID AS ID, PC.PolClaimID, PO.PolicyID, PO.PolicyNo, PO.Client_ProfileID, C.Name AS ClientName
    FROM PolClaim PC
        LEFT JOIN PolTracking PT ON PT.PolTrackingID = PC.PolTrackingID
        LEFT JOIN Policy PO ON PO.PolicyID = PT.PolicyID
        LEFT JOIN vLE_Profile C ON C.ProfileID = PO.Client_ProfileID
    WHERE ',' + REPLACE(@IDList, ' ', '') + ',' LIKE '%,' + CAST(PC.PolClaimID AS varchar(10)) + ',%'
        AND (COALESCE(@SearchList, '') = '' OR ',' + REPLACE(@SearchList, ' ', '') + ',' LIKE '%,' + CAST(PC.PolClaimID AS varchar(10)) + ',%')
END
GO

-- The entity's unique data fields (the fields each party may carry a value of).
CREATE PROCEDURE sLE_GetUniqueDataFields
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT UniqueDataFieldID, FieldName FROM UniqueDataField WHERE EntityID = @EntityID ORDER BY SortOrder, FieldName
END
GO

-- The unique data of the parties in the ID list: one row per party (ID), one column per field of the entity.
CREATE PROCEDURE sLE_GetUniqueData
    @EntityID int,
    @Level varchar(10),
    @IDList varchar(8000)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @SQL nvarchar(4000), @FieldID int, @FieldName varchar(50)
    SET @SQL = N'SELECT P.ProfileID AS ID'
    SET @FieldID = 0
    WHILE 1 = 1
    BEGIN
        SELECT @FieldID = MIN(UniqueDataFieldID) FROM UniqueDataField WHERE EntityID = @EntityID AND UniqueDataFieldID > @FieldID
        IF @FieldID IS NULL BREAK
        SELECT @FieldName = FieldName FROM UniqueDataField WHERE UniqueDataFieldID = @FieldID
        SET @SQL = @SQL + N', (SELECT D.FieldValue FROM ProfileUniqueData D WHERE D.ProfileID = P.ProfileID AND D.UniqueDataFieldID = '
            + CAST(@FieldID AS nvarchar(10)) + N') AS ' + QUOTENAME(@FieldName)
    END
    SET @SQL = @SQL + N' FROM Profile P WHERE '','' + REPLACE(@IDList, '' '', '''') + '','' LIKE ''%,'' + CAST(P.ProfileID AS varchar(10)) + '',%'' ORDER BY P.ProfileID'
    EXEC sp_executesql @SQL, N'@IDList varchar(8000)', @IDList
END
GO

-- The mailing list of the IDs: the parties themselves (@IDType C), or the clients, producers or CSRs
-- (@ResolveType Client, Producer, CSR) of the policies (@IDType P); each with its address, once.
CREATE PROCEDURE sLE_ResolveMailingList
    @EntityID int,
    @ResolveType varchar(20),
    @IDType varchar(20),
    @IDList text
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @IDs varchar(8000)
    DECLARE @Recipients TABLE (ProfileID int)
    SET @IDs = ',' + REPLACE(CAST(@IDList AS varchar(8000)), ' ', '') + ','
    IF @IDType IN ('P', 'Policy')
        INSERT INTO @Recipients
        SELECT CASE @ResolveType WHEN 'Producer' THEN PE.ProfileID WHEN 'CSR' THEN CE.ProfileID ELSE PO.Client_ProfileID END
        FROM Policy PO
            LEFT JOIN Employee PE ON PE.EmployeeID = PO.Prod_EmployeeID
            LEFT JOIN Employee CE ON CE.EmployeeID = PO.CSR_EmployeeID
        WHERE @IDs LIKE '%,' + CAST(PO.PolicyID AS varchar(10)) + ',%'
    ELSE
        INSERT INTO @Recipients
        SELECT ProfileID FROM Profile WHERE @IDs LIKE '%,' + CAST(ProfileID AS varchar(10)) + ',%'
    SELECT ProfileID, Name, Addr1, Addr2, City, State, ZipCode, Email
    FROM vLE_Profile WHERE ProfileID IN (SELECT ProfileID FROM @Recipients)
    ORDER BY Name, ProfileID
END
GO

CREATE PROCEDURE sLE_InputTags_Get
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT InputTagsID, EntityID, InputTag FROM LEInputTags WHERE EntityID = @EntityID ORDER BY InputTag
END
GO

CREATE PROCEDURE sLE_InputTags_Insert
    @EntityID int,
    @InputTag varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO LEInputTags (EntityID, InputTag) VALUES (@EntityID, @InputTag)
END
GO

CREATE PROCEDURE sLE_InputTags_Delete
    @EntityID int,
    @InputTagID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM LEInputTags WHERE InputTagsID = @InputTagID
END
GO

-- ===== Template manager (CTemplateManager) =====

-- Adds a category to the entity (once) and returns its ID.
CREATE PROCEDURE sTM_AddCategory
    @EntityID int,
    @Category varchar(20)
AS
BEGIN
    SET NOCOUNT ON
    IF NOT EXISTS (SELECT * FROM LECategory WHERE EntityID = @EntityID AND Category = @Category)
        INSERT INTO LECategory (EntityID, Category) VALUES (@EntityID, @Category)
    SELECT CategoryID FROM LECategory WHERE EntityID = @EntityID AND Category = @Category
END
GO

-- Locks (or unlocks) a template for the employee. A template another employee holds is left as it is and
-- nothing is counted, so the caller sees -1.
CREATE PROCEDURE sTM_ToggleTemplateLock
    @EntityID int,
    @EmployeeID int,
    @DocID int,
    @Lock bit
AS
BEGIN
    SET NOCOUNT ON
    IF EXISTS (SELECT * FROM LETemplate WHERE DocID = @DocID AND Locked_EmployeeID IS NOT NULL AND Locked_EmployeeID <> @EmployeeID)
        RETURN
    SET NOCOUNT OFF
    UPDATE LETemplate SET Locked_EmployeeID = CASE WHEN @Lock = 1 THEN @EmployeeID END,
        LockedTS = CASE WHEN @Lock = 1 THEN GETUTCDATE() END
    WHERE DocID = @DocID AND EntityID = @EntityID
END
GO

-- Adds a template (@DocID 0) or changes one that no other employee holds locked; @DocID is its ID.
CREATE PROCEDURE sTM_ModifyTemplate
    @EntityID int,
    @EmployeeID int,
    @CategoryID int,
    @FileName varchar(255),
    @ActiveInd bit,
    @DocID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    IF COALESCE(@DocID, 0) = 0
    BEGIN
        INSERT INTO LETemplate (EntityID, CategoryID, FileName, Description, ActiveInd, Updated_EmployeeID, UpdatedTS)
        VALUES (@EntityID, NULLIF(@CategoryID, 0), @FileName, @FileName, @ActiveInd, @EmployeeID, GETUTCDATE())
        SET @DocID = SCOPE_IDENTITY()
        RETURN
    END
    IF EXISTS (SELECT * FROM LETemplate WHERE DocID = @DocID AND Locked_EmployeeID IS NOT NULL AND Locked_EmployeeID <> @EmployeeID)
    BEGIN
        RAISERROR('The template is locked by another employee.', 16, 1)
        RETURN
    END
    UPDATE LETemplate SET CategoryID = NULLIF(@CategoryID, 0), FileName = @FileName, Description = @FileName,
        ActiveInd = @ActiveInd, Updated_EmployeeID = @EmployeeID, UpdatedTS = GETUTCDATE()
    WHERE DocID = @DocID AND EntityID = @EntityID
END
GO

CREATE PROCEDURE sTM_DeleteTemplate
    @EntityID int,
    @DocID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM LETemplate WHERE DocID = @DocID AND EntityID = @EntityID
END
GO

-- Whether the entity has a template of the file name (TemplateExists 1 or 0).
CREATE PROCEDURE sTM_DuplicateTemplateCheck
    @EntityID int,
    @FileName varchar(255)
AS
BEGIN
    SET NOCOUNT ON
    SELECT CASE WHEN EXISTS (SELECT * FROM LETemplate WHERE EntityID = @EntityID AND FileName = @FileName) THEN 1 ELSE 0 END
        AS TemplateExists
END
GO

-- The unique coverage codes (UniqueCovCd, in Agency.sql) of a line of business, state and company.
CREATE PROCEDURE sPOL_GetUniqueCovCd
    @StateCd varchar(2),
    @PolLOBID int,
    @CompanyProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT U.UniqueCovCdID, U.LOBCd, U.CovCd, U.CovDesc, U.CompanyProfileID, U.StateCd
    FROM UniqueCovCd U JOIN PolLOB L ON L.LOBCd = U.LOBCd
    WHERE L.PolLOBID = @PolLOBID AND U.StateCd = @StateCd AND U.CompanyProfileID = @CompanyProfileID
    ORDER BY U.CovCd
END
GO

CREATE PROCEDURE sPOL_UniqueCodesByLOBID
    @PolLOBID int,
    @StateCd varchar(2),
    @CompanyProfileID int
AS
BEGIN
    SET NOCOUNT ON
    EXEC sPOL_GetUniqueCovCd @StateCd, @PolLOBID, @CompanyProfileID
END
GO

CREATE PROCEDURE sPOL_UniqueCodesByLOB
    @LOBCd varchar(10),
    @StateCd varchar(2),
    @CompanyProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT UniqueCovCdID, LOBCd, CovCd, CovDesc, CompanyProfileID, StateCd
    FROM UniqueCovCd
    WHERE LOBCd = @LOBCd AND StateCd = @StateCd AND CompanyProfileID = @CompanyProfileID
    ORDER BY CovCd
END
GO

-- Saves a unique coverage code (one the company, state and line of business already have gets the new
-- description) and returns its ID.
CREATE PROCEDURE sPOL_SaveUniqueCovCd
    @LOBCd varchar(10),
    @CovCd varchar(10),
    @CovDesc varchar(100),
    @CompanyProfileID int,
    @stateCd varchar(2)
AS
BEGIN
    SET NOCOUNT ON
    IF EXISTS (SELECT * FROM UniqueCovCd WHERE LOBCd = @LOBCd AND CovCd = @CovCd AND CompanyProfileID = @CompanyProfileID AND StateCd = @stateCd)
        UPDATE UniqueCovCd SET CovDesc = @CovDesc
        WHERE LOBCd = @LOBCd AND CovCd = @CovCd AND CompanyProfileID = @CompanyProfileID AND StateCd = @stateCd
    ELSE
        INSERT INTO UniqueCovCd (LOBCd, CovCd, CovDesc, CompanyProfileID, StateCd)
        VALUES (@LOBCd, @CovCd, @CovDesc, @CompanyProfileID, @stateCd)
    SELECT UniqueCovCdID FROM UniqueCovCd
    WHERE LOBCd = @LOBCd AND CovCd = @CovCd AND CompanyProfileID = @CompanyProfileID AND StateCd = @stateCd
END
GO

CREATE PROCEDURE sPOL_UpdateUniqueCovCd
    @UniqueCovCdID int,
    @CovCd varchar(10),
    @CovDesc varchar(100)
AS
BEGIN
    SET NOCOUNT ON
    UPDATE UniqueCovCd SET CovCd = @CovCd, CovDesc = @CovDesc WHERE UniqueCovCdID = @UniqueCovCdID
END
GO

CREATE PROCEDURE sPOL_DeleteUniqueCovCd
    @UniqueCovCdID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM UniqueCovCd WHERE UniqueCovCdID = @UniqueCovCdID
END
GO

-- ===== Coverage templates (CCoverageTemplates) =====

-- A set of coverages with their limits and deductibles for a line of business and state, of a company
-- (CompanyProfileID) or of none (0).
CREATE TABLE POLCovTemplate (
    POLCovTemplateID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name varchar(150) NOT NULL,
    PolLOBID smallint NOT NULL,
    StateProvCd varchar(2) NULL,
    CompanyProfileID int NOT NULL DEFAULT 0
)
GO

CREATE TABLE POLCovTemplateCoverage (
    POLCovTemplateCoverageID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    POLCovTemplateID int NOT NULL,
    CovCd varchar(5) NOT NULL,
    LimitAmt1 decimal(18, 2) NULL,
    LimitAmt2 decimal(18, 2) NULL,
    DeductibleAmt decimal(18, 2) NULL
)
GO

-- The templates of a line of business and state: the company's own and those of no company, or those of every
-- company when asked. @eMode is the client's screen mode; the list is the same in each.
CREATE PROCEDURE sPOL_GetCovTemplates
    @PolLOBId int,
    @StateProvCd varchar(2),
    @CompanyProfileID int,
    @IncludeAllCompanyTemplatesInd bit,
    @eMode int
AS
BEGIN
    SET NOCOUNT ON
    SELECT T.POLCovTemplateID, T.Name, T.PolLOBID, L.LOBCd, T.StateProvCd, T.CompanyProfileID, P.Name AS CompanyName
    FROM POLCovTemplate T
        LEFT JOIN PolLOB L ON L.PolLOBID = T.PolLOBID
        LEFT JOIN Profile P ON P.ProfileID = T.CompanyProfileID
    WHERE T.PolLOBID = @PolLOBId AND T.StateProvCd = @StateProvCd
        AND (@IncludeAllCompanyTemplatesInd = 1 OR T.CompanyProfileID IN (0, @CompanyProfileID))
    ORDER BY T.Name, T.POLCovTemplateID
END
GO

CREATE PROCEDURE sPOL_GetCovTemplateCoverages
    @POLCovTemplateID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT POLCovTemplateCoverageID, POLCovTemplateID, CovCd, LimitAmt1, LimitAmt2, DeductibleAmt
    FROM POLCovTemplateCoverage
    WHERE POLCovTemplateID = @POLCovTemplateID
    ORDER BY POLCovTemplateCoverageID
END
GO

CREATE PROCEDURE sPOL_AddCovTemplate
    @Name varchar(150),
    @PolLOBID smallint,
    @StateProvCd varchar(2),
    @CompanyProfileID int,
    @NewPOLCovTemplateID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO POLCovTemplate (Name, PolLOBID, StateProvCd, CompanyProfileID)
    VALUES (@Name, @PolLOBID, @StateProvCd, COALESCE(@CompanyProfileID, 0))
    SET @NewPOLCovTemplateID = SCOPE_IDENTITY()
END
GO

CREATE PROCEDURE sPOL_AddCovTemplateCoverage
    @POLCovTemplateID int,
    @CovCd varchar(5),
    @LimitAmt1 decimal(18, 2),
    @LimitAmt2 decimal(18, 2),
    @DeductibleAmt decimal(18, 2)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO POLCovTemplateCoverage (POLCovTemplateID, CovCd, LimitAmt1, LimitAmt2, DeductibleAmt)
    VALUES (@POLCovTemplateID, @CovCd, @LimitAmt1, @LimitAmt2, @DeductibleAmt)
END
GO

-- Renames the template or gives it to another company; its coverages go, as the caller adds them again.
CREATE PROCEDURE sPOL_UpdateCovTemplate
    @POLCovTemplateID int,
    @Name varchar(150),
    @CompanyProfileID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE POLCovTemplate SET Name = @Name, CompanyProfileID = COALESCE(@CompanyProfileID, 0)
    WHERE POLCovTemplateID = @POLCovTemplateID
    DELETE FROM POLCovTemplateCoverage WHERE POLCovTemplateID = @POLCovTemplateID
END
GO

CREATE PROCEDURE sPOL_DeleteCovTemplate
    @POLCovTemplateID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM POLCovTemplateCoverage WHERE POLCovTemplateID = @POLCovTemplateID
    DELETE FROM POLCovTemplate WHERE POLCovTemplateID = @POLCovTemplateID
END
GO

-- Copies a template with its coverages under a new name and company; no ID when there is no such template.
CREATE PROCEDURE sPOL_CopyCovTemplate
    @POLCovTemplateID int,
    @Name varchar(150),
    @CompanyProfileID int,
    @NewPOLCovTemplateID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @NewPOLCovTemplateID = NULL
    IF NOT EXISTS (SELECT * FROM POLCovTemplate WHERE POLCovTemplateID = @POLCovTemplateID)
        RETURN
    INSERT INTO POLCovTemplate (Name, PolLOBID, StateProvCd, CompanyProfileID)
    SELECT @Name, PolLOBID, StateProvCd, COALESCE(@CompanyProfileID, 0)
    FROM POLCovTemplate WHERE POLCovTemplateID = @POLCovTemplateID
    SET @NewPOLCovTemplateID = SCOPE_IDENTITY()
    INSERT INTO POLCovTemplateCoverage (POLCovTemplateID, CovCd, LimitAmt1, LimitAmt2, DeductibleAmt)
    SELECT @NewPOLCovTemplateID, CovCd, LimitAmt1, LimitAmt2, DeductibleAmt
    FROM POLCovTemplateCoverage WHERE POLCovTemplateID = @POLCovTemplateID
    ORDER BY POLCovTemplateCoverageID
END
GO

-- ===== Doc box (CDocBoxStub) =====

-- The files in an entity's document box.
CREATE TABLE DocBox (
    DocBoxID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    FileName varchar(256) NOT NULL,
    Description varchar(255) NULL,
    FileSize int NULL,
    Added_EmployeeID int NULL,
    AddedTS datetime NULL
)
GO

-- The entity's files (@Mode F: the file of the name only).
CREATE PROCEDURE sDMS_GetDocBoxInfo
    @EntityID int,
    @Mode char(1),
    @FileName varchar(256)
AS
BEGIN
    SET NOCOUNT ON
    SELECT DocBoxID, EntityID, FileName, Description, FileSize, Added_EmployeeID, AddedTS
    FROM DocBox
    WHERE EntityID = @EntityID AND (@Mode <> 'F' OR FileName = @FileName)
    ORDER BY FileName
END
GO
