/*
 * Tests that CMain, used through IXSetToAL3Converter, turns a personal auto XSet into AL3 text.
 * Each test builds the same policy data set with PolicyXSet, a fixed AL3 group definition with
 * NewAL3 and a one-entry status code list with StatusCodes. It then passes these to Convert
 * together with its own config and hierarchy recordsets. The resulting string is read back with
 * CAL3Reader, which steps record by record with MoveFirst and MoveNext while the test checks group
 * names and fixed-column fields. One test expects Convert to throw instead.
 */
using System;
using System.Reflection;
using ADODB;
using GalbeNia;
using MelnoZa;
using TalleVo;
using Xunit;
using static GalbeNia.Tests.TestData;
using ZENNEZO;

namespace GalbeNia.Tests
{
    public class CMainTests
    {
        // A personal auto policy data set: one PolicyInfo row with two change reasons, its AUTOP package row,
        // and aaUnique as its CompanyUnique rows.
        private static CXSet PolicyXSet(params object[][] aaUnique)
        {
            CXDB clsXDB = new CXDB();
            // Node catalog for the set: PolicyInfo names node 1003 as its child, which is the
            // Reason node with path PolicyInfo.Reason. The Policies row has no NodeID.
            clsXDB.Initialize(Table(new object[] { "NodeID", DataTypeEnum.adInteger, 0, "NodeName", DataTypeEnum.adVarChar, 50, "NodePath", DataTypeEnum.adVarChar, 100,
                    "ChildIDList", DataTypeEnum.adVarChar, 100, "ChildNameList", DataTypeEnum.adVarChar, 100, "LinkNameList", DataTypeEnum.adVarChar, 100,
                    "KeyCol", DataTypeEnum.adVarChar, 100, "VirtHide", DataTypeEnum.adVarChar, 1 },
                new object[] { 1001, "PolicyInfo", "PolicyInfo", "1003", "Reason", "", "PolicyNumber", "0" },
                new object[] { 1003, "Reason", "PolicyInfo.Reason", "", "", "", "ReasonCd", "0" },
                new object[] { 1002, "PackageInfo", "PackageInfo", "", "", "", "LOBCd", "0" },
                new object[] { 1010, "IdRef", "IdRef", "", "", "", "IDNodeName", "1" },
                new object[] { 1020, "CompanyUnique", "CompanyUnique", "", "", "", "GroupName", "1" },
                new object[] { DBNull.Value, "Policies", "Policies", "", "", "", "", "1" }));
            VBA.Collection colNodes = clsXDB.CreateVBACollection();
            // Header row stored under the key XSETHeader; its LOB AUTOP, LOBType P and version 3
            // match the arguments passed to CreatePolicyXSetAsXSet below.
            colNodes.Add(Table(new object[] { "SourceType", DataTypeEnum.adChar, 1, "ControllingStateCd", DataTypeEnum.adChar, 2, "LOB", DataTypeEnum.adVarChar, 6,
                    "LOBType", DataTypeEnum.adChar, 1, "CompanyId", DataTypeEnum.adVarChar, 20, "NAICCode", DataTypeEnum.adVarChar, 15,
                    "LastXSETID", DataTypeEnum.adInteger, 0, "TransStatus", DataTypeEnum.adVarChar, 6, "DatabaseKey", DataTypeEnum.adInteger, 0,
                    "XSETVersion", DataTypeEnum.adSmallInt, 0 },
                new object[] { "S", "NY", "AUTOP", "P", "ACME", "12345", 10, "N", 7, 3 }), "XSETHeader");
            // Each reason row's ParentXSetID, 100100001, is the XSetID of the policy row, so both
            // reasons hang under the one policy.
            Recordset rsReasons = Table(NodeSpec("ReasonCd", DataTypeEnum.adVarChar, 3, "ReasonDesc", DataTypeEnum.adVarChar, 20),
                new object[] { "100300002", "100100001", DBNull.Value, DBNull.Value, false, "R1", "Moved" },
                new object[] { "100300003", "100100001", DBNull.Value, DBNull.Value, false, "R2", "Sold car" });
            // The Reason column is a chapter field holding rsReasons, so the two reason rows sit
            // nested inside the policy row.
            Recordset rsPolicy = Table(NodeSpec("PolicyNumber", DataTypeEnum.adVarChar, 20, "PolicyStatusCd", DataTypeEnum.adVarChar, 5, "Reason", DataTypeEnum.adChapter, 0),
                new object[] { "100100001", DBNull.Value, DBNull.Value, DBNull.Value, false, "PA-55", "N", rsReasons });
            Recordset rsPackage = Table(NodeSpec("LOBCd", DataTypeEnum.adVarChar, 6),
                new object[] { "100200001", DBNull.Value, DBNull.Value, DBNull.Value, false, "AUTOP" });
            Recordset rsIdRef = Table(NodeSpec("IDNodeName", DataTypeEnum.adVarChar, 30, "IDXSetID", DataTypeEnum.adInteger, 0,
                "IDRefNodeName", DataTypeEnum.adVarChar, 30, "IDRefXSetID", DataTypeEnum.adInteger, 0));
            // With no aaUnique rows this gives an empty CompanyUnique node, which is the case for
            // every test except the last.
            Recordset rsUnique = Table(NodeSpec("GroupName", DataTypeEnum.adVarChar, 30, "RawData", DataTypeEnum.adVarChar, 200), aaUnique);
            // Each node recordset gets its Reshape Name set to its node name and is then added to
            // the collection under that same name.
            foreach (object[] a in new[] { new object[] { rsPolicy, "PolicyInfo" }, new object[] { rsPackage, "PackageInfo" }, new object[] { rsIdRef, "IdRef" }, new object[] { rsUnique, "CompanyUnique" } })
            {
                ((Recordset)a[0]).Properties["Reshape Name"].Value = a[1];
                colNodes.Add(a[0], a[1]);
            }
            // An empty node header with only its columns defined.
            Recordset rsNodeHeader = Table(new object[] { "NodeID", DataTypeEnum.adVarChar, 4, "NodeName", DataTypeEnum.adVarChar, 50,
                "NodeStart", DataTypeEnum.adInteger, 0, "NodeSize", DataTypeEnum.adInteger, 0 });
            // The built set is turned into bytes and read back, so Convert gets the set as rebuilt
            // from its byte form.
            return clsXDB.BytesToXSet(clsXDB.XSetToBytes(clsXDB.CreatePolicyXSetAsXSet(colNodes, "AUTOP", "P", 3, rsNodeHeader)));
        }

        // 5BPI holds the policy number at 31 and the status at 56; 5CSI two reasons, each a code and a
        // description, and a row presence flag at 77.
        private static AL3 NewAL3()
        {
            // Each FieldDef packs a start column shifted left by 18 and a width shifted left by 8.
            // For 5BPI 01 that is 31 and 25, the same offsets the assertions read with
            // GetNiceField(31, 25).
            Recordset rsDef = Table(new object[] { "GroupID", DataTypeEnum.adVarChar, 4, "Seq", DataTypeEnum.adVarChar, 3,
                    "FieldDef", DataTypeEnum.adInteger, 0, "GroupLength", DataTypeEnum.adInteger, 0 },
                new object[] { "5BPI", "01", (31 << 18) | (25 << 8) | (4 << 4), 100 },
                new object[] { "5BPI", "02", (56 << 18) | (3 << 8) | (4 << 4), 100 },
                new object[] { "5CSI", "01", (31 << 18) | (3 << 8) | (4 << 4), 80 },
                new object[] { "5CSI", "02", (34 << 18) | (20 << 8) | (4 << 4), 80 },
                new object[] { "5CSI", "03", (54 << 18) | (3 << 8) | (4 << 4), 80 },
                new object[] { "5CSI", "04", (57 << 18) | (20 << 8) | (4 << 4), 80 },
                new object[] { "5CSI", "05", (77 << 18) | (1 << 8) | (4 << 4), 80 });
            // The definition reaches AL3 as ADTG bytes: it is saved into an empty in-memory binary
            // stream opened with no source.
            ADODB.Stream clsStream = new ADODB.Stream();
            clsStream.Type = StreamTypeEnum.adTypeBinary;
            clsStream.Open(M, ConnectModeEnum.adModeUnknown, StreamOpenOptionsEnum.adOpenStreamUnspecified, "", "");
            rsDef.Save(clsStream, PersistFormatEnum.adPersistADTG);
            // Save leaves the stream position after the written data, so it must go back to 0
            // before Read(-1) returns all of it.
            clsStream.Position = 0;
            AL3 clsAL3 = new AL3();
            clsAL3.SetAL3DefinitionBytes((byte[])clsStream.Read(-1));
            // The definition bytes must be set before they are parsed.
            clsAL3.ParseAL3String();
            return clsAL3;
        }

        private static CCodeList StatusCodes()
        {
            Recordset rsLOB = Table(new object[] { "LOBAliasKey", DataTypeEnum.adVarChar, 30, "VELTEVIKCdName", DataTypeEnum.adVarChar, 30 },
                new object[] { "AUTOPStatus", "STATUS" });
            // Ten columns times a name, type and size triple gives the 30 slots.
            object[] aSpec = new object[30];
            string[] asNames = { "CodeId", "CodeName", "Alias", "C3", "C4", "Code", "OutCode", "Description", "C8", "Flag" };
            for (int i = 0; i < asNames.Length; i++)
            {
                aSpec[i * 3] = asNames[i];
                // Only CodeId is an integer; the other nine columns are text.
                aSpec[i * 3 + 1] = i == 0 ? DataTypeEnum.adInteger : DataTypeEnum.adVarChar;
                aSpec[i * 3 + 2] = 30;
            }
            // The single STATUS code maps the product value N to the outbound value NBS.
            Recordset rsCodes = Table(aSpec, new object[] { 1, "STATUS", "Status", "", "", "N", "NBS", "New business", "", "" });
            CCodeList clsCodes = new CCodeList();
            // The alias key AUTOPStatus is the line AUTOP followed by the alias Status that
            // rsConfig names as SISCdName, and it points at the STATUS code name.
            clsCodes.SetSISData(rsLOB, rsCodes);
            return clsCodes;
        }

        [Fact]
        public void ConvertExportsOneLineOfBusinessToAL3()
        {
            // Rows with a RelationString open a group's relation to an XSet node, and the rows
            // after them map a Seq of that group to an XSetPath. The four CSR rows under
            // :Reason::0 leave XSetPath empty, yet the assertion below finds both reasons' codes
            // and descriptions in Seq 01 to 04.
            Recordset rsConfig = Table(new object[] { "GroupID", DataTypeEnum.adVarChar, 4, "RelationString", DataTypeEnum.adVarChar, 100,
                    "Seq", DataTypeEnum.adVarChar, 3, "XSetPath", DataTypeEnum.adVarChar, 50, "RowRelation", DataTypeEnum.adInteger, 0,
                    "SISCdName", DataTypeEnum.adVarChar, 30, "XOR", DataTypeEnum.adVarChar, 10 },
                new object[] { "5BPI", ":PolicyInfo::0", "", "", DBNull.Value, "", DBNull.Value },
                new object[] { "5BPI", DBNull.Value, "01", "PolicyNumber", 1, "", DBNull.Value },
                new object[] { "5BPI", DBNull.Value, "02", "PolicyStatusCd", 1, "Status", DBNull.Value },
                new object[] { "5CSI", ":PolicyInfo::0", "", "", DBNull.Value, "", DBNull.Value },
                new object[] { "5CSI", DBNull.Value, "05", "%ROWPRESENCE", 1, "", DBNull.Value },
                new object[] { "5CSI", ":Reason::0", "", "", DBNull.Value, "", "CSR" },
                new object[] { "5CSI", DBNull.Value, "01", "", 1, "", "CSR" },
                new object[] { "5CSI", DBNull.Value, "02", "", 1, "", "CSR" },
                new object[] { "5CSI", DBNull.Value, "03", "", 1, "", "CSR" },
                new object[] { "5CSI", DBNull.Value, "04", "", 1, "", "CSR" });
            // 5BPI is the top group at level F1 with no parent; 5CSI sits at level G1 under 5BPI.
            Recordset rsHierarchy = Table(new object[] { "ID", DataTypeEnum.adInteger, 0, "LC", DataTypeEnum.adVarChar, 10,
                    "ProcType", DataTypeEnum.adInteger, 0, "RelType", DataTypeEnum.adInteger, 0, "Level", DataTypeEnum.adVarChar, 2,
                    "Group", DataTypeEnum.adVarChar, 4, "Filter", DataTypeEnum.adVarChar, 50, "Repeating", DataTypeEnum.adBoolean, 0,
                    "Parent_GroupName", DataTypeEnum.adVarChar, 4 },
                new object[] { 1, "1", 0, 0, "F1", "5BPI", "", false, "" },
                new object[] { 2, "2", 0, 0, "G1", "5CSI", "", false, "5BPI" });
            IXSetToAL3Converter clsConverter = new CMain();

            // No company unique rows here, so only the configured groups can appear in the output.
            string sAL3 = clsConverter.Convert(PolicyXSet(), "AUTOP", rsConfig, NewAL3(), StatusCodes(), rsHierarchy);

            CAL3Reader clsReader = new CAL3Reader();
            clsReader.OpenString(sAL3);
            Assert.True(clsReader.MoveFirst());
            Assert.Equal("5BPI", clsReader.Group);
            // The 5BPI record carries its hierarchy Level F1 followed by 0001 at columns 11 to 16.
            Assert.Equal("F10001", clsReader.GetField(11, 6));
            Assert.Equal("PA-55", clsReader.GetNiceField(31, 25));
            // The status N passed through the Status code list and came out as NBS.
            Assert.Equal("NBS", clsReader.GetNiceField(56, 3));
            Assert.True(clsReader.MoveNext());
            Assert.Equal("5CSI", clsReader.Group);
            // The child record's columns 17 to 26 repeat the parent's group name and the value at
            // its column 11, which links it to the 5BPI record.
            Assert.Equal("5BPIF10001", clsReader.GetField(17, 10));
            // 47 columns from 31 reach 77. R1 fills 31 to 33, Moved padded to 20 fills 34 to 53,
            // R2 fills 54 to 56 and Sold car fills 57 to 76, which leaves the row presence flag Y
            // at 77.
            Assert.Equal("R1 Moved               R2 Sold car            Y", clsReader.GetField(31, 47));
            // Both reasons went into one 5CSI record, so there is no third record.
            Assert.False(clsReader.MoveNext());
        }

        // A hierarchy row with no range end and no ProcType, between the policy and its reasons, is read as
        // ProcType 0 and the reasons after it are still exported.
        [Fact]
        public void ConvertGoesOnPastAHierarchyRowWithoutProcType()
        {
            Recordset rsConfig = Table(new object[] { "GroupID", DataTypeEnum.adVarChar, 4, "RelationString", DataTypeEnum.adVarChar, 100,
                    "Seq", DataTypeEnum.adVarChar, 3, "XSetPath", DataTypeEnum.adVarChar, 50, "RowRelation", DataTypeEnum.adInteger, 0,
                    "SISCdName", DataTypeEnum.adVarChar, 30, "XOR", DataTypeEnum.adVarChar, 10 },
                new object[] { "5BPI", ":PolicyInfo::0", "", "", DBNull.Value, "", DBNull.Value },
                new object[] { "5BPI", DBNull.Value, "01", "PolicyNumber", 1, "", DBNull.Value },
                new object[] { "5CSI", ":Reason::0", "", "", DBNull.Value, "", DBNull.Value });
            // 5DRV has no config or definition rows at all, so no 5DRV record is expected between
            // the two others.
            Recordset rsHierarchy = Table(new object[] { "ID", DataTypeEnum.adInteger, 0, "LC", DataTypeEnum.adVarChar, 10,
                    "ProcType", DataTypeEnum.adInteger, 0, "RelType", DataTypeEnum.adInteger, 0, "Level", DataTypeEnum.adVarChar, 2,
                    "Group", DataTypeEnum.adVarChar, 4, "Filter", DataTypeEnum.adVarChar, 50, "Repeating", DataTypeEnum.adBoolean, 0,
                    "Parent_GroupName", DataTypeEnum.adVarChar, 4 },
                new object[] { 1, "1", 0, 0, "F1", "5BPI", "", false, "" },
                new object[] { 2, DBNull.Value, DBNull.Value, 0, "G1", "5DRV", "", false, "5BPI" },
                new object[] { 3, "3", 0, 0, "G1", "5CSI", "", false, "5BPI" });
            IXSetToAL3Converter clsConverter = new CMain();

            string sAL3 = clsConverter.Convert(PolicyXSet(), "AUTOP", rsConfig, NewAL3(), StatusCodes(), rsHierarchy);

            CAL3Reader clsReader = new CAL3Reader();
            clsReader.OpenString(sAL3);
            Assert.True(clsReader.MoveFirst());
            Assert.Equal("5BPI", clsReader.Group);
            Assert.True(clsReader.MoveNext());
            Assert.Equal("5CSI", clsReader.Group);
            // The 5CSI record still links to the 5BPI record, even with the 5DRV row between them
            // in the hierarchy.
            Assert.Equal("5BPIF10001", clsReader.GetField(17, 10));
        }

        // A group that cannot be processed (here a hierarchy row without its Repeating flag) fails the
        // conversion instead of returning the groups written before it as a whole transaction.
        [Fact]
        public void ConvertFailsWhenAGroupCannotBeProcessed()
        {
            Recordset rsConfig = Table(new object[] { "GroupID", DataTypeEnum.adVarChar, 4, "RelationString", DataTypeEnum.adVarChar, 100,
                    "Seq", DataTypeEnum.adVarChar, 3, "XSetPath", DataTypeEnum.adVarChar, 50, "RowRelation", DataTypeEnum.adInteger, 0,
                    "SISCdName", DataTypeEnum.adVarChar, 30, "XOR", DataTypeEnum.adVarChar, 10 },
                new object[] { "5BPI", ":PolicyInfo::0", "", "", DBNull.Value, "", DBNull.Value },
                new object[] { "5BPI", DBNull.Value, "01", "PolicyNumber", 1, "", DBNull.Value },
                new object[] { "5CSI", ":Reason::0", "", "", DBNull.Value, "", DBNull.Value });
            Recordset rsHierarchy = Table(new object[] { "ID", DataTypeEnum.adInteger, 0, "LC", DataTypeEnum.adVarChar, 10,
                    "ProcType", DataTypeEnum.adInteger, 0, "RelType", DataTypeEnum.adInteger, 0, "Level", DataTypeEnum.adVarChar, 2,
                    "Group", DataTypeEnum.adVarChar, 4, "Filter", DataTypeEnum.adVarChar, 50, "Repeating", DataTypeEnum.adBoolean, 0,
                    "Parent_GroupName", DataTypeEnum.adVarChar, 4 },
                new object[] { 1, "1", 0, 0, "F1", "5BPI", "", false, "" },
                new object[] { 2, "2", 0, 0, "G1", "5CSI", "", DBNull.Value, "5BPI" });
            IXSetToAL3Converter clsConverter = new CMain();

            // Any exception type is accepted, because the test only checks that no partial result
            // is returned.
            Assert.ThrowsAny<Exception>(() => clsConverter.Convert(PolicyXSet(), "AUTOP", rsConfig, NewAL3(), StatusCodes(), rsHierarchy));
        }

        // A company unique row attached to no other row becomes its own group under the policy record,
        // which keeps its own data.
        [Fact]
        public void ConvertExportsACompanyUniqueRowAsItsOwnGroup()
        {
            Recordset rsConfig = Table(new object[] { "GroupID", DataTypeEnum.adVarChar, 4, "RelationString", DataTypeEnum.adVarChar, 100,
                    "Seq", DataTypeEnum.adVarChar, 3, "XSetPath", DataTypeEnum.adVarChar, 50, "RowRelation", DataTypeEnum.adInteger, 0,
                    "SISCdName", DataTypeEnum.adVarChar, 30, "XOR", DataTypeEnum.adVarChar, 10 },
                new object[] { "5BPI", ":PolicyInfo::0", "", "", DBNull.Value, "", DBNull.Value },
                new object[] { "5BPI", DBNull.Value, "01", "PolicyNumber", 1, "", DBNull.Value });
            // Only 5BPI is in the hierarchy, so any second record can come only from the company
            // unique row.
            Recordset rsHierarchy = Table(new object[] { "ID", DataTypeEnum.adInteger, 0, "LC", DataTypeEnum.adVarChar, 10,
                    "ProcType", DataTypeEnum.adInteger, 0, "RelType", DataTypeEnum.adInteger, 0, "Level", DataTypeEnum.adVarChar, 2,
                    "Group", DataTypeEnum.adVarChar, 4, "Filter", DataTypeEnum.adVarChar, 50, "Repeating", DataTypeEnum.adBoolean, 0,
                    "Parent_GroupName", DataTypeEnum.adVarChar, 4 },
                new object[] { 1, "1", 0, 0, "F1", "5BPI", "", false, "" });
            IXSetToAL3Converter clsConverter = new CMain();
            // XSetID 102000001, no parent, refXSetID 0, and PKGRefXSetID 100200001, which is the
            // AUTOP package row's XSetID; GroupName and RawData come last.
            CXSet clsXSet = PolicyXSet(new object[] { "102000001", DBNull.Value, 0, "100200001", false, "ACME.Discount",
                "9ACM000   G100015BPIF10001    ACME DISCOUNT" });

            string sAL3 = clsConverter.Convert(clsXSet, "AUTOP", rsConfig, NewAL3(), StatusCodes(), rsHierarchy);

            CAL3Reader clsReader = new CAL3Reader();
            clsReader.OpenString(sAL3);
            Assert.True(clsReader.MoveFirst());
            Assert.Equal("5BPI", clsReader.Group);
            Assert.Equal("PA-55", clsReader.GetNiceField(31, 25));
            Assert.True(clsReader.MoveNext());
            // The group name is taken from the start of RawData rather than from the config or the
            // hierarchy.
            Assert.Equal("9ACM", clsReader.Group);
            Assert.Equal("5BPIF10001", clsReader.GetField(17, 10));
            // RawData already holds 5BPIF10001 at column 17 and ACME DISCOUNT at column 31, and
            // the record keeps both.
            Assert.Equal("ACME DISCOUNT", clsReader.GetNiceField(31, 13));
        }
    }
}
