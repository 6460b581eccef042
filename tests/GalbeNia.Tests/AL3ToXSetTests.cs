/*
 * Tests CPhxAL3ToXSet, which takes a parsed AL3 message, a policy XSet, a mapping recordset, a
 * code list and a CAL3Config, and writes the message's groups into the XSet's rows. The helpers
 * build every input by hand. PolicyXSet and PolicyXSetWithForms assemble a small personal auto
 * XSet through CXDB and read it back from its byte form. Record and Message lay out fixed-width
 * AL3 records, and Parsed parses them against a small definition table. Mapping, StatusCodes and
 * Config supply the rules. Each test converts one message, then checks rows by XSetID or node
 * path: new rows, updated rows, rows kept by protection or by key, rows removed, and the
 * exceptions reported.
 */
using System;
using System.Reflection;
using ADODB;
using MelnoZa;
using TalleVo;
using Xunit;
using static GalbeNia.Tests.TestData;
using ZENNEZO;

namespace GalbeNia.Tests
{
    public class AL3ToXSetTests
    {
        // A personal auto policy data set: one PolicyInfo row (100100001) with the given Reason rows, its Forms holder row
        // (100400001), and CompanyUnique.
        private static CXSet PolicyXSet(string sPolicyNumber, params object[][] aaReasons)
        {
            // With no form rows given, the Forms holder row is built with an empty Form chapter.
            return PolicyXSetWithForms(sPolicyNumber, new object[0][], aaReasons);
        }

        // The same with the given Form rows in the holder row (holder items: vrefXSetID names the row they belong to).
        private static CXSet PolicyXSetWithForms(string sPolicyNumber, object[][] aaForms, params object[][] aaReasons)
        {
            // The node table gives each node its ID, name, path, children and key column.
            // PolicyInfo (1001) is keyed on PolicyNumber and has the child Reason (1003), which is
            // keyed on ReasonCd. The Forms holder (1004) has the child Form (1005), which is keyed
            // on FormNumber. The last row, Policies, has no NodeID.
            CXDB clsXDB = new CXDB();
            clsXDB.Initialize(Table(new object[] { "NodeID", DataTypeEnum.adInteger, 0, "NodeName", DataTypeEnum.adVarChar, 50, "NodePath", DataTypeEnum.adVarChar, 100,
                    "ChildIDList", DataTypeEnum.adVarChar, 100, "ChildNameList", DataTypeEnum.adVarChar, 100, "LinkNameList", DataTypeEnum.adVarChar, 100,
                    "KeyCol", DataTypeEnum.adVarChar, 100, "VirtHide", DataTypeEnum.adVarChar, 1 },
                new object[] { 1001, "PolicyInfo", "PolicyInfo", "1003", "Reason", "", "PolicyNumber", "0" },
                new object[] { 1003, "Reason", "PolicyInfo.Reason", "", "", "", "ReasonCd", "0" },
                new object[] { 1004, "Forms", "Forms", "1005", "Form", "", "", "1" },
                new object[] { 1005, "Form", "Forms.Form", "", "", "", "FormNumber", "0" },
                new object[] { 1010, "IdRef", "IdRef", "", "", "", "IDNodeName", "1" },
                new object[] { 1020, "CompanyUnique", "CompanyUnique", "", "", "", "GroupName", "1" },
                new object[] { DBNull.Value, "Policies", "Policies", "", "", "", "", "1" }));
            // The first item, keyed XSETHeader, is a one-row header holding AUTOP, line type P,
            // company ACME, LastXSETID 10 and XSETVersion 3.
            VBA.Collection colNodes = clsXDB.CreateVBACollection();
            colNodes.Add(Table(new object[] { "SourceType", DataTypeEnum.adChar, 1, "ControllingStateCd", DataTypeEnum.adChar, 2, "LOB", DataTypeEnum.adVarChar, 6,
                    "LOBType", DataTypeEnum.adChar, 1, "CompanyId", DataTypeEnum.adVarChar, 20, "NAICCode", DataTypeEnum.adVarChar, 15,
                    "LastXSETID", DataTypeEnum.adInteger, 0, "TransStatus", DataTypeEnum.adVarChar, 6, "DatabaseKey", DataTypeEnum.adInteger, 0,
                    "XSETVersion", DataTypeEnum.adSmallInt, 0 },
                new object[] { "S", "NY", "AUTOP", "P", "ACME", "12345", 10, "N", 7, 3 }), "XSETHeader");
            // Row arrays for node tables carry five leading values ahead of the columns listed
            // here. In the reason and form rows the tests pass, the first is the row's own XSetID
            // and the second is the ID of the row above it.
            Recordset rsReasons = Table(NodeSpec("ReasonCd", DataTypeEnum.adVarChar, 3, "ReasonDesc", DataTypeEnum.adVarChar, 20), aaReasons);
            Recordset rsForms = Table(NodeSpec("vrefXSetID", DataTypeEnum.adInteger, 0, "FormNumber", DataTypeEnum.adVarChar, 3, "FormDesc", DataTypeEnum.adVarChar, 20), aaForms);
            // The single policy row 100100001 fills PolicyNumber with the argument, PolicyStatusCd
            // with X, EffDt with 1 January 2020 and the Reason chapter with the reason rows. The
            // name columns get no values here; the test that needs them sets them.
            Recordset rsPolicy = Table(NodeSpec("PolicyNumber", DataTypeEnum.adVarChar, 20, "PolicyStatusCd", DataTypeEnum.adVarChar, 5,
                    "EffDt", DataTypeEnum.adDate, 0, "Reason", DataTypeEnum.adChapter, 0, "NameTcd", DataTypeEnum.adVarChar, 1,
                    "nameprefix", DataTypeEnum.adVarChar, 8, "fname", DataTypeEnum.adVarChar, 60, "mname", DataTypeEnum.adVarChar, 11,
                    "lname", DataTypeEnum.adVarChar, 20, "namesuffix", DataTypeEnum.adVarChar, 4, "indexname", DataTypeEnum.adVarChar, 8),
                new object[] { "100100001", DBNull.Value, DBNull.Value, DBNull.Value, false, sPolicyNumber, "X", new DateTime(2020, 1, 1), rsReasons });
            // The holder row 100400001 carries the policy's ID in its third leading value and the
            // form rows in its Form chapter.
            Recordset rsFormHolder = Table(NodeSpec("Form", DataTypeEnum.adChapter, 0),
                new object[] { "100400001", DBNull.Value, "100100001", DBNull.Value, false, rsForms });
            Recordset rsIdRef = Table(NodeSpec("IDNodeName", DataTypeEnum.adVarChar, 30, "IDXSetID", DataTypeEnum.adInteger, 0,
                "IDRefNodeName", DataTypeEnum.adVarChar, 30, "IDRefXSetID", DataTypeEnum.adInteger, 0));
            Recordset rsUnique = Table(NodeSpec("GroupName", DataTypeEnum.adVarChar, 30, "RawData", DataTypeEnum.adVarChar, 200));
            // Each node recordset is named through its Reshape Name property and added to the
            // collection under that same name, after the header.
            foreach (object[] a in new[] { new object[] { rsPolicy, "PolicyInfo" }, new object[] { rsIdRef, "IdRef" }, new object[] { rsUnique, "CompanyUnique" }, new object[] { rsFormHolder, "Forms" } })
            {
                ((Recordset)a[0]).Properties["Reshape Name"].Value = a[1];
                colNodes.Add(a[0], a[1]);
            }
            Recordset rsNodeHeader = Table(new object[] { "NodeID", DataTypeEnum.adVarChar, 4, "NodeName", DataTypeEnum.adVarChar, 50,
                "NodeStart", DataTypeEnum.adInteger, 0, "NodeSize", DataTypeEnum.adInteger, 0 });
            // The XSet is written to bytes and read back, so the tests work on what BytesToXSet
            // builds; the node header table is passed empty.
            return clsXDB.BytesToXSet(clsXDB.XSetToBytes(clsXDB.CreatePolicyXSetAsXSet(colNodes, "AUTOP", "P", 3, rsNodeHeader)));
        }

        // One AL3 record: name, length, version, key, parent reference (group, prefix, sequence), then data from column 31.
        private static string Record(string sGroup, string sKey, string sParentKey, int iLength, string sData)
        {
            // The parent key is reordered from prefix, group, sequence to group, prefix, sequence,
            // so F15BPI0001 becomes 5BPIF10001. With no parent, ten blanks take its place.
            string sParent = sParentKey.Length == 0 ? new string(' ', 10) : sParentKey.Substring(2, 4) + sParentKey.Substring(0, 2) + sParentKey.Substring(6, 4);
            // Group (4), length (3), three blanks, key (6), parent (10) and four blanks make 30
            // characters, so data starts at column 31. For example, Record("5CSI", "G10002",
            // "F15BPI0001", 60, "R1 Moved") gives "5CSI060   G100025BPIF10001    R1 Moved" padded
            // to 60. PadRight only lengthens, so longer data is not cut.
            return (sGroup + iLength.ToString("000") + "   " + sKey + sParent + "    " + sData).PadRight(iLength);
        }

        // A transaction header, the policy (5BPI: number at 31, status at 56, effective date at 59, LOB at 72),
        // its reasons (5CSI: code at 31, description at 34) and a group 6ABC that has no definition.
        private static AL3 Message(string sStatus, string sEffDt, params string[] asReasons)
        {
            // The policy data puts PA-77 in columns 31 to 55, the three-letter status at 56, the
            // eight-digit date in 59 to 66, five blanks, then AUTOP at 72, matching the 5BPI
            // definitions in Parsed.
            string sAL3 = Record("2TRG", "", "", 40, "") + Record("5BPI", "F10001", "", 100, "PA-77".PadRight(25) + sStatus + sEffDt + "     AUTOP");
            for (int i = 0; i < asReasons.Length; i++)
            {
                // Reason keys run G10002, G10003 and so on, each pointing to the policy record
                // through the parent F15BPI0001. A reason string such as "R1 Moved" gives the code
                // R1 at 31 and the description Moved at 34.
                sAL3 += Record("5CSI", "G1000" + (i + 2), "F15BPI0001", 60, asReasons[i]);
            }
            // 6ABC has no row in Parsed's definitions or in Mapping; the tests expect it whole in
            // CompanyUnique, under the row of the record it points to.
            return Parsed(sAL3 + Record("6ABC", "G10009", "F15BPI0001", 45, "COMPANY DATA"));
        }

        private static AL3 Parsed(string sAL3)
        {
            // FieldDef packs the start column shifted left by 18, the length shifted by 8, and a
            // type shifted by 4, which is 2 for the date field and 4 for the others. For example,
            // 5BPI 01 is (31 << 18) | (25 << 8) | (4 << 4) = 8126464 + 6400 + 64 = 8132928.
            // GroupLength repeats the record lengths that Record writes.
            Recordset rsDef = Table(new object[] { "GroupID", DataTypeEnum.adVarChar, 4, "Seq", DataTypeEnum.adVarChar, 3,
                    "FieldDef", DataTypeEnum.adInteger, 0, "GroupLength", DataTypeEnum.adInteger, 0 },
                new object[] { "5BPI", "01", (31 << 18) | (25 << 8) | (4 << 4), 100 },
                new object[] { "5BPI", "02", (56 << 18) | (3 << 8) | (4 << 4), 100 },
                new object[] { "5BPI", "03", (59 << 18) | (8 << 8) | (2 << 4), 100 },
                new object[] { "5BPI", "04", (77 << 18) | (3 << 8) | (4 << 4), 100 },
                new object[] { "5BPI", "05", (80 << 18) | (20 << 8) | (4 << 4), 100 },
                new object[] { "5CSI", "01", (31 << 18) | (3 << 8) | (4 << 4), 60 },
                new object[] { "5CSI", "02", (34 << 18) | (20 << 8) | (4 << 4), 60 });
            // The definitions reach the parser as the bytes of the recordset saved in ADTG form.
            // The stream is made binary before it is opened, rewound after the save, and read
            // whole with -1.
            ADODB.Stream clsStream = new ADODB.Stream();
            clsStream.Type = StreamTypeEnum.adTypeBinary;
            clsStream.Open(M, ConnectModeEnum.adModeUnknown, StreamOpenOptionsEnum.adOpenStreamUnspecified, "", "");
            rsDef.Save(clsStream, PersistFormatEnum.adPersistADTG);
            clsStream.Position = 0;
            AL3 clsAL3 = new AL3();
            // The message text and the definitions are both set before ParseAL3String, so every
            // test receives a message that is already parsed.
            clsAL3.DataBuffer = sAL3;
            clsAL3.SetAL3DefinitionBytes((byte[])clsStream.Read(-1));
            clsAL3.ParseAL3String();
            return clsAL3;
        }

        private static Recordset Mapping()
        {
            // Each group has a 00 row whose RelationString places the group's rows: the policy in
            // PolicyInfo and the reasons in Reason. Each field sequence then has a row naming the
            // XSet column it fills. Only PolicyStatusCd names a SISCdName, Status, which routes
            // its value through the code list.
            return Table(new object[] { "GroupID", DataTypeEnum.adVarChar, 4, "RelationString", DataTypeEnum.adVarChar, 100,
                    "Seq", DataTypeEnum.adVarChar, 3, "XSetPath", DataTypeEnum.adVarChar, 50, "RowRelation", DataTypeEnum.adInteger, 0,
                    "SISCdName", DataTypeEnum.adVarChar, 30, "XOR", DataTypeEnum.adVarChar, 10, "Recordset", DataTypeEnum.adVarChar, 30 },
                new object[] { "5BPI", ":PolicyInfo::0", "00", "", DBNull.Value, "", DBNull.Value, "" },
                new object[] { "5BPI", DBNull.Value, "01", "PolicyNumber", 1, "", DBNull.Value, "" },
                new object[] { "5BPI", DBNull.Value, "02", "PolicyStatusCd", 1, "Status", DBNull.Value, "" },
                new object[] { "5BPI", DBNull.Value, "03", "EffDt", 1, "", DBNull.Value, "" },
                new object[] { "5CSI", ":Reason::0", "00", "", DBNull.Value, "", DBNull.Value, "" },
                new object[] { "5CSI", DBNull.Value, "01", "ReasonCd", 1, "", DBNull.Value, "" },
                new object[] { "5CSI", DBNull.Value, "02", "ReasonDesc", 1, "", DBNull.Value, "" });
        }

        private static CCodeList StatusCodes()
        {
            // The alias key AUTOPStatus is the LOB AUTOP followed by the mapping's SISCdName
            // Status, and it points to the code name STATUS used in the code table.
            Recordset rsLOB = Table(new object[] { "LOBAliasKey", DataTypeEnum.adVarChar, 30, "VELTEVIKCdName", DataTypeEnum.adVarChar, 30 },
                new object[] { "AUTOPStatus", "STATUS" });
            // Ten columns of three entries each (name, type, size); only CodeId is an integer.
            object[] aSpec = new object[30];
            string[] asNames = { "CodeId", "CodeName", "Alias", "C3", "C4", "Code", "OutCode", "Description", "C8", "Flag" };
            for (int i = 0; i < asNames.Length; i++)
            {
                aSpec[i * 3] = asNames[i];
                aSpec[i * 3 + 1] = i == 0 ? DataTypeEnum.adInteger : DataTypeEnum.adVarChar;
                aSpec[i * 3 + 2] = 30;
            }
            CCodeList clsCodes = new CCodeList();
            // The one code turns the message value NBS (OutCode) into N (Code), as the first test
            // expects for PolicyStatusCd.
            clsCodes.SetSISData(rsLOB, Table(aSpec, new object[] { 1, "STATUS", "Status", "", "", "N", "NBS", "New business", "", "" }));
            return clsCodes;
        }

        // Key fields 5BPI 01 and 5CSI 01 (flag type 2); the given 5BPI fields protected (flag type 1).
        private static CAL3Config Config(params int[] aiProtected5BPI)
        {
            // Flag type 2 marks field 01 of 5BPI and of 5CSI, the policy number and the reason
            // code. Each argument adds a flag type 1 row for that 5BPI sequence, so Config(2)
            // protects PolicyStatusCd.
            object[] aSpec = { "PolAL3TransactionTypeID", DataTypeEnum.adInteger, 0, "PolAL3FlagTypeID", DataTypeEnum.adInteger, 0,
                "AL3Group", DataTypeEnum.adVarChar, 4, "FieldSequence", DataTypeEnum.adInteger, 0 };
            Recordset rsFlags = Table(aSpec, new object[] { 1, 2, "5BPI", 1 }, new object[] { 1, 2, "5CSI", 1 });
            foreach (int i in aiProtected5BPI)
            {
                rsFlags.AddNew(new object[] { "PolAL3TransactionTypeID", "PolAL3FlagTypeID", "AL3Group", "FieldSequence" }, new object[] { 1, 1, "5BPI", i });
            }
            CAL3Config clsConfig = new CAL3Config();
            // The first table, which lists groups, is left empty here, and the third argument is
            // null.
            clsConfig.Configure(Table(new object[] { "PolAL3TransactionTypeID", DataTypeEnum.adInteger, 0, "AL3Group", DataTypeEnum.adVarChar, 4 }), rsFlags, null);
            return clsConfig;
        }

        [Fact]
        public void ConvertBuildsTheXSetOfOneLineOfBusiness()
        {
            // The policy row starts with an empty PolicyNumber and no reasons.
            CXSet clsXSet = PolicyXSet("");
            IAL3ToXSetConverter clsConverter = new CPhxAL3ToXSet();

            Assert.True(clsConverter.Convert(Message("NBS", "20240315", "R1 Moved"), "", clsXSet, Mapping(), StatusCodes(), Config()));

            Recordset rsPolicy = clsXSet.Node("PolicyInfo", "");
            Assert.Equal(1, rsPolicy.RecordCount);
            // The policy row's XSetID, against which the reason and CompanyUnique rows are checked
            // below.
            string sPolicyID = rsPolicy.Fields["XSetID"].Value.ToString();
            Assert.Equal("PA-77", rsPolicy.Fields["PolicyNumber"].Value);
            // The message's NBS is stored as N through StatusCodes.
            Assert.Equal("N", rsPolicy.Fields["PolicyStatusCd"].Value);
            Assert.Equal(new DateTime(2024, 3, 15), rsPolicy.Fields["EffDt"].Value);
            // The reason row hangs under the new policy row (the stand-in's chapter of a new row does not show it).
            Recordset rsReasons = clsXSet.SuperNode("PolicyInfo.Reason");
            // SuperNode returns reason rows across all policies, so the filter on ParentXSetID
            // keeps only this policy's rows.
            rsReasons.Filter = "ParentXSetID = " + sPolicyID;
            Assert.Equal(1, rsReasons.RecordCount);
            Assert.Equal("Moved", rsReasons.Fields["ReasonDesc"].Value);
            // The group with no mapping is kept whole under the policy row.
            Recordset rsUnique = clsXSet.Node("CompanyUnique", "");
            Assert.Equal(1, rsUnique.RecordCount);
            Assert.Equal("6ABC", rsUnique.Fields["GroupName"].Value);
            Assert.Equal(sPolicyID, rsUnique.Fields["refXSetID"].Value.ToString());
            // RawData holds the whole record, from its group name and length 045 through to its
            // data.
            Assert.StartsWith("6ABC045", rsUnique.Fields["RawData"].Value.ToString());
            Assert.EndsWith("COMPANY DATA", rsUnique.Fields["RawData"].Value.ToString().TrimEnd());
        }

        [Fact]
        public void ChangeUpdatesTheMatchingRowsKeepsProtectedFieldsAndRemovesOldRows()
        {
            // The stored reasons are R1 (100300002) and R2 (100300003), both under policy
            // 100100001, whose status is X.
            CXSet clsXSet = PolicyXSet("PA-77", new object[] { "100300002", "100100001", DBNull.Value, DBNull.Value, false, "R1", "Moved" },
                                       new object[] { "100300003", "100100001", DBNull.Value, DBNull.Value, false, "R2", "Sold car" });
            CPhxAL3ToXSet clsConverter = new CPhxAL3ToXSet();

            // The message keeps R2 with a new description, adds R3 and leaves out R1; Config(2)
            // protects the status field.
            clsConverter.Convert(Message("NBS", "20240315", "R2 Sold both cars", "R3 New driver"), "", clsXSet, Mapping(), StatusCodes(), Config(2));

            Assert.Equal(0, clsConverter.Exceptions.Count);
            Recordset rsPolicy = clsXSet.Node("PolicyInfo", "");
            Assert.Equal(1, rsPolicy.RecordCount);
            // Because it is protected, the status keeps the stored X although the message has NBS,
            // while the unprotected EffDt takes the message's date.
            Assert.Equal("X", clsXSet.Field("100100001", "PolicyStatusCd").Value);
            Assert.Equal(new DateTime(2024, 3, 15), clsXSet.Field("100100001", "EffDt").Value);
            // R2 is matched by its key ReasonCd and updated in place under its old XSetID.
            Assert.Equal("Sold both cars", clsXSet.Field("100300003", "ReasonDesc").Value);
            Recordset rsReasons = clsXSet.Node("100100001.Reason", "");
            Assert.Equal(2, rsReasons.RecordCount);
            rsReasons.Filter = "ReasonCd = 'R3'";
            Assert.Equal("New driver", rsReasons.Fields["ReasonDesc"].Value);
            rsReasons.Filter = "ReasonCd = 'R1'";
            // R1 is absent from the message, so it is removed.
            Assert.Equal(0, rsReasons.RecordCount);
        }

        [Fact]
        public void AProtectedGroupKeepsTheOldRowsTheMessageLeavesOut()
        {
            CXSet clsXSet = PolicyXSet("PA-77", new object[] { "100300002", "100100001", DBNull.Value, DBNull.Value, false, "R1", "Moved" },
                                       new object[] { "100300003", "100100001", DBNull.Value, DBNull.Value, false, "R2", "Sold car" });
            CAL3Config clsConfig = new CAL3Config();
            // Here the first table lists 5CSI, making the reason group protected as a whole; only
            // the key flags are set.
            clsConfig.Configure(Table(new object[] { "PolAL3TransactionTypeID", DataTypeEnum.adInteger, 0, "AL3Group", DataTypeEnum.adVarChar, 4 }, new object[] { 1, "5CSI" }),
                Table(new object[] { "PolAL3TransactionTypeID", DataTypeEnum.adInteger, 0, "PolAL3FlagTypeID", DataTypeEnum.adInteger, 0,
                    "AL3Group", DataTypeEnum.adVarChar, 4, "FieldSequence", DataTypeEnum.adInteger, 0 }, new object[] { 1, 2, "5BPI", 1 }, new object[] { 1, 2, "5CSI", 1 }), null);

            // The reason group's relation names its path from the top, where the protected rows are gathered.
            Recordset rsMapping = Mapping();
            // Find starts at the first row and searches forward for the reason group's 00 row,
            // which the next line then edits in place.
            rsMapping.Find("RelationString = ':Reason::0'", 0, SearchDirectionEnum.adSearchForward, BookmarkEnum.adBookmarkFirst);
            rsMapping.Fields["RelationString"].Value = "PolicyInfo:Reason::0";

            Assert.True(new CPhxAL3ToXSet().Convert(Message("NBS", "20240315", "R2 Sold both cars"), "", clsXSet, rsMapping, StatusCodes(), clsConfig));

            // R1 is kept although the message leaves it out, and R2 is still updated through its
            // key.
            Assert.Equal(2, clsXSet.Node("100100001.Reason", "").RecordCount);
            Assert.Equal("Moved", clsXSet.Field("100300002", "ReasonDesc").Value);
            Assert.Equal("Sold both cars", clsXSet.Field("100300003", "ReasonDesc").Value);
        }

        [Fact]
        public void AGroupWhoseKeySortsBeforeItsParentsStillHangsUnderIt()
        {
            // The reason's prefix B1 sorts the group under it (sort key B15CSI...) before the reason (F15BPI...).
            AL3 clsAL3 = Parsed(Record("2TRG", "", "", 40, "") + Record("5BPI", "F10001", "", 100, "PA-77".PadRight(25) + "NBS20240315     AUTOP")
                + Record("5CSI", "B10002", "F15BPI0001", 60, "R1 Moved") + Record("6ABC", "B10009", "B15CSI0002", 45, "COMPANY DATA"));
            CXSet clsXSet = PolicyXSet("");

            Assert.True(new CPhxAL3ToXSet().Convert(clsAL3, "", clsXSet, Mapping(), StatusCodes(), Config()));

            Recordset rsReasons = clsXSet.SuperNode("PolicyInfo.Reason");
            Assert.Equal(1, rsReasons.RecordCount);
            Recordset rsUnique = clsXSet.Node("CompanyUnique", "");
            Assert.Equal(1, rsUnique.RecordCount);
            // The 6ABC record points to the reason through B15CSI0002, so its CompanyUnique row
            // refers to the reason row's XSetID, not to the policy's.
            Assert.Equal(rsReasons.Fields["XSetID"].Value.ToString(), rsUnique.Fields["refXSetID"].Value.ToString());
        }

        // The policy group also carries a code (5BPI 04 at 77) and a description (05 at 80), mapped to a row of
        // the given recordset of the policy row and keyed on the code.
        private static void ConvertWithRecordsetInPolicy(CPhxAL3ToXSet clsConverter, CXSet clsXSet, string sRecordset, string sCodeField, string sDescField, string sData)
        {
            // Rows 04 and 05 map, with RowRelation 0, into the named recordset of the policy row.
            // The config flags only 5BPI 04 as a key (flag type 2), so that row is matched on the
            // code.
            Recordset rsMapping = Mapping();
            string[] asColumns = { "GroupID", "Seq", "XSetPath", "RowRelation", "Recordset" };
            rsMapping.AddNew(asColumns, new object[] { "5BPI", "04", sCodeField, 0, sRecordset });
            rsMapping.AddNew(asColumns, new object[] { "5BPI", "05", sDescField, 0, sRecordset });
            CAL3Config clsConfig = new CAL3Config();
            clsConfig.Configure(Table(new object[] { "PolAL3TransactionTypeID", DataTypeEnum.adInteger, 0, "AL3Group", DataTypeEnum.adVarChar, 4 }),
                Table(new object[] { "PolAL3TransactionTypeID", DataTypeEnum.adInteger, 0, "PolAL3FlagTypeID", DataTypeEnum.adInteger, 0,
                    "AL3Group", DataTypeEnum.adVarChar, 4, "FieldSequence", DataTypeEnum.adInteger, 0 }, new object[] { 1, 2, "5BPI", 4 }), null);
            // The status and date fields end at column 76, so sData starts at 77. For example, "R1
            // Sold car" gives the code R1 in 77 to 79 and the description Sold car from 80.
            clsConverter.Convert(Parsed(Record("2TRG", "", "", 40, "") + Record("5BPI", "F10001", "", 100, "PA-77".PadRight(25) + "NBS20240315     AUTOP" + sData)),
                "", clsXSet, rsMapping, StatusCodes(), clsConfig);
        }

        [Fact]
        public void ARecordsetRowIsFoundByItsKeyAndUpdated()
        {
            CXSet clsXSet = PolicyXSet("PA-77", new object[] { "100300002", "100100001", DBNull.Value, DBNull.Value, false, "R1", "Moved" });
            CPhxAL3ToXSet clsConverter = new CPhxAL3ToXSet();

            ConvertWithRecordsetInPolicy(clsConverter, clsXSet, "Reason", "ReasonCd", "ReasonDesc", "R1 Sold car");

            Assert.Equal(0, clsConverter.Exceptions.Count);
            Recordset rsReasons = clsXSet.Node("100100001.Reason", "");
            Assert.Equal(1, rsReasons.RecordCount);
            // The stored row is updated, not replaced by a new one.
            Assert.Equal(100300002, rsReasons.Fields["XSetID"].Value);
            Assert.Equal("Sold car", rsReasons.Fields["ReasonDesc"].Value);
        }

        [Fact]
        public void AnUnknownValueKeepsTheStoredValueOfARecordsetRow()
        {
            CXSet clsXSet = PolicyXSet("PA-77", new object[] { "100300002", "100100001", DBNull.Value, DBNull.Value, false, "R1", "Moved" });
            CPhxAL3ToXSet clsConverter = new CPhxAL3ToXSet();
            clsConverter.QMProcessing = true;

            // With QMProcessing on, the description "?" in the message leaves the stored Moved
            // unchanged, as the next assertion checks.
            ConvertWithRecordsetInPolicy(clsConverter, clsXSet, "Reason", "ReasonCd", "ReasonDesc", "R1 ?");

            Assert.Equal("Moved", clsXSet.Field("100300002", "ReasonDesc").Value);
        }

        [Fact]
        public void AnUpdatedHolderItemKeepsItsHolderRow()
        {
            // A single form row F1 under holder 100400001, whose vrefXSetID names the policy
            // 100100001.
            CXSet clsXSet = PolicyXSetWithForms("PA-77", new[] { new object[] { "100500002", "100400001", DBNull.Value, DBNull.Value, false, 100100001, "F1", "Old" } });

            // The message maps into the Form recordset keyed on FormNumber; the holder row itself
            // has no group in the message.
            ConvertWithRecordsetInPolicy(new CPhxAL3ToXSet(), clsXSet, "Form", "FormNumber", "FormDesc", "F1 New");

            // The holder row is not in the message; the updated form keeps it from the removal of old rows.
            Assert.Equal(1, clsXSet.Node("Forms", "").RecordCount);
            Assert.Equal("New", clsXSet.Field("100500002", "FormDesc").Value);
        }

        // A policy keyed on its insured's name (5BPI 05 at 80, %NameFormat at level 1) is found by that name.
        [Fact]
        public void ARowKeyedOnTheNameIsFoundByTheName()
        {
            CXSet clsXSet = PolicyXSet("PA-77");
            // The stored policy gets NameTcd P and first name JOHN, which the message's name field
            // must match.
            clsXSet.Field("100100001", "NameTcd").Value = "P";
            clsXSet.Field("100100001", "fname").Value = "JOHN";
            Recordset rsMapping = Mapping();
            // Field 05 maps to %NameFormat at RowRelation 1, and the config makes 5BPI 05 the key,
            // so the row is looked up by name rather than by policy number.
            rsMapping.AddNew(new object[] { "GroupID", "Seq", "XSetPath", "RowRelation", "Recordset" }, new object[] { "5BPI", "05", "%NameFormat", 1, "" });
            CAL3Config clsConfig = new CAL3Config();
            clsConfig.Configure(Table(new object[] { "PolAL3TransactionTypeID", DataTypeEnum.adInteger, 0, "AL3Group", DataTypeEnum.adVarChar, 4 }),
                Table(new object[] { "PolAL3TransactionTypeID", DataTypeEnum.adInteger, 0, "PolAL3FlagTypeID", DataTypeEnum.adInteger, 0,
                    "AL3Group", DataTypeEnum.adVarChar, 4, "FieldSequence", DataTypeEnum.adInteger, 0 }, new object[] { 1, 2, "5BPI", 5 }), null);

            // The 20-character field at 80 reads P, eight blanks, then JOHN, lining up with the
            // widths of NameTcd (1), nameprefix (8) and fname. The message's policy number, PA-78,
            // differs from the stored PA-77.
            new CPhxAL3ToXSet().Convert(Parsed(Record("2TRG", "", "", 40, "") + Record("5BPI", "F10001", "", 100, "PA-78".PadRight(25) + "NBS20240315     AUTOP   P        JOHN")),
                "", clsXSet, rsMapping, StatusCodes(), clsConfig);

            Recordset rsPolicy = clsXSet.Node("PolicyInfo", "");
            Assert.Equal(1, rsPolicy.RecordCount);
            Assert.Equal(100100001, rsPolicy.Fields["XSetID"].Value);
            // The stored row 100100001 was found by the name, so no new row was added, and its
            // number now takes the message's PA-78.
            Assert.Equal("PA-78", rsPolicy.Fields["PolicyNumber"].Value);
        }

        [Fact]
        public void AnUnreadableValueIsReportedInExceptions()
        {
            CPhxAL3ToXSet clsConverter = new CPhxAL3ToXSet();

            // The date 15000101 makes Convert return false and leaves exactly one exception.
            Assert.False(clsConverter.Convert(Message("NBS", "15000101"), "", PolicyXSet(""), Mapping(), StatusCodes(), Config()));

            Assert.Equal(1, clsConverter.Exceptions.Count);
            // Exceptions is indexed from 1; its one entry is a warning whose description shows the
            // date as 1500/01/01.
            Assert.Equal(CException.enumExceptionSeverity.esWarning, clsConverter.Exceptions.Item(1).Severity);
            Assert.Contains("1500/01/01", clsConverter.Exceptions.Item(1).Description);
        }
    }
}
