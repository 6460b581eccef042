/*
 * Shared helpers that build in-memory ADO recordsets from flat arrays; the GalbeNia tests import
 * them statically.
 */
using System.Reflection;
using ADODB;

namespace GalbeNia.Tests
{
    internal static class TestData
    {
        /// <summary>
        /// Passed wherever an ADO optional COM argument is left out.
        /// </summary>
        internal static readonly object M = Missing.Value;

        // Name, type and size triples, then one array of values per row.
        internal static Recordset Table(object[] aSpec, params object[][] aaRows)
        {
            Recordset rs = new Recordset();
            for (int i = 0; i < aSpec.Length; i += 3)
            {
                // Fields are nullable so that rows can store DBNull.Value.
                rs.Fields.Append((string)aSpec[i], (DataTypeEnum)aSpec[i + 1], (int)aSpec[i + 2], FieldAttributeEnum.adFldIsNullable, M);
            }
            // Opening with no source and no connection gives an empty, client-side static
            // recordset to fill.
            rs.Open(M, M, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic, -1);
            foreach (object[] aRow in aaRows)
            {
                rs.AddNew(M, M);
                for (int i = 0; i < aRow.Length; i++)
                {
                    // Values are set by position, so each row must follow the spec's order; a
                    // shorter row leaves its later fields unset.
                    rs.Fields[i].Value = aRow[i];
                }
                rs.Update(M, M);
            }
            // An empty recordset has no first record to move to, so it is left as it is.
            if (aaRows.Length > 0)
            {
                rs.MoveFirst();
            }
            return rs;
        }

        // The link columns every XSet node starts with, then the node's own name, type and size triples.
        internal static object[] NodeSpec(params object[] aExtra)
        {
            // Five link columns: this node's id, its parent's id, two reference ids and a link
            // flag.
            object[] a = { "XSetID", DataTypeEnum.adInteger, 0, "ParentXSetID", DataTypeEnum.adInteger, 0, "refXSetID", DataTypeEnum.adInteger, 0,
                           "PKGRefXSetID", DataTypeEnum.adInteger, 0, "LinkInd", DataTypeEnum.adBoolean, 0 };
            object[] aSpec = new object[a.Length + aExtra.Length];
            a.CopyTo(aSpec, 0);
            aExtra.CopyTo(aSpec, a.Length);
            return aSpec;
        }
    }
}
