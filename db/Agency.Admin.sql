-- ===== Admin area: the agency database of 008 PhxCompS's CAdmin (admin lists, settings and codes),
-- CSystem (system information, ACORD forms, alerts), CCacheDB (the client cache database),
-- CDBTableUpdates/CDBTableUpdate (table updates), CWebLink and CWebLinkSetup with 009's CWebLinkCompany,
-- CWebLinkFunction(s) and CWebLinkUserInfo (web links), CClaim (claims), CTransformationStation,
-- CDownloadManager, CMsgDownloadManager and CEntityIvansAccountCollection (FTP, message and IVANS downloads).
-- CAutomaticImporter and CProcessStatus work on PMRequest in PHXSYS (db/PHXSYS.sql).
--
-- CAdmin builds procedure names from the section the client names:
--   sADM_<Section>_GET @EntityID, @sFilter      the section's rows of the entity; @sFilter is a search
--                                               condition on the result's columns (e.g. 'Group_ProfileID = 5')
--   sADM_<Section>_INSERT <EntityID>, values... a row added; returns its new ID (IVANSSettings: @EntityKey)
--   sADM_<Section>_Update key, values...        a row changed
--   sADM_<Section>_DELETE key                   a row deleted
--   sADM_<Section>_MOD @EntityID, @sData        one row of @sData (below) added, changed or deleted
--   sADM_<Combo>_SELECT @EntityID               a combo list (ID, Description)
-- @sData of a _MOD holds one row as CAdmin's row sections send them: 'A|U|D~key~value~value...'
-- (A adds with the key 0, U changes, D deletes the row of the key). The sections of FORMS, FORMGROUP,
-- NOTETITLES, NOTETODOSTEPS, XFORMLOBSTATE and XFORMSUPPLEMENTAL also take @sMappedValues, the IDs
-- ('~'-separated) that the row is mapped to, and return the row's ID as text.
-- =====

-- The n-th field (1 = the action) of one row of CAdmin's '~'-separated data; NULL past the last.
CREATE FUNCTION fADM_Field (@sData varchar(max), @iIndex int)
RETURNS varchar(max)
AS
BEGIN
    DECLARE @i int, @iPos int
    SET @i = 1
    WHILE @i < @iIndex
    BEGIN
        SET @iPos = CHARINDEX('~', @sData)
        IF @iPos = 0 RETURN NULL
        SET @sData = SUBSTRING(@sData, @iPos + 1, LEN(@sData) + 1)
        SET @i = @i + 1
    END
    SET @iPos = CHARINDEX('~', @sData)
    IF @iPos > 0 SET @sData = LEFT(@sData, @iPos - 1)
    RETURN @sData
END
GO

-- Runs SELECT * FROM @From WHERE @Where, and the caller's search condition when it gives one.
CREATE PROCEDURE sADM_Select
    @From varchar(500),
    @Where varchar(500),
    @sFilter varchar(500)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @sSQL varchar(max)
    SET @sSQL = 'SELECT * FROM ' + @From + ' WHERE ' + @Where
    IF LEN(ISNULL(@sFilter, '')) > 0 SET @sSQL = @sSQL + ' AND (' + @sFilter + ')'
    EXEC (@sSQL)
END
GO

-- ----- Employees: a profile (class 7) each; 'A|U|D~EmployeeID~UserName~FName~LName~Email~BranchID~DepartmentID~DivisionID'
CREATE VIEW vADM_Employee AS
SELECT E.EmployeeID, E.UserName, P.FName, P.LName, P.Email, E.BranchID, E.DepartmentID, E.DivisionID,
    E.EntityID, E.ProfileID, E.InactiveInd,
    COALESCE(P.Name, LTRIM(RTRIM(COALESCE(P.FName, '') + ' ' + COALESCE(P.LName, '')))) AS FullName
FROM Employee E LEFT JOIN Profile P ON P.ProfileID = E.ProfileID
GO

CREATE PROCEDURE sADM_Employee_GET
    @EntityID int,
    @sFilter varchar(500)
AS
BEGIN
    DECLARE @sWhere varchar(50)
    SET @sWhere = 'InactiveInd = 0 AND EntityID = ' + CAST(@EntityID AS varchar(10))
    EXEC sADM_Select 'vADM_Employee', @sWhere, @sFilter
END
GO

CREATE PROCEDURE sADM_Employee_MOD
    @EntityID int,
    @sData varchar(max)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @sAction varchar(1), @EmployeeID int, @ProfileID int
    SET @sAction = UPPER(dbo.fADM_Field(@sData, 1))
    SET @EmployeeID = CAST(dbo.fADM_Field(@sData, 2) AS int)
    IF @sAction = 'D'
    BEGIN
        UPDATE Employee SET InactiveInd = 1 WHERE EmployeeID = @EmployeeID
        RETURN
    END
    IF @sAction = 'A'
    BEGIN
        INSERT INTO Profile (ProfileClassID, EntityID, FName, LName, Email)
        VALUES (7, @EntityID, dbo.fADM_Field(@sData, 4), dbo.fADM_Field(@sData, 5), dbo.fADM_Field(@sData, 6))
        SET @ProfileID = SCOPE_IDENTITY()
        INSERT INTO Employee (UserName, ProfileID, EntityID, BranchID, DepartmentID, DivisionID)
        VALUES (dbo.fADM_Field(@sData, 3), @ProfileID, @EntityID, CAST(dbo.fADM_Field(@sData, 7) AS int),
            CAST(dbo.fADM_Field(@sData, 8) AS int), CAST(dbo.fADM_Field(@sData, 9) AS int))
        SET @EmployeeID = SCOPE_IDENTITY()
        -- Its access list in the entity, keyed as CPermission.GetACLs' callers ask for it (BranchID = the
        -- entity): 80 slots, none granted, in the encoded form that CEncryption decodes.
        INSERT INTO SecEmployeeBranch (EmployeeID, BranchID, ACList)
        VALUES (@EmployeeID, @EntityID, '00' + REPLICATE('40', 40) + '00' + REPLICATE('40', 40) + '05')
        SELECT @EmployeeID
        RETURN
    END
    UPDATE Employee SET UserName = dbo.fADM_Field(@sData, 3), BranchID = CAST(dbo.fADM_Field(@sData, 7) AS int),
        DepartmentID = CAST(dbo.fADM_Field(@sData, 8) AS int), DivisionID = CAST(dbo.fADM_Field(@sData, 9) AS int)
    WHERE EmployeeID = @EmployeeID
    UPDATE Profile SET FName = dbo.fADM_Field(@sData, 4), LName = dbo.fADM_Field(@sData, 5), Email = dbo.fADM_Field(@sData, 6)
    WHERE ProfileID = (SELECT ProfileID FROM Employee WHERE EmployeeID = @EmployeeID)
    SELECT @EmployeeID
END
GO

CREATE PROCEDURE sADM_Employee_SELECT
    @EntityID int
AS
    SELECT EmployeeID AS ID, FullName AS Description FROM vADM_Employee
    WHERE InactiveInd = 0 AND (EntityID = @EntityID OR @EntityID = 0) ORDER BY FullName
GO

-- ----- Entities (agency locations): a profile (class 11) each; 'A|U|D~EntityID~Code~Name'
CREATE VIEW vADM_Entity AS
SELECT E.EntityID, P.Code, P.Name, E.ProfileID, E.LogoFileName
FROM Entity E LEFT JOIN Profile P ON P.ProfileID = E.ProfileID
GO

CREATE PROCEDURE sADM_Entity_GET
    @EntityID int,
    @sFilter varchar(500)
AS
    EXEC sADM_Select 'vADM_Entity', '1 = 1', @sFilter
GO

-- Adds, changes or deletes the profile (class @ProfileClassID) of an entity's structure row: returns
-- the profile ID for a new row.
CREATE PROCEDURE sADM_Profile_MOD
    @sAction varchar(1),
    @ProfileID int,
    @ProfileClassID int,
    @EntityID int,
    @Code varchar(20),
    @Name varchar(100)
AS
BEGIN
    SET NOCOUNT ON
    IF @sAction = 'A'
    BEGIN
        INSERT INTO Profile (ProfileClassID, EntityID, Code, Name) VALUES (@ProfileClassID, @EntityID, @Code, @Name)
        RETURN SCOPE_IDENTITY()
    END
    IF @sAction = 'D' DELETE FROM Profile WHERE ProfileID = @ProfileID
    ELSE UPDATE Profile SET Code = @Code, Name = @Name WHERE ProfileID = @ProfileID
    RETURN @ProfileID
END
GO

CREATE PROCEDURE sADM_Entity_MOD
    @EntityID int,
    @sData varchar(max)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @sAction varchar(1), @ID int, @ProfileID int, @Code varchar(20), @Name varchar(100)
    SET @sAction = UPPER(dbo.fADM_Field(@sData, 1))
    SET @ID = CAST(dbo.fADM_Field(@sData, 2) AS int)
    SET @Code = dbo.fADM_Field(@sData, 3)
    SET @Name = dbo.fADM_Field(@sData, 4)
    SELECT @ProfileID = ProfileID FROM Entity WHERE EntityID = @ID
    EXEC @ProfileID = sADM_Profile_MOD @sAction, @ProfileID, 11, @ID, @Code, @Name
    IF @sAction = 'A'
    BEGIN
        INSERT INTO Entity (ProfileID) VALUES (@ProfileID)
        SET @ID = SCOPE_IDENTITY()
        UPDATE Profile SET EntityID = @ID WHERE ProfileID = @ProfileID
    END
    IF @sAction = 'D' DELETE FROM Entity WHERE EntityID = @ID
    SELECT @ID
END
GO

CREATE PROCEDURE sADM_Entity_SELECT
    @EntityID int
AS
    SELECT EntityID AS ID, Name AS Description FROM vADM_Entity ORDER BY Name
GO

-- ----- Branches of an entity: a profile (class 10) each; 'A|U|D~BranchID~Code~Name'
CREATE VIEW vADM_Branch AS
SELECT B.BranchID, P.Code, P.Name, B.EntityID, B.ProfileID
FROM Branch B LEFT JOIN Profile P ON P.ProfileID = B.ProfileID
GO

CREATE PROCEDURE sADM_Branch_GET
    @EntityID int,
    @sFilter varchar(500)
AS
BEGIN
    DECLARE @sWhere varchar(50)
    SET @sWhere = 'EntityID = ' + CAST(@EntityID AS varchar(10))
    EXEC sADM_Select 'vADM_Branch', @sWhere, @sFilter
END
GO

CREATE PROCEDURE sADM_Branch_MOD
    @EntityID int,
    @sData varchar(max)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @sAction varchar(1), @ID int, @ProfileID int, @Code varchar(20), @Name varchar(100)
    SET @sAction = UPPER(dbo.fADM_Field(@sData, 1))
    SET @ID = CAST(dbo.fADM_Field(@sData, 2) AS int)
    SET @Code = dbo.fADM_Field(@sData, 3)
    SET @Name = dbo.fADM_Field(@sData, 4)
    SELECT @ProfileID = ProfileID FROM Branch WHERE BranchID = @ID
    EXEC @ProfileID = sADM_Profile_MOD @sAction, @ProfileID, 10, @EntityID, @Code, @Name
    IF @sAction = 'A'
    BEGIN
        INSERT INTO Branch (EntityID, ProfileID) VALUES (@EntityID, @ProfileID)
        SET @ID = SCOPE_IDENTITY()
    END
    IF @sAction = 'D' DELETE FROM Branch WHERE BranchID = @ID
    SELECT @ID
END
GO

CREATE PROCEDURE sADM_Branch_SELECT
    @EntityID int
AS
    SELECT BranchID AS ID, Name AS Description FROM vADM_Branch WHERE EntityID = @EntityID ORDER BY Name
GO

-- ----- Units: the departments (UnitType 'D') and divisions ('V') the entity's accounts are split by;
-- 'A|U|D~UnitID~UnitType~Description'
CREATE VIEW vADM_Unit AS
SELECT DepartmentID AS UnitID, 'D' AS UnitType, Description, EntityID FROM Department
UNION ALL
SELECT DivisionID, 'V', Description, EntityID FROM Division
GO

CREATE PROCEDURE sADM_Unit_GET
    @EntityID int,
    @sFilter varchar(500)
AS
BEGIN
    DECLARE @sWhere varchar(50)
    SET @sWhere = 'EntityID = ' + CAST(@EntityID AS varchar(10))
    EXEC sADM_Select 'vADM_Unit', @sWhere, @sFilter
END
GO

CREATE PROCEDURE sADM_Unit_MOD
    @EntityID int,
    @sData varchar(max)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @sAction varchar(1), @ID int, @sType varchar(1), @sDescription varchar(50)
    SET @sAction = UPPER(dbo.fADM_Field(@sData, 1))
    SET @ID = CAST(dbo.fADM_Field(@sData, 2) AS int)
    SET @sType = UPPER(dbo.fADM_Field(@sData, 3))
    SET @sDescription = dbo.fADM_Field(@sData, 4)
    IF @sType = 'D'
    BEGIN
        IF @sAction = 'A' BEGIN INSERT INTO Department (Description, EntityID) VALUES (@sDescription, @EntityID) SET @ID = SCOPE_IDENTITY() END
        ELSE IF @sAction = 'D' DELETE FROM Department WHERE DepartmentID = @ID
        ELSE UPDATE Department SET Description = @sDescription WHERE DepartmentID = @ID
    END
    ELSE
    BEGIN
        IF @sAction = 'A' BEGIN INSERT INTO Division (Description, EntityID) VALUES (@sDescription, @EntityID) SET @ID = SCOPE_IDENTITY() END
        ELSE IF @sAction = 'D' DELETE FROM Division WHERE DivisionID = @ID
        ELSE UPDATE Division SET Description = @sDescription WHERE DivisionID = @ID
    END
    SELECT @ID
END
GO

CREATE PROCEDURE sADM_Unit_SELECT
    @EntityID int
AS
    SELECT UnitID AS ID, UnitType, Description FROM vADM_Unit WHERE EntityID = @EntityID ORDER BY UnitType, Description
GO

-- ----- Company groups (the companies downloads come from): a profile (class 6) each;
-- 'A|U|D~CompanyGroupID~Code (CSETName)~Name'
CREATE VIEW vADM_CompanyGroup AS
SELECT G.CompanyGroupID, G.CSETName AS Code, P.Name, G.ProfileID AS Group_ProfileID, G.GroupType,
    G.SystemGroupInd, G.ProgressiveInd, G.ImagePath
FROM CompanyGroup G LEFT JOIN Profile P ON P.ProfileID = G.ProfileID
GO

CREATE PROCEDURE sADM_CompanyGroup_GET
    @EntityID int,
    @sFilter varchar(500)
AS
    EXEC sADM_Select 'vADM_CompanyGroup', '1 = 1', @sFilter
GO

CREATE PROCEDURE sADM_CompanyGroup_MOD
    @EntityID int,
    @sData varchar(max)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @sAction varchar(1), @ID int, @ProfileID int, @Code varchar(20), @Name varchar(100)
    SET @sAction = UPPER(dbo.fADM_Field(@sData, 1))
    SET @ID = CAST(dbo.fADM_Field(@sData, 2) AS int)
    SET @Code = dbo.fADM_Field(@sData, 3)
    SET @Name = dbo.fADM_Field(@sData, 4)
    SELECT @ProfileID = ProfileID FROM CompanyGroup WHERE CompanyGroupID = @ID
    EXEC @ProfileID = sADM_Profile_MOD @sAction, @ProfileID, 6, @EntityID, @Code, @Name
    IF @sAction = 'A'
    BEGIN
        INSERT INTO CompanyGroup (ProfileID, CSETName) VALUES (@ProfileID, @Code)
        SET @ID = SCOPE_IDENTITY()
    END
    ELSE IF @sAction = 'D' DELETE FROM CompanyGroup WHERE CompanyGroupID = @ID
    ELSE UPDATE CompanyGroup SET CSETName = @Code WHERE CompanyGroupID = @ID
    SELECT @ID
END
GO

CREATE PROCEDURE sADM_CompanyGroup_SELECT
    @EntityID int
AS
    SELECT Group_ProfileID AS ID, Name AS Description, Code FROM vADM_CompanyGroup ORDER BY Name
GO

-- ----- Companies (by NAIC code): a profile (class 13) each, in a company group;
-- 'A|U|D~CompanyNAICID~NAICCode~Name~CompanyGroupID'
CREATE VIEW vADM_Company AS
SELECT C.CompanyNAICID, C.NAICCode, P.Name, C.CompanyGroupID, C.ProfileID AS NAIC_ProfileID, C.CompanyType, C.EntityID,
    G.ProfileID AS Group_ProfileID
FROM CompanyNAIC C LEFT JOIN Profile P ON P.ProfileID = C.ProfileID
LEFT JOIN CompanyGroup G ON G.CompanyGroupID = C.CompanyGroupID
GO

CREATE PROCEDURE sADM_Company_GET
    @EntityID int,
    @sFilter varchar(500)
AS
    EXEC sADM_Select 'vADM_Company', '1 = 1', @sFilter
GO

CREATE PROCEDURE sADM_Company_MOD
    @EntityID int,
    @sData varchar(max)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @sAction varchar(1), @ID int, @ProfileID int, @Code varchar(20), @Name varchar(100)
    SET @sAction = UPPER(dbo.fADM_Field(@sData, 1))
    SET @ID = CAST(dbo.fADM_Field(@sData, 2) AS int)
    SET @Code = dbo.fADM_Field(@sData, 3)
    SET @Name = dbo.fADM_Field(@sData, 4)
    SELECT @ProfileID = ProfileID FROM CompanyNAIC WHERE CompanyNAICID = @ID
    EXEC @ProfileID = sADM_Profile_MOD @sAction, @ProfileID, 13, @EntityID, @Code, @Name
    IF @sAction = 'A'
    BEGIN
        INSERT INTO CompanyNAIC (ProfileID, NAICCode, CompanyGroupID, EntityID)
        VALUES (@ProfileID, @Code, CAST(dbo.fADM_Field(@sData, 5) AS int), @EntityID)
        SET @ID = SCOPE_IDENTITY()
    END
    ELSE IF @sAction = 'D' DELETE FROM CompanyNAIC WHERE CompanyNAICID = @ID
    ELSE UPDATE CompanyNAIC SET NAICCode = @Code, CompanyGroupID = CAST(dbo.fADM_Field(@sData, 5) AS int) WHERE CompanyNAICID = @ID
    SELECT @ID
END
GO

CREATE PROCEDURE sADM_Company_SELECT
    @EntityID int
AS
    SELECT CompanyNAICID AS ID, Name AS Description, NAICCode FROM vADM_Company ORDER BY Name
GO

-- ----- Writing companies: the companies an entity writes with (CompanyType set, a row of the entity).
CREATE PROCEDURE sADM_WritingCompany_GET
    @EntityID int,
    @sFilter varchar(500)
AS
BEGIN
    DECLARE @sWhere varchar(80)
    SET @sWhere = 'CompanyType IS NOT NULL AND EntityID = ' + CAST(@EntityID AS varchar(10))
    EXEC sADM_Select 'vADM_Company', @sWhere, @sFilter
END
GO

CREATE PROCEDURE sADM_WritingCompany_SELECT
    @EntityID int
AS
    SELECT CompanyNAICID AS ID, Name AS Description, NAICCode FROM vADM_Company
    WHERE CompanyType IS NOT NULL AND EntityID = @EntityID ORDER BY Name
GO

-- Makes the company profile @ID a company group of type @GroupType (when it is none yet) and returns
-- the group's CompanyGroupID.
CREATE PROCEDURE sADM_Company_CAction
    @EntityID int,
    @GroupType varchar(1),
    @ID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    IF NOT EXISTS (SELECT 1 FROM CompanyGroup WHERE ProfileID = @ID)
        INSERT INTO CompanyGroup (ProfileID, CSETName, GroupType) SELECT ProfileID, Code, @GroupType FROM Profile WHERE ProfileID = @ID
    SELECT CompanyGroupID FROM CompanyGroup WHERE ProfileID = @ID
END
GO

-- Makes the NAIC company profile a writing company (of type @CompanyType) of the entity in the group
-- of @CompanyGroup_ProfileID, and returns its CompanyNAICID.
CREATE PROCEDURE sADM_WritingCompany_CAction
    @EntityID int,
    @CompanyType varchar(1),
    @CompanyNAIC_ProfileID int,
    @CompanyGroup_ProfileID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @CompanyGroupID int, @CompanyNAICID int
    SELECT @CompanyGroupID = CompanyGroupID FROM CompanyGroup WHERE ProfileID = @CompanyGroup_ProfileID
    SELECT @CompanyNAICID = CompanyNAICID FROM CompanyNAIC WHERE ProfileID = @CompanyNAIC_ProfileID AND EntityID = @EntityID
    IF @CompanyNAICID IS NULL
    BEGIN
        INSERT INTO CompanyNAIC (ProfileID, CompanyGroupID, NAICCode, CompanyType, EntityID)
        SELECT ProfileID, @CompanyGroupID, Code, @CompanyType, @EntityID FROM Profile WHERE ProfileID = @CompanyNAIC_ProfileID
        SET @CompanyNAICID = SCOPE_IDENTITY()
    END
    ELSE UPDATE CompanyNAIC SET CompanyGroupID = @CompanyGroupID, CompanyType = @CompanyType WHERE CompanyNAICID = @CompanyNAICID
    SELECT @CompanyNAICID
END
GO

-- ----- Images: the entity's agency logo and the company group's icon (file names under Logos\ and Icons\).
CREATE PROCEDURE sADM_EntityAgencyLogo_MOD
    @ProfileID int,
    @FileName varchar(100)
AS
    UPDATE Entity SET LogoFileName = @FileName WHERE ProfileID = @ProfileID
GO

CREATE PROCEDURE sADM_EntityAgencyLogo_GET
    @ProfileID int
AS
    SELECT ProfileID, LogoFileName FROM Entity WHERE ProfileID = @ProfileID
GO

CREATE PROCEDURE sADM_CompanyGroupIcon_MOD
    @ProfileID int,
    @FileName varchar(100)
AS
    UPDATE CompanyGroup SET ImagePath = @FileName WHERE ProfileID = @ProfileID
GO

CREATE PROCEDURE sADM_CompanyGroup_IsSystemGroup
    @ProfileID int
AS
    SELECT ProfileID, SystemGroupInd FROM CompanyGroup WHERE ProfileID = @ProfileID
GO

-- A positive count when the company group of the profile is Progressive.
CREATE PROCEDURE sADM_IsProgressive
    @ProfileID int
AS
    SELECT COUNT(*) FROM CompanyGroup WHERE ProfileID = @ProfileID AND ProgressiveInd = 1
GO

-- ----- Company contracts (the shared CompanyContract table): the contract numbers the agency holds with a company group.

CREATE PROCEDURE sADM_CompanyContracts_SELECT
    @EntityID int,
    @sFilter varchar(500)
AS
BEGIN
    DECLARE @sWhere varchar(50)
    SET @sWhere = 'EntityID = ' + CAST(@EntityID AS varchar(10))
    EXEC sADM_Select 'CompanyContract', @sWhere, @sFilter
END
GO

CREATE PROCEDURE sADM_CompanyContractNoID_SELECT
    @EntityID int,
    @Group_ProfileID int
AS
    SELECT CompanyContractID AS ID, ContractNo AS Description FROM CompanyContract
    WHERE EntityID = @EntityID AND Group_ProfileID = @Group_ProfileID ORDER BY ContractNo
GO

-- ----- Code lists kept per entity (CodeType = the section): cause of loss, catastrophe codes, status codes,
-- LOB groups, other settings and the descriptions of transformed policies (unique data fields: UniqueDataField).
-- Rows: 'A~0~Code~Description', 'U~ADMCodeID~Code~Description', 'D~ADMCodeID'.
CREATE TABLE ADMCode (
    ADMCodeID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    CodeType varchar(30) NOT NULL,
    Code varchar(50) NULL,
    Description varchar(255) NULL
)
GO

CREATE PROCEDURE sADM_Code_GET
    @CodeType varchar(30),
    @EntityID int,
    @sFilter varchar(500)
AS
BEGIN
    DECLARE @sWhere varchar(100)
    SET @sWhere = 'EntityID = ' + CAST(@EntityID AS varchar(10)) + ' AND CodeType = ''' + @CodeType + ''''
    EXEC sADM_Select 'ADMCode', @sWhere, @sFilter
END
GO

CREATE PROCEDURE sADM_Code_INSERT
    @CodeType varchar(30),
    @EntityID int,
    @Code varchar(50),
    @Description varchar(255)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO ADMCode (EntityID, CodeType, Code, Description) VALUES (@EntityID, @CodeType, @Code, @Description)
    SELECT CAST(SCOPE_IDENTITY() AS int)
END
GO

CREATE PROCEDURE sADM_Code_Update
    @ADMCodeID int,
    @Code varchar(50),
    @Description varchar(255)
AS
    UPDATE ADMCode SET Code = @Code, Description = @Description WHERE ADMCodeID = @ADMCodeID
GO

CREATE PROCEDURE sADM_Code_DELETE
    @ADMCodeID int
AS
    DELETE FROM ADMCode WHERE ADMCodeID = @ADMCodeID
GO

CREATE PROCEDURE sADM_CauseOfLoss_GET @EntityID int, @sFilter varchar(500) AS EXEC sADM_Code_GET 'CauseOfLoss', @EntityID, @sFilter
GO
CREATE PROCEDURE sADM_CauseOfLoss_INSERT @EntityID int, @Code varchar(50), @Description varchar(255) AS EXEC sADM_Code_INSERT 'CauseOfLoss', @EntityID, @Code, @Description
GO
CREATE PROCEDURE sADM_CauseOfLoss_Update @ID int, @Code varchar(50), @Description varchar(255) AS EXEC sADM_Code_Update @ID, @Code, @Description
GO
CREATE PROCEDURE sADM_CauseOfLoss_DELETE @ID int AS EXEC sADM_Code_DELETE @ID
GO
CREATE PROCEDURE sADM_CauseOfLoss_SELECT @EntityID int AS SELECT ADMCodeID AS ID, Description, Code FROM ADMCode WHERE CodeType = 'CauseOfLoss' AND EntityID = @EntityID ORDER BY Description
GO
CREATE PROCEDURE sADM_CatastropheCodes_GET @EntityID int, @sFilter varchar(500) AS EXEC sADM_Code_GET 'CatastropheCodes', @EntityID, @sFilter
GO
CREATE PROCEDURE sADM_CatastropheCodes_INSERT @EntityID int, @Code varchar(50), @Description varchar(255) AS EXEC sADM_Code_INSERT 'CatastropheCodes', @EntityID, @Code, @Description
GO
CREATE PROCEDURE sADM_CatastropheCodes_Update @ID int, @Code varchar(50), @Description varchar(255) AS EXEC sADM_Code_Update @ID, @Code, @Description
GO
CREATE PROCEDURE sADM_CatastropheCodes_DELETE @ID int AS EXEC sADM_Code_DELETE @ID
GO
CREATE PROCEDURE sADM_CatastropheCodes_SELECT @EntityID int AS SELECT ADMCodeID AS ID, Description, Code FROM ADMCode WHERE CodeType = 'CatastropheCodes' AND EntityID = @EntityID ORDER BY Description
GO
CREATE PROCEDURE sADM_StatusCodes_GET @EntityID int, @sFilter varchar(500) AS EXEC sADM_Code_GET 'StatusCodes', @EntityID, @sFilter
GO
CREATE PROCEDURE sADM_StatusCodes_INSERT @EntityID int, @Code varchar(50), @Description varchar(255) AS EXEC sADM_Code_INSERT 'StatusCodes', @EntityID, @Code, @Description
GO
CREATE PROCEDURE sADM_StatusCodes_Update @ID int, @Code varchar(50), @Description varchar(255) AS EXEC sADM_Code_Update @ID, @Code, @Description
GO
CREATE PROCEDURE sADM_StatusCodes_DELETE @ID int AS EXEC sADM_Code_DELETE @ID
GO
CREATE PROCEDURE sADM_StatusCodes_SELECT @EntityID int AS SELECT ADMCodeID AS ID, Description, Code FROM ADMCode WHERE CodeType = 'StatusCodes' AND EntityID = @EntityID ORDER BY Description
GO
CREATE PROCEDURE sADM_LOBGroups_GET @EntityID int, @sFilter varchar(500) AS EXEC sADM_Code_GET 'LOBGroups', @EntityID, @sFilter
GO
CREATE PROCEDURE sADM_LOBGroups_INSERT @EntityID int, @Code varchar(50), @Description varchar(255) AS EXEC sADM_Code_INSERT 'LOBGroups', @EntityID, @Code, @Description
GO
CREATE PROCEDURE sADM_LOBGroups_Update @ID int, @Code varchar(50), @Description varchar(255) AS EXEC sADM_Code_Update @ID, @Code, @Description
GO
CREATE PROCEDURE sADM_LOBGroups_DELETE @ID int AS EXEC sADM_Code_DELETE @ID
GO
CREATE PROCEDURE sADM_LOBGroups_SELECT @EntityID int AS SELECT ADMCodeID AS ID, Description, Code FROM ADMCode WHERE CodeType = 'LOBGroups' AND EntityID = @EntityID ORDER BY Description
GO
-- Unique data fields: the UniqueDataField rows that the client's unique data, the desktop search and the letter
-- editor read, under the code lists' names (Description = FieldName).
CREATE VIEW vADM_UniqueData AS SELECT UniqueDataFieldID AS ADMCodeID, EntityID, Code, FieldName AS Description FROM UniqueDataField
GO
CREATE PROCEDURE sADM_UniqueData_GET @EntityID int, @sFilter varchar(500)
AS
BEGIN
    DECLARE @sWhere varchar(50)
    SET @sWhere = 'EntityID = ' + CAST(@EntityID AS varchar(10))
    EXEC sADM_Select 'vADM_UniqueData', @sWhere, @sFilter
END
GO
CREATE PROCEDURE sADM_UniqueData_INSERT @EntityID int, @Code varchar(50), @Description varchar(255)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO UniqueDataField (EntityID, Code, FieldName) VALUES (@EntityID, @Code, @Description)
    SELECT CAST(SCOPE_IDENTITY() AS int)
END
GO
CREATE PROCEDURE sADM_UniqueData_Update @ID int, @Code varchar(50), @Description varchar(255) AS UPDATE UniqueDataField SET Code = @Code, FieldName = @Description WHERE UniqueDataFieldID = @ID
GO
CREATE PROCEDURE sADM_UniqueData_DELETE @ID int AS DELETE FROM UniqueDataField WHERE UniqueDataFieldID = @ID
GO
CREATE PROCEDURE sADM_Other_GET @EntityID int, @sFilter varchar(500) AS EXEC sADM_Code_GET 'Other', @EntityID, @sFilter
GO
CREATE PROCEDURE sADM_Other_INSERT @EntityID int, @Code varchar(50), @Description varchar(255) AS EXEC sADM_Code_INSERT 'Other', @EntityID, @Code, @Description
GO
CREATE PROCEDURE sADM_Other_Update @ID int, @Code varchar(50), @Description varchar(255) AS EXEC sADM_Code_Update @ID, @Code, @Description
GO
CREATE PROCEDURE sADM_Other_DELETE @ID int AS EXEC sADM_Code_DELETE @ID
GO
CREATE PROCEDURE sADM_XFormPolDescription_GET @EntityID int, @sFilter varchar(500) AS EXEC sADM_Code_GET 'XFormPolDescription', @EntityID, @sFilter
GO
CREATE PROCEDURE sADM_XFormPolDescription_INSERT @EntityID int, @Code varchar(50), @Description varchar(255) AS EXEC sADM_Code_INSERT 'XFormPolDescription', @EntityID, @Code, @Description
GO
CREATE PROCEDURE sADM_XFormPolDescription_Update @ID int, @Code varchar(50), @Description varchar(255) AS EXEC sADM_Code_Update @ID, @Code, @Description
GO
CREATE PROCEDURE sADM_XFormPolDescription_DELETE @ID int AS EXEC sADM_Code_DELETE @ID
GO

-- ----- Client and contact types: the profile types of classes 1 and 2. Rows: 'A~0~Description', ...
CREATE PROCEDURE sADM_ProfileType_GET @ProfileClassID int, @sFilter varchar(500)
AS
BEGIN
    DECLARE @sWhere varchar(50)
    SET @sWhere = 'ProfileClassID = ' + CAST(@ProfileClassID AS varchar(10))
    EXEC sADM_Select 'ProfileType', @sWhere, @sFilter
END
GO
CREATE PROCEDURE sADM_ProfileType_INSERT @ProfileClassID int, @Description varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO ProfileType (ProfileClassID, Description) VALUES (@ProfileClassID, @Description)
    SELECT CAST(SCOPE_IDENTITY() AS int)
END
GO
CREATE PROCEDURE sADM_ClientTypes_GET @EntityID int, @sFilter varchar(500) AS EXEC sADM_ProfileType_GET 1, @sFilter
GO
CREATE PROCEDURE sADM_ClientTypes_INSERT @EntityID int, @Description varchar(50) AS EXEC sADM_ProfileType_INSERT 1, @Description
GO
CREATE PROCEDURE sADM_ClientTypes_Update @ID int, @Description varchar(50) AS UPDATE ProfileType SET Description = @Description WHERE ProfileTypeID = @ID
GO
CREATE PROCEDURE sADM_ClientTypes_DELETE @ID int AS DELETE FROM ProfileType WHERE ProfileTypeID = @ID
GO
CREATE PROCEDURE sADM_ClientTypes_SELECT @EntityID int AS SELECT ProfileTypeID AS ID, Description FROM ProfileType WHERE ProfileClassID = 1 ORDER BY Description
GO
CREATE PROCEDURE sADM_ContactTypes_GET @EntityID int, @sFilter varchar(500) AS EXEC sADM_ProfileType_GET 2, @sFilter
GO
CREATE PROCEDURE sADM_ContactTypes_INSERT @EntityID int, @Description varchar(50) AS EXEC sADM_ProfileType_INSERT 2, @Description
GO
CREATE PROCEDURE sADM_ContactTypes_Update @ID int, @Description varchar(50) AS UPDATE ProfileType SET Description = @Description WHERE ProfileTypeID = @ID
GO
CREATE PROCEDURE sADM_ContactTypes_DELETE @ID int AS DELETE FROM ProfileType WHERE ProfileTypeID = @ID
GO
CREATE PROCEDURE sADM_ContactTypes_SELECT @EntityID int AS SELECT ProfileTypeID AS ID, Description FROM ProfileType WHERE ProfileClassID = 2 ORDER BY Description
GO

-- ----- Profile statuses (agency-wide). Rows: 'A~0~Description', ...
CREATE PROCEDURE sADM_ProfileStatus_GET @EntityID int, @sFilter varchar(500) AS EXEC sADM_Select 'ProfileStatus', '1 = 1', @sFilter
GO
CREATE PROCEDURE sADM_ProfileStatus_INSERT @EntityID int, @Description varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO ProfileStatus (Description) VALUES (@Description)
    SELECT CAST(SCOPE_IDENTITY() AS int)
END
GO
CREATE PROCEDURE sADM_ProfileStatus_Update @ID int, @Description varchar(50) AS UPDATE ProfileStatus SET Description = @Description WHERE ProfileStatusID = @ID
GO
CREATE PROCEDURE sADM_ProfileStatus_DELETE @ID int AS DELETE FROM ProfileStatus WHERE ProfileStatusID = @ID
GO
CREATE PROCEDURE sADM_ProfileStatus_SELECT @EntityID int AS SELECT ProfileStatusID AS ID, Description FROM ProfileStatus ORDER BY Description
GO

-- ----- Lines of business (agency-wide). Rows: 'A~0~LOBCd~LOBDescription~WebInd', ...
CREATE PROCEDURE sADM_LOBs_GET @EntityID int, @sFilter varchar(500) AS EXEC sADM_Select 'PolLOB', '1 = 1', @sFilter
GO
CREATE PROCEDURE sADM_LOBs_INSERT @EntityID int, @LOBCd varchar(10), @LOBDescription varchar(100), @WebInd bit
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO PolLOB (LOBCd, LOBDescription, WebInd) VALUES (@LOBCd, @LOBDescription, ISNULL(@WebInd, 0))
    SELECT CAST(SCOPE_IDENTITY() AS int)
END
GO
CREATE PROCEDURE sADM_LOBs_Update @ID int, @LOBCd varchar(10), @LOBDescription varchar(100), @WebInd bit
AS UPDATE PolLOB SET LOBCd = @LOBCd, LOBDescription = @LOBDescription, WebInd = ISNULL(@WebInd, 0) WHERE PolLOBID = @ID
GO
CREATE PROCEDURE sADM_LOBs_DELETE @ID int AS DELETE FROM PolLOB WHERE PolLOBID = @ID
GO
CREATE PROCEDURE sADM_LOBs_SELECT @EntityID int AS SELECT PolLOBID AS ID, LOBDescription AS Description, LOBCd FROM PolLOB ORDER BY LOBDescription
GO

-- ----- IVANS mailbox accounts of an entity. Rows: 'A~EntityKey~0~Account~UserID~Password',
-- 'U~EntityKey~IVANSSettingID~Account~UserID~Password', 'D~EntityKey~IVANSSettingID'.
CREATE TABLE IVANSSetting (
    IVANSSettingID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID smallint NOT NULL,
    Account varchar(20) NULL,
    UserID varchar(20) NULL,
    Password varchar(50) NULL
)
GO

CREATE PROCEDURE sADM_IVANSSettings_GET
    @EntityID int,
    @sFilter varchar(500)
AS
BEGIN
    DECLARE @sWhere varchar(50)
    SET @sWhere = 'EntityID = ' + CAST(@EntityID AS varchar(10))
    EXEC sADM_Select 'IVANSSetting', @sWhere, @sFilter
END
GO

CREATE PROCEDURE sADM_IVANSSettings_INSERT
    @EntityKey int,
    @Account varchar(20),
    @UserID varchar(20),
    @Password varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO IVANSSetting (EntityID, Account, UserID, Password) VALUES (@EntityKey, @Account, @UserID, @Password)
    SELECT CAST(SCOPE_IDENTITY() AS int)
END
GO

CREATE PROCEDURE sADM_IVANSSettings_Update
    @EntityKey int,
    @IVANSSettingID int,
    @Account varchar(20),
    @UserID varchar(20),
    @Password varchar(50)
AS
    UPDATE IVANSSetting SET EntityID = @EntityKey, Account = @Account, UserID = @UserID, Password = @Password
    WHERE IVANSSettingID = @IVANSSettingID
GO

CREATE PROCEDURE sADM_IVANSSettings_DELETE
    @IVANSSettingID int
AS
    DELETE FROM IVANSSetting WHERE IVANSSettingID = @IVANSSettingID
GO

-- The IVANS accounts of every entity, for the IVANS download.
CREATE PROCEDURE sPOL_GetEnterpriseIvansSettings
AS
    SELECT Account, UserID, Password, EntityID FROM IVANSSetting ORDER BY EntityID, IVANSSettingID
GO

-- ----- Company downloads: whether an entity downloads a company group and how its imports run.
-- Rows: 'A~0~Group_ProfileID~DownloadActiveInd~QMProcessing', ...
CREATE TABLE CompanyDownload (
    CompanyDownloadID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    Group_ProfileID int NOT NULL,
    DownloadActiveInd bit NOT NULL DEFAULT 1,
    QMProcessing bit NOT NULL DEFAULT 1
)
GO

CREATE PROCEDURE sADM_CompanyDownload_GET
    @EntityID int,
    @sFilter varchar(500)
AS
BEGIN
    DECLARE @sWhere varchar(50)
    SET @sWhere = 'EntityID = ' + CAST(@EntityID AS varchar(10))
    EXEC sADM_Select 'CompanyDownload', @sWhere, @sFilter
END
GO

CREATE PROCEDURE sADM_CompanyDownload_INSERT
    @EntityID int,
    @Group_ProfileID int,
    @DownloadActiveInd bit,
    @QMProcessing bit
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO CompanyDownload (EntityID, Group_ProfileID, DownloadActiveInd, QMProcessing)
    VALUES (@EntityID, @Group_ProfileID, @DownloadActiveInd, @QMProcessing)
    SELECT CAST(SCOPE_IDENTITY() AS int)
END
GO

CREATE PROCEDURE sADM_CompanyDownload_Update
    @CompanyDownloadID int,
    @Group_ProfileID int,
    @DownloadActiveInd bit,
    @QMProcessing bit
AS
    UPDATE CompanyDownload SET Group_ProfileID = @Group_ProfileID, DownloadActiveInd = @DownloadActiveInd,
        QMProcessing = @QMProcessing
    WHERE CompanyDownloadID = @CompanyDownloadID
GO

CREATE PROCEDURE sADM_CompanyDownload_DELETE
    @CompanyDownloadID int
AS
    DELETE FROM CompanyDownload WHERE CompanyDownloadID = @CompanyDownloadID
GO

-- The company group whose download folder is named by its code (CSETName), and whether it downloads.
CREATE PROCEDURE sPOL_GetCompanyGroupDetails
    @CSetID varchar(50)
AS
    SELECT P.Name AS GroupCompanyName, G.ProfileID AS Group_ProfileID,
        CAST(CASE WHEN EXISTS (SELECT 1 FROM CompanyDownload D WHERE D.Group_ProfileID = G.ProfileID AND D.DownloadActiveInd = 1)
            THEN 1 ELSE 0 END AS bit) AS DownloadActiveInd
    FROM CompanyGroup G INNER JOIN Profile P ON P.ProfileID = G.ProfileID
    WHERE G.CSETName = @CSetID
GO

-- ----- FTP settings: where the files of a company group are fetched from.
-- Rows: 'A~0~Group_ProfileID~FTPMethod~FTPAddress~FTPUID~FTPPWD~FTPDLPath', ...
CREATE TABLE FTPSetting (
    FTPSettingID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    Group_ProfileID int NOT NULL,
    FTPMethod varchar(10) NOT NULL,
    FTPAddress varchar(100) NOT NULL,
    FTPUID varchar(50) NULL,
    FTPPWD varchar(50) NULL,
    FTPDLPath varchar(255) NULL
)
GO

CREATE PROCEDURE sADM_FTPSettings_GET
    @EntityID int,
    @sFilter varchar(500)
AS
BEGIN
    DECLARE @sWhere varchar(50)
    SET @sWhere = 'EntityID = ' + CAST(@EntityID AS varchar(10))
    EXEC sADM_Select 'FTPSetting', @sWhere, @sFilter
END
GO

CREATE PROCEDURE sADM_FTPSettings_INSERT
    @EntityID int,
    @Group_ProfileID int,
    @FTPMethod varchar(10),
    @FTPAddress varchar(100),
    @FTPUID varchar(50),
    @FTPPWD varchar(50),
    @FTPDLPath varchar(255)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO FTPSetting (EntityID, Group_ProfileID, FTPMethod, FTPAddress, FTPUID, FTPPWD, FTPDLPath)
    VALUES (@EntityID, @Group_ProfileID, @FTPMethod, @FTPAddress, @FTPUID, @FTPPWD, @FTPDLPath)
    SELECT CAST(SCOPE_IDENTITY() AS int)
END
GO

CREATE PROCEDURE sADM_FTPSettings_Update
    @FTPSettingID int,
    @Group_ProfileID int,
    @FTPMethod varchar(10),
    @FTPAddress varchar(100),
    @FTPUID varchar(50),
    @FTPPWD varchar(50),
    @FTPDLPath varchar(255)
AS
    UPDATE FTPSetting SET Group_ProfileID = @Group_ProfileID, FTPMethod = @FTPMethod, FTPAddress = @FTPAddress,
        FTPUID = @FTPUID, FTPPWD = @FTPPWD, FTPDLPath = @FTPDLPath
    WHERE FTPSettingID = @FTPSettingID
GO

CREATE PROCEDURE sADM_FTPSettings_DELETE
    @FTPSettingID int
AS
    DELETE FROM FTPSetting WHERE FTPSettingID = @FTPSettingID
GO

-- The FTP companies to download: one row per FTP setting of a company group, with the group's profile
-- and code (the name of its download folder).
CREATE PROCEDURE sPOL_GetCompanyListForFTP
AS
    SELECT G.ProfileID, G.CSETName AS Code, F.FTPMethod, F.FTPAddress, F.FTPUID, F.FTPPWD, F.FTPDLPath
    FROM FTPSetting F INNER JOIN CompanyGroup G ON G.ProfileID = F.Group_ProfileID
    ORDER BY G.CSETName
GO

-- The agency's credentials on the vendor's FTP server (message downloads).
CREATE PROCEDURE sSYS_GetFTPCredentials
AS
    SELECT FTP_UID, FTP_PWD FROM Enterprise WHERE FTP_UID IS NOT NULL
GO

-- ----- Transformation station products: the vendor codes of each product of an entity.
-- Rows: 'A~0~TSProductID~Code', ...
CREATE TABLE TSProductCode (
    TSProductCodeID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    TSProductID varchar(20) NOT NULL,
    Code varchar(50) NOT NULL
)
GO

CREATE PROCEDURE sADM_TransformStation_GET
    @EntityID int,
    @sFilter varchar(500)
AS
BEGIN
    DECLARE @sWhere varchar(50)
    SET @sWhere = 'EntityID = ' + CAST(@EntityID AS varchar(10))
    EXEC sADM_Select 'TSProductCode', @sWhere, @sFilter
END
GO

CREATE PROCEDURE sADM_TransformStation_INSERT
    @EntityID int,
    @TSProductID varchar(20),
    @Code varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO TSProductCode (EntityID, TSProductID, Code) VALUES (@EntityID, @TSProductID, @Code)
    SELECT CAST(SCOPE_IDENTITY() AS int)
END
GO

CREATE PROCEDURE sADM_TransformStation_Update
    @TSProductCodeID int,
    @TSProductID varchar(20),
    @Code varchar(50)
AS
    UPDATE TSProductCode SET TSProductID = @TSProductID, Code = @Code WHERE TSProductCodeID = @TSProductCodeID
GO

CREATE PROCEDURE sADM_TransformStation_DELETE
    @TSProductCodeID int
AS
    DELETE FROM TSProductCode WHERE TSProductCodeID = @TSProductCodeID
GO

CREATE PROCEDURE sADM_GetTSProducts
    @EntityID int
AS
    SELECT TSProductID, Code FROM TSProductCode WHERE EntityID = @EntityID ORDER BY TSProductID, Code
GO

-- ----- Web links of company groups (CompanyWebLink, below). Rows: 'A~0~CompanyGroupID~URL~Active', ...
CREATE PROCEDURE sADM_WebLink_GET
    @EntityID int,
    @sFilter varchar(500)
AS
BEGIN
    DECLARE @sWhere varchar(50)
    SET @sWhere = 'EntityID = ' + CAST(@EntityID AS varchar(10))
    EXEC sADM_Select 'CompanyWebLink', @sWhere, @sFilter
END
GO

CREATE PROCEDURE sADM_WebLink_INSERT
    @EntityID int,
    @CompanyGroupID int,
    @URL varchar(255),
    @Active bit
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO CompanyWebLink (CompanyGroupID, EntityID, URL, Active) VALUES (@CompanyGroupID, @EntityID, @URL, @Active)
    SELECT CAST(SCOPE_IDENTITY() AS int)
END
GO

CREATE PROCEDURE sADM_WebLink_Update
    @CompanyWebLinkID int,
    @CompanyGroupID int,
    @URL varchar(255),
    @Active bit
AS
    UPDATE CompanyWebLink SET CompanyGroupID = @CompanyGroupID, URL = @URL, Active = @Active
    WHERE CompanyWebLinkID = @CompanyWebLinkID
GO

CREATE PROCEDURE sADM_WebLink_DELETE
    @CompanyWebLinkID int
AS
BEGIN
    DELETE FROM CompanyWebLinkFn WHERE CompanyWebLinkID = @CompanyWebLinkID
    DELETE FROM CompanyWebLink WHERE CompanyWebLinkID = @CompanyWebLinkID
END
GO

-- ----- Note types, titles of to-do lists and their steps (the shared notes tables).
CREATE PROCEDURE sADM_NoteType_SELECT
    @EntityID int,
    @sFilter varchar(500)
AS
    EXEC sADM_Select 'NoteType', '1 = 1', @sFilter
GO

CREATE PROCEDURE sADM_NoteTitles_GET
    @EntityID int,
    @sFilter varchar(500)
AS
BEGIN
    DECLARE @sWhere varchar(50)
    SET @sWhere = 'EntityID = ' + CAST(@EntityID AS varchar(10))
    EXEC sADM_Select 'NoteTitle', @sWhere, @sFilter
END
GO

-- 'A|U|D~NoteTitleID~Title~Source'; @sMappedValues: the descriptions of its steps, in order.
CREATE PROCEDURE sADM_NoteTitles_MOD
    @EntityID int,
    @sData varchar(max),
    @sMappedValues varchar(1000)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @sAction varchar(1), @ID int, @i int, @sStep varchar(50)
    SET @sAction = UPPER(dbo.fADM_Field(@sData, 1))
    SET @ID = CAST(dbo.fADM_Field(@sData, 2) AS int)
    IF @sAction = 'A'
    BEGIN
        INSERT INTO NoteTitle (EntityID, Title, Source) VALUES (@EntityID, dbo.fADM_Field(@sData, 3), CAST(dbo.fADM_Field(@sData, 4) AS int))
        SET @ID = SCOPE_IDENTITY()
    END
    ELSE IF @sAction = 'U'
        UPDATE NoteTitle SET Title = dbo.fADM_Field(@sData, 3), Source = CAST(dbo.fADM_Field(@sData, 4) AS int) WHERE NoteTitleID = @ID
    DELETE FROM NoteStepTemplate WHERE NoteTitleID = @ID
    IF @sAction = 'D' DELETE FROM NoteTitle WHERE NoteTitleID = @ID
    ELSE
    BEGIN
        SET @i = 1
        SET @sStep = dbo.fADM_Field(@sMappedValues, 1)
        WHILE @sStep IS NOT NULL
        BEGIN
            IF LEN(@sStep) > 0 INSERT INTO NoteStepTemplate (NoteTitleID, StepDescription, SortOrder) VALUES (@ID, @sStep, @i)
            SET @i = @i + 1
            SET @sStep = dbo.fADM_Field(@sMappedValues, @i)
        END
        UPDATE NoteTitle SET NoteSteps = (SELECT COUNT(*) FROM NoteStepTemplate WHERE NoteTitleID = @ID) WHERE NoteTitleID = @ID
    END
    SELECT CAST(@ID AS varchar(10))
END
GO

CREATE PROCEDURE sADM_NoteToDoSteps_GET
    @EntityID int,
    @sFilter varchar(500)
AS
BEGIN
    DECLARE @sWhere varchar(100)
    SET @sWhere = 'NoteTitleID IN (SELECT NoteTitleID FROM NoteTitle WHERE EntityID = ' + CAST(@EntityID AS varchar(10)) + ')'
    EXEC sADM_Select 'NoteStepTemplate', @sWhere, @sFilter
END
GO

-- 'A|U|D~NoteStepTemplateID~NoteTitleID~StepDescription~SortOrder'
CREATE PROCEDURE sADM_NoteToDoSteps_MOD
    @EntityID int,
    @sData varchar(max),
    @sMappedValues varchar(1000)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @sAction varchar(1), @ID int
    SET @sAction = UPPER(dbo.fADM_Field(@sData, 1))
    SET @ID = CAST(dbo.fADM_Field(@sData, 2) AS int)
    IF @sAction = 'A'
    BEGIN
        INSERT INTO NoteStepTemplate (NoteTitleID, StepDescription, SortOrder)
        VALUES (CAST(dbo.fADM_Field(@sData, 3) AS int), dbo.fADM_Field(@sData, 4), CAST(dbo.fADM_Field(@sData, 5) AS int))
        SET @ID = SCOPE_IDENTITY()
    END
    ELSE IF @sAction = 'D' DELETE FROM NoteStepTemplate WHERE NoteStepTemplateID = @ID
    ELSE UPDATE NoteStepTemplate SET StepDescription = dbo.fADM_Field(@sData, 4), SortOrder = CAST(dbo.fADM_Field(@sData, 5) AS int)
        WHERE NoteStepTemplateID = @ID
    SELECT CAST(@ID AS varchar(10))
END
GO

-- ----- ACORD forms and the groups they are listed in.
CREATE TABLE Form (
    FormID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    FormName varchar(100) NOT NULL,
    Description varchar(255) NULL,
    State varchar(11) NULL,
    TemplateName varchar(100) NULL
)
GO

CREATE TABLE FormGroup (
    FormGroupID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    FormGroupName varchar(255) NOT NULL
)
GO

CREATE TABLE FormGroupForm (
    FormGroupID int NOT NULL,
    FormID int NOT NULL
)
GO

CREATE PROCEDURE sADM_Forms_GET
    @EntityID int,
    @sFilter varchar(500)
AS
    EXEC sADM_Select 'Form', '1 = 1', @sFilter
GO

-- 'A|U|D~FormID~FormName~Description~State~TemplateName'; @sMappedValues: the form's FormGroupIDs.
CREATE PROCEDURE sADM_Forms_MOD
    @EntityID int,
    @sData varchar(max),
    @sMappedValues varchar(1000)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @sAction varchar(1), @ID int, @i int, @sGroup varchar(20)
    SET @sAction = UPPER(dbo.fADM_Field(@sData, 1))
    SET @ID = CAST(dbo.fADM_Field(@sData, 2) AS int)
    IF @sAction = 'A'
    BEGIN
        INSERT INTO Form (FormName, Description, State, TemplateName)
        VALUES (dbo.fADM_Field(@sData, 3), dbo.fADM_Field(@sData, 4), dbo.fADM_Field(@sData, 5), dbo.fADM_Field(@sData, 6))
        SET @ID = SCOPE_IDENTITY()
    END
    ELSE IF @sAction = 'U'
        UPDATE Form SET FormName = dbo.fADM_Field(@sData, 3), Description = dbo.fADM_Field(@sData, 4),
            State = dbo.fADM_Field(@sData, 5), TemplateName = dbo.fADM_Field(@sData, 6)
        WHERE FormID = @ID
    DELETE FROM FormGroupForm WHERE FormID = @ID
    IF @sAction = 'D' DELETE FROM Form WHERE FormID = @ID
    ELSE
    BEGIN
        SET @i = 1
        SET @sGroup = dbo.fADM_Field(@sMappedValues, 1)
        WHILE @sGroup IS NOT NULL
        BEGIN
            IF LEN(@sGroup) > 0 INSERT INTO FormGroupForm (FormGroupID, FormID) VALUES (CAST(@sGroup AS int), @ID)
            SET @i = @i + 1
            SET @sGroup = dbo.fADM_Field(@sMappedValues, @i)
        END
    END
    SELECT CAST(@ID AS varchar(10))
END
GO

CREATE PROCEDURE sADM_FormGroup_GET
    @EntityID int,
    @sFilter varchar(500)
AS
    EXEC sADM_Select 'FormGroup', '1 = 1', @sFilter
GO

-- 'A|U|D~FormGroupID~FormGroupName'; @sMappedValues: the FormIDs of the group.
CREATE PROCEDURE sADM_FormGroup_MOD
    @EntityID int,
    @sData varchar(max),
    @sMappedValues varchar(1000)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @sAction varchar(1), @ID int, @i int, @sForm varchar(20)
    SET @sAction = UPPER(dbo.fADM_Field(@sData, 1))
    SET @ID = CAST(dbo.fADM_Field(@sData, 2) AS int)
    IF @sAction = 'A'
    BEGIN
        INSERT INTO FormGroup (FormGroupName) VALUES (dbo.fADM_Field(@sData, 3))
        SET @ID = SCOPE_IDENTITY()
    END
    ELSE IF @sAction = 'U' UPDATE FormGroup SET FormGroupName = dbo.fADM_Field(@sData, 3) WHERE FormGroupID = @ID
    DELETE FROM FormGroupForm WHERE FormGroupID = @ID
    IF @sAction = 'D' DELETE FROM FormGroup WHERE FormGroupID = @ID
    ELSE
    BEGIN
        SET @i = 1
        SET @sForm = dbo.fADM_Field(@sMappedValues, 1)
        WHILE @sForm IS NOT NULL
        BEGIN
            IF LEN(@sForm) > 0 INSERT INTO FormGroupForm (FormGroupID, FormID) VALUES (@ID, CAST(@sForm AS int))
            SET @i = @i + 1
            SET @sForm = dbo.fADM_Field(@sMappedValues, @i)
        END
    END
    SELECT CAST(@ID AS varchar(10))
END
GO

CREATE PROCEDURE sADM_FormGroup_SELECT
    @EntityID int
AS
    SELECT FormGroupID AS ID, FormGroupName AS Description FROM FormGroup ORDER BY FormGroupName
GO

-- ----- Transformed policies: the states each LOB is transformed for, and the supplemental forms.
CREATE TABLE XFormLOBState (
    XFormLOBStateID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    PolLOBID int NOT NULL,
    State varchar(2) NOT NULL
)
GO

CREATE TABLE XFormSupplemental (
    XFormSupplementalID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    PolLOBID int NOT NULL,
    FormID int NOT NULL
)
GO

CREATE PROCEDURE sADM_XFormLOBState_GET
    @EntityID int,
    @sFilter varchar(500)
AS
BEGIN
    DECLARE @sWhere varchar(50)
    SET @sWhere = 'EntityID = ' + CAST(@EntityID AS varchar(10))
    EXEC sADM_Select 'XFormLOBState', @sWhere, @sFilter
END
GO

-- '~PolLOBID'; @sMappedValues: the LOB's states (they replace the ones it had).
CREATE PROCEDURE sADM_XFormLOBState_MOD
    @EntityID int,
    @sData varchar(max),
    @sMappedValues varchar(1000)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @ID int, @i int, @sState varchar(2)
    SET @ID = CAST(dbo.fADM_Field(@sData, 2) AS int)
    DELETE FROM XFormLOBState WHERE EntityID = @EntityID AND PolLOBID = @ID
    SET @i = 1
    SET @sState = dbo.fADM_Field(@sMappedValues, 1)
    WHILE @sState IS NOT NULL
    BEGIN
        IF LEN(@sState) > 0 INSERT INTO XFormLOBState (EntityID, PolLOBID, State) VALUES (@EntityID, @ID, @sState)
        SET @i = @i + 1
        SET @sState = dbo.fADM_Field(@sMappedValues, @i)
    END
    SELECT CAST(@ID AS varchar(10))
END
GO

CREATE PROCEDURE sADM_XFormSupplemental_GET
    @EntityID int,
    @sFilter varchar(500)
AS
BEGIN
    DECLARE @sWhere varchar(50)
    SET @sWhere = 'EntityID = ' + CAST(@EntityID AS varchar(10))
    EXEC sADM_Select 'XFormSupplemental', @sWhere, @sFilter
END
GO

-- '~PolLOBID'; @sMappedValues: the LOB's supplemental FormIDs (they replace the ones it had).
CREATE PROCEDURE sADM_XFormSupplemental_MOD
    @EntityID int,
    @sData varchar(max),
    @sMappedValues varchar(1000)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @ID int, @i int, @sForm varchar(20)
    SET @ID = CAST(dbo.fADM_Field(@sData, 2) AS int)
    DELETE FROM XFormSupplemental WHERE EntityID = @EntityID AND PolLOBID = @ID
    SET @i = 1
    SET @sForm = dbo.fADM_Field(@sMappedValues, 1)
    WHILE @sForm IS NOT NULL
    BEGIN
        IF LEN(@sForm) > 0 INSERT INTO XFormSupplemental (EntityID, PolLOBID, FormID) VALUES (@EntityID, @ID, CAST(@sForm AS int))
        SET @i = @i + 1
        SET @sForm = dbo.fADM_Field(@sMappedValues, @i)
    END
    SELECT CAST(@ID AS varchar(10))
END
GO

-- ----- Checks before a save: the rows of the section @sTabValue that already match @sFilter.
CREATE PROCEDURE sADM_ValidateData
    @EntityID int,
    @sTabValue varchar(100),
    @sFilter varchar(500)
AS
BEGIN
    DECLARE @sSQL varchar(max)
    SET @sSQL = 'EXEC sADM_' + @sTabValue + '_GET ' + CAST(@EntityID AS varchar(10)) + ', ''' + REPLACE(ISNULL(@sFilter, ''), '''', '''''') + ''''
    EXEC (@sSQL)
END
GO

-- ----- Users to synchronise with: one XML element per active employee of the entity.
CREATE PROCEDURE sADM_GetSyncUserXML
    @EntityID int
AS
    SELECT '<User><EmployeeID>' + CAST(EmployeeID AS varchar(10)) + '</EmployeeID><UserName>' + UserName +
        '</UserName><FullName>' + ISNULL(FullName, '') + '</FullName><Email>' + ISNULL(Email, '') + '</Email></User>' AS ReturnXML
    FROM vADM_Employee WHERE EntityID = @EntityID AND InactiveInd = 0 ORDER BY EmployeeID
GO

-- The employee's profile: of an employee (@sType 'Employee'), or the profile itself when it is an
-- employee's ('Profile'); 0 when there is none.
CREATE FUNCTION fSYS_GetEmployeeProfileID (@sType varchar(10), @ID int)
RETURNS int
AS
BEGIN
    DECLARE @ProfileID int
    IF @sType = 'Employee' SELECT @ProfileID = ProfileID FROM Employee WHERE EmployeeID = @ID
    ELSE SELECT @ProfileID = ProfileID FROM Employee WHERE ProfileID = @ID
    RETURN ISNULL(@ProfileID, 0)
END
GO

-- ----- The features the agency has turned on (by index).
CREATE TABLE SYSFeature (
    FeatureIndex int NOT NULL PRIMARY KEY,
    Enabled int NOT NULL
)
GO

CREATE PROCEDURE sSYS_Features_GET
    @FeatureIndex int
AS
    SELECT ISNULL((SELECT Enabled FROM SYSFeature WHERE FeatureIndex = @FeatureIndex), 0)
GO

-- ----- The items an employee opened last (each a list the client keeps).
CREATE TABLE EmployeeLastAccessed (
    EmployeeID int NOT NULL PRIMARY KEY,
    ClientAccessed varchar(1000) NULL,
    PolicyAccessed varchar(1000) NULL,
    NoteAccessed varchar(1000) NULL,
    ClaimAccessed varchar(1000) NULL,
    ContactAccessed varchar(1000) NULL,
    IndividualAccessed varchar(1000) NULL
)
GO

CREATE PROCEDURE sADM_LastAccessed_UPDATE
    @EmployeeID int,
    @ClientAccessed varchar(1000),
    @PolicyAccessed varchar(1000),
    @NoteAccessed varchar(1000),
    @ClaimAccessed varchar(1000),
    @ContactAccessed varchar(1000),
    @IndividualAccessed varchar(1000)
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM EmployeeLastAccessed WHERE EmployeeID = @EmployeeID
    INSERT INTO EmployeeLastAccessed (EmployeeID, ClientAccessed, PolicyAccessed, NoteAccessed, ClaimAccessed, ContactAccessed, IndividualAccessed)
    VALUES (@EmployeeID, @ClientAccessed, @PolicyAccessed, @NoteAccessed, @ClaimAccessed, @ContactAccessed, @IndividualAccessed)
END
GO

CREATE PROCEDURE sADM_LastAccessed_GET
    @EmployeeID int
AS
    SELECT * FROM EmployeeLastAccessed WHERE EmployeeID = @EmployeeID
GO

-- 1 while the employees marked as CRM users do not outnumber the CRM users the agency holds.
CREATE PROCEDURE sSYS_CheckCRMUserCount
    @AgencyID int
AS
    SELECT CASE WHEN (SELECT COUNT(*) FROM Employee WHERE CRMUserInd = 1 AND InactiveInd = 0)
        <= (SELECT ISNULL(MAX(CRMUsers), 0) FROM Enterprise) THEN 1 ELSE 0 END
GO

-- ----- Roles: an employee holds the role at an ordinal position in an entity.
CREATE TABLE EmployeeRole (
    EntityID int NOT NULL,
    EmployeeID int NOT NULL,
    OrdinalPos int NOT NULL
)
GO

CREATE PROCEDURE sSYS_HasRole
    @EntityID int,
    @EmployeeID int,
    @OrdinalPos int
AS
    SELECT COUNT(*) FROM EmployeeRole WHERE EntityID = @EntityID AND EmployeeID = @EmployeeID AND OrdinalPos = @OrdinalPos
GO

-- ===== CSystem: lookup tables, login and entity information, ACORD forms, alerts =====

-- A lookup table for an entity: runs sSYS_LookupTables_<TableName> (as the client cache does).
CREATE PROCEDURE sSYS_LookupTables
    @EntityID int,
    @TableName varchar(50)
AS
BEGIN
    DECLARE @sSQL varchar(200)
    SET @sSQL = 'EXEC sSYS_LookupTables_' + @TableName + ' @EntityID = ' + CAST(@EntityID AS varchar(10))
    EXEC (@sSQL)
END
GO

CREATE PROCEDURE sSYS_LookupTables_States @EntityID int AS SELECT StateCode, StateName FROM State ORDER BY StateCode
GO
CREATE PROCEDURE sSYS_LookupTables_Employees @EntityID int AS EXEC sADM_Employee_SELECT @EntityID
GO
CREATE PROCEDURE sSYS_LookupTables_Branches @EntityID int AS EXEC sADM_Branch_SELECT @EntityID
GO
CREATE PROCEDURE sSYS_LookupTables_Units @EntityID int AS EXEC sADM_Unit_SELECT @EntityID
GO
CREATE PROCEDURE sSYS_LookupTables_LOBs @EntityID int AS EXEC sADM_LOBs_SELECT @EntityID
GO
CREATE PROCEDURE sSYS_LookupTables_CompanyGroups @EntityID int AS EXEC sADM_CompanyGroup_SELECT @EntityID
GO
CREATE PROCEDURE sSYS_LookupTables_StatusCodes @EntityID int AS EXEC sADM_StatusCodes_SELECT @EntityID
GO
CREATE PROCEDURE sSYS_LookupTables_CauseOfLoss @EntityID int AS EXEC sADM_CauseOfLoss_SELECT @EntityID
GO

-- The user of a login name, with the entity and branch the user works in.
CREATE PROCEDURE sSYS_GetLoginUserData
    @LoginID varchar(50)
AS
    SELECT E.EmployeeID, E.UserName, E.FName, E.LName, E.FullName, E.Email, E.EntityID, N.Name AS EntityName,
        E.BranchID, B.Name AS BranchName, E.DepartmentID, E.DivisionID, E.ProfileID
    FROM vADM_Employee E
    LEFT JOIN vADM_Entity N ON N.EntityID = E.EntityID
    LEFT JOIN vADM_Branch B ON B.BranchID = E.BranchID
    WHERE E.UserName = @LoginID AND E.InactiveInd = 0
GO

-- The entity's name, its first address and phone.
CREATE PROCEDURE sSYS_GetEntityData
    @EntityID smallint
AS
    SELECT N.EntityID, N.Code, N.Name, N.ProfileID, N.LogoFileName, A.Addr1, A.Addr2, A.City, A.State, A.ZipCode,
        (SELECT TOP 1 Phone FROM Phone WHERE ProfileID = N.ProfileID ORDER BY PhoneID) AS Phone
    FROM vADM_Entity N
    LEFT JOIN Address A ON A.AddressID = (SELECT MIN(AddressID) FROM Address WHERE ProfileID = N.ProfileID)
    WHERE N.EntityID = @EntityID
GO

-- The forms of a form group for a state (a form without a state serves every state).
CREATE PROCEDURE sFORM_GetACORDForms
    @State varchar(11),
    @FormGroupName varchar(255)
AS
    SELECT F.FormID, F.FormName, F.Description, F.State, F.TemplateName
    FROM Form F
    INNER JOIN FormGroupForm GF ON GF.FormID = F.FormID
    INNER JOIN FormGroup G ON G.FormGroupID = GF.FormGroupID
    WHERE G.FormGroupName = @FormGroupName AND (ISNULL(F.State, '') = '' OR F.State = @State)
    ORDER BY F.FormName
GO

-- The data an ACORD form is filled with: of the policy @ID (@Policy 1) or the claim @ID, the agency's
-- own (@Enterprise 1) or the policy's entity, as one XML text.
CREATE PROCEDURE sFORM_GetFormInfo
    @ID int,
    @Policy bit,
    @Template varchar(100),
    @Enterprise bit,
    @XSetVehicleID int,
    @XSetVehicleHeaderID int,
    @XSetLocationIDs varchar(100),
    @XSetSubLocationIDs varchar(100),
    @XSetAdditionalInterestID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @PolicyID int, @sClaim varchar(500), @sAgency varchar(200)
    SET @sClaim = ''
    IF @Policy = 1 SET @PolicyID = @ID
    ELSE
        SELECT @PolicyID = T.PolicyID,
            @sClaim = '<Claim><ClaimNo>' + ISNULL(C.ClaimCode, '') + '</ClaimNo><LossDt>' + ISNULL(CONVERT(varchar(10), C.LossDt, 101), '') +
                '</LossDt><Description>' + ISNULL(C.LossDesc, '') + '</Description></Claim>'
        FROM PolClaim C INNER JOIN PolTracking T ON T.PolTrackingID = C.PolTrackingID WHERE C.PolClaimID = @ID
    IF @Enterprise = 1 SELECT @sAgency = P.Name FROM Enterprise E INNER JOIN Profile P ON P.ProfileID = E.ProfileID
    ELSE SELECT @sAgency = N.Name FROM Policy P INNER JOIN vADM_Entity N ON N.EntityID = P.EntityID WHERE P.PolicyID = @PolicyID
    SELECT '<FormInfo Template="' + ISNULL(@Template, '') + '"><Agency>' + ISNULL(@sAgency, '') + '</Agency>' +
        '<Policy><PolicyNo>' + ISNULL(P.PolicyNo, '') + '</PolicyNo><EffDt>' + ISNULL(CONVERT(varchar(10), P.EffDt, 101), '') +
        '</EffDt><ExpDt>' + ISNULL(CONVERT(varchar(10), P.ExpDt, 101), '') + '</ExpDt><Insured>' + ISNULL(C.Name, '') +
        '</Insured></Policy>' + @sClaim + '</FormInfo>'
    FROM Policy P LEFT JOIN Profile C ON C.ProfileID = P.Client_ProfileID
    WHERE P.PolicyID = @PolicyID
END
GO

-- Alerts for an employee (of a marketing task, when it has one).
CREATE TABLE SYSAlert (
    SYSAlertID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    AlertTypeID int NOT NULL,
    EmployeeID smallint NOT NULL,
    SubType varchar(50) NULL,
    Category varchar(50) NULL,
    Message varchar(4000) NULL,
    AdditionalInfo varchar(4000) NULL,
    AlertStatus smallint NOT NULL,
    ClearInd bit NOT NULL,
    MktTaskID int NULL,
    AddedTS datetime NOT NULL
)
GO

CREATE PROCEDURE sSYS_Alert_Add
    @AlertTypeID int,
    @EmployeeID smallint,
    @SubType varchar(50),
    @Category varchar(50),
    @Message varchar(4000),
    @AdditionalInfo varchar(4000),
    @AlertStatus smallint,
    @ClearInd bit,
    @iMktTaskId int
AS
    INSERT INTO SYSAlert (AlertTypeID, EmployeeID, SubType, Category, Message, AdditionalInfo, AlertStatus, ClearInd, MktTaskID, AddedTS)
    VALUES (@AlertTypeID, @EmployeeID, @SubType, @Category, @Message, @AdditionalInfo, @AlertStatus, @ClearInd,
        NULLIF(@iMktTaskId, 0), GETDATE())
GO

-- ===== CCacheDB: the items a client caches ('DBName:ItemName'), each with its type, its source and the
-- time it last changed. DataType: 3 a recordset of Source (SQL, with @EntityID and @EmployeeID put in),
-- 1, 2, 4 a server file (file, binary, hash or BI structure) at Source. =====
CREATE TABLE SYSCacheDBItem (
    DBName varchar(20) NOT NULL,
    ItemName varchar(50) NOT NULL,
    DataType tinyint NOT NULL,
    Source varchar(1000) NOT NULL,
    Description varchar(100) NULL,
    LastUpdateTS datetime NOT NULL,
    PRIMARY KEY (DBName, ItemName)
)
GO

-- The summaries' HTML templates (CClient's client, snapshot and individual summaries), from the system database.
INSERT INTO SYSCacheDBItem (DBName, ItemName, DataType, Source, Description, LastUpdateTS) VALUES ('SYSTEM', 'HTMLTemplate', 3,
    'SELECT HTMLTemplateID, TemplateName, TemplateHTML, RepeatingInd, FieldMapping FROM PHXSYS..HTMLTemplate', 'HTML templates', GETDATE())
GO

CREATE PROCEDURE sSYS_CacheDBDefinition
AS
    SELECT DBName, ItemName, DataType, Description, LastUpdateTS FROM SYSCacheDBItem ORDER BY DBName, ItemName
GO

CREATE PROCEDURE sSYS_CacheDBItemDefinition
    @DBName varchar(20)
AS
    SELECT DBName, ItemName, DataType, Description, LastUpdateTS FROM SYSCacheDBItem WHERE DBName = @DBName ORDER BY ItemName
GO

CREATE PROCEDURE sSYS_CacheDBGetItemSource
    @DBName varchar(20),
    @ItemName varchar(50)
AS
    SELECT DataType, Source FROM SYSCacheDBItem WHERE DBName = @DBName AND ItemName = @ItemName
GO

CREATE PROCEDURE sSYS_CacheDBUpdateTS
    @DBName varchar(20),
    @ItemName varchar(50)
AS
    UPDATE SYSCacheDBItem SET LastUpdateTS = GETDATE() WHERE DBName = @DBName AND ItemName = @ItemName
GO

-- ===== Web links: a company group's web site (one per entity) and the functions it offers, the logins
-- of employees on it and the log of its use. =====
CREATE TABLE CompanyWebLink (
    CompanyWebLinkID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CompanyGroupID int NOT NULL,
    EntityID int NOT NULL,
    URL varchar(255) NULL,
    Method tinyint NOT NULL DEFAULT 0,
    BasicAuthInd bit NOT NULL DEFAULT 0,
    EncryptionType tinyint NOT NULL DEFAULT 0,
    EncryptedPwd varchar(100) NULL,
    Active bit NOT NULL DEFAULT 0,
    UpdatedBy int NULL,
    UpdatedTS datetime NULL
)
GO

CREATE TABLE CompanyWebLinkFn (
    CompanyWebLinkFnID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    CompanyWebLinkID int NOT NULL,
    FunctionKey varchar(50) NULL,
    FunctionDesc varchar(100) NULL,
    IconType varchar(20) NULL,
    SendPolicyInd bit NOT NULL DEFAULT 0,
    TransactionType varchar(20) NULL,
    PassStr varchar(1000) NULL,
    HiddenInd bit NOT NULL DEFAULT 0,
    Header1 varchar(255) NULL,
    Header2 varchar(255) NULL,
    Header3 varchar(255) NULL,
    PostTarget varchar(255) NULL,
    ErrorCode varchar(50) NULL,
    ErrorText varchar(255) NULL,
    ResponseNode varchar(100) NULL,
    NewAction tinyint NOT NULL DEFAULT 0,
    URL1 varchar(255) NULL,
    URL2 varchar(255) NULL,
    WaitGraphic varchar(100) NULL,
    ShowSplash tinyint NOT NULL DEFAULT 0,
    TemplateXML varchar(max) NULL,
    CRLFFormatInd bit NOT NULL DEFAULT 0
)
GO

CREATE TABLE WebLinkUserInfo (
    WebLinkUserInfoID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Group_ProfileID int NOT NULL,
    EmployeeID smallint NOT NULL,
    LogonID varchar(50) NULL,
    LogonPwd varchar(50) NULL,
    ProgressivePwd varchar(50) NULL
)
GO

CREATE TABLE WebLinkLog (
    WebLinkLogID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PolicyID int NOT NULL,
    EmployeeID int NOT NULL,
    Success bit NOT NULL,
    Description varchar(100) NULL,
    LogTS datetime NOT NULL
)
GO

-- The configuration of a company group's active web links as the system last took it in.
CREATE TABLE WebLinkSysConfiguration (
    Group_ProfileID int NOT NULL,
    EntityID int NOT NULL,
    URL varchar(255) NULL,
    Method tinyint NOT NULL,
    Functions int NOT NULL,
    ImportedTS datetime NOT NULL
)
GO

-- The web link of a policy: the active one of its company's group in the policy's entity.
CREATE VIEW vPOL_PolicyWebLink AS
SELECT P.PolicyID, W.CompanyWebLinkID, W.URL, G.ProfileID AS Group_ProfileID
FROM Policy P
INNER JOIN CompanyNAIC C ON C.CompanyNAICID = P.CompanyNAICID
INNER JOIN CompanyGroup G ON G.CompanyGroupID = C.CompanyGroupID
INNER JOIN CompanyWebLink W ON W.CompanyGroupID = G.CompanyGroupID AND W.EntityID = P.EntityID AND W.Active = 1
GO

CREATE VIEW vPOL_WebLinkFunction AS
SELECT F.CompanyWebLinkFnID, F.CompanyWebLinkID, W.URL, W.Method, W.BasicAuthInd, W.EncryptionType, W.EncryptedPwd,
    F.FunctionKey, F.FunctionDesc, F.IconType, F.SendPolicyInd, F.TransactionType, F.PassStr, F.HiddenInd,
    F.Header1, F.Header2, F.Header3, F.PostTarget, F.ErrorCode, F.ErrorText, F.ResponseNode, F.NewAction,
    F.URL1, F.URL2, F.WaitGraphic, F.ShowSplash, F.TemplateXML AS CustomizationFile, F.CRLFFormatInd
FROM CompanyWebLinkFn F INNER JOIN CompanyWebLink W ON W.CompanyWebLinkID = F.CompanyWebLinkID
GO

CREATE PROCEDURE sPOL_GetWebLinkCompany
    @CompanyGroupID int,
    @EntityId int
AS
    SELECT W.CompanyWebLinkID, W.CompanyGroupID, G.ProfileID AS Group_ProfileID, W.URL, W.Method, W.BasicAuthInd,
        W.EncryptionType, W.EncryptedPwd, W.Active
    FROM CompanyWebLink W INNER JOIN CompanyGroup G ON G.CompanyGroupID = W.CompanyGroupID
    WHERE W.CompanyGroupID = @CompanyGroupID AND W.EntityID = @EntityId
GO

CREATE PROCEDURE sPOL_GetWebLinkFunctions
    @CompanyWebLinkID int
AS
    SELECT * FROM CompanyWebLinkFn WHERE CompanyWebLinkID = @CompanyWebLinkID ORDER BY CompanyWebLinkFnID
GO

-- Adds (@CompanyWebLinkID 0), changes or deletes (@Delete 1) the web link; returns its ID and the
-- group's profile.
CREATE PROCEDURE sPOL_UpdateWebLinkCompany
    @CompanyWebLinkID int OUTPUT,
    @CompanyGroupID int,
    @URL varchar(255),
    @Method tinyint,
    @BasicAuthInd bit,
    @EncryptionType tinyint,
    @EncryptedPwd varchar(100),
    @Delete bit,
    @Active bit,
    @EntityID int,
    @EmployeeID int,
    @GroupProfileID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @GroupProfileID = ProfileID FROM CompanyGroup WHERE CompanyGroupID = @CompanyGroupID
    IF @Delete = 1
    BEGIN
        DELETE FROM CompanyWebLinkFn WHERE CompanyWebLinkID = @CompanyWebLinkID
        DELETE FROM CompanyWebLink WHERE CompanyWebLinkID = @CompanyWebLinkID
        RETURN
    END
    IF ISNULL(@CompanyWebLinkID, 0) = 0
    BEGIN
        INSERT INTO CompanyWebLink (CompanyGroupID, EntityID, URL, Method, BasicAuthInd, EncryptionType, EncryptedPwd, Active, UpdatedBy, UpdatedTS)
        VALUES (@CompanyGroupID, @EntityID, @URL, @Method, @BasicAuthInd, @EncryptionType, @EncryptedPwd, @Active, @EmployeeID, GETDATE())
        SET @CompanyWebLinkID = SCOPE_IDENTITY()
    END
    ELSE
        UPDATE CompanyWebLink SET CompanyGroupID = @CompanyGroupID, EntityID = @EntityID, URL = @URL, Method = @Method,
            BasicAuthInd = @BasicAuthInd, EncryptionType = @EncryptionType, EncryptedPwd = @EncryptedPwd, Active = @Active,
            UpdatedBy = @EmployeeID, UpdatedTS = GETDATE()
        WHERE CompanyWebLinkID = @CompanyWebLinkID
END
GO

-- Adds (@CompanyWebLinkFnID 0), changes or deletes (@Delete 1) a function; returns its ID.
CREATE PROCEDURE sPOL_UpdateWebLinkFunction
    @CompanyWebLinkFnID int OUTPUT,
    @CompanyWebLinkID int,
    @FunctionKey varchar(50),
    @FunctionDesc varchar(100),
    @IconType varchar(20),
    @SendPolicyInd bit,
    @TransactionType varchar(20),
    @PassStr varchar(1000),
    @HiddenInd bit,
    @Header1 varchar(255),
    @Header2 varchar(255),
    @Header3 varchar(255),
    @PostTarget varchar(255),
    @ErrorCode varchar(50),
    @ErrorText varchar(255),
    @ResponseNode varchar(100),
    @NewAction tinyint,
    @URL1 varchar(255),
    @URL2 varchar(255),
    @WaitGraphic varchar(100),
    @ShowSplash tinyint,
    @TemplateXML varchar(max),
    @CRLFFormatInd bit,
    @Delete bit
AS
BEGIN
    SET NOCOUNT ON
    IF @Delete = 1
        DELETE FROM CompanyWebLinkFn WHERE CompanyWebLinkFnID = @CompanyWebLinkFnID
    ELSE IF ISNULL(@CompanyWebLinkFnID, 0) = 0
    BEGIN
        INSERT INTO CompanyWebLinkFn (CompanyWebLinkID, FunctionKey, FunctionDesc, IconType, SendPolicyInd, TransactionType, PassStr,
            HiddenInd, Header1, Header2, Header3, PostTarget, ErrorCode, ErrorText, ResponseNode, NewAction, URL1, URL2, WaitGraphic,
            ShowSplash, TemplateXML, CRLFFormatInd)
        VALUES (@CompanyWebLinkID, @FunctionKey, @FunctionDesc, @IconType, @SendPolicyInd, @TransactionType, @PassStr,
            @HiddenInd, @Header1, @Header2, @Header3, @PostTarget, @ErrorCode, @ErrorText, @ResponseNode, @NewAction, @URL1, @URL2,
            @WaitGraphic, @ShowSplash, @TemplateXML, @CRLFFormatInd)
        SET @CompanyWebLinkFnID = SCOPE_IDENTITY()
    END
    ELSE
        UPDATE CompanyWebLinkFn SET CompanyWebLinkID = @CompanyWebLinkID, FunctionKey = @FunctionKey, FunctionDesc = @FunctionDesc,
            IconType = @IconType, SendPolicyInd = @SendPolicyInd, TransactionType = @TransactionType, PassStr = @PassStr,
            HiddenInd = @HiddenInd, Header1 = @Header1, Header2 = @Header2, Header3 = @Header3, PostTarget = @PostTarget,
            ErrorCode = @ErrorCode, ErrorText = @ErrorText, ResponseNode = @ResponseNode, NewAction = @NewAction, URL1 = @URL1,
            URL2 = @URL2, WaitGraphic = @WaitGraphic, ShowSplash = @ShowSplash, TemplateXML = @TemplateXML,
            CRLFFormatInd = @CRLFFormatInd
        WHERE CompanyWebLinkFnID = @CompanyWebLinkFnID
END
GO

-- Takes the group's active web links (URL, method and number of functions) into the system's configuration.
CREATE PROCEDURE sPOL_WebLink_ImportConfigurationToSys
    @Group_ProfileID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM WebLinkSysConfiguration WHERE Group_ProfileID = @Group_ProfileID
    INSERT INTO WebLinkSysConfiguration (Group_ProfileID, EntityID, URL, Method, Functions, ImportedTS)
    SELECT G.ProfileID, W.EntityID, W.URL, W.Method,
        (SELECT COUNT(*) FROM CompanyWebLinkFn F WHERE F.CompanyWebLinkID = W.CompanyWebLinkID), GETDATE()
    FROM CompanyWebLink W INNER JOIN CompanyGroup G ON G.CompanyGroupID = W.CompanyGroupID
    WHERE G.ProfileID = @Group_ProfileID AND W.Active = 1
END
GO

-- 1 when the company's group has an active web link offering the transaction type.
CREATE PROCEDURE sPOL_WebLink_CanAgencyUpLink
    @CompanyNAICID int,
    @TransactionType varchar(20)
AS
    SELECT CAST(CASE WHEN EXISTS (SELECT 1 FROM CompanyNAIC C
        INNER JOIN CompanyWebLink W ON W.CompanyGroupID = C.CompanyGroupID AND W.Active = 1
        INNER JOIN CompanyWebLinkFn F ON F.CompanyWebLinkID = W.CompanyWebLinkID
        WHERE C.CompanyNAICID = @CompanyNAICID AND F.TransactionType = @TransactionType) THEN 1 ELSE 0 END AS bit)
GO

CREATE PROCEDURE sPOL_WebLink_CanAgencyWebLink
    @PolicyID int
AS
    SELECT CAST(CASE WHEN EXISTS (SELECT 1 FROM vPOL_PolicyWebLink WHERE PolicyID = @PolicyID) THEN 1 ELSE 0 END AS bit)
GO

CREATE PROCEDURE sPOL_WebLink_GetWebLaunchURL
    @PolicyID int
AS
    SELECT TOP 1 URL FROM vPOL_PolicyWebLink WHERE PolicyID = @PolicyID
GO

CREATE PROCEDURE sPOL_WebLink_GetFunctionList
    @PolicyID int
AS
    SELECT F.CompanyWebLinkFnID, F.FunctionDesc
    FROM vPOL_PolicyWebLink L INNER JOIN CompanyWebLinkFn F ON F.CompanyWebLinkID = L.CompanyWebLinkID
    WHERE L.PolicyID = @PolicyID AND F.HiddenInd = 0
    ORDER BY F.FunctionDesc
GO

CREATE PROCEDURE sPOL_WebLink_GetFunctionData
    @CompanyWebLinkFnID int
AS
    SELECT * FROM vPOL_WebLinkFunction WHERE CompanyWebLinkFnID = @CompanyWebLinkFnID
GO

CREATE PROCEDURE sPOL_WebLink_GetFunctionDataByKey
    @PolicyID int,
    @FunctionKey varchar(50)
AS
    SELECT F.* FROM vPOL_WebLinkFunction F INNER JOIN vPOL_PolicyWebLink L ON L.CompanyWebLinkID = F.CompanyWebLinkID
    WHERE L.PolicyID = @PolicyID AND F.FunctionKey = @FunctionKey
GO

CREATE PROCEDURE sPOL_WebLink_GetUpLinkFunction
    @PolicyID int,
    @TransactionType varchar(20)
AS
    SELECT F.* FROM vPOL_WebLinkFunction F INNER JOIN vPOL_PolicyWebLink L ON L.CompanyWebLinkID = F.CompanyWebLinkID
    WHERE L.PolicyID = @PolicyID AND F.TransactionType = @TransactionType
GO

-- The employee's login on the web site of the policy's company group.
CREATE PROCEDURE sPOL_WebLink_GetUserInfo
    @EmployeeID smallint,
    @PolicyID int
AS
    SELECT U.* FROM WebLinkUserInfo U
    WHERE U.EmployeeID = @EmployeeID AND U.Group_ProfileID IN (SELECT Group_ProfileID FROM vPOL_PolicyWebLink WHERE PolicyID = @PolicyID)
GO

CREATE PROCEDURE sPOL_WebLink_SaveUserInfo
    @WebLinkUserInfoID int,
    @Group_ProfileID int,
    @EmployeeID smallint,
    @LogonID varchar(50),
    @LogonPwd varchar(50),
    @ProgressivePwd varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    IF ISNULL(@WebLinkUserInfoID, 0) = 0
        INSERT INTO WebLinkUserInfo (Group_ProfileID, EmployeeID, LogonID, LogonPwd, ProgressivePwd)
        VALUES (@Group_ProfileID, @EmployeeID, @LogonID, @LogonPwd, @ProgressivePwd)
    ELSE
        UPDATE WebLinkUserInfo SET Group_ProfileID = @Group_ProfileID, EmployeeID = @EmployeeID, LogonID = @LogonID,
            LogonPwd = @LogonPwd, ProgressivePwd = @ProgressivePwd
        WHERE WebLinkUserInfoID = @WebLinkUserInfoID
END
GO

CREATE PROCEDURE sPOL_WebLink_LogWebLink
    @PolicyID int,
    @EmployeeID int,
    @Success bit,
    @Description varchar(100)
AS
    INSERT INTO WebLinkLog (PolicyID, EmployeeID, Success, Description, LogTS) VALUES (@PolicyID, @EmployeeID, @Success, @Description, GETDATE())
GO

-- ===== CTransformationStation: the log of its requests =====
CREATE TABLE TSLog (
    TSLogID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PolicyID int NOT NULL,
    EmployeeID int NOT NULL,
    Success bit NOT NULL,
    Description varchar(100) NULL,
    LogTS datetime NOT NULL
)
GO

CREATE PROCEDURE sPOL_TS_LogTS
    @PolicyID int,
    @EmployeeID int,
    @Success bit,
    @Description varchar(100)
AS
    INSERT INTO TSLog (PolicyID, EmployeeID, Success, Description, LogTS) VALUES (@PolicyID, @EmployeeID, @Success, @Description, GETDATE())
GO
