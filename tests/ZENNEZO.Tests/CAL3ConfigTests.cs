/*
 * Feeds CAL3Config a text record definition and has it fill a group recordset and a flag
 * recordset. It then configures from both and checks which groups and fields count as protected
 * and which are key fields.
 */
using System.Reflection;
using ADODB;
using Xunit;

namespace ZENNEZO.Tests
{
    public class CAL3ConfigTests
    {
        private static Recordset NewRecordset(params string[] asFields)
        {
            Recordset rs = new Recordset();
            foreach (string sField in asFields)
            {
                // AL3Group is text, and every other column is an integer.
                rs.Fields.Append(sField, sField == "AL3Group" ? DataTypeEnum.adVarChar : DataTypeEnum.adInteger, 10, FieldAttributeEnum.adFldUnspecified, Missing.Value);
            }
            rs.Open(Missing.Value, Missing.Value, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockBatchOptimistic, -1);
            return rs;
        }

        // A record definition line: group at 5..8, sequence at 9..13, key flag at 19, change flag at
        // 21 and renewal flag at 22 (0-based).
        private static string Rec(string sGroup, string sSeq, string sFlags)
        {
            return "REC01" + sGroup + sSeq + "     " + sFlags;
        }

        [Fact]
        public void RecordDefinitionGivesProtectedGroupsAndFieldFlags()
        {
            Recordset rsGroups = NewRecordset("PolAL3TransactionTypeID", "AL3Group");
            Recordset rsFlags = NewRecordset("PolAL3TransactionTypeID", "PolAL3FlagTypeID", "AL3Group", "FieldSequence");
            // Within each flag string, K sits at the key position, P at the change position and R
            // at the renewal position. The blank line adds no flag row, which leaves four.
            string sRecDef = Rec("5BIS", "00000", "  P ") + "\r\n" + Rec("5BPI", "01000", "K   ") + "\r\n\r\n"
                + Rec("5BPI", "03000", "  PR") + "\r\n" + Rec("5BIS", "02000", "   R");
            CAL3Config clsConfig = new CAL3Config();

            clsConfig.ConvertRecDef(sRecDef, rsGroups, rsFlags);
            clsConfig.Configure(rsGroups, rsFlags, null);

            Assert.Equal(2, rsGroups.RecordCount);
            Assert.Equal(4, rsFlags.RecordCount);
            Assert.True(clsConfig.IsGroupProtected("5BIS"));
            Assert.False(clsConfig.IsGroupProtected("5BPI"));
            // 5BPI is expected to yield key field 1 from its K record, and 5BIS, which has no K,
            // the single value -1.
            Assert.Equal(new[] { 1 }, clsConfig.GetKeyFields("5BPI"));
            Assert.Equal(new[] { -1 }, clsConfig.GetKeyFields("5BIS"));
            Assert.True(clsConfig.IsFieldProtected("5BPI", 3));
            Assert.False(clsConfig.IsFieldProtected("5BPI", 1));
            // Field 2 of 5BIS carries only R and is still expected to be protected.
            Assert.True(clsConfig.IsFieldProtected("5BIS", 2));
        }
    }
}
