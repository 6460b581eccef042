/*
 * Maps codes between a VELTEVIK code column and an outbound AL3/XML code column, using a code
 * table loaded into memory once. SetSISData must run first: it copies the code recordset into
 * maData and builds mrsBookMark, an in-memory recordset with one row per run of consecutive rows
 * sharing a code-list name, holding that run's inclusive start and end row. GetSISCode picks the
 * column to match on from the input code type and hands off to SearchVELTEVIKCode. That method
 * resolves the line of business plus alias to a code-list name through the LOB recordset, finds
 * its row range in mrsBookMark and scans only that range. Every method rethrows failures wrapped
 * in a new Exception whose message holds the original exception text.
 */
using System;
namespace MelnoZa
{
  
    /// <summary>
    /// Class to get VELTEVIK Code.
    /// </summary>
    public class CCodeList
    {

        /// <summary>
        /// Missing.Value is passed for each optional COM argument of the ADO calls below.
        /// </summary>
        private object missingArgument = System.Reflection.Missing.Value;

        /// <summary>
        /// Code table as returned by GetRows: the first index is the column and the second is the
        /// row, and every lookup indexes into it this way.
        /// </summary>
        private object[,] maData;
        /// <summary>
        /// Fabricated recordset with CodeId, CodeName, Alias, Start and End per code-list group; a
        /// new one replaces it on each SetSISData call.
        /// </summary>
        private ADODB.Recordset mrsBookMark;
        private ADODB.Recordset mrsLOBCode;

        /// <summary>
        /// Column positions in maData. Column 0 holds the integer code id, and column 9, when the
        /// table has one, holds a flag read by SearchVELTEVIKCode.
        /// </summary>
        private enum enumFields : int
        {
            efSISCDName = 1,
            efAlias = 2,
            efVELTEVIKCode = 5,
            efOutCode = 6,
            efDescription = 7
        }

        /// <summary>
        /// Input and output code kind. CODE and SISCODE are aliases with the same values as
        /// ectVELTEVIK and ectAL3.
        /// </summary>
        public enum enumCodeType : int
        {
            ectVELTEVIK = 0,
            ectAL3 = 1,
            ectXML = 2,
            CODE = ectVELTEVIK,
            SISCODE = ectAL3
        }

        /// <summary>
        /// Chooses what SearchVELTEVIKCode returns on a match; SHORT has the same value as
        /// edCodeOnly.
        /// </summary>
        public enum enumDescription : int
        {
            edCodeOnly = 0,
            edDescriptionOnly = 1,
            edCodeAndDescription = 2,
            SHORT = edCodeOnly
        }

        /// <summary>
        /// Set veltevik data : recordset for codelist and lobkey-codelist name from lob table
        /// </summary>
        /// <param name="rsLOBList"></param>
        /// <param name="rsCodeList"></param>
        public void SetSISData(ADODB.Recordset rsLOBList, ADODB.Recordset rsCodeList)
        {
            try
            {
                // The passed recordset is shared rather than copied. Its cursor position
                // therefore carries over between lookups.
                this.mrsLOBCode = rsLOBList;

                //Fill MaData Array with Code List
                this.maData = (object[,])rsCodeList.GetRows(-1, ADODB.BookmarkEnum.adBookmarkFirst, Type.Missing);

                //Create BookMark
                this.mrsBookMark = new ADODB.RecordsetClass();
                //Create all columns for recordset
                mrsBookMark.Fields.Append("CodeId", ADODB.DataTypeEnum.adInteger, 4, ADODB.FieldAttributeEnum.adFldUnspecified, missingArgument);
                mrsBookMark.Fields.Append("CodeName", ADODB.DataTypeEnum.adVarChar, 25, ADODB.FieldAttributeEnum.adFldUnspecified, missingArgument);
                mrsBookMark.Fields.Append("Alias", ADODB.DataTypeEnum.adVarChar, 25, ADODB.FieldAttributeEnum.adFldUnspecified, missingArgument);
                mrsBookMark.Fields.Append("Start", ADODB.DataTypeEnum.adDouble, 8, ADODB.FieldAttributeEnum.adFldUnspecified, missingArgument);
                mrsBookMark.Fields.Append("End", ADODB.DataTypeEnum.adDouble, 8, ADODB.FieldAttributeEnum.adFldUnspecified, missingArgument);

                // Fields are appended before Open; the recordset has no source or connection, so
                // its rows exist only in memory.
                mrsBookMark.Open(missingArgument, missingArgument, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockUnspecified, -1);

                int iCodeID;
                long lTempStringIndex;
                string sCodeName;
                string sAlias;

                Int64 iStartIndex;
                Int64 iEndIndex;

                lTempStringIndex = 0;
                // The first row seeds the current group, so the table must have at least one row
                // and an int in column 0; otherwise the exception is rethrown wrapped.
                iCodeID = (int)this.maData[0, 0];
                sCodeName = this.maData[(int)enumFields.efSISCDName, 0].ToString();
                sAlias = this.maData[(int)enumFields.efAlias, 0].ToString();
                iStartIndex = 0;
                iEndIndex = this.maData.Length;

                // Counts rows by reading column 2 at increasing row indexes until the index is out
                // of range; Temp ends equal to the row count.
                int Temp = 0;
                while (true)
                {
                    try
                    {
                        object oRow = this.maData[2, Temp];
                        Temp++;
                    }
                    catch
                    {
                        break;
                    }
                }

                // Writes one bookmark row each time the name in column 1 changes, so rows with the
                // same name must be adjacent. Example: names A, A, B give A with Start 0 and End
                // 1, written at index 2, then B with Start 2 and End 2, written by the last-row
                // check.
                for (lTempStringIndex = 0; lTempStringIndex < Temp; lTempStringIndex++)
                {
                    if (sCodeName != this.maData[(int)enumFields.efSISCDName, lTempStringIndex].ToString())
                    {
                        mrsBookMark.AddNew(missingArgument, missingArgument);
                        mrsBookMark.Fields[0].Value = iCodeID;
                        mrsBookMark.Fields[1].Value = sCodeName;
                        mrsBookMark.Fields[2].Value = sAlias;
                        mrsBookMark.Fields[3].Value = iStartIndex;
                        mrsBookMark.Fields[4].Value = lTempStringIndex - 1;
                        mrsBookMark.Update(missingArgument, missingArgument);
                        // The new group starts at the row whose name differed, and its id, name
                        // and alias come from that row.
                        iStartIndex = lTempStringIndex;

                        iCodeID = (int)this.maData[0, lTempStringIndex];
                        sCodeName = this.maData[(int)enumFields.efSISCDName, lTempStringIndex].ToString();
                        sAlias = this.maData[(int)enumFields.efAlias, lTempStringIndex].ToString();
                    }

                    // Flushes the open group at the last row, including a group that began on this
                    // same row.
                    if (lTempStringIndex + 1 == Temp)
                    {
                        mrsBookMark.AddNew(missingArgument, missingArgument);
                        mrsBookMark.Fields[0].Value = iCodeID;
                        mrsBookMark.Fields[1].Value = sCodeName;
                        mrsBookMark.Fields[2].Value = sAlias;
                        mrsBookMark.Fields[3].Value = iStartIndex;
                        mrsBookMark.Fields[4].Value = lTempStringIndex;
                        mrsBookMark.Update(missingArgument, missingArgument);

                    }
                }
            }
            catch (System.Exception e)
            {
                throw new System.Exception("Error has occured:" + e);
            }
        }

        /// <summary>
        /// Get the code.
        /// </summary>
        /// <param name="sVELTEVIKAliasName">Alias name of Code List</param>
        /// <param name="sCode"></param>
        public string GetSISCode(string sLOB, string sVELTEVIKAliasName, string sCode, enumCodeType iCodeType, enumCodeType iReturnCodeType, enumDescription iReturnType)
        {
            try
            {
                // Both values are trimmed because the scan compares them by exact string equality.
                sVELTEVIKAliasName = sVELTEVIKAliasName.Trim();
                sCode = sCode.Trim();

                // The input code type selects the column holding sCode: AL3 and XML match column
                // 6, VELTEVIK matches column 5. A value outside the enum returns the literal "no
                // value" without searching.
                switch (iCodeType)
                {
                    case enumCodeType.ectAL3:
                    case enumCodeType.ectXML:

                        return SearchVELTEVIKCode(sLOB, sVELTEVIKAliasName, sCode, enumFields.efOutCode, iReturnType, iReturnCodeType);

                    case enumCodeType.ectVELTEVIK:
                        return SearchVELTEVIKCode(sLOB, sVELTEVIKAliasName, sCode, enumFields.efVELTEVIKCode, iReturnType, iReturnCodeType);


                    default:
                        return "no value";

                }
            }
            catch (System.Exception e)
            {
                throw new System.Exception("Error has occured:" + e);
            }
        }


        /// <summary>
        /// Search Code from OutCode
        /// </summary>
        /// <param name="sVELTEVIKAliasName"></param>
        /// <param name="sCode"></param>
        private string SearchVELTEVIKCode(string sLOB, string sVELTEVIKAliasName, string sCode, enumFields iSearchField, enumDescription iReturnType, enumCodeType iReturnCodeType)
        {

            try
            {
                Int64 lTempStringIndex;
                Int64 iStartIndex;
                Int64 iEndIndex;
                string sVELTEVIKCodeName;
                string strReturnValue;

                // Default result: if no row in the range matches, the input code comes back
                // unchanged.
                strReturnValue = sCode;

                // The key is the LOB and alias concatenated with no separator, so LOB "A" and
                // alias "B" search for "AB".
                mrsLOBCode.Find("LOBAliasKey = '" + sLOB.Trim() + sVELTEVIKAliasName.Trim() + "'", 0, ADODB.SearchDirectionEnum.adSearchForward, 1);


                try
                {
                    // When Find matches nothing the recordset sits at EOF and reading a field
                    // throws; the catch turns that into an empty result.
                    sVELTEVIKCodeName = mrsLOBCode.Fields["VELTEVIKCdName"].Value.ToString();
                }
                catch
                {
                    return "";

                }

                // Finds the range row for this code-list name; if no group has that name the
                // result is also an empty string.
                mrsBookMark.Find("CodeName='" + sVELTEVIKCodeName + "'", 0, ADODB.SearchDirectionEnum.adSearchForward, 1);

                if (mrsBookMark.EOF)
                {
                    return "";
                }

                // Start and End are the inclusive row range in maData for this code list, written
                // in SetSISData.
                iStartIndex = Convert.ToInt64(mrsBookMark.Fields[3].Value);
                iEndIndex = Convert.ToInt64(mrsBookMark.Fields[4].Value);

                lTempStringIndex = iStartIndex;

                // Scans only the group's rows, from Start to End inclusive.
                while (lTempStringIndex <= iEndIndex)
                {

                    // iSearchField is used as a column index: 5 matches the VELTEVIK code, and 6
                    // matches the outbound AL3/XML code.
                    if (this.maData[(int)iSearchField, lTempStringIndex].ToString().Equals(sCode))
                    {
                        // For AL3 or XML output the column count decides between column 5 and
                        // column 6.
                        if (iReturnType == enumDescription.edCodeOnly)
                        {
                            if (iReturnCodeType == enumCodeType.ectAL3 || iReturnCodeType == enumCodeType.ectXML)
                            {
                                short Temp;
                                // Probes row 0 with increasing column indexes until one is out of
                                // range, then steps back, so Temp ends at the last column index,
                                // e.g. 9 for a ten-column table.
                                for (Temp = 0; ; Temp++)
                                {
                                    try
                                    {
                                        object oColumn = this.maData[Temp, 0];
                                    }
                                    catch
                                    {
                                        Temp--;
                                        break;
                                    }
                                }
                                // With fewer than ten columns there is no flag column, so the
                                // VELTEVIK code in column 5 is returned.
                                if (Temp < 9)
                                {
                                    strReturnValue = this.maData[(int)enumFields.efVELTEVIKCode, lTempStringIndex].ToString();
                                }
                                else
                                {

                                    // A row flagged "S" in column 9 returns its column 5 code; any
                                    // other value returns the outbound code in column 6.
                                    if ((this.maData[9, lTempStringIndex].ToString() ?? "").Equals("S"))
                                    {
                                        strReturnValue = this.maData[(int)enumFields.efVELTEVIKCode, lTempStringIndex].ToString();
                                    }
                                    else
                                    {
                                        strReturnValue = this.maData[(int)enumFields.efOutCode, lTempStringIndex].ToString();
                                    }
                                }
                            }
                            else if (iReturnCodeType == enumCodeType.ectVELTEVIK)
                            {
                                strReturnValue = this.maData[(int)enumFields.efVELTEVIKCode, lTempStringIndex].ToString();
                            }

                        }
                        else if (iReturnType == enumDescription.edDescriptionOnly)
                        {
                            // The description comes from column 7 whatever iReturnCodeType is.
                            strReturnValue = this.maData[(int)enumFields.efDescription, lTempStringIndex].ToString();
                        }
                        else if (iReturnType == enumDescription.edCodeAndDescription)
                        {

                            if (iReturnCodeType == enumCodeType.ectAL3 || iReturnCodeType == enumCodeType.ectXML)
                            {
                                // As in the code-only branch, a table without a column 9 uses
                                // column 5 as the returned code.
                                if (this.maData.GetLength(0) < 10 || (this.maData[9, lTempStringIndex].ToString() ?? "").Equals("S"))
                                {
                                    // Code and description are joined by a tilde, so code "01"
                                    // with description "Auto" gives "01~Auto".
                                    strReturnValue = this.maData[(int)enumFields.efVELTEVIKCode, lTempStringIndex].ToString() + "~" + this.maData[(int)enumFields.efDescription, lTempStringIndex].ToString();
                                }
                                else
                                {
                                    strReturnValue = this.maData[(int)enumFields.efOutCode, lTempStringIndex].ToString() + "~" + this.maData[(int)enumFields.efDescription, lTempStringIndex].ToString();
                                }
                            }
                            else if (iReturnCodeType == enumCodeType.ectVELTEVIK)
                            {
                                strReturnValue = this.maData[(int)enumFields.efVELTEVIKCode, lTempStringIndex].ToString() + "~" + this.maData[(int)enumFields.efDescription, lTempStringIndex].ToString();
                            }
                        }
                        // Leaves the loop on the first match, so a later row with the same code is
                        // never read.
                        break;
                    }
                    else
                    {
                        strReturnValue = sCode;
                    }
                    lTempStringIndex++;
                }
                return strReturnValue;
            }
            catch (System.Exception e)
            {
                throw new System.Exception("Error has occured:" + e);
            }
        }
    }
}
