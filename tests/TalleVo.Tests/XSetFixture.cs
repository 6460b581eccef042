/*
 * Builds small ADODB data for CXDB and CXSet tests entirely in memory. Each recordset is
 * disconnected, defined by flat name/type/size triples, and filled row by row by field position.
 * Build feeds a node definition, an XSETHeader and node recordsets keyed by node name into
 * CreatePolicyXSetAsXSet. It then round-trips the result through XSetToBytes and BytesToXSet, so
 * tests work on a loaded set. Child recordsets sit in chapter fields of their parent rows, and
 * every node recordset begins with the same five link columns.
 */
using System;
using ADODB;
using TalleVo;

/// <summary>
/// A small node definition and policy data set of its own: Policy (1001) with its Driver (1002)
/// chapter, Remarks (1003, also a virtual chapter), IdRef (1010), CompanyUnique (1020) and, on request,
/// the holder coverages (1004) of the policy's coverage items (1005).
/// </summary>
internal static class XSetFixture
{
    /// <summary>
    /// Each id is a four-digit node id followed by a five-digit counter; DRIVER1, for example, is
    /// node 1002 with counter 2. All counters stay below the header's last id of 10, so rows added
    /// later start at 11.
    /// </summary>
    public const string POLICY = "100100001";
    public const string DRIVER1 = "100200002";
    public const string DRIVER2 = "100200003";
    public const string REMARK = "100300004";
    public const string CU = "102000005";
    public const string COVERAGES = "100400006";
    public const string COVERAGE = "100500007";

    private static readonly object M = Type.Missing;

    public static Recordset NodeDef()
    {
        // The columns follow the order in which Row passes values, and fixed-size types are given
        // a size of 0.
        Recordset rs = Open(new object[] {
            "NodeID", DataTypeEnum.adInteger, 0, "NodeName", DataTypeEnum.adVarChar, 50, "NodePath", DataTypeEnum.adVarChar, 100,
            "ChildIDList", DataTypeEnum.adVarChar, 100, "ChildNameList", DataTypeEnum.adVarChar, 100,
            "LinkNameList", DataTypeEnum.adVarChar, 100, "KeyCol", DataTypeEnum.adVarChar, 100, "VirtHide", DataTypeEnum.adVarChar, 1 });
        // ChildIDList and ChildNameList make Driver the chapter of Policy. KeyCol is the column
        // that CXSet.Key returns for a row of that node.
        Row(rs, 1001, "Policy", "Policy", "1002", "Driver", "", "PolicyNumber", "0");
        Row(rs, 1002, "Driver", "Policy.Driver", "", "", "", "Name", "0");
        Row(rs, 1003, "Remarks", "Remarks", "", "", "", "RemarkText", "1");
        Row(rs, 1004, "coverages", "coverages", "1005", "coverage", "", "", "0");
        Row(rs, 1005, "coverage", "coverages.coverage", "", "", "", "CovCd", "0");
        Row(rs, 1010, "IdRef", "IdRef", "", "", "", "IDNodeName", "1");
        Row(rs, 1020, "CompanyUnique", "CompanyUnique", "", "", "", "GroupName", "1");
        Row(rs, DBNull.Value, "Remarks", "Remarks", "", "", "", "", "1");
        return rs;
    }

    /// <summary>Adds the XSETHeader recordset of a NY AUTOP set with the given source type and last id used.</summary>
    public static void AddHeader(VBA.Collection col, string sSourceType, int iLastXSetID)
    {
        Recordset header = Open(new object[] {
            "SourceType", DataTypeEnum.adChar, 1, "ControllingStateCd", DataTypeEnum.adChar, 2, "LOB", DataTypeEnum.adVarChar, 6,
            "LOBType", DataTypeEnum.adChar, 1, "CompanyId", DataTypeEnum.adVarChar, 20, "NAICCode", DataTypeEnum.adVarChar, 15,
            "LastXSETID", DataTypeEnum.adInteger, 0, "TransStatus", DataTypeEnum.adVarChar, 6, "DatabaseKey", DataTypeEnum.adInteger, 0,
            "XSETVersion", DataTypeEnum.adSmallInt, 0 });
        // The values follow the header columns in order, so iLastXSetID lands in LastXSETID.
        Row(header, sSourceType, "NY", "AUTOP", "P", "ACME", "12345", iLastXSetID, "N", 7, 3);
        col.Add(header, "XSETHeader");
    }

    /// <summary>Builds the XSet the way the program does: recordsets in, bytes out and back.</summary>
    public static CXSet Build(CXDB db, string sSourceType = "S", string sCompanyUniqueData = "AB0042", bool bCoverage = false)
    {
        // Initialize runs first with the node definitions, and if it fails the local Assert stops
        // the build.
        Assert(db.Initialize(NodeDef()));
        VBA.Collection col = db.CreateVBACollection();
        AddHeader(col, sSourceType, 10);

        Recordset drivers = Node("Name", DataTypeEnum.adVarChar, 30, "Age", DataTypeEnum.adInteger, 0);
        // The link columns come first, in the order XSETID, ParentXSETID, RefXSETID, PKGRefXSETID,
        // LinkInd; both drivers name the policy as their parent.
        Row(drivers, DRIVER1, POLICY, DBNull.Value, DBNull.Value, false, "Ann", 30);
        Row(drivers, DRIVER2, POLICY, DBNull.Value, DBNull.Value, false, "Bob", 40);
        Recordset policy = Node("PolicyNumber", DataTypeEnum.adVarChar, 20, "Premium", DataTypeEnum.adInteger, 0, "Driver", DataTypeEnum.adChapter, 0);
        // The drivers recordset goes into the policy row's Driver chapter field.
        Row(policy, POLICY, DBNull.Value, DBNull.Value, DBNull.Value, false, "P-1", 500, drivers);
        Recordset remarks = Node("RemarkText", DataTypeEnum.adVarChar, 50);
        Row(remarks, REMARK, DBNull.Value, POLICY, DBNull.Value, false, "hello");
        Recordset idref = Node("IDNodeName", DataTypeEnum.adVarChar, 30, "IdXSETID", DataTypeEnum.adInteger, 0,
            "IDRefNodeName", DataTypeEnum.adVarChar, 30, "IdRefXSETID", DataTypeEnum.adInteger, 0);
        Recordset cu = Node("GroupName", DataTypeEnum.adVarChar, 30, "RawData", DataTypeEnum.adVarChar, 200);
        // RawData is 30 filler characters followed by the company-unique data. The field offsets
        // in the CompanyUnique tests count from after that prefix, so offset 0 with length 2 of
        // AB0042 reads AB.
        Row(cu, CU, DBNull.Value, POLICY, 0, false, "GRP1", new string('H', 30) + sCompanyUniqueData);

        foreach (var pair in new object[][] { new object[] { policy, "Policy" }, new object[] { remarks, "Remarks" },
                                              new object[] { idref, "IdRef" }, new object[] { cu, "CompanyUnique" } })
        {
            Recordset rs = (Recordset)pair[0];
            // Each recordset carries its node name in the Reshape Name property and is added to
            // the collection under that same key.
            rs.Properties["Reshape Name"].Value = pair[1];
            col.Add(rs, (string)pair[1]);
        }
        if (bCoverage)
        {
            Recordset coverage = Node("vrefXSetID", DataTypeEnum.adInteger, 0, "CovCd", DataTypeEnum.adVarChar, 10);
            // The coverage's vrefXSetID refers to the policy, and its holder row refers to the
            // policy through RefXSETID.
            Row(coverage, COVERAGE, COVERAGES, DBNull.Value, DBNull.Value, false, POLICY, "BI");
            Recordset coverages = Node("coverage", DataTypeEnum.adChapter, 0);
            Row(coverages, COVERAGES, DBNull.Value, POLICY, DBNull.Value, false, coverage);
            coverages.Properties["Reshape Name"].Value = "coverages";
            col.Add(coverages, "coverages");
        }
        Recordset nodeHeader = Open(new object[] { "NodeID", DataTypeEnum.adVarChar, 4, "NodeName", DataTypeEnum.adVarChar, 50,
            "NodeStart", DataTypeEnum.adInteger, 0, "NodeSize", DataTypeEnum.adInteger, 0 });
        CXSet built = db.CreatePolicyXSetAsXSet(col, "AUTOP", "P", 3, nodeHeader);
        return db.BytesToXSet(db.XSetToBytes(built));
    }

    /// <summary>A node recordset: the five link columns (named as the execution plan spells them), then the given name/type/size triples.</summary>
    public static Recordset Node(params object[] extra)
    {
        // The first 15 slots hold the five link triples, and the caller's triples follow them.
        object[] spec = new object[15 + extra.Length];
        new object[] { "XSETID", DataTypeEnum.adInteger, 0, "ParentXSETID", DataTypeEnum.adInteger, 0, "RefXSETID", DataTypeEnum.adInteger, 0,
                       "PKGRefXSETID", DataTypeEnum.adInteger, 0, "LinkInd", DataTypeEnum.adBoolean, 0 }.CopyTo(spec, 0);
        extra.CopyTo(spec, 15);
        return Open(spec);
    }

    public static Recordset Open(object[] spec)
    {
        Recordset rs = new Recordset();
        for (int i = 0; i < spec.Length; i += 3)
            rs.Fields.Append((string)spec[i], (DataTypeEnum)spec[i + 1], (int)spec[i + 2], FieldAttributeEnum.adFldIsNullable, M);
        // With no source, the recordset opens disconnected and empty; the static cursor and
        // optimistic locking allow rows to be added and edited.
        rs.Open(M, M, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic, -1);
        return rs;
    }

    public static void Row(Recordset rs, params object[] values)
    {
        rs.AddNew(M, M);
        // Values are set by field ordinal, so their order must match the column order. Fields
        // given no value stay null, since every column is nullable.
        for (int i = 0; i < values.Length; i++)
            rs.Fields[i].Value = values[i];
        rs.Update(M, M);
    }

    private static void Assert(bool b)
    {
        if (!b) throw new InvalidOperationException("CXDB.Initialize failed");
    }
}
