-- ===== Clients, profiles, moves, reassignment and access lists =====
-- Serves 008 PhxCompS CClient.vb (object 8), CProfile.vb and CProfile.Saving.vb (object 7), CMove.vb,
-- CReassign.vb (object 27) and CACL.vb (object 26). The parties themselves (Profile, Address,
-- Phone, Client, ProfileUniqueData ...) are shared tables of Agency.sql.
--
-- Profile class codes (the @ProfileType/@IDType values the callers send, and the ProfileType
-- column of the rows): 1 'C' client, 2 'K' contact, 3 'I' individual, 4 'V' vendor, 5 'B' bank,
-- 6 'G' company group, 7 'E' employee, 8 'KI' contact individual, 9 'CI' client individual,
-- 10 'BR' branch, 11 'EN' entity, 12 'EP' enterprise, 13 'O' company NAIC, 14 'SK' sub-contact.
--
-- Row data strings (CProfile.Saving's convention): rows split by '~|~', columns by '~', the action
-- first (A add, U update, D delete):
--   profile:     A|U|D~ProfileID~ProfileClassID~ProfileTypeID~ParentProfileID~Code~Name~FName~MName~
--                LName~Email~Web~Salutation~Title~DOB~TaxID~Relation~LicenseNo~ClientTypeID~
--                BranchID~Prod_EmployeeID~CSR_EmployeeID~Prospect (the last five for clients)
--   address:     A|U|D~AddressID~AddressTypeID~Addr1~Addr2~City~State~Zipcode~County~Description
--   phone/e-mail: A|U|D~RollodexID~Type~Value~Ext~Description
--   unique data: A|U|D~UniqueDataID~UniqueDataFieldID~Value

-- Links between profiles (a contact linked to clients, cross references): LinkClassID is the
-- class the linked profile takes there.
CREATE TABLE ProfileLink (
    ProfileLinkID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProfileID int NOT NULL,
    LinkClassID int NULL,
    Parent_ProfileID int NOT NULL,
    AddedBy int NULL,
    AddedTS datetime NULL
)
GO

CREATE TABLE ZipCode (
    ZipCode varchar(10) NOT NULL PRIMARY KEY,
    City varchar(50) NOT NULL,
    State varchar(2) NOT NULL,
    County varchar(50) NULL
)
GO

-- The Nth (from 1) part of a string split by a separator; NULL past the last part.
CREATE FUNCTION fCLN_Item (@Row varchar(max), @Sep varchar(10), @N int)
RETURNS varchar(max)
AS
BEGIN
    DECLARE @Pos int, @Next int, @K int
    SET @Pos = 1
    SET @K = 1
    WHILE @K < @N
    BEGIN
        SET @Next = CHARINDEX(@Sep, @Row, @Pos)
        IF @Next = 0 RETURN NULL
        SET @Pos = @Next + LEN(@Sep)
        SET @K = @K + 1
    END
    SET @Next = CHARINDEX(@Sep, @Row, @Pos)
    IF @Next = 0 SET @Next = LEN(@Row + 'x')
    RETURN SUBSTRING(@Row, @Pos, @Next - @Pos)
END
GO

-- A profile with its class code, full name, first address, phone and fax, e-mail and whether it
-- has a comment: the columns the summaries and lists show.
CREATE VIEW vCLN_Profile AS
SELECT P.ProfileID, P.ProfileClassID, P.ProfileTypeID, P.ParentProfileID, P.ParentProfileID AS OwnerID,
    P.EntityID, P.Code, P.Name, P.FName, P.MName, P.LName, P.Salutation, P.Title, P.DOB, P.TaxID,
    P.Relation, P.LicenseNo, P.Web,
    CASE P.ProfileClassID WHEN 1 THEN 'C' WHEN 2 THEN 'K' WHEN 3 THEN 'I' WHEN 4 THEN 'V' WHEN 5 THEN 'B'
        WHEN 6 THEN 'G' WHEN 7 THEN 'E' WHEN 8 THEN 'KI' WHEN 9 THEN 'CI' WHEN 10 THEN 'BR' WHEN 11 THEN 'EN'
        WHEN 12 THEN 'EP' WHEN 13 THEN 'O' WHEN 14 THEN 'SK' END AS ProfileType,
    COALESCE(NULLIF(P.Name, ''), LTRIM(RTRIM(COALESCE(P.FName, '') + ' ' + COALESCE(P.LName, '')))) AS FullName,
    A.AddressID, A.Addr1, A.Addr2, A.City, A.State, A.ZipCode AS Zip, A.County,
    PH.Phone, PH.Ext AS PhoneExt, FX.Phone AS Fax, FX.Ext AS FaxExt,
    COALESCE(P.Email, (SELECT TOP 1 E.Phone FROM Phone E WHERE E.ProfileID = P.ProfileID AND E.Type LIKE '%mail%' ORDER BY E.PhoneID)) AS Email,
    CASE WHEN EXISTS (SELECT 1 FROM Comment C WHERE C.ItemID = P.ProfileID AND C.ItemType NOT IN ('P', 'L')) THEN 1 ELSE 0 END AS CommentLogo
FROM Profile P
LEFT JOIN Address A ON A.AddressID = (SELECT TOP 1 A2.AddressID FROM Address A2 WHERE A2.ProfileID = P.ProfileID ORDER BY A2.AddressTypeID, A2.AddressID)
LEFT JOIN Phone PH ON PH.PhoneID = (SELECT TOP 1 P2.PhoneID FROM Phone P2 WHERE P2.ProfileID = P.ProfileID
    AND COALESCE(P2.Type, '') NOT LIKE '%fax%' AND COALESCE(P2.Type, '') NOT LIKE '%mail%' AND COALESCE(P2.Type, '') NOT LIKE '%web%' ORDER BY P2.PhoneID)
LEFT JOIN Phone FX ON FX.PhoneID = (SELECT TOP 1 F2.PhoneID FROM Phone F2 WHERE F2.ProfileID = P.ProfileID AND F2.Type LIKE '%fax%' ORDER BY F2.PhoneID)
GO

-- A profile's phone, e-mail and web rows as the Rollodex lists show them.
CREATE VIEW vCLN_Rollodex AS
SELECT PhoneID AS RollodexID, ProfileID, Type, Phone AS Value, Ext, Description FROM Phone
GO

-- A policy with its line, company, producer and CSR names and whether it has a comment.
CREATE VIEW vCLN_Policy AS
SELECT PO.PolicyID, PO.Client_ProfileID AS ProfileID, PO.EntityID, PO.BranchID, PO.PolicyNo, PO.POLState,
    PO.EffDt, PO.ExpDt, PO.Premium, L.LOBCd AS LOBCode, L.LOBDescription AS POLDescription,
    CN.NAICCode, CP.Name AS CompanyName, PO.Prod_EmployeeID, PR.FullName AS Producer,
    PO.CSR_EmployeeID, CS.FullName AS CSR, PO.Status, G.ImagePath AS CompanyLogo,
    CASE WHEN EXISTS (SELECT 1 FROM Comment C WHERE C.ItemID = PO.PolicyID AND C.ItemType = 'P') THEN 1 ELSE 0 END AS CommentLogo
FROM Policy PO
LEFT JOIN PolLOB L ON L.PolLOBID = PO.PolLOBID
LEFT JOIN CompanyNAIC CN ON CN.CompanyNAICID = PO.CompanyNAICID
LEFT JOIN CompanyGroup G ON G.CompanyGroupID = CN.CompanyGroupID
LEFT JOIN Profile CP ON CP.ProfileID = CN.ProfileID
LEFT JOIN vSYS_Employee PR ON PR.EmployeeID = PO.Prod_EmployeeID
LEFT JOIN vSYS_Employee CS ON CS.EmployeeID = PO.CSR_EmployeeID
GO

-- A claim with its policy (through the policy version it was made on).
CREATE VIEW vCLN_Claim AS
SELECT PC.PolClaimID, PC.PolTrackingID, PC.ClaimCode, PC.Status, PC.LossDt, PC.LossDesc, PC.ReportDt,
    PO.PolicyID, PO.PolicyNo, PO.EffDt, L.LOBCd AS LOBCode, PO.Client_ProfileID AS ProfileID,
    CASE WHEN EXISTS (SELECT 1 FROM Comment C WHERE C.ItemID = PC.PolClaimID AND C.ItemType = 'L') THEN 1 ELSE 0 END AS CommentLogo
FROM PolClaim PC
JOIN PolTracking PT ON PT.PolTrackingID = PC.PolTrackingID
JOIN Policy PO ON PO.PolicyID = PT.PolicyID
LEFT JOIN PolLOB L ON L.PolLOBID = PO.PolLOBID
GO

-- A note with its type code ('C' client, 'P' policy, 'L' claim, 'O' other), reminder and the
-- employee it is assigned to.
CREATE VIEW vCLN_Note AS
SELECT N.NoteID, N.EntityID, N.OwnerID, N.RefID, N.NoteTypeID,
    CASE N.NoteTypeID WHEN 1 THEN 'C' WHEN 16 THEN 'P' WHEN 5 THEN 'L' ELSE 'O' END AS NoteType,
    CASE N.NoteTypeID WHEN 1 THEN 'C' WHEN 16 THEN 'P' WHEN 5 THEN 'L' ELSE 'O' END AS RefType,
    N.SubTitle AS NoteTitle, N.UpdatedTS AS LastUpdated,
    (SELECT MIN(A.StartDt) FROM NoteAssignment NA JOIN CALAppointment A ON A.AppointmentID = NA.AppointmentID WHERE NA.NoteID = N.NoteID) AS ReminderDate,
    (SELECT MIN(E.FullName) FROM NoteAssignment NA JOIN vSYS_Employee E ON E.EmployeeID = NA.Assigned_EmployeeID WHERE NA.NoteID = N.NoteID) AS AssignedTo,
    COALESCE(PO.PolicyNo, CP.ClaimCode, P.FullName) AS RefDisplayName
FROM Note N
LEFT JOIN vCLN_Profile P ON P.ProfileID = N.OwnerID
LEFT JOIN Policy PO ON N.NoteTypeID = 16 AND PO.PolicyID = N.RefID
LEFT JOIN PolClaim CP ON N.NoteTypeID = 5 AND CP.PolClaimID = N.RefID
GO

-- ===== Profiles: passwords =====

-- Sets the login (1) or signature (2) password hash of the employee whose profile this is; the
-- caller counts the rows changed, so NOCOUNT stays off.
CREATE PROCEDURE sCLN_SavePassword
    @EntityID int,
    @ProfileID int,
    @Password varchar(50),
    @PassType int
AS
BEGIN
    IF @PassType = 2
        UPDATE Employee SET SigPassword = @Password WHERE ProfileID = @ProfileID
    ELSE
        UPDATE Employee SET Password = @Password WHERE ProfileID = @ProfileID
END
GO

-- A row when the hash is the employee's login (1) or signature (2) password.
CREATE PROCEDURE sCLN_ValidatePassword
    @EntityID int,
    @ProfileID int,
    @Password varchar(50),
    @PassType int
AS
BEGIN
    SET NOCOUNT ON
    SELECT EmployeeID FROM Employee
    WHERE ProfileID = @ProfileID
      AND ((@PassType = 2 AND SigPassword = @Password) OR (@PassType <> 2 AND Password = @Password))
END
GO

-- ===== Profiles: saving =====

-- Adds (A), updates (U) or deletes (D) one client's settings row; zero or NULL leaves a value as
-- it is on update.
CREATE PROCEDURE sCLN_ProfClientInsert
    @ProfileID int,
    @ClientTypeID int,
    @OpenDt datetime,
    @CloseDt datetime,
    @AccountNo varchar(50),
    @UseGLAcct int,
    @ActPayTermsListID int,
    @ActInvMessageListID int,
    @Prod_EmployeeID int,
    @CSR_EmployeeID int,
    @BranchID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO Client (ProfileID, ClientTypeID, OpenDt, CloseDt, AccountNo, UseGLAcct, ActPayTermsListID,
        ActInvMessageListID, Prod_EmployeeID, CSR_EmployeeID, BranchID)
    VALUES (@ProfileID, NULLIF(@ClientTypeID, 0), COALESCE(@OpenDt, GETDATE()), @CloseDt, @AccountNo, @UseGLAcct,
        NULLIF(@ActPayTermsListID, 0), NULLIF(@ActInvMessageListID, 0), NULLIF(@Prod_EmployeeID, 0),
        NULLIF(@CSR_EmployeeID, 0), NULLIF(@BranchID, 0))
END
GO

CREATE PROCEDURE sCLN_ProfClientUpdate
    @ProfileID int,
    @ClientTypeID int,
    @OpenDt datetime,
    @CloseDt datetime,
    @AccountNo varchar(50),
    @UseGLAcct int,
    @ActPayTermsListID int,
    @ActInvMessageListID int,
    @Prod_EmployeeID int,
    @CSR_EmployeeID int,
    @BranchID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    IF NOT EXISTS (SELECT 1 FROM Client WHERE ProfileID = @ProfileID)
        INSERT INTO Client (ProfileID, OpenDt) VALUES (@ProfileID, GETDATE())
    UPDATE Client SET
        ClientTypeID = COALESCE(NULLIF(@ClientTypeID, 0), ClientTypeID),
        OpenDt = COALESCE(@OpenDt, OpenDt),
        CloseDt = COALESCE(@CloseDt, CloseDt),
        AccountNo = COALESCE(@AccountNo, AccountNo),
        UseGLAcct = COALESCE(@UseGLAcct, UseGLAcct),
        ActPayTermsListID = COALESCE(NULLIF(@ActPayTermsListID, 0), ActPayTermsListID),
        ActInvMessageListID = COALESCE(NULLIF(@ActInvMessageListID, 0), ActInvMessageListID),
        Prod_EmployeeID = COALESCE(NULLIF(@Prod_EmployeeID, 0), Prod_EmployeeID),
        CSR_EmployeeID = COALESCE(NULLIF(@CSR_EmployeeID, 0), CSR_EmployeeID),
        BranchID = COALESCE(NULLIF(@BranchID, 0), BranchID)
    WHERE ProfileID = @ProfileID
    UPDATE Profile SET UpdatedBy = @EmployeeID, UpdatedTS = GETDATE() WHERE ProfileID = @ProfileID
END
GO

-- Deletes a profile with its addresses, phones, unique data, comment, links and settings, and
-- the individuals under it with theirs.
CREATE PROCEDURE sCLN_ProfProfileDelete
    @EntityID int,
    @ProfileID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Gone TABLE (ProfileID int)
    INSERT INTO @Gone (ProfileID) SELECT ProfileID FROM Profile WHERE ProfileID = @ProfileID OR ParentProfileID = @ProfileID
    DELETE FROM Address WHERE ProfileID IN (SELECT ProfileID FROM @Gone)
    DELETE FROM Phone WHERE ProfileID IN (SELECT ProfileID FROM @Gone)
    DELETE FROM ProfileUniqueData WHERE ProfileID IN (SELECT ProfileID FROM @Gone)
    DELETE FROM Comment WHERE ItemType NOT IN ('P', 'L') AND ItemID IN (SELECT ProfileID FROM @Gone)
    DELETE FROM ProfileLink WHERE ProfileID IN (SELECT ProfileID FROM @Gone) OR Parent_ProfileID IN (SELECT ProfileID FROM @Gone)
    DELETE FROM Client WHERE ProfileID IN (SELECT ProfileID FROM @Gone)
    DELETE FROM Profile WHERE ProfileID IN (SELECT ProfileID FROM @Gone)
END
GO

-- Adds, updates or deletes the profile of the row data (see the top) and answers its ProfileID.
-- A client's settings row goes with it; with @LinkInd the parent of the row data is linked with
-- the profile (a contact of several clients) instead of owning it; an enterprise's (class 12) new
-- profile becomes the enterprise's.
CREATE PROCEDURE sCLN_ProfProfileModify
    @EntityID int,
    @EnterpriseID int,
    @ProfileData varchar(max),
    @EmployeeID int,
    @LinkInd bit
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Action varchar(1), @ProfileID int, @ClassID int, @ParentID int, @DOB varchar(30)
    DECLARE @ClientTypeID int, @BranchID int, @ProdID int, @CSRID int
    SET @Action = UPPER(dbo.fCLN_Item(@ProfileData, '~', 1))
    SET @ProfileID = CAST(NULLIF(dbo.fCLN_Item(@ProfileData, '~', 2), '') AS int)
    SET @ClassID = CAST(NULLIF(dbo.fCLN_Item(@ProfileData, '~', 3), '') AS int)
    SET @ParentID = CAST(NULLIF(dbo.fCLN_Item(@ProfileData, '~', 5), '') AS int)
    SET @DOB = NULLIF(dbo.fCLN_Item(@ProfileData, '~', 15), '')
    SET @ClientTypeID = CAST(NULLIF(dbo.fCLN_Item(@ProfileData, '~', 19), '') AS int)
    SET @BranchID = CAST(NULLIF(dbo.fCLN_Item(@ProfileData, '~', 20), '') AS int)
    SET @ProdID = CAST(NULLIF(dbo.fCLN_Item(@ProfileData, '~', 21), '') AS int)
    SET @CSRID = CAST(NULLIF(dbo.fCLN_Item(@ProfileData, '~', 22), '') AS int)

    IF @Action = 'D'
    BEGIN
        EXEC sCLN_ProfProfileDelete @EntityID, @ProfileID, @EmployeeID
        SELECT @ProfileID AS ProfileID
        RETURN
    END

    IF @Action = 'A' OR COALESCE(@ProfileID, 0) = 0
    BEGIN
        INSERT INTO Profile (ProfileClassID, EntityID, UpdatedBy, UpdatedTS) VALUES (@ClassID, NULLIF(@EntityID, 0), @EmployeeID, GETDATE())
        SET @ProfileID = SCOPE_IDENTITY()
        IF @ClassID = 1
            EXEC sCLN_ProfClientInsert @ProfileID, @ClientTypeID, NULL, NULL, NULL, NULL, 0, 0, @ProdID, @CSRID, @BranchID, @EmployeeID
        IF @ClassID = 12 AND COALESCE(@EnterpriseID, 0) <> 0
            UPDATE Enterprise SET ProfileID = @ProfileID WHERE EnterpriseID = @EnterpriseID
    END
    ELSE IF @ClassID = 1
        EXEC sCLN_ProfClientUpdate @ProfileID, @ClientTypeID, NULL, NULL, NULL, NULL, 0, 0, @ProdID, @CSRID, @BranchID, @EmployeeID

    UPDATE Profile SET
        ProfileClassID = COALESCE(@ClassID, ProfileClassID),
        ProfileTypeID = CAST(NULLIF(dbo.fCLN_Item(@ProfileData, '~', 4), '') AS int),
        ParentProfileID = CASE WHEN @LinkInd = 1 THEN ParentProfileID ELSE NULLIF(@ParentID, 0) END,
        Code = NULLIF(dbo.fCLN_Item(@ProfileData, '~', 6), ''),
        Name = NULLIF(dbo.fCLN_Item(@ProfileData, '~', 7), ''),
        FName = NULLIF(dbo.fCLN_Item(@ProfileData, '~', 8), ''),
        MName = NULLIF(dbo.fCLN_Item(@ProfileData, '~', 9), ''),
        LName = NULLIF(dbo.fCLN_Item(@ProfileData, '~', 10), ''),
        Email = NULLIF(dbo.fCLN_Item(@ProfileData, '~', 11), ''),
        Web = NULLIF(dbo.fCLN_Item(@ProfileData, '~', 12), ''),
        Salutation = NULLIF(dbo.fCLN_Item(@ProfileData, '~', 13), ''),
        Title = NULLIF(dbo.fCLN_Item(@ProfileData, '~', 14), ''),
        DOB = CAST(@DOB AS datetime),
        TaxID = NULLIF(dbo.fCLN_Item(@ProfileData, '~', 16), ''),
        Relation = NULLIF(dbo.fCLN_Item(@ProfileData, '~', 17), ''),
        LicenseNo = NULLIF(dbo.fCLN_Item(@ProfileData, '~', 18), ''),
        UpdatedBy = @EmployeeID,
        UpdatedTS = GETDATE()
    WHERE ProfileID = @ProfileID

    IF @ClassID = 1
        UPDATE Client SET Prospect = COALESCE(CAST(NULLIF(dbo.fCLN_Item(@ProfileData, '~', 23), '') AS int), Prospect) WHERE ProfileID = @ProfileID

    IF @LinkInd = 1 AND COALESCE(@ParentID, 0) <> 0
        AND NOT EXISTS (SELECT 1 FROM ProfileLink WHERE ProfileID = @ProfileID AND Parent_ProfileID = @ParentID)
        INSERT INTO ProfileLink (ProfileID, LinkClassID, Parent_ProfileID, AddedBy, AddedTS)
        VALUES (@ProfileID, @ClassID, @ParentID, @EmployeeID, GETDATE())

    SELECT @ProfileID AS ProfileID
END
GO

CREATE PROCEDURE sCLN_ProfAddressModify
    @Action char(1),
    @EntityID int,
    @ProfileID int,
    @AddressID int,
    @AddressTypeID int,
    @Addr1 varchar(100),
    @Addr2 varchar(100),
    @City varchar(50),
    @State varchar(2),
    @Zipcode varchar(10),
    @County varchar(50),
    @Description varchar(255),
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    IF @Action = 'D'
        DELETE FROM Address WHERE AddressID = @AddressID AND ProfileID = @ProfileID
    ELSE IF @Action = 'U'
        UPDATE Address SET AddressTypeID = NULLIF(@AddressTypeID, 0), Addr1 = @Addr1, Addr2 = @Addr2, City = @City,
            State = @State, ZipCode = @Zipcode, County = @County, Description = @Description
        WHERE AddressID = @AddressID AND ProfileID = @ProfileID
    ELSE
        INSERT INTO Address (ProfileID, AddressTypeID, Addr1, Addr2, City, State, ZipCode, County, Description)
        VALUES (@ProfileID, NULLIF(@AddressTypeID, 0), @Addr1, @Addr2, @City, @State, @Zipcode, @County, @Description)
END
GO

-- One phone, e-mail or web row of a profile (its Rollodex).
CREATE PROCEDURE sCLN_ProfRollodexModify
    @Action char(1),
    @EntityID int,
    @ProfileID int,
    @RollodexID int,
    @Type varchar(50),
    @Value varchar(255),
    @Ext varchar(10),
    @Description varchar(255),
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    IF @Action = 'D'
        DELETE FROM Phone WHERE PhoneID = @RollodexID AND ProfileID = @ProfileID
    ELSE IF @Action = 'U'
        UPDATE Phone SET Type = @Type, Phone = @Value, Ext = @Ext, Description = @Description
        WHERE PhoneID = @RollodexID AND ProfileID = @ProfileID
    ELSE
        INSERT INTO Phone (ProfileID, Type, Phone, Ext, Description) VALUES (@ProfileID, @Type, @Value, @Ext, @Description)
END
GO

-- Saves the unique data rows (see the top) of a profile and answers its unique data.
CREATE PROCEDURE sCLN_SaveUniqueData
    @EntityID int,
    @ProfileID int,
    @UniqueData varchar(max),
    @EmployeeID int = 0
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @N int, @Row varchar(max), @Action varchar(1), @ID int
    SET @N = 1
    SET @Row = dbo.fCLN_Item(@UniqueData, '~|~', 1)
    WHILE @Row IS NOT NULL
    BEGIN
        SET @Action = UPPER(dbo.fCLN_Item(@Row, '~', 1))
        SET @ID = CAST(NULLIF(dbo.fCLN_Item(@Row, '~', 2), '') AS int)
        IF @Action = 'D'
            DELETE FROM ProfileUniqueData WHERE ProfileUniqueDataID = @ID AND ProfileID = @ProfileID
        ELSE IF @Action = 'U'
            UPDATE ProfileUniqueData SET UniqueDataFieldID = CAST(dbo.fCLN_Item(@Row, '~', 3) AS int), FieldValue = dbo.fCLN_Item(@Row, '~', 4)
            WHERE ProfileUniqueDataID = @ID AND ProfileID = @ProfileID
        ELSE IF @Action = 'A'
            INSERT INTO ProfileUniqueData (ProfileID, UniqueDataFieldID, FieldValue)
            VALUES (@ProfileID, CAST(dbo.fCLN_Item(@Row, '~', 3) AS int), dbo.fCLN_Item(@Row, '~', 4))
        SET @N = @N + 1
        SET @Row = dbo.fCLN_Item(@UniqueData, '~|~', @N)
    END
    EXEC sCLN_GetUniqueData @EntityID, @ProfileID
END
GO

-- Copies the enterprise profile's addresses, phones (@PhoneInd) and e-mails (@EmailInd) to the
-- entity and branch profiles linked to it.
CREATE PROCEDURE sCLN_ProfUpdateLinkedEntityBranch
    @AddressInd bit,
    @PhoneInd bit,
    @EmailInd bit,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Source int
    SELECT @Source = MIN(ProfileID) FROM Enterprise
    DECLARE @Linked TABLE (ProfileID int)
    INSERT INTO @Linked (ProfileID)
    SELECT L.ProfileID FROM ProfileLink L JOIN Profile P ON P.ProfileID = L.ProfileID
    WHERE L.Parent_ProfileID = @Source AND P.ProfileClassID IN (10, 11)
    IF @AddressInd = 1
    BEGIN
        DELETE FROM Address WHERE ProfileID IN (SELECT ProfileID FROM @Linked)
        INSERT INTO Address (ProfileID, AddressTypeID, Addr1, Addr2, City, State, ZipCode, County, Description)
        SELECT L.ProfileID, A.AddressTypeID, A.Addr1, A.Addr2, A.City, A.State, A.ZipCode, A.County, A.Description
        FROM @Linked L, Address A WHERE A.ProfileID = @Source
    END
    IF @PhoneInd = 1
    BEGIN
        DELETE FROM Phone WHERE COALESCE(Type, '') NOT LIKE '%mail%' AND ProfileID IN (SELECT ProfileID FROM @Linked)
        INSERT INTO Phone (ProfileID, PhoneTypeID, Phone, Ext, Type, Description)
        SELECT L.ProfileID, P.PhoneTypeID, P.Phone, P.Ext, P.Type, P.Description
        FROM @Linked L, Phone P WHERE P.ProfileID = @Source AND COALESCE(P.Type, '') NOT LIKE '%mail%'
    END
    IF @EmailInd = 1
    BEGIN
        DELETE FROM Phone WHERE Type LIKE '%mail%' AND ProfileID IN (SELECT ProfileID FROM @Linked)
        INSERT INTO Phone (ProfileID, PhoneTypeID, Phone, Ext, Type, Description)
        SELECT L.ProfileID, P.PhoneTypeID, P.Phone, P.Ext, P.Type, P.Description
        FROM @Linked L, Phone P WHERE P.ProfileID = @Source AND P.Type LIKE '%mail%'
        UPDATE Profile SET Email = (SELECT Email FROM Profile WHERE ProfileID = @Source)
        WHERE ProfileID IN (SELECT ProfileID FROM @Linked)
    END
END
GO

-- CClient's address book save: the profile, address, phone and e-mail row data (see the top) of
-- one profile, then its address book as sCLN_AddressBookGet answers it for @ReturnMask.
CREATE PROCEDURE sCLN_SaveAddressbookFromStrings
    @EntityID int,
    @ProfileID int,
    @ProfileData varchar(max),
    @AddressData varchar(max),
    @PhoneData varchar(max),
    @EmailData varchar(max),
    @ReturnMask int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Saved TABLE (ProfileID int)
    DECLARE @N int, @Row varchar(max), @Data varchar(max), @Pass int, @ClassID int
    IF @ProfileData <> ''
    BEGIN
        INSERT INTO @Saved (ProfileID) EXEC sCLN_ProfProfileModify @EntityID, 0, @ProfileData, 0, 0
        IF COALESCE(@ProfileID, 0) = 0 SELECT @ProfileID = ProfileID FROM @Saved
    END
    SET @N = 1
    SET @Row = dbo.fCLN_Item(@AddressData, '~|~', 1)
    WHILE @Row IS NOT NULL
    BEGIN
        IF @Row <> ''
        BEGIN
            DECLARE @AddressID int, @AddressTypeID int, @Addr1 varchar(100), @Addr2 varchar(100), @City varchar(50),
                @State varchar(2), @Zipcode varchar(10), @County varchar(50), @AddrDesc varchar(255), @AddrAction char(1)
            SET @AddrAction = UPPER(dbo.fCLN_Item(@Row, '~', 1))
            SET @AddressID = CAST(NULLIF(dbo.fCLN_Item(@Row, '~', 2), '') AS int)
            SET @AddressTypeID = CAST(NULLIF(dbo.fCLN_Item(@Row, '~', 3), '') AS int)
            SET @Addr1 = dbo.fCLN_Item(@Row, '~', 4)
            SET @Addr2 = dbo.fCLN_Item(@Row, '~', 5)
            SET @City = dbo.fCLN_Item(@Row, '~', 6)
            SET @State = dbo.fCLN_Item(@Row, '~', 7)
            SET @Zipcode = dbo.fCLN_Item(@Row, '~', 8)
            SET @County = dbo.fCLN_Item(@Row, '~', 9)
            SET @AddrDesc = dbo.fCLN_Item(@Row, '~', 10)
            EXEC sCLN_ProfAddressModify @AddrAction, @EntityID, @ProfileID, @AddressID, @AddressTypeID, @Addr1, @Addr2,
                @City, @State, @Zipcode, @County, @AddrDesc, 0
        END
        SET @N = @N + 1
        SET @Row = dbo.fCLN_Item(@AddressData, '~|~', @N)
    END
    SET @Pass = 1
    WHILE @Pass <= 2
    BEGIN
        SET @Data = CASE WHEN @Pass = 1 THEN @PhoneData ELSE @EmailData END
        SET @N = 1
        SET @Row = dbo.fCLN_Item(@Data, '~|~', 1)
        WHILE @Row IS NOT NULL
        BEGIN
            IF @Row <> ''
            BEGIN
                DECLARE @RollodexID int, @Type varchar(50), @Value varchar(255), @Ext varchar(10), @Description varchar(255), @Action char(1)
                SET @Action = UPPER(dbo.fCLN_Item(@Row, '~', 1))
                SET @RollodexID = CAST(NULLIF(dbo.fCLN_Item(@Row, '~', 2), '') AS int)
                SET @Type = dbo.fCLN_Item(@Row, '~', 3)
                SET @Value = dbo.fCLN_Item(@Row, '~', 4)
                SET @Ext = dbo.fCLN_Item(@Row, '~', 5)
                SET @Description = dbo.fCLN_Item(@Row, '~', 6)
                EXEC sCLN_ProfRollodexModify @Action, @EntityID, @ProfileID, @RollodexID, @Type, @Value, @Ext, @Description, 0
            END
            SET @N = @N + 1
            SET @Row = dbo.fCLN_Item(@Data, '~|~', @N)
        END
        SET @Pass = @Pass + 1
    END
    SELECT @ClassID = ProfileClassID FROM Profile WHERE ProfileID = @ProfileID
    EXEC sCLN_AddressBookGet @EntityID, @ProfileID, @ClassID, @ReturnMask, 0
END
GO

-- Sets an individual class of the individuals under a profile (e.g. contact individuals, 8, to
-- client individuals, 9); the caller counts the rows, so NOCOUNT stays off.
CREATE PROCEDURE sCLN_ProfConvertIndividuals
    @EntityID int,
    @ProfileID int,
    @FromClassType tinyint,
    @ToClassType tinyint,
    @EmployeeID int
AS
BEGIN
    UPDATE Profile SET ProfileClassID = @ToClassType, UpdatedBy = @EmployeeID, UpdatedTS = GETDATE()
    WHERE ParentProfileID = @ProfileID AND ProfileClassID = @FromClassType
END
GO

CREATE PROCEDURE sCLN_ProfLink
    @ProfileID int,
    @LinkClassID int,
    @Parent_ProfileID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    IF NOT EXISTS (SELECT 1 FROM ProfileLink WHERE ProfileID = @ProfileID AND Parent_ProfileID = @Parent_ProfileID)
        INSERT INTO ProfileLink (ProfileID, LinkClassID, Parent_ProfileID, AddedBy, AddedTS)
        VALUES (@ProfileID, @LinkClassID, @Parent_ProfileID, @EmployeeID, GETDATE())
END
GO

CREATE PROCEDURE sCLN_ProfUnLink
    @ProfileID int,
    @LinkClassID int,
    @Parent_ProfileID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM ProfileLink WHERE ProfileID = @ProfileID AND Parent_ProfileID = @Parent_ProfileID
END
GO

-- 1 when the profile may be deleted: nothing hangs on it (individuals, links, policies,
-- certificates, an employee, entity, branch or company). Only its link (@LinkInd) may always go.
CREATE PROCEDURE sCLN_ProfCanDelete
    @EntityID int,
    @ProfileID int,
    @LinkInd bit
AS
BEGIN
    SET NOCOUNT ON
    IF @LinkInd = 1
        OR NOT (EXISTS (SELECT 1 FROM Profile WHERE ParentProfileID = @ProfileID)
            OR EXISTS (SELECT 1 FROM ProfileLink WHERE ProfileID = @ProfileID OR Parent_ProfileID = @ProfileID)
            OR EXISTS (SELECT 1 FROM Policy WHERE Client_ProfileID = @ProfileID)
            OR EXISTS (SELECT 1 FROM Certificate WHERE ClientID = @ProfileID OR CertHolderID = @ProfileID)
            OR EXISTS (SELECT 1 FROM Employee WHERE ProfileID = @ProfileID)
            OR EXISTS (SELECT 1 FROM Entity WHERE ProfileID = @ProfileID)
            OR EXISTS (SELECT 1 FROM Branch WHERE ProfileID = @ProfileID)
            OR EXISTS (SELECT 1 FROM CompanyNAIC WHERE ProfileID = @ProfileID)
            OR EXISTS (SELECT 1 FROM CompanyGroup WHERE ProfileID = @ProfileID))
        SELECT 1
    ELSE
        SELECT 0
END
GO

-- The profiles attached to this one: its individuals and the profiles linked with it.
CREATE PROCEDURE sCLN_GetProfileAttached
    @EntityID int,
    @ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT ProfileID, ProfileType, FullName FROM vCLN_Profile WHERE ParentProfileID = @ProfileID
    UNION ALL
    SELECT P.ProfileID, P.ProfileType, P.FullName FROM ProfileLink L JOIN vCLN_Profile P ON P.ProfileID = L.ProfileID
    WHERE L.Parent_ProfileID = @ProfileID
    UNION ALL
    SELECT P.ProfileID, P.ProfileType, P.FullName FROM ProfileLink L JOIN vCLN_Profile P ON P.ProfileID = L.Parent_ProfileID
    WHERE L.ProfileID = @ProfileID
END
GO

-- A new code for a profile of the class: the next number no profile of the class holds.
CREATE PROCEDURE sCLN_CreateCompanyID
    @ClassType int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @N int
    SELECT @N = COUNT(*) + 1 FROM Profile WHERE ProfileClassID = @ClassType
    WHILE EXISTS (SELECT 1 FROM Profile WHERE ProfileClassID = @ClassType AND Code = CAST(@N AS varchar(20)))
        SET @N = @N + 1
    SELECT CAST(@N AS varchar(20)) AS Code
END
GO

-- A row when another profile of the class holds the code.
CREATE PROCEDURE sCLN_ValidateProfileID
    @ProfileID int,
    @Code varchar(20),
    @ClassType int
AS
BEGIN
    SET NOCOUNT ON
    SELECT ProfileID FROM Profile WHERE Code = @Code AND ProfileClassID = @ClassType AND ProfileID <> COALESCE(@ProfileID, 0)
END
GO

-- The ProfileTypeID of the description within the class, added when the class has none of that name.
CREATE PROCEDURE sCLN_ProfGetProfileType
    @Description varchar(50),
    @ProfileClassID int
AS
BEGIN
    SET NOCOUNT ON
    IF NOT EXISTS (SELECT 1 FROM ProfileType WHERE ProfileClassID = @ProfileClassID AND Description = @Description)
        INSERT INTO ProfileType (ProfileClassID, Description) VALUES (@ProfileClassID, @Description)
    SELECT ProfileTypeID FROM ProfileType WHERE ProfileClassID = @ProfileClassID AND Description = @Description
END
GO

-- ===== Profiles: reading =====

-- The profile rows of the address book: one profile, or (@ProfileID 0) every profile of the
-- class in the entity, under @Parent_ProfileID when given.
CREATE PROCEDURE sCLN_ProfProfileGet
    @EntityID int,
    @ProfileID int,
    @ClassType tinyint,
    @Parent_ProfileID int = 0
AS
BEGIN
    SET NOCOUNT ON
    SELECT P.ProfileID, P.ProfileClassID, P.ProfileTypeID, T.Description AS ProfileTypeDesc, P.ProfileType,
        P.ParentProfileID, P.EntityID, P.Code, P.Name, P.FName, P.MName, P.LName, P.FullName, P.Email, P.Web,
        P.Salutation, P.Title, P.DOB, P.TaxID, P.Relation, P.LicenseNo, P.Addr1, P.City, P.State, P.Zip,
        P.Phone, P.PhoneExt, P.CommentLogo,
        C.ClientTypeID, C.BranchID, C.Prod_EmployeeID, C.CSR_EmployeeID, C.Prospect, C.AccountNo, C.OpenDt
    FROM vCLN_Profile P
    LEFT JOIN ProfileType T ON T.ProfileTypeID = P.ProfileTypeID
    LEFT JOIN Client C ON C.ProfileID = P.ProfileID
    WHERE (P.ProfileID = @ProfileID
        OR (@ProfileID = 0 AND P.ProfileClassID = @ClassType AND (COALESCE(@EntityID, 0) = 0 OR P.EntityID = @EntityID OR P.EntityID IS NULL)
            AND (COALESCE(@Parent_ProfileID, 0) = 0 OR P.ParentProfileID = @Parent_ProfileID)))
    ORDER BY P.FullName
END
GO

CREATE PROCEDURE sCLN_GetAddress
    @EntityID int,
    @ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT AddressID, ProfileID, AddressTypeID, Addr1, Addr2, City, State, ZipCode, County, Description
    FROM Address WHERE ProfileID = @ProfileID ORDER BY AddressTypeID, AddressID
END
GO

-- The address book: the result sets the mask asks for (CClient's flags), in this order: 1 the
-- profiles (as sCLN_ProfProfileGet), 2 their addresses, 4 their phone, e-mail and web rows.
CREATE PROCEDURE sCLN_AddressBookGet
    @EntityID int,
    @ProfileID int,
    @ClassType tinyint,
    @Getflag int,
    @Parent_ProfileID int = 0
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Sel TABLE (ProfileID int)
    INSERT INTO @Sel (ProfileID)
    SELECT ProfileID FROM Profile
    WHERE ProfileID = @ProfileID
        OR (@ProfileID = 0 AND ProfileClassID = @ClassType AND (COALESCE(@EntityID, 0) = 0 OR EntityID = @EntityID OR EntityID IS NULL)
            AND (COALESCE(@Parent_ProfileID, 0) = 0 OR ParentProfileID = @Parent_ProfileID))
    IF @Getflag & 1 = 1
        EXEC sCLN_ProfProfileGet @EntityID, @ProfileID, @ClassType, @Parent_ProfileID
    IF @Getflag & 2 = 2
        SELECT AddressID, ProfileID, AddressTypeID, Addr1, Addr2, City, State, ZipCode, County, Description
        FROM Address WHERE ProfileID IN (SELECT ProfileID FROM @Sel) ORDER BY ProfileID, AddressTypeID, AddressID
    IF @Getflag & 4 = 4
        SELECT RollodexID, ProfileID, Type, Value, Ext, Description
        FROM vCLN_Rollodex WHERE ProfileID IN (SELECT ProfileID FROM @Sel) ORDER BY ProfileID, RollodexID
END
GO

-- The addresses a profile may share: those of its parent (or @ParentProfileID) and of the
-- parent's other profiles.
CREATE PROCEDURE sCLN_ProfSharedAddressListGet
    @EntityID int,
    @ProfileID int,
    @ParentProfileID int = 0
AS
BEGIN
    SET NOCOUNT ON
    IF COALESCE(@ParentProfileID, 0) = 0 SELECT @ParentProfileID = ParentProfileID FROM Profile WHERE ProfileID = @ProfileID
    SELECT A.AddressID, A.ProfileID, P.FullName, A.AddressTypeID, A.Addr1, A.Addr2, A.City, A.State, A.ZipCode, A.County, A.Description
    FROM Address A JOIN vCLN_Profile P ON P.ProfileID = A.ProfileID
    WHERE A.ProfileID <> @ProfileID AND (A.ProfileID = @ParentProfileID OR P.ParentProfileID = @ParentProfileID)
    ORDER BY A.ProfileID, A.AddressID
END
GO

CREATE PROCEDURE sCLN_ProfSharedPhoneListGet
    @EntityID int,
    @ProfileID int,
    @ParentProfileID int = 0
AS
BEGIN
    SET NOCOUNT ON
    IF COALESCE(@ParentProfileID, 0) = 0 SELECT @ParentProfileID = ParentProfileID FROM Profile WHERE ProfileID = @ProfileID
    SELECT R.RollodexID, R.ProfileID, P.FullName, R.Type, R.Value, R.Ext, R.Description
    FROM vCLN_Rollodex R JOIN vCLN_Profile P ON P.ProfileID = R.ProfileID
    WHERE R.ProfileID <> @ProfileID AND (R.ProfileID = @ParentProfileID OR P.ParentProfileID = @ParentProfileID)
    ORDER BY R.ProfileID, R.RollodexID
END
GO

CREATE PROCEDURE sCLN_GetSharedAddressList
    @EntityID int,
    @ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    EXEC sCLN_ProfSharedAddressListGet @EntityID, @ProfileID, 0
END
GO

CREATE PROCEDURE sCLN_ProfClientGet
    @EntityID int,
    @ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT C.ProfileID, C.ClientTypeID, C.OpenDt, C.CloseDt, C.AccountNo, C.UseGLAcct, C.ActPayTermsListID,
        C.ActInvMessageListID, C.Prod_EmployeeID, PR.FullName AS Producer, C.CSR_EmployeeID, CS.FullName AS CSR,
        C.BranchID, C.Prospect
    FROM Client C
    LEFT JOIN vSYS_Employee PR ON PR.EmployeeID = C.Prod_EmployeeID
    LEFT JOIN vSYS_Employee CS ON CS.EmployeeID = C.CSR_EmployeeID
    WHERE C.ProfileID = @ProfileID
END
GO

CREATE PROCEDURE sCLN_ProfGetEmployeeSettings
    @EntityID int,
    @ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT EmployeeID, UserName, ProfileID, EntityID, BranchID, Settings FROM Employee WHERE ProfileID = @ProfileID
END
GO

CREATE PROCEDURE sCLN_ProfSaveEmployeeSettings
    @EntityID int,
    @ProfileID int,
    @Settings varchar(max),
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE Employee SET Settings = @Settings WHERE ProfileID = @ProfileID
END
GO

CREATE PROCEDURE sCLN_GetProfileName
    @ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT ProfileID, ProfileClassID, ProfileType, Code, Name, FName, MName, LName, FullName
    FROM vCLN_Profile WHERE ProfileID = @ProfileID
END
GO

-- All the unique data fields with the profile's value of each.
CREATE PROCEDURE sCLN_GetUniqueDataList
    @EntityID int,
    @ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT F.UniqueDataFieldID, F.FieldName AS Description, U.ProfileUniqueDataID AS UniqueDataID, U.FieldValue AS Value
    FROM UniqueDataField F LEFT JOIN ProfileUniqueData U ON U.UniqueDataFieldID = F.UniqueDataFieldID AND U.ProfileID = @ProfileID
    WHERE F.EntityID = @EntityID
    ORDER BY F.SortOrder, F.FieldName
END
GO

-- The profile's unique data values.
CREATE PROCEDURE sCLN_GetUniqueData
    @EntityID int,
    @ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT U.ProfileUniqueDataID AS UniqueDataID, U.ProfileID, U.UniqueDataFieldID, F.FieldName AS Description, U.FieldValue AS Value
    FROM ProfileUniqueData U JOIN UniqueDataField F ON F.UniqueDataFieldID = U.UniqueDataFieldID
    WHERE U.ProfileID = @ProfileID ORDER BY F.SortOrder, F.FieldName
END
GO

-- ===== Comments =====

CREATE PROCEDURE sCLN_GetComment
    @EntityID int,
    @ItemID int,
    @ItemType varchar(2)
AS
BEGIN
    SET NOCOUNT ON
    SELECT C.CommentID, C.ItemID, C.ItemType, C.ItemType AS CommentType, C.Comments, C.AutoOpen, 1 AS CommentLogo,
        C.UpdatedTS, E.FullName AS UpdatedBy
    FROM Comment C LEFT JOIN vSYS_Employee E ON E.EmployeeID = C.UpdatedBy
    WHERE C.ItemID = @ItemID AND C.ItemType = @ItemType
END
GO

-- Sets the comment of an item; an empty comment removes it.
CREATE PROCEDURE sCLN_ModComment
    @EntityID int,
    @ItemID int,
    @ItemType char(2),
    @Comment varchar(4000),
    @EmployeeID int,
    @AutoOpen int
AS
BEGIN
    SET NOCOUNT ON
    SET @ItemType = RTRIM(@ItemType)
    IF COALESCE(@Comment, '') = ''
        DELETE FROM Comment WHERE ItemID = @ItemID AND ItemType = @ItemType
    ELSE IF EXISTS (SELECT 1 FROM Comment WHERE ItemID = @ItemID AND ItemType = @ItemType)
        UPDATE Comment SET Comments = @Comment, AutoOpen = @AutoOpen, UpdatedBy = @EmployeeID, UpdatedTS = GETDATE()
        WHERE ItemID = @ItemID AND ItemType = @ItemType
    ELSE
        INSERT INTO Comment (ItemID, ItemType, Comments, AutoOpen, UpdatedBy, UpdatedTS)
        VALUES (@ItemID, @ItemType, @Comment, @AutoOpen, @EmployeeID, GETDATE())
END
GO

CREATE PROCEDURE sCLN_SaveComment
    @EntityID int,
    @ItemID int,
    @ItemType char(2),
    @Comment varchar(4000),
    @EmployeeID int,
    @AutoOpen int
AS
BEGIN
    SET NOCOUNT ON
    EXEC sCLN_ModComment @EntityID, @ItemID, @ItemType, @Comment, @EmployeeID, @AutoOpen
END
GO

-- The comments of a profile and of what hangs on it: its individuals, and a client's policies
-- and claims.
CREATE PROCEDURE sCLN_GetCommentList
    @EntityID int,
    @ProfileID int,
    @ProfileType varchar(2),
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT C.CommentID, C.ItemID, C.ItemType AS CommentType, C.Comments, C.AutoOpen, C.UpdatedTS, P.FullName AS ItemName
    FROM Comment C JOIN vCLN_Profile P ON P.ProfileID = C.ItemID AND P.ProfileType = C.ItemType
    WHERE P.ProfileID = @ProfileID OR P.ParentProfileID = @ProfileID
    UNION ALL
    SELECT C.CommentID, C.ItemID, C.ItemType, C.Comments, C.AutoOpen, C.UpdatedTS, PO.PolicyNo
    FROM Comment C JOIN Policy PO ON PO.PolicyID = C.ItemID
    WHERE C.ItemType = 'P' AND PO.Client_ProfileID = @ProfileID
    UNION ALL
    SELECT C.CommentID, C.ItemID, C.ItemType, C.Comments, C.AutoOpen, C.UpdatedTS, CL.ClaimCode
    FROM Comment C JOIN vCLN_Claim CL ON CL.PolClaimID = C.ItemID
    WHERE C.ItemType = 'L' AND CL.ProfileID = @ProfileID
END
GO

-- ===== Clients: reading =====

-- A client: 1 the client with its branch, 2 its account (producer, CSR, type, since), 3 its
-- pending notes, 4 its claims, 5 its policies, 6 its phone, e-mail and web rows, 7 its
-- individuals, 8 the profiles cross-referenced with it.
CREATE PROCEDURE sCLN_GetClient
    @EntityID int,
    @ProfileID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT P.ProfileID, P.ProfileType, P.Code, P.FullName, P.Name, P.FName, P.MName, P.LName, P.Addr1, P.Addr2,
        P.City, P.State, P.Zip, P.Phone, P.PhoneExt, P.Fax, P.FaxExt, P.Web, P.Email, P.CommentLogo, P.TaxID,
        C.BranchID, B.FullName AS BranchName, DV.Description AS DivisionName, DP.Description AS DepartmentName
    FROM vCLN_Profile P
    LEFT JOIN Client C ON C.ProfileID = P.ProfileID
    LEFT JOIN Branch BR ON BR.BranchID = C.BranchID
    LEFT JOIN vCLN_Profile B ON B.ProfileID = BR.ProfileID
    LEFT JOIN Division DV ON DV.DivisionID = C.DivisionID
    LEFT JOIN Department DP ON DP.DepartmentID = C.DepartmentID
    WHERE P.ProfileID = @ProfileID

    SELECT C.ProfileID, PR.FullName AS Producer, CS.FullName AS CSR, C.ClientTypeID AS ClientType,
        CASE WHEN C.Prospect = 1 THEN 'Prospect' ELSE 'Client' END AS ClientStatus, C.OpenDt AS ClientSince,
        C.AccountNo
    FROM Client C
    LEFT JOIN vSYS_Employee PR ON PR.EmployeeID = C.Prod_EmployeeID
    LEFT JOIN vSYS_Employee CS ON CS.EmployeeID = C.CSR_EmployeeID
    WHERE C.ProfileID = @ProfileID

    SELECT 'Notes' AS Notes, NoteID, NoteType, RefType, RefID, NoteTitle, ReminderDate, LastUpdated, RefDisplayName, AssignedTo
    FROM vCLN_Note WHERE OwnerID = @ProfileID ORDER BY ReminderDate

    SELECT PolClaimID, ClaimCode, Status, LossDt, PolicyID, PolicyNo, ProfileID, CommentLogo
    FROM vCLN_Claim WHERE ProfileID = @ProfileID ORDER BY LossDt DESC

    SELECT PolicyID, PolicyNo, Premium, EffDt, ExpDt, LOBCode, POLDescription, NAICCode, CompanyName, Producer, CSR,
        ProfileID, CommentLogo, Status, CompanyLogo, '' AS Display
    FROM vCLN_Policy WHERE ProfileID = @ProfileID ORDER BY EffDt DESC

    SELECT RollodexID, ProfileID, Type, Value, Ext, Description FROM vCLN_Rollodex WHERE ProfileID = @ProfileID ORDER BY RollodexID

    SELECT ProfileID, FullName, ProfileType, CommentLogo, OwnerID, Phone, PhoneExt, Email, Title, Relation
    FROM vCLN_Profile WHERE ParentProfileID = @ProfileID ORDER BY FullName

    SELECT R.ProfileID, L.LinkClassID AS RelationID, R.FullName AS ClientRefName, R.Addr1 AS ClientRefAddr1,
        R.Addr2 AS ClientRefAddr2, R.City AS ClientRefCity, R.State AS ClientRefState, R.Zip AS ClientRefZIP,
        R.Phone AS ClientRefPhone, R.Email AS ClientRefEMail,
        (SELECT COUNT(*) FROM ProfileLink X WHERE X.ProfileID = R.ProfileID OR X.Parent_ProfileID = R.ProfileID) AS ReferenceCount
    FROM ProfileLink L JOIN vCLN_Profile R ON R.ProfileID = CASE WHEN L.ProfileID = @ProfileID THEN L.Parent_ProfileID ELSE L.ProfileID END
    WHERE L.ProfileID = @ProfileID OR L.Parent_ProfileID = @ProfileID
END
GO

-- A contact ('K'), company ('G') or individual ('I'): 1 the profile; for an individual 2 its
-- phone, e-mail and web rows; else 2 the profiles under it, 3 its phone, e-mail and web rows,
-- 4 its notes, 5 its company contracts.
CREATE PROCEDURE sCLN_GetContactSummary
    @EntityID int,
    @ProfileID int,
    @ProfileType varchar(2)
AS
BEGIN
    SET NOCOUNT ON
    SELECT ProfileID, ProfileType, Code, FullName, Addr1, Addr2, City, State, Zip, Phone, PhoneExt, Fax, FaxExt,
        Web, Email, CommentLogo, OwnerID, Salutation, Title, DOB, TaxID, Relation, LicenseNo
    FROM vCLN_Profile WHERE ProfileID = @ProfileID
    IF @ProfileType <> 'I'
        SELECT ProfileID, FullName, ProfileType, CommentLogo, OwnerID, Phone, PhoneExt, Email, Title, Relation
        FROM vCLN_Profile WHERE ParentProfileID = @ProfileID ORDER BY FullName
    SELECT RollodexID, ProfileID, Type, Value, Ext, Description FROM vCLN_Rollodex WHERE ProfileID = @ProfileID ORDER BY RollodexID
    IF @ProfileType <> 'I'
    BEGIN
        SELECT 'Notes' AS Notes, NoteID, NoteType, RefType, RefID, NoteTitle, ReminderDate, LastUpdated, RefDisplayName, AssignedTo
        FROM vCLN_Note WHERE OwnerID = @ProfileID ORDER BY ReminderDate
        SELECT CompanyContractID, Group_ProfileID AS ProfileID, ContractNo, SubCode FROM CompanyContract WHERE Group_ProfileID = @ProfileID
    END
END
GO

-- An individual (or sub-contact) with its personal details; 2 its phone, e-mail and web rows.
CREATE PROCEDURE sCLN_GetIndividual
    @EntityID int,
    @ProfileID int,
    @ProfileType varchar(2),
    @OwnerID int = 0
AS
BEGIN
    SET NOCOUNT ON
    SELECT ProfileID, ProfileType, Code, FullName, FName, MName, LName, Addr1, Addr2, City, State, Zip, Phone, PhoneExt,
        Fax, FaxExt, Web, Email, CommentLogo, COALESCE(NULLIF(@OwnerID, 0), OwnerID) AS OwnerID, Salutation, Title,
        DOB, TaxID, Relation, LicenseNo
    FROM vCLN_Profile WHERE ProfileID = @ProfileID
    SELECT RollodexID, ProfileID, Type, Value, Ext, Description FROM vCLN_Rollodex WHERE ProfileID = @ProfileID ORDER BY RollodexID
END
GO

CREATE PROCEDURE sCLN_GetSubContact
    @EntityID int,
    @ProfileID int,
    @ClassType varchar(2),
    @OwnerID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT ProfileID, ProfileType, FullName, Addr1, Addr2, City, State, Zip, Phone, PhoneExt, Fax, FaxExt, Web, Email,
        CommentLogo, COALESCE(NULLIF(@OwnerID, 0), OwnerID) AS OwnerID, Title, Relation
    FROM vCLN_Profile WHERE ProfileID = @ProfileID
END
GO

-- The individuals (classes 3, 8, 9) under a profile.
CREATE PROCEDURE sCLN_GetIndividualList
    @EntityID int,
    @ProfileID int,
    @ProfileType varchar(2)
AS
BEGIN
    SET NOCOUNT ON
    SELECT ProfileID, FullName, FName, MName, LName, ProfileType, CommentLogo, OwnerID, Phone, PhoneExt, Email, Title,
        Relation, DOB, TaxID, LicenseNo
    FROM vCLN_Profile WHERE ParentProfileID = @ProfileID AND ProfileClassID IN (3, 8, 9) ORDER BY FullName
END
GO

-- The sub-contacts (class 14) under a profile.
CREATE PROCEDURE sCLN_GetSubContactList
    @EntityID int,
    @ProfileID int,
    @ProfileType varchar(2)
AS
BEGIN
    SET NOCOUNT ON
    SELECT ProfileID, FullName, ProfileType, CommentLogo, OwnerID, Phone, PhoneExt, Email, Title, Relation
    FROM vCLN_Profile WHERE ParentProfileID = @ProfileID AND ProfileClassID = 14 ORDER BY FullName
END
GO

CREATE PROCEDURE sCLN_GetPolicyList
    @EntityID int,
    @ProfileID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT PolicyID, PolicyNo, POLState, EffDt, ExpDt, Premium, LOBCode, POLDescription, NAICCode, CompanyName,
        Prod_EmployeeID, Producer, CSR_EmployeeID, CSR, ProfileID, CommentLogo
    FROM vCLN_Policy WHERE ProfileID = @ProfileID ORDER BY EffDt DESC
END
GO

CREATE PROCEDURE sCLN_GetPolicy
    @EntityID int,
    @PolicyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT P.PolicyID, P.PolicyNo, P.POLState, P.EffDt, P.ExpDt, P.Premium, P.LOBCode, P.POLDescription, P.NAICCode,
        P.CompanyName, P.Prod_EmployeeID, P.Producer, P.CSR_EmployeeID, P.CSR, P.ProfileID, C.FullName AS ClientName,
        P.CommentLogo
    FROM vCLN_Policy P LEFT JOIN vCLN_Profile C ON C.ProfileID = P.ProfileID
    WHERE P.PolicyID = @PolicyID
END
GO

CREATE PROCEDURE sCLN_GetClaimList
    @EntityID int,
    @ProfileID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT PolClaimID, ClaimCode, Status, LossDt, LossDesc, ReportDt, PolicyID, PolicyNo, LOBCode, ProfileID, CommentLogo
    FROM vCLN_Claim WHERE ProfileID = @ProfileID ORDER BY LossDt DESC
END
GO

CREATE PROCEDURE sCLN_GetClaim
    @EntityID int,
    @ClaimID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT C.PolClaimID, C.ClaimCode, C.Status, C.LossDt, C.LossDesc, C.ReportDt, C.PolicyID, C.PolicyNo, C.EffDt,
        C.LOBCode, C.ProfileID, C.CommentLogo, M.Comments
    FROM vCLN_Claim C LEFT JOIN Comment M ON M.ItemID = C.PolClaimID AND M.ItemType = 'L'
    WHERE C.PolClaimID = @ClaimID
END
GO

-- The claims a contact is involved in.
CREATE PROCEDURE sCLN_LoadContactInvolvedClaims
    @EntityID int,
    @Contact_ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT C.PolClaimID, C.ClaimCode, C.Status, C.LossDt, C.PolicyID, C.PolicyNo, C.ProfileID, P.FullName AS ClientName,
        X.ContactType AS Role
    FROM PolClaimContact X JOIN vCLN_Claim C ON C.PolClaimID = X.PolClaimID
    LEFT JOIN vCLN_Profile P ON P.ProfileID = C.ProfileID
    WHERE X.Contact_ProfileID = @Contact_ProfileID
    ORDER BY C.LossDt DESC
END
GO

-- The client's overview from @StartDt on: 1 the notes of the client, its policies ('P') and
-- claims ('L'), 2 its policies, 3 its claims.
CREATE PROCEDURE sCln_GetSnapshot
    @EntityID int,
    @ProfileID int,
    @StartDt datetime,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT 'Notes' AS Notes, NoteID, NoteType, RefType, RefID, NoteTitle, ReminderDate, LastUpdated, RefDisplayName, AssignedTo,
        'Note' AS EditorType
    FROM vCLN_Note WHERE OwnerID = @ProfileID AND (@StartDt IS NULL OR LastUpdated >= @StartDt) ORDER BY LastUpdated DESC
    SELECT PolicyID, PolicyNo, Premium, EffDt, ExpDt, LOBCode, POLDescription, NAICCode, CompanyName, Producer, CSR,
        ProfileID, CommentLogo, Status, CompanyLogo, '' AS Display
    FROM vCLN_Policy WHERE ProfileID = @ProfileID ORDER BY EffDt DESC
    SELECT PolClaimID, ClaimCode, Status, LossDt, PolicyID, PolicyNo, ProfileID, CommentLogo
    FROM vCLN_Claim WHERE ProfileID = @ProfileID AND (@StartDt IS NULL OR LossDt IS NULL OR LossDt >= @StartDt) ORDER BY LossDt DESC
END
GO

-- The documents filed on a profile (@RefID): on a client also those of its policies and claims;
-- hidden ones only with @ShowHidden, within the dates and the category (0 = any).
CREATE PROCEDURE sCLN_GetDocumentList
    @EntityID int,
    @ProfileType varchar(2),
    @RefID int,
    @StartDt datetime,
    @EndDt datetime,
    @ShowHidden bit,
    @TFCategoryID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT D.TFDocumentID, D.OwnerID, D.ObjectType, D.ObjectTypeID, D.FileName, D.DocDesc, D.TFCategoryID, V.FolderDt,
        D.LastUpdatedDt, D.HideInd, COALESCE(PO.PolicyNo, CL.PolicyNo) AS PolicyNo, CL.ClaimCode
    FROM TFDocument D
    LEFT JOIN vTF_Document V ON V.TFItemID = D.Curr_TFItemID
    LEFT JOIN Policy PO ON D.ObjectType IN (3, 12) AND PO.PolicyID = D.ObjectTypeID
    LEFT JOIN vCLN_Claim CL ON D.ObjectType IN (2, 13) AND CL.PolClaimID = D.ObjectTypeID
    WHERE D.OwnerID = @RefID AND (@ProfileType = 'C' OR D.ObjectType IN (0, 1, 8, 11, 14))
      AND (@ShowHidden = 1 OR D.HideInd = 0)
      AND (@StartDt IS NULL OR V.FolderDt >= @StartDt)
      AND (@EndDt IS NULL OR V.FolderDt <= @EndDt)
      AND (COALESCE(@TFCategoryID, 0) = 0 OR D.TFCategoryID = @TFCategoryID)
    ORDER BY V.FolderDt DESC
END
GO

CREATE PROCEDURE sCLN_SaveDocumentDescription
    @EntityID int,
    @EmployeeID int,
    @ProfileID int,
    @TFDocumentID int,
    @Description varchar(255)
AS
BEGIN
    SET NOCOUNT ON
    UPDATE TFDocument SET DocDesc = @Description, LastUpdatedDt = GETUTCDATE(), LastUpdatedBy_EmployeeID = @EmployeeID
    WHERE TFDocumentID = @TFDocumentID
    SELECT @@ROWCOUNT
END
GO

-- Hides or shows documents: @GridData holds "TFDocumentID~HideInd" rows split by '|'; answers
-- the number of documents set.
CREATE PROCEDURE sCLN_SaveDocumentHideInd
    @EntityID int,
    @EmployeeID int,
    @ProfileID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Data varchar(max), @Row varchar(max), @N int, @Count int
    SET @Data = @GridData
    SET @Count = 0
    SET @N = 1
    SET @Row = dbo.fCLN_Item(@Data, '|', 1)
    WHILE @Row IS NOT NULL
    BEGIN
        IF @Row <> ''
        BEGIN
            UPDATE TFDocument SET HideInd = CAST(dbo.fCLN_Item(@Row, '~', 2) AS int), LastUpdatedDt = GETUTCDATE(), LastUpdatedBy_EmployeeID = @EmployeeID
            WHERE TFDocumentID = CAST(dbo.fCLN_Item(@Row, '~', 1) AS int)
            SET @Count = @Count + @@ROWCOUNT
        END
        SET @N = @N + 1
        SET @Row = dbo.fCLN_Item(@Data, '|', @N)
    END
    SELECT @Count
END
GO

-- The history kept on a profile: what was moved to or from it or deleted, of one kind
-- (@RefType a class code, 'P' policy, 'L' claim, 'N' note, 'D' document; '' = all) in the dates.
CREATE PROCEDURE sHIST_GetHistory
    @ProfileID int,
    @RefType varchar(50),
    @StartDate datetime,
    @EndDate datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT H.HistoryID, H.ObjectID, H.ObjectTypeID,
        CASE H.ObjectTypeID WHEN 1 THEN 'C' WHEN 2 THEN 'I' WHEN 16 THEN 'P' WHEN 5 THEN 'L' WHEN 18 THEN 'N' WHEN 6 THEN 'D' WHEN 17 THEN 'K' ELSE 'O' END AS RefType,
        H.DestObjectID, H.DestObjectTypeID, H.Description, H.EmployeeID, E.FullName AS EmployeeName, H.HistoryTS
    FROM History H LEFT JOIN vSYS_Employee E ON E.EmployeeID = H.EmployeeID
    WHERE H.ProfileID = @ProfileID
      AND (COALESCE(@RefType, '') = '' OR @RefType = CASE H.ObjectTypeID WHEN 1 THEN 'C' WHEN 2 THEN 'I' WHEN 16 THEN 'P' WHEN 5 THEN 'L' WHEN 18 THEN 'N' WHEN 6 THEN 'D' WHEN 17 THEN 'K' ELSE 'O' END)
      AND (@StartDate IS NULL OR H.HistoryTS >= @StartDate)
      AND (@EndDate IS NULL OR H.HistoryTS < DATEADD(day, 1, @EndDate))
    ORDER BY H.HistoryTS DESC
END
GO

-- The profiles linked with this one (of the link class, 0 = any).
CREATE PROCEDURE sCLN_ProfLinksGet
    @EntityID int,
    @ProfileID int,
    @ClassType tinyint,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT L.ProfileLinkID, L.LinkClassID, R.ProfileID, R.ProfileType, R.FullName, R.Addr1, R.City, R.State, R.Zip,
        R.Phone, R.Email, CASE WHEN L.ProfileID = @ProfileID THEN 1 ELSE 0 END AS IsChild
    FROM ProfileLink L JOIN vCLN_Profile R ON R.ProfileID = CASE WHEN L.ProfileID = @ProfileID THEN L.Parent_ProfileID ELSE L.ProfileID END
    WHERE (L.ProfileID = @ProfileID OR L.Parent_ProfileID = @ProfileID)
      AND (COALESCE(@ClassType, 0) = 0 OR L.LinkClassID = @ClassType)
    ORDER BY R.FullName
END
GO

-- The e-mail addresses (main and further ones) of the profiles of a class code (@EmailClassType,
-- '' = any) and profile type (@EmailClassTypeID, 0 = any); with @IsCertificate of certificate holders only.
CREATE PROCEDURE sCLN_GetEmailByType
    @EntityID int,
    @EmailClassType varchar(50),
    @EmailClassTypeID int,
    @IsCertificate bit
AS
BEGIN
    SET NOCOUNT ON
    SELECT P.ProfileID, P.ProfileType, P.FullName, 'Main' AS Type, P.Email
    FROM vCLN_Profile P
    WHERE P.Email IS NOT NULL
      AND (COALESCE(@EmailClassType, '') = '' OR P.ProfileType = @EmailClassType)
      AND (COALESCE(@EmailClassTypeID, 0) = 0 OR P.ProfileTypeID = @EmailClassTypeID)
      AND (COALESCE(@EntityID, 0) = 0 OR P.EntityID = @EntityID OR P.EntityID IS NULL)
      AND (@IsCertificate = 0 OR EXISTS (SELECT 1 FROM Certificate C WHERE C.CertHolderID = P.ProfileID))
    UNION ALL
    SELECT P.ProfileID, P.ProfileType, P.FullName, R.Type, R.Value
    FROM vCLN_Rollodex R JOIN vCLN_Profile P ON P.ProfileID = R.ProfileID
    WHERE R.Type LIKE '%mail%'
      AND (COALESCE(@EmailClassType, '') = '' OR P.ProfileType = @EmailClassType)
      AND (COALESCE(@EmailClassTypeID, 0) = 0 OR P.ProfileTypeID = @EmailClassTypeID)
      AND (COALESCE(@EntityID, 0) = 0 OR P.EntityID = @EntityID OR P.EntityID IS NULL)
      AND (@IsCertificate = 0 OR EXISTS (SELECT 1 FROM Certificate C WHERE C.CertHolderID = P.ProfileID))
END
GO

CREATE PROCEDURE sCLN_GetCityState
    @ZipCode varchar(5)
AS
BEGIN
    SET NOCOUNT ON
    SELECT ZipCode, City, State, County FROM ZipCode WHERE ZipCode = @ZipCode
END
GO

-- The profiles of a comma-separated ID list as the letter editor merges them.
CREATE PROCEDURE sLE_Profile_Get
    @EntityID int,
    @ProfileType char(2),
    @IDList text
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @List varchar(max)
    SET @List = ',' + REPLACE(CAST(@IDList AS varchar(max)), ' ', '') + ','
    SELECT ProfileID, ProfileType, Code, FullName, Salutation, FName, MName, LName, Title, Addr1, Addr2, City, State, Zip,
        County, Phone, PhoneExt, Fax, Email, Web
    FROM vCLN_Profile WHERE @List LIKE '%,' + CAST(ProfileID AS varchar(12)) + ',%'
    ORDER BY FullName
END
GO

-- Mailing label addresses of a comma-separated profile list: of the first preferred address
-- type the profile has (@UserPref1, 2, 3), else its first address.
CREATE PROCEDURE sSYS_SelMailingLabelAddressInfo
    @EntityID int,
    @ProfileIDList text,
    @UserPref1 int,
    @UserPref2 int,
    @UserPref3 int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @List varchar(max)
    SET @List = ',' + REPLACE(CAST(@ProfileIDList AS varchar(max)), ' ', '') + ','
    SELECT P.ProfileID, P.FullName, P.Salutation, A.AddressTypeID, A.Addr1, A.Addr2, A.City, A.State, A.ZipCode
    FROM vCLN_Profile P
    LEFT JOIN Address A ON A.AddressID = (SELECT TOP 1 X.AddressID FROM Address X WHERE X.ProfileID = P.ProfileID
        ORDER BY CASE X.AddressTypeID WHEN @UserPref1 THEN 1 WHEN @UserPref2 THEN 2 WHEN @UserPref3 THEN 3 ELSE 4 END, X.AddressTypeID, X.AddressID)
    WHERE @List LIKE '%,' + CAST(P.ProfileID AS varchar(12)) + ',%'
    ORDER BY P.FullName
END
GO

-- The owner (client or parent profile) and reference (policy) of an ID of a kind: a profile
-- class code, 'P' policy, 'L' claim, 'N' note or 'D' document.
CREATE PROCEDURE sSYS_GetOwnerRefID
    @EntityID int,
    @ID int,
    @IDType varchar(2),
    @OwnerID int OUTPUT,
    @RefID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @OwnerID = NULL
    SET @RefID = NULL
    IF @IDType = 'P'
        SELECT @OwnerID = Client_ProfileID, @RefID = PolicyID FROM Policy WHERE PolicyID = @ID
    ELSE IF @IDType = 'L'
        SELECT @OwnerID = ProfileID, @RefID = PolicyID FROM vCLN_Claim WHERE PolClaimID = @ID
    ELSE IF @IDType = 'N'
        SELECT @OwnerID = OwnerID, @RefID = RefID FROM Note WHERE NoteID = @ID
    ELSE IF @IDType = 'D'
        SELECT @OwnerID = OwnerID, @RefID = TFDocumentID FROM TFDocument WHERE TFDocumentID = @ID
    ELSE
        SELECT @OwnerID = COALESCE(ParentProfileID, ProfileID), @RefID = ProfileID FROM Profile WHERE ProfileID = @ID
END
GO

-- ===== Clients: attachments and delete =====

-- @ClientDelete 1 when nothing is attached to the client (policies, certificates, notes,
-- documents), else 0.
CREATE PROCEDURE sPOL_CheckClientHasAttachments
    @ClientID int,
    @ClientDelete bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    IF EXISTS (SELECT 1 FROM Policy WHERE Client_ProfileID = @ClientID)
        OR EXISTS (SELECT 1 FROM Certificate WHERE ClientID = @ClientID)
        OR EXISTS (SELECT 1 FROM Note WHERE OwnerID = @ClientID)
        OR EXISTS (SELECT 1 FROM TFDocument WHERE OwnerID = @ClientID AND ObjectType IN (0, 11))
        SET @ClientDelete = 0
    ELSE
        SET @ClientDelete = 1
END
GO

-- What is attached to the client: policies (16), certificates, notes (18) and documents (6).
CREATE PROCEDURE sPOL_GetClientAttachments
    @ClientId int
AS
BEGIN
    SET NOCOUNT ON
    SELECT 16 AS ObjectTypeID, PolicyID AS ObjectID, PolicyNo AS Description FROM Policy WHERE Client_ProfileID = @ClientId
    UNION ALL
    SELECT 0, CertificateID, Description FROM Certificate WHERE ClientID = @ClientId
    UNION ALL
    SELECT 18, NoteID, SubTitle FROM Note WHERE OwnerID = @ClientId
    UNION ALL
    SELECT 6, TFDocumentID, DocDesc FROM TFDocument WHERE OwnerID = @ClientId AND ObjectType IN (0, 11)
END
GO

-- Deletes a client with its individuals, addresses, phones and settings; the history keeps who.
CREATE PROCEDURE sPOL_DeleteClient
    @ClientID int,
    @LastUpdatedBy smallint
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Name varchar(100)
    SELECT @Name = FullName FROM vCLN_Profile WHERE ProfileID = @ClientID
    EXEC sCLN_ProfProfileDelete 0, @ClientID, @LastUpdatedBy
    INSERT INTO History (ProfileID, ObjectID, ObjectTypeID, DestObjectID, DestObjectTypeID, Description, EmployeeID, HistoryTS)
    VALUES (@ClientID, @ClientID, 1, 0, 0, 'Client ' + COALESCE(@Name, '') + ' deleted', @LastUpdatedBy, GETDATE())
END
GO

-- ===== Certificates =====

CREATE PROCEDURE sCERT_GetCertificates
    @ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT C.CertificateID, C.ClientID, C.CertHolderID, H.FullName AS CertHolderName, C.CertificateFormID, F.FormName,
        C.Policies, C.PolicyIDs, C.IssueDate, C.Description, C.DateAdded, C.AddedBy, C.TFDocumentID,
        C.CertHolderDisplayAddress, C.Retired
    FROM Certificate C
    LEFT JOIN vCLN_Profile H ON H.ProfileID = C.CertHolderID
    LEFT JOIN CertificateForm F ON F.CertificateFormID = C.CertificateFormID
    WHERE C.ClientID = @ProfileID
    ORDER BY C.DateAdded DESC
END
GO

-- Adds (@CertificateID 0) or changes a certificate and answers its ID; @IsDelete retires it.
CREATE PROCEDURE sCERT_SaveCertificate
    @CertificateID int,
    @ClientID int,
    @CertHolderID int,
    @Policies varchar(500),
    @CertificateFormID int,
    @DescriptionOfOperation varchar(5000),
    @IssueDate datetime,
    @CancellationDays int,
    @AdditionalInsured bit,
    @SpecialFields varchar(4000),
    @Description varchar(500),
    @DateAdded datetime,
    @AddedBy varchar(50),
    @TFDocumentID int,
    @CertHolderDisplayAddress varchar(64),
    @CertHolderFullAddress varchar(250),
    @PolicyIDs varchar(500),
    @IsDelete bit,
    @ContactName varchar(200),
    @SignatureID varchar(200),
    @Signature_TFDocumentID varchar(200),
    @Contact_EmployeeID varchar(100),
    @Attention varchar(60)
AS
BEGIN
    SET NOCOUNT ON
    IF @IsDelete = 1
        UPDATE Certificate SET Retired = 1 WHERE CertificateID = @CertificateID
    ELSE IF COALESCE(@CertificateID, 0) = 0
    BEGIN
        INSERT INTO Certificate (ClientID, CertHolderID, Policies, CertificateFormID, DescriptionOfOperation, IssueDate,
            CancellationDays, AdditionalInsured, SpecialFields, Description, DateAdded, AddedBy, TFDocumentID,
            CertHolderDisplayAddress, CertHolderFullAddress, PolicyIDs, ContactName, SignatureID, Signature_TFDocumentID,
            Contact_EmployeeID, Attention)
        VALUES (@ClientID, NULLIF(@CertHolderID, 0), @Policies, NULLIF(@CertificateFormID, 0), @DescriptionOfOperation, @IssueDate,
            @CancellationDays, @AdditionalInsured, @SpecialFields, @Description, COALESCE(@DateAdded, GETDATE()), @AddedBy,
            @TFDocumentID, @CertHolderDisplayAddress, @CertHolderFullAddress, @PolicyIDs, @ContactName, @SignatureID,
            CAST(NULLIF(@Signature_TFDocumentID, '') AS int), CAST(NULLIF(@Contact_EmployeeID, '') AS int), @Attention)
        SET @CertificateID = SCOPE_IDENTITY()
    END
    ELSE
        UPDATE Certificate SET ClientID = @ClientID, CertHolderID = NULLIF(@CertHolderID, 0), Policies = @Policies,
            CertificateFormID = NULLIF(@CertificateFormID, 0), DescriptionOfOperation = @DescriptionOfOperation,
            IssueDate = @IssueDate, CancellationDays = @CancellationDays, AdditionalInsured = @AdditionalInsured,
            SpecialFields = @SpecialFields, Description = @Description, DateAdded = COALESCE(@DateAdded, DateAdded),
            AddedBy = @AddedBy, TFDocumentID = COALESCE(@TFDocumentID, TFDocumentID),
            CertHolderDisplayAddress = @CertHolderDisplayAddress, CertHolderFullAddress = @CertHolderFullAddress,
            PolicyIDs = @PolicyIDs, ContactName = @ContactName, SignatureID = @SignatureID,
            Signature_TFDocumentID = CAST(NULLIF(@Signature_TFDocumentID, '') AS int),
            Contact_EmployeeID = CAST(NULLIF(@Contact_EmployeeID, '') AS int), Attention = @Attention
        WHERE CertificateID = @CertificateID
    SELECT @CertificateID AS CertificateID
END
GO

-- A certificate with its client and holder, or (@IsTemplate) the template form.
CREATE PROCEDURE sPOL_GetCertificateInfo
    @CertificateID int,
    @IsTemplate bit
AS
BEGIN
    SET NOCOUNT ON
    IF @IsTemplate = 1
        SELECT CertificateFormID, FormName, ClientID, TFDocumentID, XSetHeaderID, CAST(1 AS bit) AS Template
        FROM CertificateForm WHERE CertificateFormID = @CertificateID
    ELSE
        SELECT C.*, F.FormName, CL.FullName AS ClientName, H.FullName AS CertHolderName
        FROM Certificate C
        LEFT JOIN CertificateForm F ON F.CertificateFormID = C.CertificateFormID
        LEFT JOIN vCLN_Profile CL ON CL.ProfileID = C.ClientID
        LEFT JOIN vCLN_Profile H ON H.ProfileID = C.CertHolderID
        WHERE C.CertificateID = @CertificateID
END
GO

-- The first automobile policy (line of business code AUTO...) of the certificate's policies, or 0.
CREATE PROCEDURE sCERT_GetAUTOPolicyIDFromCertificate
    @CertificateID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @List varchar(600)
    SELECT @List = ',' + REPLACE(COALESCE(PolicyIDs, ''), ' ', '') + ',' FROM Certificate WHERE CertificateID = @CertificateID
    SELECT COALESCE((SELECT MIN(P.PolicyID) FROM Policy P JOIN PolLOB L ON L.PolLOBID = P.PolLOBID
        WHERE L.LOBCd LIKE 'AUTO%' AND @List LIKE '%,' + CAST(P.PolicyID AS varchar(12)) + ',%'), 0) AS PolicyID
END
GO

-- What a certificate form prints: the certificate, its client, holder, the agency (the
-- enterprise's profile with @Enterprise, else the client's entity's) and the chosen XSet items;
-- with @Template the template form and its client.
CREATE PROCEDURE sFORM_GetCertificateInfo
    @CertificateID int,
    @Enterprise bit,
    @Template bit,
    @XSetVehicleID int,
    @XSetVehicleHeaderID int,
    @XSetLocationIDs varchar(100),
    @XSetSubLocationIDs varchar(100)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @ClientID int, @AgencyProfileID int
    IF @Template = 1
        SELECT @ClientID = ClientID FROM CertificateForm WHERE CertificateFormID = @CertificateID
    ELSE
        SELECT @ClientID = ClientID FROM Certificate WHERE CertificateID = @CertificateID
    IF @Enterprise = 1
        SELECT @AgencyProfileID = MIN(ProfileID) FROM Enterprise
    ELSE
        SELECT @AgencyProfileID = E.ProfileID FROM Profile P JOIN Entity E ON E.EntityID = P.EntityID WHERE P.ProfileID = @ClientID
    SELECT C.CertificateID, C.CertificateFormID, C.Policies, C.PolicyIDs, C.DescriptionOfOperation, C.IssueDate,
        C.CancellationDays, C.AdditionalInsured, C.SpecialFields, C.Description, C.ContactName, C.Attention,
        C.CertHolderFullAddress,
        CL.ProfileID AS ClientID, CL.FullName AS InsuredName, CL.Addr1 AS InsuredAddr1, CL.Addr2 AS InsuredAddr2,
        CL.City AS InsuredCity, CL.State AS InsuredState, CL.Zip AS InsuredZip,
        H.FullName AS HolderName, H.Addr1 AS HolderAddr1, H.Addr2 AS HolderAddr2, H.City AS HolderCity,
        H.State AS HolderState, H.Zip AS HolderZip,
        AG.FullName AS AgencyName, AG.Addr1 AS AgencyAddr1, AG.Addr2 AS AgencyAddr2, AG.City AS AgencyCity,
        AG.State AS AgencyState, AG.Zip AS AgencyZip, AG.Phone AS AgencyPhone, AG.Fax AS AgencyFax, AG.Email AS AgencyEmail,
        @XSetVehicleID AS XSetVehicleID, @XSetVehicleHeaderID AS XSetVehicleHeaderID,
        @XSetLocationIDs AS XSetLocationIDs, @XSetSubLocationIDs AS XSetSubLocationIDs
    FROM vCLN_Profile CL
    LEFT JOIN Certificate C ON C.CertificateID = @CertificateID AND @Template = 0
    LEFT JOIN vCLN_Profile H ON H.ProfileID = C.CertHolderID
    LEFT JOIN vCLN_Profile AG ON AG.ProfileID = @AgencyProfileID
    WHERE CL.ProfileID = @ClientID
END
GO

-- A template for a client: a copy of the form under the name; answers its CertificateFormID.
CREATE PROCEDURE sCERT_AddTemplate
    @CertificateFormID int,
    @Name varchar(50),
    @ClientID int
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO CertificateForm (FormName, ClientID, TFDocumentID, XSetHeaderID)
    SELECT @Name, @ClientID, TFDocumentID, XSetHeaderID FROM CertificateForm WHERE CertificateFormID = @CertificateFormID
    SELECT SCOPE_IDENTITY() AS CertificateFormID
END
GO

-- Deletes a client's template (a form with a client); answers the number deleted.
CREATE PROCEDURE sCERT_DeleteTemplate
    @CertificateFormID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM CertificateForm WHERE CertificateFormID = @CertificateFormID AND ClientID IS NOT NULL
    SELECT @@ROWCOUNT
END
GO

-- For each policy of a comma-separated list, the latest policy (by effective date) of its number.
CREATE PROCEDURE sCERT_GetLatestPolicyIDandNo
    @Policies varchar(100)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @List varchar(200)
    SET @List = ',' + REPLACE(@Policies, ' ', '') + ','
    SELECT P.PolicyID, P.PolicyNo, P.EffDt FROM Policy P
    WHERE P.PolicyNo IN (SELECT X.PolicyNo FROM Policy X WHERE @List LIKE '%,' + CAST(X.PolicyID AS varchar(12)) + ',%')
      AND NOT EXISTS (SELECT 1 FROM Policy Y WHERE Y.PolicyNo = P.PolicyNo AND Y.Client_ProfileID = P.Client_ProfileID
          AND (Y.EffDt > P.EffDt OR (Y.EffDt = P.EffDt AND Y.PolicyID > P.PolicyID)))
    ORDER BY P.PolicyNo
END
GO

-- The holders of a client's certificates on the forms of a comma-separated list ('' = any),
-- those of retired certificates only with @IncludeRetired.
CREATE PROCEDURE sCERT_GetCertHolderList
    @EntityID int,
    @CertificateFormIDs varchar(8000),
    @ClientID int,
    @IncludeRetired bit
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @List varchar(8000)
    SET @List = ',' + REPLACE(COALESCE(@CertificateFormIDs, ''), ' ', '') + ','
    SELECT C.CertificateID, C.CertificateFormID, C.CertHolderID, H.FullName AS CertHolderName, H.Addr1, H.Addr2, H.City,
        H.State, H.Zip, C.CertHolderDisplayAddress, C.CertHolderFullAddress, C.Retired
    FROM Certificate C LEFT JOIN vCLN_Profile H ON H.ProfileID = C.CertHolderID
    WHERE C.ClientID = @ClientID
      AND (@List = ',,' OR @List LIKE '%,' + CAST(C.CertificateFormID AS varchar(12)) + ',%')
      AND (@IncludeRetired = 1 OR C.Retired = 0)
    ORDER BY H.FullName
END
GO

-- The insured's part of a certificate: the client's name, address, phones, e-mail and producer.
CREATE PROCEDURE sCERT_GetCertClientInfo
    @EntityID int,
    @ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT P.ProfileID, P.FullName, P.Addr1, P.Addr2, P.City, P.State, P.Zip, P.Phone, P.PhoneExt, P.Fax, P.Email,
        C.Prod_EmployeeID, PR.FullName AS Producer
    FROM vCLN_Profile P
    LEFT JOIN Client C ON C.ProfileID = P.ProfileID
    LEFT JOIN vSYS_Employee PR ON PR.EmployeeID = C.Prod_EmployeeID
    WHERE P.ProfileID = @ProfileID
END
GO

-- The certificate's policies with their lines and latest versions, whose policy data hold the
-- locations and vehicles the certificate may name.
CREATE PROCEDURE sCERT_GetLocationsAndVehicles
    @EntityID int,
    @CertificateID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @List varchar(600)
    SELECT @List = ',' + REPLACE(COALESCE(PolicyIDs, ''), ' ', '') + ',' FROM Certificate WHERE CertificateID = @CertificateID
    SELECT P.PolicyID, P.PolicyNo, P.LOBCode, P.POLDescription,
        (SELECT MAX(T.PolTrackingID) FROM PolTracking T WHERE T.PolicyID = P.PolicyID) AS PolTrackingID
    FROM vCLN_Policy P WHERE @List LIKE '%,' + CAST(P.PolicyID AS varchar(12)) + ',%'
    ORDER BY P.PolicyNo
END
GO

-- ===== Moves (CMove) =====
-- Object types are 001 PhxLibS enumObjectTypes: 1 client, 2 individual, 5 claim, 6 document,
-- 16 policy, 17 contact, 18 note. Each move leaves a History row on the client it concerns.

-- Records what became of an object (moved to the destination, or deleted: destination 0).
CREATE PROCEDURE sPOL_RecordHistory
    @SourceObjectId int,
    @SourceObjectTypeId int,
    @DestObjectId int,
    @DestObjectTypeId int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @ProfileID int
    SET @ProfileID = CASE @SourceObjectTypeId
        WHEN 16 THEN (SELECT Client_ProfileID FROM Policy WHERE PolicyID = @SourceObjectId)
        WHEN 5 THEN (SELECT ProfileID FROM vCLN_Claim WHERE PolClaimID = @SourceObjectId)
        WHEN 18 THEN (SELECT OwnerID FROM Note WHERE NoteID = @SourceObjectId)
        WHEN 6 THEN (SELECT OwnerID FROM TFDocument WHERE TFDocumentID = @SourceObjectId)
        WHEN 2 THEN (SELECT ParentProfileID FROM Profile WHERE ProfileID = @SourceObjectId)
        ELSE @SourceObjectId END
    INSERT INTO History (ProfileID, ObjectID, ObjectTypeID, DestObjectID, DestObjectTypeID, Description, EmployeeID, HistoryTS)
    VALUES (@ProfileID, @SourceObjectId, @SourceObjectTypeId, @DestObjectId, @DestObjectTypeId,
        CASE WHEN COALESCE(@DestObjectId, 0) = 0 THEN 'Deleted' ELSE 'Moved to ' + CAST(@DestObjectId AS varchar(12)) END,
        @EmployeeID, GETDATE())
END
GO

-- The name and number of an object: a client's name and code, a policy's client and number, a
-- claim's client and code.
CREATE PROCEDURE sPOL_GetObjectNameAndNo
    @ObjectID int,
    @ObjectTypeID int
AS
BEGIN
    SET NOCOUNT ON
    IF @ObjectTypeID = 16
        SELECT P.PolicyID AS ObjectID, C.FullName AS Name, P.PolicyNo AS Number
        FROM Policy P LEFT JOIN vCLN_Profile C ON C.ProfileID = P.Client_ProfileID WHERE P.PolicyID = @ObjectID
    ELSE IF @ObjectTypeID = 5
        SELECT L.PolClaimID AS ObjectID, C.FullName AS Name, L.ClaimCode AS Number
        FROM vCLN_Claim L LEFT JOIN vCLN_Profile C ON C.ProfileID = L.ProfileID WHERE L.PolClaimID = @ObjectID
    ELSE
        SELECT ProfileID AS ObjectID, FullName AS Name, Code AS Number FROM vCLN_Profile WHERE ProfileID = @ObjectID
END
GO

-- Moves a policy to another client, with the notes and documents kept on it.
CREATE PROCEDURE sPOL_MovePolicy
    @PolicyID int,
    @ProfileID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @From int
    SELECT @From = Client_ProfileID FROM Policy WHERE PolicyID = @PolicyID
    IF @From IS NULL
    BEGIN
        RAISERROR('Policy %d does not exist.', 16, 1, @PolicyID)
        RETURN
    END
    IF NOT EXISTS (SELECT 1 FROM Profile WHERE ProfileID = @ProfileID AND ProfileClassID = 1)
    BEGIN
        RAISERROR('Client %d does not exist.', 16, 1, @ProfileID)
        RETURN
    END
    UPDATE Policy SET Client_ProfileID = @ProfileID WHERE PolicyID = @PolicyID
    UPDATE Note SET OwnerID = @ProfileID WHERE OwnerID = @From AND ((NoteTypeID = 16 AND RefID = @PolicyID)
        OR (NoteTypeID = 5 AND RefID IN (SELECT PolClaimID FROM vCLN_Claim WHERE PolicyID = @PolicyID)))
    INSERT INTO History (ProfileID, ObjectID, ObjectTypeID, DestObjectID, DestObjectTypeID, Description, EmployeeID, HistoryTS)
    VALUES (@From, @PolicyID, 16, @ProfileID, 1, 'Policy moved to client ' + CAST(@ProfileID AS varchar(12)), @EmployeeID, GETDATE())
    INSERT INTO History (ProfileID, ObjectID, ObjectTypeID, DestObjectID, DestObjectTypeID, Description, EmployeeID, HistoryTS)
    VALUES (@ProfileID, @PolicyID, 16, @ProfileID, 1, 'Policy moved from client ' + CAST(@From AS varchar(12)), @EmployeeID, GETDATE())
END
GO

-- Moves a client's policies, notes, documents, certificates, individuals (and with @CommentFlag
-- its comment) to the target client; the source client itself becomes an individual of it.
CREATE PROCEDURE sPOL_MoveClient
    @SourceProfileID int,
    @TargetProfileID int,
    @EmployeeID int,
    @CommentFlag int
AS
BEGIN
    SET NOCOUNT ON
    IF @SourceProfileID = @TargetProfileID
        OR NOT EXISTS (SELECT 1 FROM Profile WHERE ProfileID = @TargetProfileID AND ProfileClassID = 1)
    BEGIN
        RAISERROR('Client %d cannot be moved to %d.', 16, 1, @SourceProfileID, @TargetProfileID)
        RETURN
    END
    UPDATE Policy SET Client_ProfileID = @TargetProfileID WHERE Client_ProfileID = @SourceProfileID
    UPDATE Note SET OwnerID = @TargetProfileID, RefID = CASE WHEN NoteTypeID = 1 THEN @TargetProfileID ELSE RefID END
    WHERE OwnerID = @SourceProfileID
    UPDATE TFDocument SET OwnerID = @TargetProfileID,
        ObjectTypeID = CASE WHEN ObjectType IN (0, 11) AND ObjectTypeID = @SourceProfileID THEN @TargetProfileID ELSE ObjectTypeID END
    WHERE OwnerID = @SourceProfileID
    UPDATE Certificate SET ClientID = @TargetProfileID WHERE ClientID = @SourceProfileID
    UPDATE Profile SET ParentProfileID = @TargetProfileID WHERE ParentProfileID = @SourceProfileID
    IF @CommentFlag <> 0
    BEGIN
        IF EXISTS (SELECT 1 FROM Comment WHERE ItemID = @TargetProfileID AND ItemType = 'C')
        BEGIN
            UPDATE Comment SET Comments = Comments + ' ' + (SELECT S.Comments FROM Comment S WHERE S.ItemID = @SourceProfileID AND S.ItemType = 'C'),
                UpdatedBy = @EmployeeID, UpdatedTS = GETDATE()
            WHERE ItemID = @TargetProfileID AND ItemType = 'C' AND EXISTS (SELECT 1 FROM Comment S WHERE S.ItemID = @SourceProfileID AND S.ItemType = 'C')
            DELETE FROM Comment WHERE ItemID = @SourceProfileID AND ItemType = 'C'
        END
        ELSE
            UPDATE Comment SET ItemID = @TargetProfileID WHERE ItemID = @SourceProfileID AND ItemType = 'C'
    END
    DELETE FROM Client WHERE ProfileID = @SourceProfileID
    UPDATE Profile SET ProfileClassID = 9, ParentProfileID = @TargetProfileID, UpdatedBy = @EmployeeID, UpdatedTS = GETDATE()
    WHERE ProfileID = @SourceProfileID
    UPDATE Comment SET ItemType = 'CI' WHERE ItemID = @SourceProfileID AND ItemType = 'C'
    INSERT INTO History (ProfileID, ObjectID, ObjectTypeID, DestObjectID, DestObjectTypeID, Description, EmployeeID, HistoryTS)
    VALUES (@TargetProfileID, @SourceProfileID, 1, @TargetProfileID, 1, 'Client ' + CAST(@SourceProfileID AS varchar(12)) + ' moved in', @EmployeeID, GETDATE())
END
GO

-- Moves a claim to (the latest version of) another policy.
CREATE PROCEDURE sPOL_MoveClaim
    @PolClaimID int,
    @PolicyID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @PolTrackingID int
    SELECT @PolTrackingID = MAX(PolTrackingID) FROM PolTracking WHERE PolicyID = @PolicyID
    IF @PolTrackingID IS NULL
    BEGIN
        RAISERROR('Policy %d has no version to move the claim to.', 16, 1, @PolicyID)
        RETURN
    END
    EXEC sPOL_RecordHistory @PolClaimID, 5, @PolicyID, 16, @EmployeeID
    UPDATE PolClaim SET PolTrackingID = @PolTrackingID WHERE PolClaimID = @PolClaimID
    UPDATE Note SET OwnerID = (SELECT Client_ProfileID FROM Policy WHERE PolicyID = @PolicyID)
    WHERE NoteTypeID = 5 AND RefID = @PolClaimID
END
GO

-- Moves a document to another object: a client or profile, a policy or a claim.
CREATE PROCEDURE sPOL_MoveDocument
    @TFDocumentID int,
    @TargetObjectID int,
    @TargetObjectTypeID int,
    @EmployeeID int,
    @TargetProfileID int
AS
BEGIN
    SET NOCOUNT ON
    EXEC sPOL_RecordHistory @TFDocumentID, 6, @TargetObjectID, @TargetObjectTypeID, @EmployeeID
    UPDATE TFDocument SET ObjectTypeID = @TargetObjectID,
        ObjectType = CASE @TargetObjectTypeID WHEN 1 THEN 0 WHEN 16 THEN 3 WHEN 5 THEN 2 WHEN 17 THEN 14 ELSE 11 END,
        OwnerID = CASE @TargetObjectTypeID WHEN 16 THEN (SELECT Client_ProfileID FROM Policy WHERE PolicyID = @TargetObjectID)
            WHEN 5 THEN (SELECT ProfileID FROM vCLN_Claim WHERE PolClaimID = @TargetObjectID) ELSE @TargetObjectID END,
        LastUpdatedDt = GETUTCDATE(), LastUpdatedBy_EmployeeID = @EmployeeID
    WHERE TFDocumentID = @TFDocumentID
END
GO

-- Moves a note to another object; its owner becomes the target's client (or @TargetProfileID).
CREATE PROCEDURE sPOL_MoveNote
    @NoteID int,
    @TargetObjectID int,
    @TargetObjectTypeID int,
    @EmployeeID int,
    @TargetProfileID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Owner int
    SET @Owner = CASE WHEN COALESCE(@TargetProfileID, 0) <> 0 THEN @TargetProfileID
        WHEN @TargetObjectTypeID = 16 THEN (SELECT Client_ProfileID FROM Policy WHERE PolicyID = @TargetObjectID)
        WHEN @TargetObjectTypeID = 5 THEN (SELECT ProfileID FROM vCLN_Claim WHERE PolClaimID = @TargetObjectID)
        ELSE @TargetObjectID END
    EXEC sPOL_RecordHistory @NoteID, 18, @TargetObjectID, @TargetObjectTypeID, @EmployeeID
    UPDATE Note SET OwnerID = @Owner, RefID = @TargetObjectID, NoteTypeID = @TargetObjectTypeID, Updated_EmployeeID = @EmployeeID,
        UpdatedTS = GETUTCDATE()
    WHERE NoteID = @NoteID
END
GO

-- Moves an individual from its owner to another client or contact (class by the target type).
CREATE PROCEDURE sPOL_MoveIndividual
    @SourceProfileID int,
    @SourceObjectTypeID int,
    @SourceOwnerID int,
    @TargetProfileID int,
    @TargetObjectTypeID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    EXEC sPOL_RecordHistory @SourceProfileID, 2, @TargetProfileID, @TargetObjectTypeID, @EmployeeID
    UPDATE Profile SET ParentProfileID = @TargetProfileID,
        ProfileClassID = CASE WHEN @TargetObjectTypeID = 17 THEN 8 WHEN @TargetObjectTypeID = 1 THEN 9 ELSE ProfileClassID END,
        UpdatedBy = @EmployeeID, UpdatedTS = GETDATE()
    WHERE ProfileID = @SourceProfileID AND (COALESCE(@SourceOwnerID, 0) = 0 OR ParentProfileID = @SourceOwnerID)
END
GO

-- Moves what hangs on one policy (its claims, notes and documents) to another.
CREATE PROCEDURE sPOL_MovePolicyAttachments
    @SourcePolicyID int,
    @TargetPolicyID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @PolTrackingID int, @Owner int
    SELECT @PolTrackingID = MAX(PolTrackingID) FROM PolTracking WHERE PolicyID = @TargetPolicyID
    SELECT @Owner = Client_ProfileID FROM Policy WHERE PolicyID = @TargetPolicyID
    IF @PolTrackingID IS NOT NULL
        UPDATE PolClaim SET PolTrackingID = @PolTrackingID
        WHERE PolTrackingID IN (SELECT PolTrackingID FROM PolTracking WHERE PolicyID = @SourcePolicyID)
    UPDATE Note SET RefID = @TargetPolicyID, OwnerID = @Owner WHERE NoteTypeID = 16 AND RefID = @SourcePolicyID
    UPDATE TFDocument SET ObjectTypeID = @TargetPolicyID, OwnerID = @Owner, LastUpdatedBy_EmployeeID = @EmployeeID, LastUpdatedDt = GETUTCDATE()
    WHERE ObjectType IN (3, 4, 5, 6, 7, 9, 10, 12) AND ObjectTypeID = @SourcePolicyID
    EXEC sPOL_RecordHistory @SourcePolicyID, 30, @TargetPolicyID, 16, @EmployeeID
END
GO

-- ===== Reassignment (CReassign) =====
-- Each answers one row: 0 and the number of rows reassigned (client reassignments also the number
-- of their policies reassigned with them), or 1, the error number and its message.

-- Notes assigned to one employee in the entity go to another.
CREATE PROCEDURE sDSK_Reassign_Notes
    @EntityID int,
    @FromEmployeeID int,
    @ToEmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    BEGIN TRY
        IF NOT EXISTS (SELECT 1 FROM Employee WHERE EmployeeID = @ToEmployeeID)
            RAISERROR('Employee %d does not exist.', 16, 1, @ToEmployeeID)
        UPDATE NoteAssignment SET Assigned_EmployeeID = @ToEmployeeID
        WHERE Assigned_EmployeeID = @FromEmployeeID
          AND NoteID IN (SELECT NoteID FROM Note WHERE COALESCE(@EntityID, 0) = 0 OR EntityID = @EntityID OR EntityID IS NULL)
        SELECT 0 AS Result, @@ROWCOUNT AS Reassigned
    END TRY
    BEGIN CATCH
        SELECT 1 AS Result, ERROR_NUMBER() AS ErrorNumber, ERROR_MESSAGE() AS ErrorMessage
    END CATCH
END
GO

-- The producer (@CSR 0) or CSR (@CSR 1) of the entity's clients (all, or the client @Scope when
-- not 0) goes from one employee to another, and so of those clients' policies.
CREATE PROCEDURE sDSK_Reassign_Client
    @EntityID int,
    @FromEmployeeID int,
    @ToEmployeeID int,
    @Scope int,
    @CSR bit
AS
BEGIN
    SET NOCOUNT ON
    BEGIN TRY
        DECLARE @Clients int, @Policies int
        IF NOT EXISTS (SELECT 1 FROM Employee WHERE EmployeeID = @ToEmployeeID)
            RAISERROR('Employee %d does not exist.', 16, 1, @ToEmployeeID)
        DECLARE @Sel TABLE (ProfileID int)
        INSERT INTO @Sel (ProfileID)
        SELECT C.ProfileID FROM Client C JOIN Profile P ON P.ProfileID = C.ProfileID
        WHERE (CASE WHEN @CSR = 1 THEN C.CSR_EmployeeID ELSE C.Prod_EmployeeID END) = @FromEmployeeID
          AND (COALESCE(@EntityID, 0) = 0 OR P.EntityID = @EntityID OR P.EntityID IS NULL)
          AND (COALESCE(@Scope, 0) = 0 OR C.ProfileID = @Scope)
        IF @CSR = 1
            UPDATE Client SET CSR_EmployeeID = @ToEmployeeID WHERE ProfileID IN (SELECT ProfileID FROM @Sel)
        ELSE
            UPDATE Client SET Prod_EmployeeID = @ToEmployeeID WHERE ProfileID IN (SELECT ProfileID FROM @Sel)
        SET @Clients = @@ROWCOUNT
        IF @CSR = 1
            UPDATE Policy SET CSR_EmployeeID = @ToEmployeeID
            WHERE CSR_EmployeeID = @FromEmployeeID AND Client_ProfileID IN (SELECT ProfileID FROM @Sel)
        ELSE
            UPDATE Policy SET Prod_EmployeeID = @ToEmployeeID
            WHERE Prod_EmployeeID = @FromEmployeeID AND Client_ProfileID IN (SELECT ProfileID FROM @Sel)
        SET @Policies = @@ROWCOUNT
        SELECT 0 AS Result, @Clients AS Reassigned, @Policies AS PoliciesReassigned
    END TRY
    BEGIN CATCH
        SELECT 1 AS Result, ERROR_NUMBER() AS ErrorNumber, ERROR_MESSAGE() AS ErrorMessage
    END CATCH
END
GO

CREATE PROCEDURE sDSK_Reassign_Client_Producer
    @EntityID int,
    @FromEmployeeID int,
    @ToEmployeeID int,
    @Scope int
AS
BEGIN
    SET NOCOUNT ON
    EXEC sDSK_Reassign_Client @EntityID, @FromEmployeeID, @ToEmployeeID, @Scope, 0
END
GO

CREATE PROCEDURE sDSK_Reassign_Client_CSR
    @EntityID int,
    @FromEmployeeID int,
    @ToEmployeeID int,
    @Scope int
AS
BEGIN
    SET NOCOUNT ON
    EXEC sDSK_Reassign_Client @EntityID, @FromEmployeeID, @ToEmployeeID, @Scope, 1
END
GO

-- The producer (@CSR 0) or CSR (@CSR 1) of the policies of a comma-separated list ('' = all the
-- entity's policies) goes from one employee to another.
CREATE PROCEDURE sDSK_Reassign_Policy
    @EntityID int,
    @FromEmployeeID int,
    @ToEmployeeID int,
    @PolicyList varchar(8000),
    @CSR bit
AS
BEGIN
    SET NOCOUNT ON
    BEGIN TRY
        DECLARE @List varchar(8000)
        IF NOT EXISTS (SELECT 1 FROM Employee WHERE EmployeeID = @ToEmployeeID)
            RAISERROR('Employee %d does not exist.', 16, 1, @ToEmployeeID)
        SET @List = ',' + REPLACE(COALESCE(@PolicyList, ''), ' ', '') + ','
        IF @CSR = 1
            UPDATE Policy SET CSR_EmployeeID = @ToEmployeeID
            WHERE CSR_EmployeeID = @FromEmployeeID AND (COALESCE(@EntityID, 0) = 0 OR EntityID = @EntityID OR EntityID IS NULL)
              AND (@List = ',,' OR @List LIKE '%,' + CAST(PolicyID AS varchar(12)) + ',%')
        ELSE
            UPDATE Policy SET Prod_EmployeeID = @ToEmployeeID
            WHERE Prod_EmployeeID = @FromEmployeeID AND (COALESCE(@EntityID, 0) = 0 OR EntityID = @EntityID OR EntityID IS NULL)
              AND (@List = ',,' OR @List LIKE '%,' + CAST(PolicyID AS varchar(12)) + ',%')
        SELECT 0 AS Result, @@ROWCOUNT AS Reassigned
    END TRY
    BEGIN CATCH
        SELECT 1 AS Result, ERROR_NUMBER() AS ErrorNumber, ERROR_MESSAGE() AS ErrorMessage
    END CATCH
END
GO

CREATE PROCEDURE sDSK_Reassign_Policy_Producer
    @EntityID int,
    @FromEmployeeID int,
    @ToEmployeeID int,
    @PolicyList varchar(8000) = ''
AS
BEGIN
    SET NOCOUNT ON
    EXEC sDSK_Reassign_Policy @EntityID, @FromEmployeeID, @ToEmployeeID, @PolicyList, 0
END
GO

CREATE PROCEDURE sDSK_Reassign_Policy_CSR
    @EntityID int,
    @FromEmployeeID int,
    @ToEmployeeID int,
    @PolicyList varchar(8000) = ''
AS
BEGIN
    SET NOCOUNT ON
    EXEC sDSK_Reassign_Policy @EntityID, @FromEmployeeID, @ToEmployeeID, @PolicyList, 1
END
GO

-- The prospects (clients marked Prospect) of one producer in the entity go to another.
CREATE PROCEDURE sDSK_Reassign_Client_Prospect
    @EntityID int,
    @FromEmployeeID int,
    @ToEmployeeID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    BEGIN TRY
        IF NOT EXISTS (SELECT 1 FROM Employee WHERE EmployeeID = @ToEmployeeID)
            RAISERROR('Employee %d does not exist.', 16, 1, @ToEmployeeID)
        UPDATE Client SET Prod_EmployeeID = @ToEmployeeID
        WHERE Prospect = 1 AND Prod_EmployeeID = @FromEmployeeID
          AND ProfileID IN (SELECT ProfileID FROM Profile WHERE COALESCE(@EntityID, 0) = 0 OR EntityID = @EntityID OR EntityID IS NULL)
        SELECT 0 AS Result, @@ROWCOUNT AS Reassigned
    END TRY
    BEGIN CATCH
        SELECT 1 AS Result, ERROR_NUMBER() AS ErrorNumber, ERROR_MESSAGE() AS ErrorMessage
    END CATCH
END
GO

-- The producer (@CSR 0) or CSR (@CSR 1) of the entity's clients whose names run from @FromName
-- to @ToName (compared on the names' first letters, e.g. A to M) becomes @ToEmployeeID.
CREATE PROCEDURE sDSK_Reassign_Client_By_Name
    @EntityID int,
    @FromName varchar(50),
    @ToName varchar(50),
    @ToEmployeeID int,
    @CSR bit
AS
BEGIN
    SET NOCOUNT ON
    BEGIN TRY
        IF NOT EXISTS (SELECT 1 FROM Employee WHERE EmployeeID = @ToEmployeeID)
            RAISERROR('Employee %d does not exist.', 16, 1, @ToEmployeeID)
        DECLARE @Sel TABLE (ProfileID int)
        INSERT INTO @Sel (ProfileID)
        SELECT P.ProfileID FROM vCLN_Profile P JOIN Client C ON C.ProfileID = P.ProfileID
        WHERE UPPER(LEFT(P.FullName, LEN(@FromName))) >= UPPER(@FromName) AND UPPER(LEFT(P.FullName, LEN(@ToName))) <= UPPER(@ToName)
          AND (COALESCE(@EntityID, 0) = 0 OR P.EntityID = @EntityID OR P.EntityID IS NULL)
        IF @CSR = 1
            UPDATE Client SET CSR_EmployeeID = @ToEmployeeID WHERE ProfileID IN (SELECT ProfileID FROM @Sel)
        ELSE
            UPDATE Client SET Prod_EmployeeID = @ToEmployeeID WHERE ProfileID IN (SELECT ProfileID FROM @Sel)
        SELECT 0 AS Result, @@ROWCOUNT AS Reassigned
    END TRY
    BEGIN CATCH
        SELECT 1 AS Result, ERROR_NUMBER() AS ErrorNumber, ERROR_MESSAGE() AS ErrorMessage
    END CATCH
END
GO

CREATE PROCEDURE sDSK_Reassign_Client_Producer_By_Name
    @EntityID int,
    @FromName varchar(50),
    @ToName varchar(50),
    @ToEmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    EXEC sDSK_Reassign_Client_By_Name @EntityID, @FromName, @ToName, @ToEmployeeID, 0
END
GO

CREATE PROCEDURE sDSK_Reassign_Client_CSR_By_Name
    @EntityID int,
    @FromName varchar(50),
    @ToName varchar(50),
    @ToEmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    EXEC sDSK_Reassign_Client_By_Name @EntityID, @FromName, @ToName, @ToEmployeeID, 1
END
GO

-- The number of the entity's clients whose names run from @FromName to @ToName that have a
-- producer (@CSR 0) or CSR (@CSR 1).
CREATE PROCEDURE sDSK_Reassign_Count
    @EntityID int,
    @FromName varchar(50),
    @ToName varchar(50),
    @CSR bit
AS
BEGIN
    SET NOCOUNT ON
    BEGIN TRY
        SELECT 0 AS Result, COUNT(*) AS Clients
        FROM vCLN_Profile P JOIN Client C ON C.ProfileID = P.ProfileID
        WHERE UPPER(LEFT(P.FullName, LEN(@FromName))) >= UPPER(@FromName) AND UPPER(LEFT(P.FullName, LEN(@ToName))) <= UPPER(@ToName)
          AND (COALESCE(@EntityID, 0) = 0 OR P.EntityID = @EntityID OR P.EntityID IS NULL)
          AND (CASE WHEN @CSR = 1 THEN C.CSR_EmployeeID ELSE C.Prod_EmployeeID END) IS NOT NULL
    END TRY
    BEGIN CATCH
        SELECT 1 AS Result, ERROR_NUMBER() AS ErrorNumber, ERROR_MESSAGE() AS ErrorMessage
    END CATCH
END
GO

CREATE PROCEDURE sDSK_Reassign_Producer_Count
    @EntityID int,
    @FromName varchar(50),
    @ToName varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    EXEC sDSK_Reassign_Count @EntityID, @FromName, @ToName, 0
END
GO

CREATE PROCEDURE sDSK_Reassign_CSR_Count
    @EntityID int,
    @FromName varchar(50),
    @ToName varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    EXEC sDSK_Reassign_Count @EntityID, @FromName, @ToName, 1
END
GO

-- ===== Access lists (CACL) =====

-- The employee's default branch in the entity: its own branch when that is of the entity, else the
-- entity's first branch when it holds an access list in the entity (SecEmployeeBranch, keyed by the
-- entity as sADM_Employee_MOD writes it).
CREATE PROCEDURE sSEC_DefaultBranchID_Get
    @EntityID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @BranchID int
    SELECT @BranchID = B.BranchID FROM Employee E JOIN Branch B ON B.BranchID = E.BranchID
    WHERE E.EmployeeID = @EmployeeID AND B.EntityID = @EntityID
    IF @BranchID IS NULL
        SELECT @BranchID = MIN(B.BranchID) FROM SecEmployeeBranch S JOIN Branch B ON B.EntityID = S.BranchID
        WHERE S.EmployeeID = @EmployeeID AND B.EntityID = @EntityID
    SELECT @BranchID AS BranchID WHERE @BranchID IS NOT NULL
END
GO
