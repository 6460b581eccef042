/*
 * Tests CXDB and CXSet end to end over sets from XSetFixture. Coverage includes loading from a
 * node-definition folder, row and reference edits, navigation and queries, and saving to bytes and
 * files. It also covers grid views through CXLink and CXView, execution plans, comparison, and
 * company-unique group fields. The later tests build sets by hand through CXSet.Initialize, or
 * with location, dwelling and package nodes, to check how AddNew picks a node and how package and
 * index filters narrow node recordsets. Each test starts from a fresh set with the fixture's ids
 * and a last id of 10 or 50.
 */
using System;
using ADODB;
using TalleVo;
using Xunit;
using static XSetFixture;

public class XSetTests
{
    [Fact]
    public void InitializeFromANodeDefinitionFolderAndCreateFromItsTemplate()
    {
        CXDB db = new CXDB();
        CXSet template = Build(db);
        // A folder of one letter, named as the product names folders (MONO_IOMAP maps the backslash).
        string sRoot = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "xdb" + Guid.NewGuid().ToString("N"));
        string sDir = System.IO.Path.Combine(sRoot, "q");
        System.IO.Directory.CreateDirectory(sDir);
        // The node definitions are saved in ADTG format as NodeDef.xst, and the template is saved
        // as AUTOP.xsr beside them.
        NodeDef().Save(System.IO.Path.Combine(sDir, "NodeDef.xst"), PersistFormatEnum.adPersistADTG);
        Assert.True(db.SaveXSet(template, System.IO.Path.Combine(sDir, "AUTOP.xsr")));

        CXDB fromFolder = new CXDB();
        Assert.True(fromFolder.Initialize(sRoot + "\\q"));
        // CreateXSet finds the template by line of business; HOME has no .xsr file in the folder,
        // so it returns null.
        CXSet xset = fromFolder.CreateXSet("AUTOP");
        Assert.Null(fromFolder.CreateXSet("HOME"));
        // The folder is deleted before the reads below, so those values come from the set in
        // memory.
        System.IO.Directory.Delete(sRoot, true);
        Assert.Equal("P-1", xset.Field(POLICY, "PolicyNumber").Value);
        Assert.Equal("Bob", xset.Field(DRIVER2, "Name").Value);
    }

    [Fact]
    public void BuildFromRecordsetsLoadsEveryChapterByNode()
    {
        CXSet xset = Build(new CXDB());
        Assert.NotNull(xset);
        Assert.Equal("AUTOP", xset.LOB);
        Assert.Equal("P-1", xset.Field(POLICY, "PolicyNumber").Value);
        // An XSetID followed by a dot and a chapter name selects that row's children, here both
        // drivers.
        Assert.Equal(2, xset.Node(POLICY + ".Driver", "").RecordCount);
        Assert.Equal("Bob", xset.Field(DRIVER2, "Name").Value);
    }

    [Fact]
    public void AddEditDeleteRowsAndReferences()
    {
        CXSet xset = Build(new CXDB());
        string id = xset.AddNew(POLICY + ".Driver")["XSETID"].Value.ToString();
        // The header's last id is 10, so the new driver gets counter 11 under node 1002.
        Assert.Equal("100200011", id);
        Assert.Equal(POLICY, xset.ParentXSetID(id));
        xset.Field(id, "Name").Value = "Cy";
        // Field and Row reach the same row, so an edit made through one is seen through the other.
        Assert.Equal("Cy", xset.Row(id)["Name"].Value);

        Assert.True(xset.AddNewIDRef(id, REMARK));
        Assert.Single(xset.QueryIDRef("Remarks", id, ""));
        Assert.True(xset.DeleteIDRef(id, REMARK));
        // Once no references are left, QueryIDRef returns null rather than an empty result.
        Assert.Null(xset.QueryIDRef("", id, ""));

        // A reference from the remark to the new driver is added, so the delete below has to
        // remove it as well.
        xset.AddNewIDRef(REMARK, id);
        // Deleting the driver also removes the IdRef rows that point at it, which is why the
        // remark has no references afterwards.
        Assert.True(xset.Delete(id));
        Assert.Equal(2, xset.Node(POLICY + ".Driver", "").RecordCount);
        Assert.Null(xset.QueryIDRef("", REMARK, ""));
        // A second delete of the same id throws the base Exception type.
        Assert.Throws<Exception>(() => xset.Delete(id));
    }

    [Fact]
    public void AddRSInfoAddsOneRecordPerSegment()
    {
        CXSet xset = Build(new CXDB());
        // The column name gives the node before the dot and the field after it.
        Recordset info = Open(new object[] { "Remarks.RemarkText", DataTypeEnum.adVarChar, 50 });
        Row(info, "from info");
        xset.AddRSInfo(info);
        // The new record takes the last id used, so LastXSetID finds it.
        Assert.Equal("from info", xset.Field(xset.LastXSetID, "RemarkText").Value);
    }

    [Fact]
    public void NavigateAndQuery()
    {
        CXSet xset = Build(new CXDB());
        // QueryNode returns an array whose first element is the node id of the named node.
        Assert.Equal("1002", ((object[])xset.QueryNode("Driver"))[0].ToString());
        Assert.Equal("Policy.Driver", xset.NodePath(DRIVER1));
        Assert.Equal("Driver", xset.NodeName(DRIVER2));
        Assert.Equal("Policy", xset.NodeName(POLICY));
        Assert.Equal(new object[] { "Driver" }, xset.ChildName("Policy"));
        // The position argument counts from 1, so 2 selects the second driver.
        Assert.Equal("Bob", xset.ChildRow(POLICY, "Driver", 2)["Name"].Value);
        Assert.Equal(1, xset.Child(POLICY, "Driver", "Age > 35").RecordCount);
        // Query takes one filter per path level: none for Policy and Age > 35 for Driver, which
        // leaves only the second driver's id.
        Assert.Equal(new[] { DRIVER2 }, xset.Query("Policy.Driver", new[] { "", "Age > 35" }));
        // Key returns the value of the node's KeyCol column, which is Name for drivers.
        Assert.Equal("Ann", xset.Key(DRIVER1));
    }

    [Fact]
    public void ParentOfAHolderItemIsTheRowItsHolderReferences()
    {
        CXSet xset = Build(new CXDB(), bCoverage: true);
        // The coverage's direct parent is its holder row, but ParentXSetID returns the row the
        // holder references, which is the policy.
        Assert.Equal(POLICY, xset.ParentXSetID(COVERAGE));
    }

    [Fact]
    public void SaveToBytesAndFileThenLoadBack()
    {
        CXDB db = new CXDB();
        CXSet xset = Build(db);
        xset.AddNew(POLICY + ".Driver");
        // The timestamp has its hour, minute and second set, so the check covers the time part and
        // not only the date.
        xset.TransDTS = new DateTime(2024, 5, 6, 15, 4, 5);

        CXSet copy = db.BytesToXSet(db.XSetToBytes(xset));
        Assert.Equal(3, copy.Node(POLICY + ".Driver", "").RecordCount);
        // The counter is compared after the AddNew above, so the copy must carry the value as it
        // stands after that add.
        Assert.Equal(xset.LastIDUsed, copy.LastIDUsed);
        Assert.Equal(new DateTime(2024, 5, 6, 15, 4, 5), copy.TransDTS);

        string sFile = System.IO.Path.GetTempFileName();
        Assert.True(db.SaveXSet(copy, sFile));
        CXSet opened = db.OpenXSet(sFile, "");
        System.IO.File.Delete(sFile);
        Assert.Equal("P-1", opened.Field(POLICY, "PolicyNumber").Value);
        // ControllingState comes from the header's ControllingStateCd column.
        Assert.Equal("NY", opened.ControllingState);
    }

    [Fact]
    public void GridViewThroughXLinkWritesBackToTheXSet()
    {
        CXSet xset = Build(new CXDB());
        // The link lists the Policy level and then its Driver level. The column list below picks
        // each field from a link level given by the number after the dot.
        CXLink link = xset.CreateXlink(":Policy,Policy:Driver::1");
        Recordset grid = new CXView().CreateRS(link, false, "PolicyNumber.1,Name.2", null);
        // The grid has one row, which joins the policy with the first driver, Ann.
        Assert.Equal(1, grid.RecordCount);
        Assert.Equal("P-1", grid.Fields["PolicyNumber"].Value);
        Assert.Equal("Ann", grid.Fields["Name"].Value);

        // Because the link is connected (false), setting Name at level 2 writes straight into the
        // driver row.
        link.SetXSetField("Name", 2, "Zed");
        Assert.Equal("Zed", xset.Field(DRIVER1, "Name").Value);
    }

    [Fact]
    public void XLinkSetsTheReferenceFieldOfAFifthColumn()
    {
        CXSet xset = Build(new CXDB(), bCoverage: true);
        // Five levels are listed so that index 5 refers to the coverage level.
        CXLink link = xset.CreateXlink(":Policy,Policy:Driver::1,Policy:Driver::1,Policy:Driver::1,Policy:coverage::1");
        new CXView().CreateRS(link, false, "CovCd.5", null);
        // Setting vrefXSetID at level 5 writes the driver's id into the coverage row, even though
        // that field is not a grid column.
        link.SetXSetField("vrefXSetID", 5, DRIVER1);
        Assert.Equal(DRIVER1, xset.Field(COVERAGE, "vrefXSetID").Value.ToString());
    }

    [Fact]
    public void DisconnectedXLinkLogsChangesAsAPlan()
    {
        CXSet xset = Build(new CXDB());
        CXLink link = xset.CreateXlink(":Policy,Policy:Driver::1");
        // Passing true disconnects the link, so edits are logged to the execution plan instead of
        // being applied to the set.
        new CXView().CreateRS(link, true, "Name.2", null);
        link.SetXSetField("Name", 2, "Zed");
        Assert.Equal("Ann", xset.Field(DRIVER1, "Name").Value);
        // An update line starts with U, then the id padded to nine characters, then a #. The
        // fixture ids already have nine digits, so the prefix is 11 characters long.
        Assert.Equal("U" + DRIVER1.PadLeft(9) + "#", link.ExecutionPlan.Substring(0, 11));
        Assert.Contains("Name", link.ExecutionPlan);
        Assert.EndsWith("Zed", link.ExecutionPlan);
    }

    [Fact]
    public void CopyExecutionPlanRebuildsTheDataInAnotherXSetInAnyLineOrder()
    {
        CXSet source = Build(new CXDB());
        CXSet target = Build(new CXDB());
        // Removing the fixture rows leaves the target with no policy, drivers or remark, so any
        // such rows found afterwards came from the plan.
        foreach (string id in new[] { DRIVER1, DRIVER2, POLICY, REMARK })
            target.Delete(id);

        string[] vLines = source.CreateCopyExecutionPlan().Split('\n');
        // The plan opens with the policy's A line.
        Assert.Equal("A" + POLICY + "#", vLines[0].TrimEnd());
        // Children before parents: the lines resolve over three passes.
        Array.Reverse(vLines);
        Assert.True(target.Execute(string.Join("\n", vLines)));

        Recordset policy = target.Node("Policy", "");
        Assert.Equal(1, policy.RecordCount);
        string sPolicy = policy.Fields["XSETID"].Value.ToString();
        // Rows are recreated in the target with new ids, so the policy id differs from the
        // source's.
        Assert.NotEqual(POLICY, sPolicy);
        Assert.Equal("P-1", target.Field(sPolicy, "PolicyNumber").Value);
        // Drivers are found by node id and filtered by the new policy id, which shows they were
        // attached to the copied policy.
        Recordset drivers = target.Node("1002", "");
        drivers.Filter = "ParentXSETID=" + sPolicy;
        Assert.Equal(2, drivers.RecordCount);
        // This filter checks that both of the driver's field values came across.
        drivers.Filter = "ParentXSETID=" + sPolicy + " AND Name='Bob' AND Age=40";
        Assert.Equal(1, drivers.RecordCount);
    }

    [Fact]
    public void XLinkExecutionPlanCopiesTheLinkedRows()
    {
        CXSet source = Build(new CXDB());
        CXSet target = Build(new CXDB());
        // REMARK stays in the target here; only the rows reached through the link are copied.
        foreach (string id in new[] { DRIVER1, DRIVER2, POLICY })
            target.Delete(id);
        // Each row of this recordset is one link path, and the plan covers the rows those paths
        // reach.
        Recordset links = Open(new object[] { "XLinkNodePath", DataTypeEnum.adVarChar, 200 });
        Row(links, ":Policy,Policy:Driver::1");

        Assert.True(target.Execute(source.CreateExecutionPlan(links)));
        Recordset drivers = target.Node("1002", "");
        drivers.Filter = "ParentXSETID=" + target.Node("Policy", "").Fields["XSETID"].Value + " AND Name='Ann'";
        Assert.Equal(1, drivers.RecordCount);
    }

    [Fact]
    public void CompareReportsChangedInsertedRowsAndNewReferences()
    {
        CXDB db = new CXDB();
        CXSet from = Build(db);
        // The two sets come from separate CXDB instances but have identical content before the
        // edits below.
        CXSet to = Build(new CXDB());
        to.Field(DRIVER2, "Name").Value = "Bo";
        to.AddNew(POLICY + ".Driver");
        to.AddNewIDRef(DRIVER1, REMARK);

        string s = db.Compare(from, to);
        // An updated row lists the node path at each level, then the changed field with its new
        // value; an inserted row gives the path only.
        Assert.Contains("UPDATE: |Policy.Policy|Driver.Policy.Driver    Name=Bo\n", s);
        Assert.Contains("INSERT: |Policy.Policy|Driver.Policy.Driver\n", s);
        // A new reference is reported by node name and key value, with the keys in upper case.
        Assert.Contains("INSERT: Driver: ANN - Remarks: HELLO", s);
        Assert.DoesNotContain("DELETE", s);
    }

    [Fact]
    public void CompanyUniqueRawDataConvertsToGroupFieldsAndBack()
    {
        CXDB db = new CXDB();
        // Source type A is paired with the fixture's default fixed-width raw data, AB0042.
        CXSet xset = Build(db, "A");
        Recordset def = Open(new object[] { "GroupID", DataTypeEnum.adVarChar, 10, "FieldName", DataTypeEnum.adVarChar, 30,
            "FieldType", DataTypeEnum.adSmallInt, 0, "FieldStart", DataTypeEnum.adInteger, 0, "FieldLength", DataTypeEnum.adInteger, 0,
            "FieldDecimal", DataTypeEnum.adInteger, 0, "GroupLength", DataTypeEnum.adInteger, 0 });
        // GRP1 spans 6 characters: Code at offset 0 with length 2, and Amount at offset 2 with
        // length 4, so AB0042 yields AB and 42.
        Row(def, "GRP1", "Code", 4, 0, 2, 0, 6);
        Row(def, "GRP1", "Amount", 1, 2, 4, 0, 6);
        Assert.True(db.CreateCompanyUnique(xset, def));

        Recordset group = xset.Node("GRP1", "");
        // The group row keeps the company-unique row's counter, 00005, behind a 9001 prefix.
        Assert.Equal("900100005", group.Fields["XSetID"].Value.ToString());
        Assert.Equal("AB", group.Fields["Code"].Value);
        Assert.Equal(42m, Convert.ToDecimal(group.Fields["Amount"].Value));

        group.Fields["Amount"].Value = 77;
        group.Update();
        CXSet saved = db.BytesToXSet(db.XSetToBytes(xset));
        // Saving writes Amount back as 0077, padded to its four characters, after the 30 filler
        // characters.
        Assert.Equal(new string('H', 30) + "AB0077", saved.Field(CU, "RawData").Value);
        // A second conversion on the same set throws.
        Assert.Throws<Exception>(() => db.CreateCompanyUnique(xset, def));
    }

    [Fact]
    public void CompanyUniqueXmlConvertsToGroupFieldsAndBack()
    {
        CXDB db = new CXDB();
        // With source type X, the group fields come from XML elements named after the group and
        // its fields.
        CXSet xset = Build(db, "X", "<GRP1><Code>AB</Code></GRP1>");
        Recordset def = Open(new object[] { "GroupID", DataTypeEnum.adVarChar, 10, "FieldName", DataTypeEnum.adVarChar, 30,
            "FieldType", DataTypeEnum.adSmallInt, 0, "FieldStart", DataTypeEnum.adInteger, 0, "FieldLength", DataTypeEnum.adInteger, 0,
            "FieldDecimal", DataTypeEnum.adInteger, 0, "GroupLength", DataTypeEnum.adInteger, 0 });
        Row(def, "GRP1", "Code", 4, 0, 2, 0, 2);
        Assert.True(db.CreateCompanyUnique(xset, def));
        Recordset group = xset.Node("GRP1", "");
        Assert.Equal("AB", group.Fields["Code"].Value);

        group.Fields["Code"].Value = "CD";
        group.Update();
        CXSet saved = db.BytesToXSet(db.XSetToBytes(xset));
        // The edited value is written back into the XML held in RawData.
        Assert.Contains("<Code>CD</Code>", saved.Node("CompanyUnique", "").Fields["RawData"].Value.ToString());
    }

    [Fact]
    public void CompanyUniqueDatesAndYesNoFieldsReadAndSaveAsStored()
    {
        CXDB db = new CXDB();
        // The raw data joins four fields in the order of the definitions below.
        CXSet xset = Build(db, "A", "0724" + "100315" + "20240316" + "Y");
        Recordset def = Open(new object[] { "GroupID", DataTypeEnum.adVarChar, 10, "FieldName", DataTypeEnum.adVarChar, 30,
            "FieldType", DataTypeEnum.adSmallInt, 0, "FieldStart", DataTypeEnum.adInteger, 0, "FieldLength", DataTypeEnum.adInteger, 0,
            "FieldDecimal", DataTypeEnum.adInteger, 0, "GroupLength", DataTypeEnum.adInteger, 0 });
        // Date fields are read by length: four characters as month and two-digit year, six as
        // two-digit year, month and day, and eight as four-digit year, month and day. A month-year
        // value comes out on the first day of the month.
        Row(def, "GRP1", "MonthYear", 2, 0, 4, 0, 19);
        Row(def, "GRP1", "Short", 2, 4, 6, 0, 19);
        Row(def, "GRP1", "Long", 2, 10, 8, 0, 19);
        // A stored Y reads as true.
        Row(def, "GRP1", "Flag", 5, 18, 1, 0, 19);
        Assert.True(db.CreateCompanyUnique(xset, def));

        Recordset group = xset.Node("GRP1", "");
        Assert.Equal(new DateTime(2024, 7, 1), group.Fields["MonthYear"].Value);
        Assert.Equal(new DateTime(2010, 3, 15), group.Fields["Short"].Value);
        Assert.Equal(new DateTime(2024, 3, 16), group.Fields["Long"].Value);
        Assert.True(Convert.ToBoolean(group.Fields["Flag"].Value));

        CXSet saved = db.BytesToXSet(db.XSetToBytes(xset));
        // Unedited fields are written back exactly as they were stored, in their original formats.
        Assert.Equal(new string('H', 30) + "0724" + "100315" + "20240316" + "Y", saved.Field(CU, "RawData").Value);
    }

    // ---- AddNew on sets of their own: a holder item added by name, a sibling of a short node id ----

    [Fact]
    public void AddNewByHolderItemNameGivesTheNewHolderThePackageReference()
    {
        Recordset def = OwnNodeDef();
        Row(def, 1004, "coverages", "coverages", "1005");
        Row(def, 1005, "coverage", "coverages.coverage", "");
        Row(def, 1030, "PackageInfo", "PackageInfo", "");
        Recordset holders = Node();
        // Node ids are the collection keys, and the holder node 1004 starts empty.
        CXSet xset = Own(def, "", "", new VBA.Collection(), "1004", holders, "1005", Node("vrefXSetID", DataTypeEnum.adInteger, 0),
            "1030", Open(new object[] { "XSetID", DataTypeEnum.adInteger, 0, "LOBCd", DataTypeEnum.adVarChar, 6 }));
        xset.LOBFilter = "AUTOP";
        // Adding by the item name coverage creates a row in holder node 1004. Because a package
        // filter is set, that holder's PKGRefXSETID is the filter's id.
        xset.AddNew("coverage");
        Assert.Equal(1, holders.RecordCount);
        Assert.Equal(xset.LOBFilterID, Convert.ToString(holders.Fields["PKGRefXSETID"].Value));
    }

    [Fact]
    public void AddNewBySiblingXSetIDWhoseNodeIDIsPartOfARootID()
    {
        Recordset def = OwnNodeDef();
        Row(def, 900, "Extra", "Extra", "");
        Recordset extras = Node();
        Row(extras, 90000001, DBNull.Value, DBNull.Value, DBNull.Value, false);
        VBA.Collection colCUID = new VBA.Collection();
        // Node 9001 is registered as the company-unique chapter GRP1, and 900 is a prefix of that
        // id.
        colCUID.Add("GRP1", "9001");
        CXSet xset = Own(def, ",9001,", ",GRP1,", colCUID, "900", extras, "9001", Node());
        // Node 900 has a three-digit id, so its XSetIDs have eight digits. The sibling 90000001
        // has to resolve to node 900, not 9001, and the new row gets 900 followed by counter
        // 00011.
        Assert.Equal("90000011", xset.AddNew("90000001")["XSETID"].Value.ToString());
        Assert.Equal(2, extras.RecordCount);
        // Given an XSetID, Node returns that row's whole node, which now has two rows.
        Assert.Equal(2, xset.Node("90000001", "").RecordCount);
    }

    private static Recordset OwnNodeDef()
    {
        return Open(new object[] { "NodeID", DataTypeEnum.adInteger, 0, "NodeName", DataTypeEnum.adVarChar, 50,
            "NodePath", DataTypeEnum.adVarChar, 100, "ChildIDList", DataTypeEnum.adVarChar, 100 });
    }

    /// <summary>A set from the given node definitions and node recordsets (node id, recordset pairs); last id used 10.</summary>
    private static CXSet Own(Recordset def, string sCUIDs, string sCUChapters, VBA.Collection colCUID, params object[] idAndNode)
    {
        VBA.Collection col = new VBA.Collection();
        for (int i = 0; i < idAndNode.Length; i += 2)
            col.Add(idAndNode[i + 1], idAndNode[i]);
        CXSet xset = new CXSet();
        // 10 is passed as the last id used, and sCUIDs and sCUChapters are the comma-wrapped lists
        // of company-unique node ids and chapters.
        Assert.True(xset.Initialize(col, def, null, null, "S", DateTime.Now, "NY", "AUTOP", "P", "ACME", "12345", 10, DateTime.Now, "N", 7, 3,
            "", "", "", "", sCUIDs, sCUChapters, "", false, colCUID, new VBA.Collection()));
        return xset;
    }

    // Locations: package AUTOP (105000020) refers to location LOC1 through a PackageInfo.Locations row whose
    // XSetID is iLocationsID. The IdRef index links LOC1 to two dwellings, DWELL and iSecondDwellID.
    // LOC1 and LOC2 each have a remark.
    private const string LOC1 = "103000011", LOC2 = "103000012", DWELL = "104000015";

    private static CXSet BuildWithLocations(int iLocationsID = 105100021, int iSecondDwellID = 104000016)
    {
        CXDB db = new CXDB();
        Recordset def = NodeDef();
        Row(def, 1030, "Location", "Location", "", "", "", "", "1");
        Row(def, 1040, "Dwell", "Dwell", "", "", "", "", "1");
        Row(def, 1050, "PackageInfo", "PackageInfo", "1051", "Locations", "", "", "1");
        Row(def, 1051, "Locations", "PackageInfo.Locations", "", "", "", "", "1");
        Assert.True(db.Initialize(def));
        VBA.Collection col = db.CreateVBACollection();
        AddHeader(col, "S", 50);

        Recordset location = Node("Addr1", DataTypeEnum.adVarChar, 30);
        Row(location, LOC1, DBNull.Value, DBNull.Value, DBNull.Value, false, "1 Main St");
        Row(location, LOC2, DBNull.Value, DBNull.Value, DBNull.Value, false, "2 Side St");
        Recordset dwell = Node("Usage", DataTypeEnum.adVarChar, 20);
        Row(dwell, DWELL, DBNull.Value, DBNull.Value, DBNull.Value, false, "Primary");
        Row(dwell, iSecondDwellID, DBNull.Value, DBNull.Value, DBNull.Value, false, "Seasonal");
        Recordset idref = Node("IDNodeName", DataTypeEnum.adVarChar, 30, "IdXSETID", DataTypeEnum.adInteger, 0,
            "IDRefNodeName", DataTypeEnum.adVarChar, 30, "IdRefXSETID", DataTypeEnum.adInteger, 0);
        Row(idref, 101000031, DBNull.Value, DBNull.Value, DBNull.Value, false, "Location", LOC1, "Dwell", DWELL);
        Row(idref, 101000032, DBNull.Value, DBNull.Value, DBNull.Value, false, "Location", LOC1, "Dwell", iSecondDwellID);
        Recordset remarks = Node("RemarkText", DataTypeEnum.adVarChar, 50);
        Row(remarks, 100300041, DBNull.Value, LOC1, DBNull.Value, false, "one");
        Row(remarks, 100300042, DBNull.Value, LOC2, DBNull.Value, false, "two");
        Recordset locations = Node("ChildXSETID", DataTypeEnum.adInteger, 0);
        // Passing 0 as iLocationsID gives the package's Locations row a zero id.
        Row(locations, iLocationsID, "105000020", DBNull.Value, DBNull.Value, false, LOC1);
        Recordset package = Node("LOBCd", DataTypeEnum.adVarChar, 6, "Locations", DataTypeEnum.adChapter, 0);
        Row(package, "105000020", DBNull.Value, DBNull.Value, DBNull.Value, false, "AUTOP", locations);

        foreach (var pair in new object[][] { new object[] { location, "Location" }, new object[] { dwell, "Dwell" },
                                              new object[] { idref, "IdRef" }, new object[] { remarks, "Remarks" },
                                              new object[] { package, "PackageInfo" } })
        {
            Recordset rs = (Recordset)pair[0];
            rs.Properties["Reshape Name"].Value = pair[1];
            col.Add(rs, (string)pair[1]);
        }
        Recordset nodeHeader = Open(new object[] { "NodeID", DataTypeEnum.adVarChar, 4, "NodeName", DataTypeEnum.adVarChar, 50,
            "NodeStart", DataTypeEnum.adInteger, 0, "NodeSize", DataTypeEnum.adInteger, 0 });
        return db.BytesToXSet(db.XSetToBytes(db.CreatePolicyXSetAsXSet(col, "AUTOP", "P", 3, nodeHeader)));
    }

    [Fact]
    public void IndexedChildKeepsOnlyTheRowsTheFilterAllows()
    {
        // Through the IdRef index, both dwellings are Dwell children of LOC1.
        Assert.Equal(2, BuildWithLocations().Node(LOC1 + ".Dwell", "").RecordCount);
        // The second dwelling's ID, 5, is part of the allowed ID 104000015 but is not allowed itself.
        Recordset dwell = BuildWithLocations(iSecondDwellID: 5).Node(LOC1 + ".Dwell", "Usage='Primary'");
        Assert.Equal(1, dwell.RecordCount);
        Assert.Equal(DWELL, dwell.Fields["XSETID"].Value.ToString());
    }

    [Fact]
    public void ReadOnlyLocationNodeIsNarrowedOnlyWhenThePackageReferenceIsSet()
    {
        CXSet xset = BuildWithLocations();
        // Without a package filter, node 1030 returns both locations.
        Assert.Equal(2, xset.Node("1030", "").RecordCount);
        xset.LOBFilter = "AUTOP";
        // With the AUTOP filter set, only LOC1, which is listed in the package's Locations,
        // remains.
        Assert.Equal(1, xset.Node("1030", "").RecordCount);
        xset = BuildWithLocations(iLocationsID: 0);
        xset.LOBFilter = "AUTOP";
        // A Locations row with id 0 does not narrow the node, so both locations come back.
        Assert.Equal(2, xset.Node("1030", "").RecordCount);
    }

    [Fact]
    public void QueryThroughAReferencedLevelKeepsEveryParentRow()
    {
        CXSet xset = BuildWithLocations();
        // Remarks point at locations through RefXSETID. The upper-case REMARKS in the path still
        // matches, and one remark is returned for each location.
        Assert.Equal(new[] { "100300041", "100300042" }, xset.Query("Location.REMARKS", null));
        // Filters apply per level: none on Location, and a RemarkText test on the remarks.
        Assert.Equal(new[] { "100300042" }, xset.Query("Location.REMARKS", new[] { "", "RemarkText='two'" }));
    }

    [Fact]
    public void PackageListNodeByNameKeepsEveryOrTermInThePackage()
    {
        CXSet xset = BuildWithLocations();
        xset.LOBFilter = "AUTOP";
        // Only remark 100300041 is placed in the package.
        xset.Field("100300041", "PKGRefXSETID").Value = xset.LOBFilterID;
        Recordset remarks = xset.Node("Remarks", "RemarkText='one' OR RemarkText='two'");
        // The package condition covers the whole OR filter, so the second remark is excluded even
        // though its term matches, because it lies outside the package.
        Assert.Equal(1, remarks.RecordCount);
        Assert.Equal("100300041", remarks.Fields["XSETID"].Value.ToString());
    }
}
