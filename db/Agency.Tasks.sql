-- ===== The Process Manager's tasks: agency database =====
-- Serves SELRENORTasks CDesktopSearchTask.vb (the desktop's searches that 008 PhxCompS CDeskTop.vb queues),
-- CClientAssignmentTask.vb and CBuildIndividualsTask.vb (what 008 CPolicy's mtStartClientAssignment and
-- mtStartBuildIndividuals queue). The other tasks work through the procedures of their areas (notes, letter
-- editor, marketing, policies, downloads).

-- What the desktop's searches find, one row per client, policy, note or document, by the view type and
-- ViewID that sSearch_QuickView and sSEARCH_Resolve take; Code and Name are what a simple search matches.
CREATE VIEW vDSK_Search AS
SELECT P.ProfileID AS ViewID, 'CLIENT' AS ViewType, P.EntityID, P.ProfileID AS OwnerID, P.Code,
    COALESCE(P.Name, LTRIM(RTRIM(COALESCE(P.FName, '') + ' ' + COALESCE(P.LName, '')))) AS Name, P.Email AS Description
FROM Profile P
WHERE P.ProfileClassID = 1
UNION ALL
SELECT PO.PolicyID, 'POLICY', COALESCE(PO.EntityID, C.EntityID), PO.Client_ProfileID, PO.PolicyNo, C.Name, L.LOBCd
FROM Policy PO
    LEFT JOIN Profile C ON C.ProfileID = PO.Client_ProfileID
    LEFT JOIN PolLOB L ON L.PolLOBID = PO.PolLOBID
UNION ALL
SELECT N.NoteID, 'NOTE', N.EntityID, N.OwnerID, N.NoteSubType, N.SubTitle, O.Name
FROM Note N
    LEFT JOIN Profile O ON O.ProfileID = N.OwnerID
UNION ALL
SELECT D.TFDocumentID, 'DOCUMENT', O.EntityID, D.OwnerID, D.FileName, D.DocDesc, O.Name
FROM TFDocument D
    LEFT JOIN Profile O ON O.ProfileID = D.OwnerID
GO

-- The entity's rows of the search option (CLIENT, POLICY, NOTE, DOCUMENT; empty or ALL: every kind) whose name
-- or code begins with the text (@WithInOption 0) or holds it anywhere (otherwise); at most 500 rows but with
-- @Override.
CREATE PROCEDURE sDSK_Search_Simple
    @EntityID int,
    @SearchOption varchar(20),
    @WithInOption int,
    @Para varchar(255),
    @Override bit
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Pattern varchar(300), @Max int
    SET @Pattern = CASE WHEN @WithInOption = 0 THEN '' ELSE '%' END + ISNULL(@Para, '') + '%'
    SET @Max = CASE WHEN @Override = 1 THEN 2147483647 ELSE 500 END
    SELECT TOP (@Max) ViewID, ViewType, OwnerID, Code, Name, Description
    FROM vDSK_Search
    WHERE EntityID = @EntityID AND (ISNULL(@SearchOption, '') IN ('', 'ALL') OR ViewType = @SearchOption)
        AND (Name LIKE @Pattern OR Code LIKE @Pattern)
    ORDER BY ViewType, Name, ViewID
END
GO

-- The entity's rows of the search option that meet @Para, a condition on the columns of vDSK_Search (empty:
-- all); at most 500 rows but with @Override.
CREATE PROCEDURE sDSK_Search_Advanced
    @EntityID int,
    @SearchOption varchar(20),
    @Para varchar(max),
    @Override bit
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @SQL varchar(max)
    SET @SQL = 'SELECT TOP ' + CASE WHEN @Override = 1 THEN '2147483647' ELSE '500' END
        + ' ViewID, ViewType, OwnerID, Code, Name, Description FROM vDSK_Search WHERE EntityID = ' + CAST(@EntityID AS varchar(10))
    IF ISNULL(@SearchOption, '') NOT IN ('', 'ALL')
        SET @SQL = @SQL + ' AND ViewType = ''' + REPLACE(@SearchOption, '''', '''''') + ''''
    IF LTRIM(ISNULL(@Para, '')) <> ''
        SET @SQL = @SQL + ' AND (' + @Para + ')'
    SET @SQL = @SQL + ' ORDER BY ViewType, Name, ViewID'
    EXEC(@SQL)
END
GO

-- The entity's clients whose unique data field named by the search option has a value beginning with the text;
-- at most 500 rows but with @Override.
CREATE PROCEDURE sDSK_Search_UniqueData
    @EntityID int,
    @SearchOption varchar(50),
    @Para varchar(255),
    @Override bit
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Max int
    SET @Max = CASE WHEN @Override = 1 THEN 2147483647 ELSE 500 END
    SELECT TOP (@Max) S.ViewID, S.ViewType, S.OwnerID, S.Code, S.Name, D.FieldValue AS Description
    FROM vDSK_Search S
        INNER JOIN ProfileUniqueData D ON D.ProfileID = S.ViewID
        INNER JOIN UniqueDataField F ON F.UniqueDataFieldID = D.UniqueDataFieldID
    WHERE S.ViewType = 'CLIENT' AND S.EntityID = @EntityID AND F.EntityID = @EntityID AND F.FieldName = @SearchOption
        AND D.FieldValue LIKE ISNULL(@Para, '') + '%'
    ORDER BY S.Name, S.ViewID
END
GO

-- A list query of the desktop: the procedure that a list query (LSTQuery) names runs with the entity and the
-- values.
CREATE PROCEDURE sDSK_Search_ListQuery
    @EntityID int,
    @SPName varchar(100),
    @Values varchar(5000)
AS
BEGIN
    SET NOCOUNT ON
    IF NOT EXISTS (SELECT 1 FROM LSTQuery WHERE SPName = @SPName)
    BEGIN
        RAISERROR('There is no list query of that procedure.', 16, 1)
        RETURN 1
    END
    DECLARE @SQL nvarchar(4000)
    SET @SQL = N'EXEC ' + QUOTENAME(@SPName) + N' @EntityID, @Values'
    EXEC sp_executesql @SQL, N'@EntityID int, @Values varchar(5000)', @EntityID, @Values
END
GO

-- ===== END the Process Manager's tasks =====

-- ===== 008 CPolicy's client assignment and individuals (CClientAssignmentTask, CBuildIndividualsTask) =====

-- Each policy of the company group whose client came in at or after the time stamp (a download's new client)
-- goes to the entity's client made before it (the earliest) whose sort name, name and first address line agree
-- with the new client's in as many leading characters as each count says (0: not compared; with all three 0
-- nothing is compared, so nothing is assigned). Answers the count of policies assigned.
CREATE PROCEDURE sPOL_PMAssignClients
    @Group_ProfileID int,
    @SortNameMatches int,
    @InsuredNameMatches int,
    @AddressLineMatches int,
    @Timestamp datetime
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Assign (PolicyID int, Client_ProfileID int)
    INSERT INTO #Assign (PolicyID, Client_ProfileID)
    SELECT PO.PolicyID, (SELECT MIN(O.ProfileID) FROM Profile O
            WHERE O.ProfileClassID = 1 AND O.EntityID = N.EntityID AND (O.CreatedDate IS NULL OR O.CreatedDate < @Timestamp)
              AND (@SortNameMatches = 0 OR UPPER(LEFT(O.SortName, @SortNameMatches)) = UPPER(LEFT(N.SortName, @SortNameMatches)))
              AND (@InsuredNameMatches = 0 OR UPPER(LEFT(O.Name, @InsuredNameMatches)) = UPPER(LEFT(N.Name, @InsuredNameMatches)))
              AND (@AddressLineMatches = 0 OR EXISTS (SELECT 1 FROM Address OA, Address NA WHERE OA.ProfileID = O.ProfileID
                  AND NA.ProfileID = N.ProfileID AND UPPER(LEFT(OA.Addr1, @AddressLineMatches)) = UPPER(LEFT(NA.Addr1, @AddressLineMatches)))))
    FROM Policy PO
        JOIN Profile N ON N.ProfileID = PO.Client_ProfileID
        JOIN CompanyNAIC C ON C.CompanyNAICID = PO.CompanyNAICID
        JOIN CompanyGroup G ON G.CompanyGroupID = C.CompanyGroupID
    WHERE G.ProfileID = @Group_ProfileID AND PO.DeletedInd = 0 AND N.CreatedDate >= @Timestamp
      AND @SortNameMatches + @InsuredNameMatches + @AddressLineMatches > 0
    UPDATE Policy SET Client_ProfileID = (SELECT A.Client_ProfileID FROM #Assign A WHERE A.PolicyID = Policy.PolicyID)
    WHERE PolicyID IN (SELECT PolicyID FROM #Assign WHERE Client_ProfileID IS NOT NULL)
    SELECT COUNT(*) AS Assigned FROM #Assign WHERE Client_ProfileID IS NOT NULL
END
GO

-- The client individuals (class 9) that the current version of each policy of the company group names and its
-- client lacks (by first and last name): its insured persons (with their tax ID) and drivers (birth date and
-- licence), one individual a name. Answers the count built.
CREATE PROCEDURE sPOL_PMBuildIndividuals
    @Group_ProfileID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Person (ProfileID int, EntityID int, FName varchar(50), MName varchar(50), LName varchar(50), TaxID varchar(20),
        DOB datetime, LicenseNo varchar(30))
    INSERT INTO #Person (ProfileID, EntityID, FName, MName, LName, TaxID, DOB, LicenseNo)
    SELECT PO.Client_ProfileID, CP.EntityID, I.FName, I.MName, I.LName, I.TaxId, NULL, NULL
    FROM Policy PO
        JOIN Profile CP ON CP.ProfileID = PO.Client_ProfileID
        JOIN PolTracking T ON T.PolTrackingID = PO.PolTrackingID
        JOIN XSETInsured I ON I.XSETHeaderID = T.XSETHeaderID
        JOIN CompanyNAIC C ON C.CompanyNAICID = PO.CompanyNAICID
        JOIN CompanyGroup G ON G.CompanyGroupID = C.CompanyGroupID
    WHERE G.ProfileID = @Group_ProfileID AND PO.DeletedInd = 0 AND ISNULL(I.FName, '') <> '' AND ISNULL(I.LName, '') <> ''
    INSERT INTO #Person (ProfileID, EntityID, FName, MName, LName, TaxID, DOB, LicenseNo)
    SELECT PO.Client_ProfileID, CP.EntityID, D.FName, NULL, D.LName, NULL, D.BirthDt, D.LicenseNo
    FROM Policy PO
        JOIN Profile CP ON CP.ProfileID = PO.Client_ProfileID
        JOIN PolTracking T ON T.PolTrackingID = PO.PolTrackingID
        JOIN XSETDriver D ON D.XSETHeaderID = T.XSETHeaderID
        JOIN CompanyNAIC C ON C.CompanyNAICID = PO.CompanyNAICID
        JOIN CompanyGroup G ON G.CompanyGroupID = C.CompanyGroupID
    WHERE G.ProfileID = @Group_ProfileID AND PO.DeletedInd = 0 AND ISNULL(D.FName, '') <> '' AND ISNULL(D.LName, '') <> ''
    DELETE FROM #Person WHERE EXISTS (SELECT 1 FROM Profile X WHERE X.ParentProfileID = #Person.ProfileID
        AND X.ProfileClassID IN (3, 9) AND UPPER(X.FName) = UPPER(#Person.FName) AND UPPER(X.LName) = UPPER(#Person.LName))
    INSERT INTO Profile (ProfileClassID, ParentProfileID, EntityID, Name, FName, MName, LName, TaxID, DOB, LicenseNo, CreatedBy, CreatedDate)
    SELECT 9, ProfileID, MAX(EntityID), FName + ' ' + LName, FName, MAX(MName), LName, MAX(TaxID), MAX(DOB), MAX(LicenseNo), @EmployeeID, GETDATE()
    FROM #Person
    GROUP BY ProfileID, FName, LName
    SELECT COUNT(*) AS Built FROM (SELECT DISTINCT ProfileID, FName, LName FROM #Person) P
END
GO
