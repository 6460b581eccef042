/*
 * Tests CCodeList lookups against a small home-line code table. NewCodeList loads an alias table
 * and a code table through SetSISData. Each test then calls GetSISCode to translate between
 * product, outbound and description forms, including flagged rows, unknown codes, unknown lines
 * and a table reloaded without the flag column.
 */
using System.Reflection;
using ADODB;
using MelnoZa;
using Xunit;

namespace MelnoZa.Tests
{
    public class CCodeListTests
    {
        private static Recordset NewRecordset(string[] asFields, params object[][] aaRows)
        {
            Recordset rs = new Recordset();
            foreach (string sField in asFields)
            {
                // CodeId is the only integer column; every field is 30 wide and not marked
                // nullable.
                rs.Fields.Append(sField, sField == "CodeId" ? DataTypeEnum.adInteger : DataTypeEnum.adVarChar, 30, FieldAttributeEnum.adFldUnspecified, Missing.Value);
            }
            rs.Open(Missing.Value, Missing.Value, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockBatchOptimistic, -1);
            foreach (object[] aRow in aaRows)
            {
                // AddNew with field names and values adds each row in one call.
                rs.AddNew(asFields, aRow);
            }
            // Every caller passes at least one row, so a first record exists.
            rs.MoveFirst();
            return rs;
        }

        private static CCodeList NewCodeList()
        {
            // Each LOBAliasKey is the line HOME followed by an alias that GetSISCode is given, and
            // it points at a CodeName in the code table.
            Recordset rsLOB = NewRecordset(new[] { "LOBAliasKey", "VELTEVIKCdName" },
                new object[] { "HOMEConstr", "CONSTR" }, new object[] { "HOMEUse", "USE" });
            // Columns 5, 6, 7 and 9 are the product code, the outbound code, the description and
            // the flag that sends the product code out as it is.
            string[] asCodeFields = { "CodeId", "CodeName", "Alias", "C3", "C4", "Code", "OutCode", "Description", "C8", "Flag" };
            Recordset rsCodes = NewRecordset(asCodeFields,
                new object[] { 1, "CONSTR", "Constr", "", "", "F", "FRM", "Frame", "", "" },
                new object[] { 1, "CONSTR", "Constr", "", "", "M", "MAS", "Masonry", "", "" },
                new object[] { 2, "USE", "Use", "", "", "P", "PRI", "Primary", "", "S" });
            CCodeList clsCodes = new CCodeList();
            clsCodes.SetSISData(rsLOB, rsCodes);
            return clsCodes;
        }

        [Fact]
        public void TranslatesCodesBothWays()
        {
            CCodeList clsCodes = NewCodeList();

            // HOME plus Constr finds CONSTR, where the product code M maps to the outbound code
            // MAS.
            Assert.Equal("MAS", clsCodes.GetSISCode("HOME", "Constr", "M", CCodeList.enumCodeType.CODE, CCodeList.enumCodeType.SISCODE, CCodeList.enumDescription.SHORT));
            // The reverse lookup takes the outbound FRM back to the product F.
            Assert.Equal("F", clsCodes.GetSISCode("HOME", "Constr", "FRM", CCodeList.enumCodeType.ectAL3, CCodeList.enumCodeType.ectVELTEVIK, CCodeList.enumDescription.edCodeOnly));
            // Description-only output for MAS gives its Description, Masonry.
            Assert.Equal("Masonry", clsCodes.GetSISCode("HOME", "Constr", "MAS", CCodeList.enumCodeType.ectXML, CCodeList.enumCodeType.ectXML, CCodeList.enumDescription.edDescriptionOnly));
        }

        [Fact]
        public void KeepsTheProductCodeWhereFlaggedAndReportsUnknowns()
        {
            CCodeList clsCodes = NewCodeList();

            // The USE row has Flag S, so the product code P goes out as it is, joined to its
            // description by a tilde.
            Assert.Equal("P~Primary", clsCodes.GetSISCode("HOME", "Use", "P", CCodeList.enumCodeType.CODE, CCodeList.enumCodeType.SISCODE, CCodeList.enumDescription.edCodeAndDescription));
            // A code missing from the table comes back unchanged.
            Assert.Equal("X", clsCodes.GetSISCode("HOME", "Constr", "X", CCodeList.enumCodeType.CODE, CCodeList.enumCodeType.SISCODE, CCodeList.enumDescription.SHORT));
            // No alias key AUTOConstr exists, so the lookup yields an empty string.
            Assert.Equal("", clsCodes.GetSISCode("AUTO", "Constr", "M", CCodeList.enumCodeType.CODE, CCodeList.enumCodeType.SISCODE, CCodeList.enumDescription.SHORT));

            // A code table without the flag column sends the product code out.
            clsCodes.SetSISData(NewRecordset(new[] { "LOBAliasKey", "VELTEVIKCdName" }, new object[] { "HOMEUse", "USE" }),
                NewRecordset(new[] { "CodeId", "CodeName", "Alias", "C3", "C4", "Code", "OutCode", "Description" },
                    new object[] { 2, "USE", "Use", "", "", "P", "PRI", "Primary" }));
            // The reloaded code table has no Flag column, yet the result equals the flagged case
            // above.
            Assert.Equal("P~Primary", clsCodes.GetSISCode("HOME", "Use", "P", CCodeList.enumCodeType.CODE, CCodeList.enumCodeType.SISCODE, CCodeList.enumDescription.edCodeAndDescription));
        }
    }
}
