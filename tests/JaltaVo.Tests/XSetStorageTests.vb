Imports JaltaVo
Imports TalleVo

''' <summary>
''' The XSet storage: an XSet written to the XSET tables under one header, rebuilt from them, an
''' empty XSet of a line, and the line look-up.
''' </summary>
<Collection("JaltaVo")>
Public Class XSetStorageTests

    ''' <summary>
    ''' The fixture is shared across the "JaltaVo" collection, so every test here uses the same
    ''' database, and rows one test inserts remain for the next.
    ''' </summary>
    Private ReadOnly mclsFixture As JaltaVoFixture

    Public Sub New(ByVal clsFixture As JaltaVoFixture)
        mclsFixture = clsFixture
    End Sub

    <Fact>
    Public Sub XSetStoredInTablesIsRebuiltWithItsRowsAndChapters()
        Dim clsData As New CXSETData
        Dim clsXSet As CXSet = clsData.CreateNewXSet(mclsFixture.Agency, "AUTOP")
        ' AddNew returns the new row, whose XSETID is the key used to address its fields through
        ' Field.
        Dim sPolicy As String = clsXSet.AddNew("PolicyInfo")("XSETID").Value.ToString()
        clsXSet.Field(sPolicy, "PolicyNo").Value = "PA-1001"
        clsXSet.Field(sPolicy, "CurTermAmt").Value = 812.5D
        clsXSet.Field(sPolicy, "EffDt").Value = New Date(2024, 3, 1)
        Dim sDriver As String = clsXSet.AddNew("Driver")("XSETID").Value.ToString()
        ' A value containing an apostrophe has to survive the trip to SQL and back unchanged.
        clsXSet.Field(sDriver, "LName").Value = "O'Hara"
        ' A path of the form "driverID.AccidentViolation" adds a child row under that driver.
        Dim sViolation As String = clsXSet.AddNew(sDriver & ".AccidentViolation")("XSETID").Value.ToString()
        clsXSet.Field(sViolation, "AccidentViolationCd").Value = "SPD"

        ' ConvertXSET writes every node to its table and returns the header ID that ties all the
        ' rows together.
        Dim iHeaderID As Integer = clsData.ConvertXSET(clsXSet, mclsFixture.Agency)

        ' Each node is stored in a table named XSET plus the node name, filtered by the header ID.
        Assert.Equal("PA-1001", mclsFixture.Scalar("SELECT PolicyNo FROM XSETPolicyInfo WHERE XSETHeaderID = " & iHeaderID))
        ' The child row's ParentXSETID equals the driver's XSETID, which is how the hierarchy is
        ' kept in the tables.
        Assert.Equal(CInt(sDriver), CInt(mclsFixture.Scalar("SELECT ParentXSETID FROM XSETAccidentViolation WHERE XSETHeaderID = " & iHeaderID)))
        Dim clsBuilt As CXSet = clsData.BuildXSET(iHeaderID, mclsFixture.Agency)
        Assert.Equal("AUTOP", clsBuilt.LOB)
        Assert.Equal("PA-1001", clsBuilt.Field(sPolicy, "PolicyNo").Value)
        ' The decimal and date values have to come back with the same types and values.
        Assert.Equal(812.5D, CDec(clsBuilt.Field(sPolicy, "CurTermAmt").Value))
        Assert.Equal(New Date(2024, 3, 1), clsBuilt.Field(sPolicy, "EffDt").Value)
        Assert.Equal("O'Hara", clsBuilt.Field(sDriver, "LName").Value)
        ' A child node is reached by its path with an empty key, then by field name.
        Assert.Equal("SPD", clsBuilt.Node(sDriver & ".AccidentViolation", "").Fields("AccidentViolationCd").Value)
    End Sub

    <Fact>
    Public Sub NewXSetOfALineHasEveryTopNodeOfTheLineAndNoRows()
        Dim clsXSet As CXSet = New CXSETData().CreateNewXSet(mclsFixture.Agency, "AUTOP")

        Assert.Equal("AUTOP", clsXSet.LOB)
        ' LOBType "P" comes from the line's type code in the database, not from the caller.
        Assert.Equal("P", clsXSet.LOBType)
        Assert.Contains("Driver", clsXSet.TopSet())
        Assert.Equal(0, clsXSet.Node("PolicyInfo", "").RecordCount)
    End Sub

    <Fact>
    Public Sub LineIsLookedUpByCodeOrIDAndAnUnknownOneIsNothing()
        ' For AUTOP the base code is empty, because the line has no base.
        Dim clsInfo As CLOBInfo = CLOBInfo.GetLOBInfo(mclsFixture.Agency.DatabaseProxy, "AUTOP")

        Assert.Equal({"AUTOP", "P", "Personal Auto", ""}, {clsInfo.LOBCd, clsInfo.LOBTypeCd, clsInfo.Description, clsInfo.BaseLOBCd})
        Assert.Equal("AUTOP", CLOBInfo.GetLOBInfo(mclsFixture.Agency.DatabaseProxy, clsInfo.LOBId).LOBCd)
        ' An unknown code returns Nothing rather than throwing.
        Assert.Null(CLOBInfo.GetLOBInfo(mclsFixture.Agency.DatabaseProxy, "NOSUCH"))
    End Sub

    <Fact>
    Public Sub LineStoredInTheStructureOfItsBaseLineKeepsItsOwnCode()
        ' This row stays in the shared database for later tests. Its BaseLOB is stored in
        ' lowercase.
        mclsFixture.Agency.DatabaseProxy.ExecuteNonQuery("INSERT INTO PolLOB (LOBCd, LOBDescription, BaseLOB, PolLOBTypeID) VALUES ('AUTOX', 'Auto, other', 'autop', 1)")

        Dim clsXSet As CXSet = New CXSETData().CreateNewXSet(mclsFixture.Agency, "AUTOX")

        ' BaseLOBCd comes back as "AUTOP" even though 'autop' was stored.
        Assert.Equal("AUTOP", CLOBInfo.GetLOBInfo(mclsFixture.Agency.DatabaseProxy, "AUTOX").BaseLOBCd)
        Assert.Equal("AUTOX", clsXSet.LOB)
        ' The Driver node comes from the AUTOP structure, yet the XSet keeps AUTOX as its LOB and
        ' starts with no rows.
        Assert.Equal(0, clsXSet.Node("Driver", "").RecordCount)
    End Sub

    <Fact>
    Public Sub XSetThatCannotBeStoredWholeLeavesNoRows()
        ' A Producer row is written, then the node Extra has no XSET table.
        Dim clsXDB As New CXDB
        ' Initialize takes one row per node definition. Node 1099, Extra, is defined here, but the
        ' database has no XSETExtra table.
        Assert.True(clsXDB.Initialize(Table("NodeID int; NodeName varchar 50; NodePath varchar 100; ChildIDList varchar 100; " & _
            "ChildNameList varchar 100; LinkNameList varchar 100; KeyCol varchar 100; VirtHide varchar 1", _
            {1002, "Producer", "Producer", "", "", "", "ContractNo", "0"}, {1099, "Extra", "Extra", "", "", "", "Text", "0"}, _
            {1010, "IdRef", "IdRef", "", "", "", "IDNodeName", "1"}, {1020, "CompanyUnique", "CompanyUnique", "", "", "", "GroupName", "1"}, _
            {DBNull.Value, "Policies", "Policies", "", "", "", "", "1"})))
        ' The collection holds one recordset per node plus the header, each keyed by name.
        Dim colNodes As VBA.Collection = clsXDB.CreateVBACollection()
        colNodes.Add(Table("SourceType char 1; ControllingStateCd char 2; LOB varchar 6; LOBType char 1; CompanyId varchar 20; NAICCode varchar 15; " & _
            "LastXSETID int; TransStatus varchar 6; DatabaseKey int; XSETVersion smallint", {"S", "NY", "AUTOP", "P", "", "", 9, "N", 0, 221}), "XSETHeader")
        ' Every node table starts with these link columns.
        Const LINK As String = "XSETID int; ParentXSETID int; RefXSETID int; PKGRefXSETID int; LinkInd bit; "
        For Each oaNode As Object() In {New Object() {"Producer", Table(LINK & "ContractNo varchar 20", {100200001, DBNull.Value, DBNull.Value, DBNull.Value, False, "ROLLBACK-1"})}, _
                                       New Object() {"Extra", Table(LINK & "Text varchar 20", {109900002, DBNull.Value, DBNull.Value, DBNull.Value, False, "x"})}}
            ' The "Reshape Name" property tags each recordset with its node name.
            CType(oaNode(1), ADODB.Recordset).Properties("Reshape Name").Value = oaNode(0)
            colNodes.Add(oaNode(1), oaNode(0))
        Next
        Dim clsXSet As CXSet = clsXDB.CreatePolicyXSetAsXSet(colNodes, "AUTOP", "P", 221, Table("NodeId varchar 4; NodeName varchar 50; NodeStart int; NodeSize int"))

        ' The conversion writes the Producer row first and then fails on Extra.
        Assert.ThrowsAny(Of Exception)(Sub() Call New CXSETData().ConvertXSET(clsXSet, mclsFixture.Agency))

        ' Neither the Producer row nor the header written before the failure remains, so
        ' ConvertXSET stores an XSet whole or not at all.
        Assert.Equal(0, CInt(mclsFixture.Scalar("SELECT COUNT(*) FROM XSETProducer WHERE ContractNo = 'ROLLBACK-1'")))
        Assert.Equal(0, CInt(mclsFixture.Scalar("SELECT COUNT(*) FROM XSETHeader WHERE LastXSETID = 9")))
    End Sub

    ''' <summary>A recordset of the fields ("Name type [size]; ...") with the rows given.</summary>
    Private Shared Function Table(ByVal sFields As String, ByVal ParamArray oaRows As Object()()) As ADODB.Recordset
        Dim rs As New ADODB.Recordset
        For Each sField As String In sFields.Split(";"c)
            Dim saParts() As String = sField.Trim().Split(" "c)
            ' Type names not listed below, such as varchar, fall back to adVarChar.
            Dim eType As ADODB.DataTypeEnum = ADODB.DataTypeEnum.adVarChar
            Select Case saParts(1)
                Case "int" : eType = ADODB.DataTypeEnum.adInteger
                Case "smallint" : eType = ADODB.DataTypeEnum.adSmallInt
                Case "bit" : eType = ADODB.DataTypeEnum.adBoolean
                Case "char" : eType = ADODB.DataTypeEnum.adChar
            End Select
            ' The size is 0 when the spec gives none: "ID int" gets size 0, "Name varchar 50" gets
            ' 50. Every field is nullable so that rows can hold DBNull.Value.
            rs.Fields.Append(saParts(0), eType, If(saParts.Length > 2, CInt(saParts(2)), 0), ADODB.FieldAttributeEnum.adFldIsNullable)
        Next
        ' The recordset is opened with no connection after the fields are appended, so rows live
        ' only in memory.
        rs.Open()
        For Each oaRow As Object() In oaRows
            rs.AddNew()
            For i As Integer = 0 To oaRow.Length - 1
                ' Values are assigned by position, so each row array must follow the field order;
                ' in the header, "S" lands in SourceType.
                rs.Fields(i).Value = oaRow(i)
            Next
            rs.Update()
        Next
        Return rs
    End Function

End Class
