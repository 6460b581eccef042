/*
 * Holds AL3 protection, key-field and reference-item settings in ADO recordsets and answers
 * lookups against them. ConvertRecDef parses fixed-column record definition text into rows of
 * whichever protected-group and field-flag recordsets it is given. Configure stores the three
 * recordsets that the lookup methods read. GetKeyFields, IsFieldProtected and IsGroupProtected
 * each set a Filter on a stored recordset, test or read the filtered rows, and clear the Filter
 * before returning, so every call starts from the full set. GetRefItem instead moves the cursor of
 * the reference-item recordset with Find and copies the row it lands on.
 */
using System;
using ADODB;

namespace ZENNEZO
{
    public class CAL3Config
    {
        private const string CLASS_NAME = "CAL3Config";

        //
        // recordset fields
        //
        private const string RS_CONFIG_ID = "PolAL3ConfigID";
        private const string RS_TRANSACTION_TYPE_ID = "PolAL3TransactionTypeID";
        private const string RS_FLAG_TYPE_ID = "PolAL3FlagTypeID";
        private const string RS_AL3_GROUP = "AL3Group";
        private const string RS_FIELD_SEQUENCE = "FieldSequence";

        /// <summary>
        /// Policy and RenewalBinding share the values 1 and 2 of ttChangePolicy and ttRenewPolicy,
        /// so either name gives the same transaction type.
        /// </summary>
        public enum enumTransactionType: int
        {
            ttChangePolicy = 1,
            ttRenewPolicy = 2,
            ttMVR = 3,
            NewBusiness = 4,
            Policy = ttChangePolicy,
            RenewalBinding = ttRenewPolicy
        }
        /// <summary>
        /// Byte forms of the transaction types, written into the PolAL3TransactionTypeID column of
        /// new rows.
        /// </summary>
        private const byte TT_POLICY_CHANGE = (byte)enumTransactionType.ttChangePolicy;
        private const byte TT_POLICY_RENEWAL = (byte)enumTransactionType.ttRenewPolicy;

        /// <summary>
        /// Values of the PolAL3FlagTypeID column: a field row flagged 1 is protected, and one
        /// flagged 2 is a key field.
        /// </summary>
        private const byte FT_PROTECTED = 1;
        private const byte FT_KEY = 2;

        /// <summary>
        /// Set only by Configure; every lookup method dereferences these, so calling one before
        /// Configure throws NullReferenceException.
        /// </summary>
        ADODB.Recordset mrsProtectedGroups;
        ADODB.Recordset mrsFieldFlags;

        ADODB.Recordset mrsAL3RefItem;

        /// <summary>
        /// Doubles each single quote so a value placed inside '...' in a Filter or Find criterion
        /// stays one literal, e.g. O'B becomes O''B; null passes through and concatenates as empty.
        /// </summary>
        private static string EscapeFilterValue(string sValue)
        {
            return sValue == null ? null : sValue.Replace("'", "''");
        }

        /// <summary>
        /// Returns the FieldSequence of every key-field row of the group in recordset order,
        /// whatever its transaction type; a group with no key fields yields the one-element array
        /// {-1}, so the result is never empty and -1 marks none.
        /// </summary>
        public int[] GetKeyFields(string sAL3Group)
        {
            int[] iarrKeyFields;
            int i;
            mrsFieldFlags.Filter = "AL3Group = '" + EscapeFilterValue(sAL3Group) + "' AND " + RS_FLAG_TYPE_ID + " = " + FT_KEY.ToString();
            if (mrsFieldFlags.RecordCount == 0)
            {// no records
                iarrKeyFields = new int[1];
                iarrKeyFields[0] = -1;
            }
            else
            {
                iarrKeyFields = new int[mrsFieldFlags.RecordCount];
                i = 0;
                while (!mrsFieldFlags.EOF)
                {
                    // The cast unboxes, so the FieldSequence value must arrive boxed as an int;
                    // another numeric type throws InvalidCastException.
                    iarrKeyFields[i] = (int)mrsFieldFlags.Fields[RS_FIELD_SEQUENCE].Value;
                    mrsFieldFlags.MoveNext();
                    i++;
                }
            }
            // Clearing the Filter restores the full recordset for the next lookup, which sets its
            // own Filter on the same object.
            mrsFieldFlags.Filter = ADODB.FilterGroupEnum.adFilterNone;
            return iarrKeyFields;
        }

        public bool IsFieldProtected(string sAL3Group, int lFieldSequence)
        {
            bool bProtected;

            // No transaction type is in the criterion, so a field flagged protected for policy
            // change, renewal or both reads as protected.
            mrsFieldFlags.Filter = "AL3Group = '" + EscapeFilterValue(sAL3Group) + "' AND " + RS_FLAG_TYPE_ID + 
                                    " = " + FT_PROTECTED.ToString() + 
                                    " AND " + RS_FIELD_SEQUENCE + " = " + lFieldSequence.ToString();

            // Setting Filter moves the cursor to the first matching row, so EOF right after it
            // means no row matched.
            if (mrsFieldFlags.EOF)
            {// no matches
                bProtected = false;
            }
            else
            {// match exists
                bProtected = true;
            }
            mrsFieldFlags.Filter = ADODB.FilterGroupEnum.adFilterNone;
            return bProtected;
        }

        public bool IsGroupProtected(string sAL3Group)
        {
            bool bProtected;

            // As in IsFieldProtected, the transaction type is ignored, so a group written once for
            // change and once for renewal matches either way.
            mrsProtectedGroups.Filter = "AL3Group = '" + EscapeFilterValue(sAL3Group) + "'";

            if (mrsProtectedGroups.EOF)
            {// no matches
                bProtected = false;
            }
            else
            {// match exists
               bProtected = true;
            }

            mrsProtectedGroups.Filter = ADODB.FilterGroupEnum.adFilterNone;
            return bProtected;
        }

        /// <summary>
        /// Later Filter changes and cursor moves made by the lookups act on these same recordset
        /// objects, which the caller also holds.
        /// </summary>
        public void Configure(ADODB.Recordset rsProtectedGroups,
                              ADODB.Recordset rsFieldFlags,
                              ADODB.Recordset rsAL3RefItem)
        {
            mrsProtectedGroups = rsProtectedGroups;
            mrsFieldFlags = rsFieldFlags;
            mrsAL3RefItem = rsAL3RefItem;
        }

        /// <summary>
        /// Positions are 1-based in the style of VB: iStartPos 1 maps to index 0. Each search looks
        /// for "\n", whose 0-based index is the 1-based position of the "\r" before it; each step
        /// skips two characters past the match.
        /// </summary>
        public void ConvertRecDef(string sRecDefData, 
                                  ADODB.Recordset rsProtectedGroups,
                                  ADODB.Recordset rsFieldFlags)
        {
            // Example: for "AB\r\nCD" the first "\n" is at index 3, so "AB" is Substring(0, 2);
            // iStartPos becomes 5, no further "\n" is found, and the tail "CD" is taken from index
            // 4.
            int iStartPos, iEndPos;
            string sRecord = "";
            
            iStartPos = 1;
            iEndPos = sRecDefData.IndexOf("\n", iStartPos);
            while (iEndPos > 0)
            {
                // A blank line puts its "\n" at index iStartPos, so iEndPos equals iStartPos and
                // nothing is added; for "AB\r\n\r\nCD" the second pass has iStartPos 5 and iEndPos
                // 5.
                if (iEndPos > iStartPos)
                {
                    sRecord = sRecDefData.Substring(iStartPos - 1, iEndPos - iStartPos);
                    AddRecord(sRecord, rsProtectedGroups, rsFieldFlags);
                }
                iStartPos = iEndPos + "\r\n".Length;
                iEndPos = sRecDefData.IndexOf("\n", iStartPos - 1);
            }
            // Text after the last line break is added as a final record; when the data ends with
            // "\r\n", iStartPos is one past the length and nothing more is added.
            if (iStartPos <= sRecDefData.Length)
            {
                AddRecord(sRecDefData.Substring(iStartPos - 1), rsProtectedGroups, rsFieldFlags);
            }
        }

        /// <summary>
        /// Decodes one fixed-column record by 0-based index: columns 5 to 8 hold the group used in
        /// every row written, columns 9 to 13 read "00000" on a group record, and on a field record
        /// columns 9 to 10 hold its sequence number. A record too short for a column it reads
        /// throws ArgumentOutOfRangeException.
        /// </summary>
        private void AddRecord(string sRecord, 
                                ADODB.Recordset rsProtectedGroups,
                                ADODB.Recordset rsFieldFlags)
        {
            if (sRecord.Substring(9, 5).Equals("00000"))
            {// group record
                // P in column 21, in either case, protects the whole group, so one row is written
                // for policy change and one for renewal.
                if (sRecord.Substring(21, 1).ToUpper().Equals("P"))
                {// protected
                    rsProtectedGroups.AddNew(new object[] { RS_TRANSACTION_TYPE_ID, RS_AL3_GROUP }, new object[] { TT_POLICY_CHANGE, sRecord.Substring(5, 4) });
                    rsProtectedGroups.AddNew(new object[] { RS_TRANSACTION_TYPE_ID, RS_AL3_GROUP }, new object[] { TT_POLICY_RENEWAL, sRecord.Substring(5, 4) });
                }
            }
            else
            {// field record
                // The three flags are checked independently, so column 19 K, 21 P and 22 R can
                // give one field up to three rows; key rows are written only under the policy
                // change type, and a sequence that is not a number throws FormatException.
                if (sRecord.Substring(19, 1).ToUpper().Equals("K"))
                {// key field
                    rsFieldFlags.AddNew(new object[] { RS_TRANSACTION_TYPE_ID, RS_FLAG_TYPE_ID, RS_AL3_GROUP, RS_FIELD_SEQUENCE },
                        new object[] { TT_POLICY_CHANGE, FT_KEY, sRecord.Substring(5, 4), Convert.ToInt32(sRecord.Substring(9, 2)) });
                }
                if (sRecord.Substring(21, 1).ToUpper().Equals("P"))
                {// policy change protected
                    rsFieldFlags.AddNew(new object[] { RS_TRANSACTION_TYPE_ID, RS_FLAG_TYPE_ID, RS_AL3_GROUP, RS_FIELD_SEQUENCE },
                        new object[] { TT_POLICY_CHANGE, FT_PROTECTED, sRecord.Substring(5, 4), Convert.ToInt32(sRecord.Substring(9, 2)) });
                }
                if (sRecord.Substring(22, 1).ToUpper().Equals("R"))
                {// policy renewal protected
                    rsFieldFlags.AddNew(new object[] { RS_TRANSACTION_TYPE_ID, RS_FLAG_TYPE_ID, RS_AL3_GROUP, RS_FIELD_SEQUENCE },
                        new object[] { TT_POLICY_RENEWAL, FT_PROTECTED, sRecord.Substring(5, 4), Convert.ToInt32(sRecord.Substring(9, 2)) });
                }
            }
        }

        /// <summary>
        /// Builds its search key from the trimmed group, value or sequence, and parent group with
        /// no separator; returns an empty CAL3RefItem when the group or parent group is blank, null
        /// when Find reaches no row, and otherwise a filled item.
        /// </summary>
        public CAL3RefItem GetRefItem(string sAL3Group, string sRefValue, int iSeq, string sParentGroup)
        {
            CAL3RefItem oRefItem=new CAL3RefItem();

            if (sAL3Group.Trim() == "" || sParentGroup.Trim() == "") { return oRefItem; }
            if (sRefValue.Trim() == "" && iSeq.ToString().Trim() == "") { return oRefItem; }
            if (sRefValue.Trim() != "")
            {
                // Example: group "ABCD", ref value " 7 " and parent "WXYZ" search
                // RefKey='ABCD7WXYZ'. The last argument 1 is adBookmarkFirst, so each search
                // starts at the first row, not at the cursor left by an earlier call.
                mrsAL3RefItem.Find("RefKey='" + EscapeFilterValue(sAL3Group.Trim() + sRefValue.Trim() + sParentGroup.Trim()) + "'",
                    0, ADODB.SearchDirectionEnum.adSearchForward, 1);
            }
            else if (iSeq.ToString().Trim() != "")
            {
                // With no ref value the sequence number takes its place, e.g. group "ABCD",
                // sequence 3 and parent "WXYZ" search SeqKey='ABCD3WXYZ'.
                mrsAL3RefItem.Find("SeqKey='" + EscapeFilterValue(sAL3Group.Trim() + iSeq.ToString().Trim() + sParentGroup.Trim()) + "'",
                    0, ADODB.SearchDirectionEnum.adSearchForward, 1);
            }
            // Find leaves the cursor at EOF when no row matches; returning null tells this apart
            // from the empty item given for blank input.
            if (mrsAL3RefItem.EOF)
            {
                return null;
            }
            else
            {
                oRefItem = new CAL3RefItem();
                // A null column yields DBNull, whose ToString is an empty string, so these text
                // properties get "" rather than null.
                oRefItem.LOBType = mrsAL3RefItem.Fields["LOBType"].Value.ToString();
                oRefItem.LOB = mrsAL3RefItem.Fields["LOB"].Value.ToString();
                oRefItem.StateCd = mrsAL3RefItem.Fields["StateCd"].Value.ToString();
                oRefItem.CompanyCd = mrsAL3RefItem.Fields["CompanyCd"].Value.ToString();
                oRefItem.NAICCd = mrsAL3RefItem.Fields["NAICCd"].Value.ToString();
                oRefItem.AL3Group = mrsAL3RefItem.Fields[RS_AL3_GROUP].Value.ToString();
                oRefItem.RefValue = mrsAL3RefItem.Fields["RefValue"].Value.ToString();
                // Seq is converted rather than read as text, so a null Seq column throws
                // InvalidCastException.
                oRefItem.Seq = Convert.ToInt32(  mrsAL3RefItem.Fields["Seq"].Value);
                oRefItem.ParentGroup = mrsAL3RefItem.Fields["ParentGroup"].Value.ToString();
                oRefItem.ParentNode = mrsAL3RefItem.Fields["ParentNode"].Value.ToString();
                oRefItem.ParentFilter = mrsAL3RefItem.Fields["ParentFilter"].Value.ToString();
                oRefItem.FunctionId = Convert.ToInt32(mrsAL3RefItem.Fields["FunctionId"].Value + "0");
                oRefItem.FunctionParam = mrsAL3RefItem.Fields["FunctionParam"].Value.ToString();
            }
            return oRefItem;
        }

    }
}
