/*
 * Loads a group and field definition table into an ADODB recordset, then answers layout questions
 * from it. Setting AL3Definition (from a stream) or DefinitionFile (from a path) must come first,
 * because every query reads mrsDefinition. Exists and RecordLength move the shared cursor with
 * Find. FieldCount and GetField narrow the rows with Filter and clear it again before returning,
 * so later Find calls search every row.
 */
using ADODB;
using System;
using System.Reflection;

namespace ZENNEZO
{
    /// <summary>
    /// Looks up group and field layouts in an ADODB recordset keyed by GroupID and Seq.
    /// </summary>
    class CGroupDef
    {
        private ADODB.Recordset mrsDefinition;
        private string msDefinitionFileName;

        // Public Methods =============================================================
        public bool Exists(string sGroupName)
        {
            // adBookmarkFirst starts each search at the first record, so an earlier Find does not
            // affect the result. A miss leaves the recordset at EOF.
            mrsDefinition.Find("GroupID='" + sGroupName + "'", 0, ADODB.SearchDirectionEnum.adSearchForward, ADODB.BookmarkEnum.adBookmarkFirst);
            return mrsDefinition.EOF == false;
        }

        public int RecordLength(string sGroupName)
        {
            mrsDefinition.Find("GroupID='" + sGroupName + "'", 0, ADODB.SearchDirectionEnum.adSearchForward, ADODB.BookmarkEnum.adBookmarkFirst);
            if (mrsDefinition.EOF == true)
                return -1;
            // The GroupLength column of the first matching row. The value goes through a string
            // and is parsed as an int.
            return Convert.ToInt32(mrsDefinition.Fields["GroupLength"].Value.ToString());
        }

        public int FieldCount(string sGroupName)
        {
            int lRet = 0;
            mrsDefinition.Filter = "GroupID='" + sGroupName + "'";
            lRet = mrsDefinition.RecordCount;
            // Setting Filter to 0 removes the group filter, so later calls see the whole table
            // again.
            mrsDefinition.Filter = 0;
            return lRet;
        }

        /// <summary>
        /// sFieldName is the 4-character group ID followed by the Seq. FieldDef packs the layout
        /// into bits: decimals in bits 0-3, type in bits 4-7, length in bits 8-17, and start in
        /// bits 18-27. For example 0x00140A21 gives start 5, length 10, type 2 and decimals 1.
        /// </summary>
        public bool GetField(string sFieldName, ref int lStart, ref int lLength, ref int lType, ref int lDecimal)
        {
            try
            {
                string sGroupName = sFieldName.Substring(0, 4);

                string sSeq = sFieldName.Substring(4);

                // The Seq text is the rest of sFieldName after the 4-character group ID. For
                // example, "ABCD12" filters on GroupID ABCD and Seq 12.
                mrsDefinition.Filter = "GroupID='" + sGroupName + "' AND Seq='" + sSeq + "'" ;

                if (mrsDefinition.EOF)
                {
                    mrsDefinition.Filter = "";
                    return false;
                }

                if (mrsDefinition.Fields["GroupID"].Value.ToString() == sGroupName)
                {
                    int lFieldDef;
                    lFieldDef = Convert.ToInt32(mrsDefinition.Fields["FieldDef"].Value);

                    // The divisors are powers of two, 16 = 2^4, 256 = 2^8 and 262144 = 2^18, so
                    // each division shifts its masked bits down to bit 0.
                    lDecimal = lFieldDef & 0xF;
                    lType = (lFieldDef & 0xF0) / 16;
                    lLength = (lFieldDef & 0x3FF00) / 256;
                    lStart = (lFieldDef & 0x0FFC0000) / 262144;

                    mrsDefinition.Filter = "";
                    return true;
                }
                mrsDefinition.Filter = "";
                return false;
            }
            catch
            {
                // Any exception gives false, such as a name shorter than 4 characters in Substring
                // or a missing column.
                return false;
            }
        }

        public ADODB.Stream AL3Definition
        {
            set
            {
                try
                {
                    mrsDefinition = new ADODB.Recordset();
                    // Any failure, whether in Open or in setting the index properties, is replaced
                    // by one generic exception.
                    mrsDefinition.Open(value, Type.Missing, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockUnspecified, -1);
                    // The OPTIMIZE property asks ADO to build an index on the column, which speeds
                    // up Find and Filter.
                    mrsDefinition.Fields["groupid"].Properties["OPTIMIZE"].Value = true;
                    mrsDefinition.Fields["Seq"].Properties["OPTIMIZE"].Value = true;
                }
                catch
                {
                    throw new Exception("ZENNEZO.DefinitionFile, Cannot load definition file.");
                }
            }
        }
        /// <summary>
        /// Does the same as AL3Definition, but opens the recordset from a file name and keeps that
        /// name.
        /// </summary>
        public string DefinitionFile
            {
            set
                {
                try
                {
                    msDefinitionFileName = value;
                    mrsDefinition = new ADODB.Recordset();
                    mrsDefinition.Open(msDefinitionFileName, Type.Missing, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockUnspecified, -1);
                    mrsDefinition.Fields["GroupID"].Properties["Optimize"].Value = true;
                    mrsDefinition.Fields["Seq"].Properties["OPTIMIZE"].Value = true;
                }
                catch
                {
                    throw new Exception("ZENNEZO.DefinitionFile, Cannot load definition file.");
                } 
            }
        }
    }
}
