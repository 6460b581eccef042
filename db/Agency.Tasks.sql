-- ===== The Process Manager's tasks: agency database =====
-- Serves SELRENORTasks CDesktopSearchTask.vb (the desktop's searches that 008 PhxCompS CDeskTop.vb queues).
-- The other tasks work through the procedures of their areas (notes, letter editor, marketing).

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
