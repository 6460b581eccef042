-- ===== Policy imports, summaries, ACORD printing and WebLink =====
-- Serves 009 PhxPolenv CCommissionImportLogic (direct bill commission statements), CCompanyMessageImportLogic
-- (company messages) and CPrintAcord (the print configuration, form templates, vehicle states and the
-- producer and CSR roles). CPolicyImportLogic, CPolicySummarizer and the CWebLink classes run on the policy
-- area's procedures (Agency.Policy.sql) and the admin area's (Agency.Admin.sql). The statement lines are the
-- accounting area's PolDBillLineItem (Agency.Accounting.sql); company messages are notes (Agency.sql); the
-- configuration rows of the statement and message layouts are with the other configuration rows
-- (Agency.Policy.sql), their layouts in Server/PolicyData.xml.

-- ===== Direct bill commission statements (CCommissionImportLogic) =====

-- A statement's summary as the company sent it (its totals), under the import activity that read it;
-- its lines are PolDBillLineItem rows.
CREATE TABLE PolDBillSummary (
    PolDBillSummaryID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    NumItems int NULL,
    GrossAmtTotal money NULL,
    CommAmtTotal money NULL,
    AcctDt datetime NULL,
    CommAdj money NULL,
    ActivityID int NULL,
    AddedTS datetime NOT NULL
)
GO

-- Returns the new PolDBillSummaryID.
CREATE PROCEDURE sPOL_DBillSummaryInsert
    @NumItems int,
    @GrossAmtTotal money,
    @CommAmtTotal money,
    @AcctDt datetime,
    @CommAdj money,
    @ActivityID int
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO PolDBillSummary (NumItems, GrossAmtTotal, CommAmtTotal, AcctDt, CommAdj, ActivityID, AddedTS)
    VALUES (@NumItems, @GrossAmtTotal, @CommAmtTotal, @AcctDt, @CommAdj, NULLIF(@ActivityID, 0), GETDATE())
    SELECT CAST(SCOPE_IDENTITY() AS int) AS PolDBillSummaryID
END
GO

-- A line of a statement. The gross amount is the line's premium, the transaction's effective date its
-- date; the entity, client and version are the matched policy's, else the contract's entity, else the
-- company's (0 when none is known); the company is the writing company's profile.
CREATE PROCEDURE sPOL_DBillLineItemInsert
    @PolDBillSummaryID int,
    @ItemNo int,
    @InsuredShortName varchar(60),
    @InsuredAgencyID varchar(30),
    @ProdSubCode varchar(10),
    @Prod_EmployeeID int,
    @PolicyNo varchar(25),
    @NAICCode varchar(10),
    @CompanyNAICID int,
    @AssignedInd bit,
    @TransEffDt datetime,
    @TrnType varchar(3),
    @GrossAmt money,
    @CommRatePct decimal(9,4),
    @CommAmt money,
    @InstallmentNo smallint,
    @PaymentCode varchar(5),
    @LOBCode varchar(6),
    @LOBSubCode varchar(6),
    @CompanyProdCode varchar(10),
    @PolEffDt datetime,
    @PolExpDt datetime,
    @PolVer varchar(10),
    @BillAcctNo varchar(30),
    @CommAdj money,
    @ProcessedInd bit,
    @PolicyID int,
    @ContractID int
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO PolDBillLineItem (EntityID, CompanyID, ClientID, PolicyNo, PolTrackingID, TrnDt, PremiumAmt, CommAmt, ProcessedInd,
        PolDBillSummaryID, ItemNo, InsuredShortName, InsuredAgencyID, ProdSubCode, Prod_EmployeeID, NAICCode, CompanyNAICID, AssignedInd,
        TrnType, CommRatePct, InstallmentNo, PaymentCode, LOBCode, LOBSubCode, CompanyProdCode, PolEffDt, PolExpDt, PolVer, BillAcctNo,
        CommAdj, PolicyID, ContractID)
    SELECT COALESCE((SELECT EntityID FROM Policy WHERE PolicyID = @PolicyID),
            (SELECT EntityID FROM CompanyContractNo WHERE CompanyContractNoID = @ContractID),
            (SELECT EntityID FROM CompanyNAIC WHERE CompanyNAICID = @CompanyNAICID), 0),
        (SELECT ProfileID FROM CompanyNAIC WHERE CompanyNAICID = @CompanyNAICID),
        (SELECT Client_ProfileID FROM Policy WHERE PolicyID = @PolicyID), RTRIM(@PolicyNo),
        (SELECT PolTrackingID FROM Policy WHERE PolicyID = @PolicyID), @TransEffDt, @GrossAmt, @CommAmt, @ProcessedInd,
        @PolDBillSummaryID, @ItemNo, RTRIM(@InsuredShortName), RTRIM(@InsuredAgencyID), RTRIM(@ProdSubCode), @Prod_EmployeeID,
        RTRIM(@NAICCode), @CompanyNAICID, @AssignedInd, @TrnType, @CommRatePct, @InstallmentNo, @PaymentCode, RTRIM(@LOBCode),
        RTRIM(@LOBSubCode), RTRIM(@CompanyProdCode), @PolEffDt, @PolExpDt, RTRIM(@PolVer), RTRIM(@BillAcctNo), @CommAdj, @PolicyID,
        @ContractID
END
GO

-- ===== Company messages (CCompanyMessageImportLogic) =====

-- A company message of the entity from a company group (@OwnerID, the group's profile): a note marked as
-- a company message, its text the note's history. A message longer than one history entry comes in
-- parts: with @NoteID set, the part is added to that message. @NoteID returns the message.
CREATE PROCEDURE sNOTE_SaveCompanyMessage
    @EntityID int,
    @Added_EmployeeID int,
    @OwnerID int,
    @Subtitle varchar(80),
    @Content varchar(5000),
    @NoteID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    IF ISNULL(@NoteID, 0) = 0
    BEGIN
        INSERT INTO Note (EntityID, OwnerID, SubTitle, CompanyMsgInd, Added_EmployeeID, AddedTS)
        VALUES (NULLIF(@EntityID, 0), @OwnerID, RTRIM(@Subtitle), 1, @Added_EmployeeID, GETUTCDATE())
        SET @NoteID = SCOPE_IDENTITY()
    END
    INSERT INTO NoteHistory (NoteID, Added_EmployeeID, NoteActionTypeID, Content, AddedTS)
    VALUES (@NoteID, @Added_EmployeeID, 6, @Content, GETUTCDATE())
END
GO

-- A reminder for the employee that company messages came with a download; @NoteID returns its note.
CREATE PROCEDURE sNOTE_SetCompanyMessageReminder
    @EmployeeID int,
    @CreatedBY int,
    @NoteID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO Note (SubTitle, Added_EmployeeID, AddedTS) VALUES ('Company Message', @CreatedBY, GETUTCDATE())
    SET @NoteID = SCOPE_IDENTITY()
    INSERT INTO NoteHistory (NoteID, Added_EmployeeID, NoteActionTypeID, Content, AddedTS)
    VALUES (@NoteID, @CreatedBY, 6, 'Company messages came with a download.', GETUTCDATE())
    INSERT INTO NoteAssignment (NoteID, Assigned_EmployeeID, ReminderDesc, AssignTS)
    VALUES (@NoteID, @EmployeeID, 'Company Message', GETUTCDATE())
END
GO

-- The downloaded messages: the message (a note) that a company message row of the activity log stands
-- for, with the company (its group code) and what it is.
CREATE TABLE LOGDownloadMessage (
    LOGDownloadMessageID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PolicyActivityID int NOT NULL,
    NoteID int NULL,
    Company varchar(50) NULL,
    Description varchar(100) NULL
)
GO

CREATE PROCEDURE sCMH_SaveDLMessage
    @PolicyActivityID int,
    @NoteID int,
    @Company varchar(50),
    @Description varchar(100)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO LOGDownloadMessage (PolicyActivityID, NoteID, Company, Description)
    VALUES (@PolicyActivityID, NULLIF(@NoteID, 0), @Company, @Description)
END
GO

-- ===== ACORD printing (CPrintAcord) =====

-- The forms printed for a line in a state ('XX' every state without its own, 'AF' the add-on forms):
-- the policy area's ACORDPRINT configuration rows (each names its template in the printing archive),
-- the primary forms first.
CREATE PROCEDURE sPol_GetPrintConfig
    @StateCd varchar(2),
    @LOBCd varchar(10)
AS
BEGIN
    SET NOCOUNT ON
    SELECT PolConfigID, ProcessName, LOBCd, StateCd, CompanyCd, AssociatedFileName, FormName, FormType, RowType
    FROM PolConfig
    WHERE ProcessName = 'ACORDPRINT' AND LOBCd = @LOBCd AND StateCd = @StateCd
    ORDER BY FormType, RowType, PolConfigID
END
GO

-- The template of a form (by its name or line) for the state and company: the state's own and the
-- company's own before the 'XX' and general ones.
CREATE PROCEDURE sPOL_GetFormTemplate
    @LOBCd varchar(50),
    @StateProvCd varchar(2),
    @CompanyCd varchar(10)
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 AssociatedFileName AS TemplateName FROM PolConfig
    WHERE ProcessName = 'ACORDPRINT' AND (FormName = @LOBCd OR LOBCd = @LOBCd) AND StateCd IN (@StateProvCd, 'XX')
      AND (CompanyCd = @CompanyCd OR ISNULL(CompanyCd, '') = '')
    ORDER BY CASE WHEN StateCd = @StateProvCd THEN 0 ELSE 1 END, CASE WHEN CompanyCd = @CompanyCd THEN 0 ELSE 1 END, PolConfigID
END
GO

-- The state a vehicle of a stored XSet is garaged in: the state of the location it refers to.
CREATE PROCEDURE sXSET_GetVehicleStateInfo
    @XSETHeaderID int,
    @XSETID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT L.StateCd FROM XSETVehicle V
    JOIN XSETLocation L ON L.XSETHeaderID = V.XSETHeaderID AND L.XSETID = V.RefXSETID
    WHERE V.XSETHeaderID = @XSETHeaderID AND V.XSETID = @XSETID
END
GO

-- The roles employees hold in a branch (001 CPermission's role bits of SecEmployeeBranch.RoleList), one row
-- per employee and role.
CREATE VIEW vSYS_EmployeeRole AS
SELECT DISTINCT E.EmployeeID, E.FullName, R.Role
FROM vSYS_Employee E
JOIN SecEmployeeBranch S ON S.EmployeeID = E.EmployeeID
JOIN (SELECT 1 AS RoleBit, 'Temp' AS Role UNION ALL SELECT 2, 'Producer' UNION ALL SELECT 4, 'CSR' UNION ALL SELECT 8, 'Principal'
    UNION ALL SELECT 16, 'Accountant' UNION ALL SELECT 32, 'Administrator' UNION ALL SELECT 64, 'Download Manager'
    UNION ALL SELECT 128, 'Notes Manager' UNION ALL SELECT 256, 'CRM') R ON (ABS(S.RoleList) & R.RoleBit) = R.RoleBit
GO
