/*
 * Checks AL3 end to end. A field definition is built as an in-memory ADO recordset and handed over
 * either as XML bytes or as a .xst file, together with a message from AL3Text. The tests then read
 * typed values, edit and add groups, save the text and read it back group by group with
 * CAL3Reader. Parsed sets the text and the definition bytes before it calls ParseAL3String.
 */
using System;
using System.IO;
using System.Reflection;
using ADODB;
using Xunit;
using static ZENNEZO.Tests.AL3Text;

namespace ZENNEZO.Tests
{
    public class AL3Tests
    {
        // Field layouts packed as the definition holds them: start, length, type and decimals.
        private static readonly object[][] Fields =
        {
            new object[] { "5BPI", "01", 31, 25, 4, 0, 130 },
            new object[] { "5BPI", "03", 66, 6, 4, 0, 130 },
            new object[] { "5BPI", "37", 100, 8, 2, 0, 130 },
            new object[] { "5BPI", "10", 110, 12, 3, 2, 130 },
            new object[] { "5BPI", "38", 123, 4, 2, 0, 130 },
            new object[] { "5BIS", "01", 31, 60, 4, 0, 100 },
            new object[] { "2TRG", "25", 168, 3, 4, 0, 220 },
        };

        private static Recordset Definition()
        {
            Recordset rs = new Recordset();
            rs.Fields.Append("GroupID", DataTypeEnum.adVarChar, 4, FieldAttributeEnum.adFldUnspecified, Missing.Value);
            rs.Fields.Append("Seq", DataTypeEnum.adVarChar, 3, FieldAttributeEnum.adFldUnspecified, Missing.Value);
            rs.Fields.Append("FieldDef", DataTypeEnum.adInteger, 4, FieldAttributeEnum.adFldUnspecified, Missing.Value);
            rs.Fields.Append("GroupLength", DataTypeEnum.adInteger, 4, FieldAttributeEnum.adFldUnspecified, Missing.Value);
            // Fields are appended before Open, since ADO takes new fields only on a closed
            // recordset; with no source, the recordset is disconnected and can take rows and be
            // saved.
            rs.Open(Missing.Value, Missing.Value, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockBatchOptimistic, -1);
            foreach (object[] a in Fields)
            {
                // Each row gives group, sequence, start, length, type, decimals and group length.
                // Start goes in bits 18 and up, length in bits 8 to 17, type in bits 4 to 7 and
                // decimals in bits 0 to 3, so a length over 1023 or a type or decimals over 15
                // would spill into its neighbour. For 5BPI 10: 110<<18 | 12<<8 | 3<<4 | 2 =
                // 28835840 + 3072 + 48 + 2 = 28838962.
                int iDef = ((int)a[2] << 18) | ((int)a[3] << 8) | ((int)a[4] << 4) | (int)a[5];
                rs.AddNew(new object[] { "GroupID", "Seq", "FieldDef", "GroupLength" }, new object[] { a[0], a[1], iDef, a[6] });
            }
            return rs;
        }

        private static string Policy(string sLOB)
        {
            return Lines(Header("C1", "1"), Transaction("PCH", "3", "P"),
                Group("5BPI", 130, 11, "F10001", 31, "POL-9", 66, "12345", 72, sLOB, 100, "20240301", 110, "00000012345+"),
                Group("5BIS", 100, 11, "B10001", 17, "5BPIF10001", 31, "P", 40, "JOHN", 67, "DOE"),
                Group("9BIS", 120, 11, "B10001", 17, "5BISB10001", 110, "NY"),
                Trailer());
        }

        private static AL3 Parsed(string sText)
        {
            ADODB.Stream clsStream = new ADODB.Stream();
            clsStream.Type = StreamTypeEnum.adTypeBinary;
            clsStream.Open(Missing.Value, ConnectModeEnum.adModeUnknown, StreamOpenOptionsEnum.adOpenStreamUnspecified, "", "");
            Definition().Save(clsStream, PersistFormatEnum.adPersistXML);
            // Read(-1) reads from the current position to the end, so the stream is rewound after
            // Save to hand over the whole definition.
            clsStream.Position = 0;
            AL3 clsAL3 = new AL3();
            clsAL3.DataBuffer = sText;
            clsAL3.SetAL3DefinitionBytes((byte[])clsStream.Read(-1));
            clsAL3.ParseAL3String();
            return clsAL3;
        }

        [Fact]
        public void ParsesTypedValuesAddsAGroupAndSavesBackToText()
        {
            AL3 clsAL3 = Parsed(Policy("HOME"));

            Assert.Equal("HOME", clsAL3.LOB);
            Assert.Equal("NY", clsAL3.ControllingState);
            // Six groups are written: header, 2TRG, 5BPI, 5BIS, 9BIS and trailer.
            Assert.Equal(6, clsAL3.RecordCount());
            Assert.Equal("POL-9", clsAL3.PolicyNo.Trim());
            Assert.Equal(new DateTime(2024, 3, 1), clsAL3.EffectiveDate);
            // Field 10 of 5BPI spans positions 110 to 121 with two decimals, so the "00000012345+"
            // written there reads as 12345 / 100 = 123.45.
            Assert.Equal(123.45, clsAL3.GetDouble("F15BPI0001", "5BPI10"), 6);
            Assert.Equal("JOHN DOE", clsAL3.InsuredName.FullName);
            Assert.Equal("PCH", clsAL3.TransactionFunction);

            clsAL3.PolicyNo = "POL-10";
            Assert.Equal("", clsAL3.ValueGet("F15BPI0001", "5BPI99"));
            string sKey = clsAL3.AddNew("B15BIS", "F15BPI0001");
            clsAL3.ValueSet(sKey, "5BIS01", "CACME WIDGETS");
            string sSaved = clsAL3.SaveString(Header("C1", "1"), Trailer());

            CAL3Reader clsReader = new CAL3Reader();
            clsReader.OpenString(sSaved);
            string sGroups = "", sData = "";
            for (bool b = clsReader.MoveFirst(); b; b = clsReader.MoveNext())
            {
                sGroups += clsReader.Group + " ";
                // Only the data of the last 5BIS read is kept, and that is the row added above.
                sData = clsReader.Group == "5BIS" ? clsReader.Data : sData;
            }
            // The new 5BIS is expected after 9BIS, the last group before the trailer.
            Assert.Equal("1MHG 2TRG 5BPI 5BIS 9BIS 5BIS 3MTG ", sGroups);
            // The added row is expected to hold the 5BIS group length 100 from the definition, the
            // next key B10002 at 11, the parent reference 5BPIF10001 at 17 and the new value at
            // 31, where field 01 starts.
            Assert.Equal("5BIS100   B100025BPIF10001    CACME WIDGETS", sData.TrimEnd());
            Assert.Contains("POL-10", sSaved);
        }

        [Fact]
        public void AMonthAndYearDateReadsBackAsWritten()
        {
            AL3 clsAL3 = Parsed(Policy("HOME"));

            // Field 38 is only four characters wide, and the full date written here is expected to
            // read back as the first of its month.
            clsAL3.ValueSet("F15BPI0001", "5BPI38", "07/01/2024");
            Assert.Equal(new DateTime(2024, 7, 1), clsAL3.GetDate("F15BPI0001", "5BPI38"));
        }

        [Fact]
        public void ABlankCheckLeavesTheNextReadAndWriteOnTheCheckedGroup()
        {
            AL3 clsAL3 = Parsed(Policy("HOME"));
            Assert.Equal("POL-9", clsAL3.PolicyNo.Trim());

            Assert.False(clsAL3.IsBlank("B15BIS0001"));
            // Field 01 of 5BIS runs from 31 to 90, so it covers the P at 31, JOHN at 40 and DOE at
            // 67.
            Assert.EndsWith("DOE", clsAL3.GetString("B15BIS0001", "5BIS01").TrimEnd());
            Assert.False(clsAL3.IsQuestionMarkRow("B15BIS0001"));
            clsAL3.ValueSet("B15BIS0001", "5BIS01", "CACME WIDGETS");
            // PolicyNo still reads POL-9 after the write, which shows the write reached the 5BIS
            // row and not the 5BPI row.
            Assert.Equal("POL-9", clsAL3.PolicyNo.Trim());
            Assert.Equal("CACME WIDGETS", clsAL3.GetString("B15BIS0001", "5BIS01").Trim());
        }

        [Fact]
        public void SaveEndsWhenNoChildRowHasData()
        {
            AL3 clsAL3 = Parsed(Lines(Header("C1", "1"), Transaction("PCH", "3", "P"),
                Group("5BPI", 130, 11, "F10001", 31, "POL-9", 72, "HOME"),
                Group("5BIS", 30, 11, "B10001", 17, "5BPIF10001"),
                Trailer()));

            // Save runs on a pool thread and is given ten seconds, so a save that never returns
            // fails the test instead of hanging the run.
            var tskSave = System.Threading.Tasks.Task.Run(() => clsAL3.SaveString("", ""));
            Assert.True(tskSave.Wait(10000));
            Assert.Contains("POL-9", tskSave.Result);
        }

        [Fact]
        public void OpenAL3FileTakesLineOfBusinessAndStateFromTheFile()
        {
            // The definition is saved as FLOOD.xst in the folder of the AL3 file, and that folder
            // is passed in. The test expects LOB FLDP from the FLOOD written into 5BPI.
            string sFile = TempFile(Policy("FLOOD"));
            string sFolder = Path.GetDirectoryName(sFile) + Path.DirectorySeparatorChar;
            Definition().Save(sFolder + "FLOOD.xst", PersistFormatEnum.adPersistADTG);
            AL3 clsAL3 = new AL3();

            Assert.True(clsAL3.OpenAL3File(sFile, "FLOOD", sFolder));

            Assert.Equal("FLDP", clsAL3.LOB);
            Assert.Equal("NY", clsAL3.ControllingState);
            Assert.Equal("POL-9", clsAL3.PolicyNo.Trim());
        }

        // With no line of business given, the definition is the one of the line found in the file.
        [Fact]
        public void OpenAL3FileWithoutALineOfBusinessUsesTheDefinitionOfTheFilesLine()
        {
            string sFile = TempFile(Policy("HOME"));
            string sFolder = Path.GetDirectoryName(sFile) + Path.DirectorySeparatorChar;
            Definition().Save(sFolder + "HOME.xst", PersistFormatEnum.adPersistADTG);
            AL3 clsAL3 = new AL3();

            Assert.True(clsAL3.OpenAL3File(sFile, "", sFolder));

            Assert.Equal("HOME", clsAL3.LOB);
            Assert.Equal("POL-9", clsAL3.PolicyNo.Trim());
        }

        // With no definition folder, the definition already given is kept.
        [Fact]
        public void OpenAL3FileWithoutADefinitionFolderUsesTheDefinitionGiven()
        {
            ADODB.Stream clsStream = new ADODB.Stream();
            clsStream.Type = StreamTypeEnum.adTypeBinary;
            clsStream.Open(Missing.Value, ConnectModeEnum.adModeUnknown, StreamOpenOptionsEnum.adOpenStreamUnspecified, "", "");
            Definition().Save(clsStream, PersistFormatEnum.adPersistXML);
            clsStream.Position = 0;
            AL3 clsAL3 = new AL3();
            clsAL3.SetAL3DefinitionBytes((byte[])clsStream.Read(-1));

            Assert.True(clsAL3.OpenAL3File(TempFile(Policy("HOME")), "HOME", ""));

            Assert.Equal("POL-9", clsAL3.PolicyNo.Trim());
        }
    }
}
