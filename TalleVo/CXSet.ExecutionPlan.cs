/*
 * Converts this set's records into a fixed-width text execution plan and replays such a plan to
 * rebuild them, and also opens links, builds record keys and text signatures, and hands the set's
 * state to the legacy interop set. CreateCopyExecutionPlan and CreateExecutionPlan walk the
 * records through TraversePlan or TraverseXLink and write one "A" line per record, followed by one
 * "U" line per non-empty field. Execute and ExecuteArr feed the lines to ProcessExecutionPass over
 * repeated passes. Each pass maps plan IDs to newly created IDs in colResolve and defers any line
 * whose referenced ID is not yet known. The two rows of vProc take turns as the current queue and
 * the next one. The passes share msExecutionPlan and mbDeadLocked, and the generators share the
 * mrsNodeDef cursor and switch mbVirtualView off while they run.
 */
using VBA;
using System;
using System.Linq;
using System.Xml.Linq;
using ADODB;
using System.Security;
using System.Collections.Generic;
using SISXVBA;
using SISXSet;

namespace TalleVo
{
    public partial class CXSet : MMain
    {

        /// <summary>
        /// Passed for both optional arguments of the in-memory Recordset.AddNew in TraverseXLink.
        /// </summary>
        private object missingArgument = System.Reflection.Missing.Value;
        private string msLOBFilter = "";
        private string msLOBFilterID = "";
        private bool mIsExport = false;


        /// <summary>
        /// Shorter overload that forwards with empty strings for the reshape name, the parent and
        /// root XMarks, the filter and the package XMark.
        /// </summary>
        public CXLink CreateXlink(string sRelations, object vFieldDefinition, object vReadOnly, object vMultiRoot)
        {
                return CreateXlink(sRelations, vFieldDefinition, "", vReadOnly, "", "", "", vMultiRoot, "");
        }
        
        public CXLink CreateXlink(string sRelations, object vFieldDefinition, object vReshapeName, object vReadOnly, object vParentXMark, object vRootXMark, object vFilter, object vMultiRoot, object vPackageXMark)
        {

            CXLink clsCXLink = new CXLink();
            // XSetSource is set before OpenXLink, so the link opens against this set's data.
            clsCXLink.XSetSource = this;
            clsCXLink.OpenXLink(sRelations, vFieldDefinition, vReshapeName, vReadOnly, vParentXMark, vRootXMark, vFilter, vMultiRoot, vPackageXMark);
            CXLink XLink = clsCXLink;
            clsCXLink = null;

            return XLink;
        }


        /// <summary>
        /// Replays a newline-separated execution plan into this set and returns true on success. It
        /// returns false if any pass throws, after still attempting the IDRef cleanup.
        /// </summary>
        public bool Execute(string sExecutionPlan)
        {
            object[] vLine;
            object[,] vProc;
            System.Collections.Generic.Dictionary<string, string> colResolve = new System.Collections.Generic.Dictionary<string, string>();
            int iPass = 0;

            try
            {
                // An empty plan returns true at once, without touching msExecutionPlan, LOBCd or
                // the IDRef records.
                if (0 == sExecutionPlan.Length)
                {
                    return true;
                }

                // Kept in the field because ProcessExecutionPass searches this raw text when it
                // tries to break a deadlock.
                msExecutionPlan = sExecutionPlan;

                vLine = sExecutionPlan.Split('\n');

                // Two rows by one column per plan line: one row is the queue read in the current
                // pass and the other collects the line indices deferred to the next pass.
                vProc = new object[2, vLine.GetUpperBound(0) + 1];

                // Each pass returns true while lines remain deferred. ProcessExecutionPass may
                // also advance iPass itself during deadlock handling, so the pair of increments
                // keeps the row parity in step.
                while (ProcessExecutionPass(ref vLine, ref colResolve, ref vProc, ref iPass))
                {
                    iPass++;
                }

                try
                {
                    // Writes msLOB into the LOBCd field of the node recordset stored under this
                    // key in mcolNode. Any failure here is swallowed, so it cannot make the
                    // execution fail.
                    object tempRef8 = "90";
                    ((ADODB._Recordset)((VBA._Collection)mcolNode).Item(ref tempRef8)).Fields["LOBCd"].Value = msLOB;
                }
                catch
                {
                }

                // Runs only after every pass has finished, so IDRef rows created early still get
                // their referenced IDs filled in by later "U" lines before they are checked.
                FixReferencesAfterExecute();

                return true;
            }
            catch (System.Exception exc)
            {
                // The cleanup is still attempted after a failed pass, but the result is false
                // whether or not it succeeds.
                try
                {
                    FixReferencesAfterExecute();
                }
                catch
                {
                    return false;
                }
                return false;
            }
        }

        /// <summary>
        /// Deletes IDRef records whose ID or referenced ID came out empty after a plan was
        /// replayed. It walks from the recordset's current position as returned by Node.
        /// </summary>
        private void FixReferencesAfterExecute()
        {
            ADODB.Recordset rs = Node("IDRef", "");

            while (!rs.EOF)
            {
                // A row survives only when IdXSETID has text and IdRefXSETID either is a .NET null
                // or has text. A DBNull IdRefXSETID converts to an empty string, so such a row is
                // deleted.
                if (!((null == rs.Fields["IdRefXSETID"].Value || !string.IsNullOrEmpty(rs.Fields["IdRefXSETID"].Value.ToString())) && !string.IsNullOrEmpty(rs.Fields["IdXSETID"].Value.ToString())))
                {
                    rs.Delete(ADODB.AffectEnum.adAffectCurrent);
                }

                rs.MoveNext();
            }
        }


        /// <summary>
        /// Same pass loop as Execute, for a plan that is already split into lines. It neither
        /// stores msExecutionPlan nor runs the LOBCd update or the IDRef cleanup.
        /// </summary>
        public bool ExecuteArr(object[] vExecutionPlan)
        {
            object[,] vProc;
            System.Collections.Generic.Dictionary<string, string> colResolve = new System.Collections.Generic.Dictionary<string, string>();
            int iPass = 0;

            try
            {

                // An empty array gives a two-by-zero vProc. The first read of vProc in
                // ProcessExecutionPass then throws, so ExecuteArr returns false for an empty plan,
                // whereas Execute returns true for an empty string.
                vProc = new object[2, vExecutionPlan.GetUpperBound(0) + 1];

                while (ProcessExecutionPass(ref vExecutionPlan, ref colResolve, ref vProc, ref iPass))
                {
                    iPass++;
                }


                return true;
            }
            catch (System.Exception exc)
            {
                return false;
            }
        }


        /// <summary>
        /// Runs one pass over the plan. Lines that resolve are applied, and the rest are queued in the
        /// other row of vProc. Returns true while lines remain queued.
        /// </summary>
        private bool ProcessExecutionPass(ref object[] vLine, ref System.Collections.Generic.Dictionary<string, string> colResolve, ref object[,] vProc, ref int iPass)
        {
            string sLastOperation;
            string sLine;
            string sOperation;
            string sElementName, sFieldName, sXMark;
            string sValue;
            string sNewValue;
            string sNewPath;
            string sNodeID;
            long lActive = -1;
            bool bPrepass = false;
            string sResult;
            int i;
            string sAssignedId;
            int iTemp;
            var dtTemp = new System.DateTime();
            decimal dTemp;
            int found;

            try
            {
                // Only the very first pass finds an empty slot here, because every later queue
                // holds boxed line indices. On the first pass, column i is read as plan line i
                // directly.
                if (vProc[iPass % 2, 0] == null)
                {
                    bPrepass = true;
                }

                // Walks every column of the current queue. After a pass, vProc has been shrunk to
                // exactly the number of deferred lines, so later passes visit only those.
                for (i = 0; i <= vProc.GetUpperBound(1); i++)
                {
                    try
                    {

                        if (bPrepass)
                        {
                            sLine = vLine[i].ToString();
                        }
                        else
                        {
                            sLine = vLine[Convert.ToInt32(vProc[iPass % 2, i])].ToString();
                        }


                        // Fixed columns: 0 is the operation, 1-9 the right-aligned element token,
                        // 10 a '#' marking that token as a plan ID, 11-19 the parent XMark and 20
                        // a '#' marking that XMark as a plan ID. "U" lines add a field name in
                        // 24-53 and the value from 54 on. A line shorter than 21 characters throws
                        // here and aborts the pass.
                        sOperation = sLine.Substring(0, 1);
                        sElementName = sLine.Substring(1, 9).Trim();
                        sLastOperation = sLine.Substring(10, 1);
                        sXMark = sLine.Substring(11, 9).Trim();
                        sAssignedId = sLine.Substring(20, 1);

                        switch (sOperation)
                        {
                            // Add: creates a record and records its new XSetID in colResolve under
                            // the line's element token, so that later lines naming that token can
                            // resolve it.
                            case "A":

                                // The parent XMark is a plan ID, so the record can only be added
                                // once that parent has been created and mapped in colResolve.
                                if (sAssignedId.Equals("#"))
                                {
                                    sValue = "";

                                    try
                                    {
                                        sResult = sXMark;
                                        // A missing key throws KeyNotFoundException, which is
                                        // swallowed and leaves sValue empty, so the line is
                                        // deferred instead.
                                        sValue = colResolve[sResult].ToString();
                                    }
                                    catch
                                    {
                                    }

                                    if (!string.IsNullOrEmpty(sValue))
                                    {
                                        // Location nodes are attached through AddNewLocationRef,
                                        // and the resulting ID is read from msLastXSetID. If that
                                        // call returns false, nothing is mapped and the line is
                                        // neither retried nor reported.
                                        sNodeID = GetNodeID(sElementName);
                                        if (sNodeID.Equals(LOCATIONS_NODE_ID_COMMERCIAL) || sNodeID.Equals(LOCATIONS_NODE_ID_PERSONAL))
                                        {
                                            if (AddNewLocationRef(sElementName, sValue))
                                            {
                                                sResult = msLastXSetID;
                                                // Dictionary.Add throws on a duplicate token, so a
                                                // plan that adds the same element token twice aborts
                                                // the pass and makes Execute return false.
                                                colResolve.Add(sElementName, sResult);
                                            }
                                        }
                                        else
                                        {
                                            // The new record is added under the resolved parent,
                                            // using the path "parentID.token". The value of its
                                            // first field becomes the mapped ID.
                                            sResult = AddNew(sValue + "." + sElementName)[0].Value.ToString();
                                            colResolve.Add(sElementName, sResult);
                                        }
                                    }
                                    else
                                    {
                                        // Defers this line: during the first pass the plan line
                                        // index is stored, and later passes copy the index already
                                        // held in the current queue.
                                        lActive++;

                                        if (bPrepass)
                                        {
                                            vProc[(iPass + 1) % 2, lActive] = i;
                                        }
                                        else
                                        {
                                            vProc[(iPass + 1) % 2, lActive] = vProc[iPass % 2, i];
                                        }
                                    }
                                }
                                else
                                {
                                    // No plan-ID parent. With an empty XMark the record is added
                                    // at top level, which is how the generators write root
                                    // records.
                                    if (string.IsNullOrEmpty(sXMark))
                                    {
                                        if (GetNodeID(sElementName).Length == 0)
                                        {
                                            // When the token does not map to a node ID, the path
                                            // is read from columns 26-55. This needs a line at
                                            // least 56 characters long, or Substring throws.
                                            sNewPath = sLine.Substring(26, 30).Trim();
                                        }
                                        else
                                        {
                                            sNewPath = sElementName;
                                        }

                                        sResult = AddNew(sNewPath)[0].Value.ToString();
                                        colResolve.Add(sElementName, sResult);
                                    }
                                    else
                                    {
                                        // A literal (non-'#') XMark is acted on only for location
                                        // nodes, where it is passed straight to AddNewLocationRef.
                                        // For other nodes such a line changes nothing.
                                        sNodeID = GetNodeID(sElementName);
                                        if (sNodeID.Equals(LOCATIONS_NODE_ID_COMMERCIAL) || sNodeID.Equals(LOCATIONS_NODE_ID_PERSONAL))
                                        {
                                            if (AddNewLocationRef(sElementName, sXMark))
                                            {
                                                sResult = msLastXSetID;
                                                colResolve.Add(sElementName, sResult);
                                            }
                                        }
                                    }
                                }
                                break;

                            // Update: writes one field of an existing record. With '#' in column
                            // 10 the token is a plan ID that is resolved through colResolve;
                            // otherwise the token is used as the XSetID itself.
                            case "U":
                                if (sLastOperation.Equals("#"))
                                {
                                    sValue = "";

                                    try
                                    {
                                        sResult = sElementName;
                                        sValue = colResolve[sResult].ToString();
                                    }
                                    catch
                                    {
                                    }
                                }
                                else
                                {
                                    // A literal token is never empty after the fixed-width parse
                                    // of a well-formed line, so literal updates are never
                                    // deferred.
                                    sValue = sElementName;
                                }

                                if (!string.IsNullOrEmpty(sValue))
                                {
                                    // The field name is trimmed from columns 24-53. The value runs
                                    // from column 54 to the end of the line, with only trailing
                                    // whitespace removed, so a trailing '\r' from CRLF text is
                                    // stripped too.
                                    sFieldName = sLine.Substring(24, 30).Trim();
                                    sNewValue = sLine.Substring(54).TrimEnd();

                                    // An empty value clears the field to null, whatever the
                                    // field's type.
                                    if (string.IsNullOrEmpty(sNewValue))
                                    {
                                        Field(sValue, sFieldName).Value = null;
                                    }
                                    else
                                    {
                                        // These six column names hold XSetIDs, so their values may
                                        // be plan IDs that need translating, exactly like the
                                        // element token.
                                        if (sFieldName.Equals("RefXSETID") || sFieldName.Equals("IdXSETID") || sFieldName.Equals("IdRefXSETID") || sFieldName.Equals("VRefXSETID") || sFieldName.Equals("ChildXSETID") || sFieldName.Equals("PKGRefXSETID"))
                                        {
                                            // A trailing '#' marks the value as a plan ID. For
                                            // example, "  417#" becomes "417" and is looked up in
                                            // colResolve.
                                            if (sNewValue.Substring(sNewValue.Length - 1, 1).Equals("#"))
                                            {
                                                sNewValue = sNewValue.Substring(0, sNewValue.Length - 1);

                                                // "0" is passed through unchanged, without a lookup,
                                                // so a zero reference never waits for a mapping.
                                                if (sNewValue.Equals("0"))
                                                {
                                                    sResult = "0";
                                                }
                                                else
                                                {
                                                    // "-1" stands for an unresolved lookup. If the plan
                                                    // ID has not been created yet, the line is deferred
                                                    // to a later pass instead of writing a wrong
                                                    // reference.
                                                    sResult = "-1";
                                                    try
                                                    {
                                                        sResult = colResolve[sNewValue].ToString();
                                                    }
                                                    catch
                                                    {
                                                    }
                                                }

                                                if (!sResult.Equals("-1"))
                                                {
                                                    if (string.IsNullOrEmpty(sNewValue))
                                                    {
                                                        Field(sValue, sFieldName).Value = null;
                                                    }
                                                    else
                                                    {
                                                        Field(sValue, sFieldName).Value = sResult;
                                                    }
                                                }
                                                else
                                                {
                                                    lActive++;

                                                    if (bPrepass)
                                                    {
                                                        vProc[(iPass + 1) % 2, lActive] = i;
                                                    }
                                                    else
                                                    {
                                                        vProc[(iPass + 1) % 2, lActive] = vProc[iPass % 2, i];
                                                    }
                                                }
                                            }
                                            else
                                            {
                                                // A reference value without '#' is a literal. It is
                                                // validated against the column's ADO type, and the
                                                // original string, not the parsed value, is what
                                                // gets assigned.
                                                switch (Field(sValue, sFieldName).Type)
                                                {
                                                    case DataTypeEnum.adDate:
                                                        if (sNewValue.Length > 0 && DateTime.TryParse(sNewValue, out dtTemp))
                                                        {
                                                            Field(sValue, sFieldName).Value = sNewValue;
                                                        }
                                                        else
                                                        {
                                                            Field(sValue, sFieldName).Value = null;
                                                        }
                                                        break;
                                                    case DataTypeEnum.adInteger:
                                                        if (sNewValue.Length > 0 && int.TryParse(sNewValue, out iTemp))
                                                        {
                                                            Field(sValue, sFieldName).Value = sNewValue;
                                                        }
                                                        else
                                                        {
                                                            Field(sValue, sFieldName).Value = null;
                                                        }
                                                        break;
                                                    // In this branch a numeric reference column is
                                                    // accepted only when the text parses as an int. Any
                                                    // other text is written as null.
                                                    case DataTypeEnum.adNumeric:
                                                        if (sNewValue.Length > 0 && int.TryParse(sNewValue, out iTemp))
                                                        {
                                                            Field(sValue, sFieldName).Value = sNewValue;
                                                        }
                                                        else
                                                        {
                                                            Field(sValue, sFieldName).Value = null;
                                                        }
                                                        break;
                                                    default:
                                                        Field(sValue, sFieldName).Value = sNewValue;
                                                        break;
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // Ordinary fields: the parse only checks the text, and
                                            // the string itself is assigned. Text that fails the
                                            // check for a date, integer or numeric column stores
                                            // null instead of throwing.
                                            switch (Field(sValue, sFieldName).Type)
                                            {
                                                case DataTypeEnum.adDate:
                                                    // DateTime.TryParse uses the current culture, so
                                                    // whether a date string is kept depends on the
                                                    // thread's culture settings.
                                                    if (sNewValue.Length > 0 && DateTime.TryParse(sNewValue, out dtTemp))
                                                    {
                                                        Field(sValue, sFieldName).Value = sNewValue;
                                                    }
                                                    else
                                                    {
                                                        Field(sValue, sFieldName).Value = null;
                                                    }
                                                    break;
                                                case DataTypeEnum.adInteger:
                                                    if (sNewValue.Length > 0 && int.TryParse(sNewValue, out iTemp))
                                                    {
                                                        Field(sValue, sFieldName).Value = sNewValue;
                                                    }
                                                    else
                                                    {
                                                        Field(sValue, sFieldName).Value = null;
                                                    }
                                                    break;
                                                case DataTypeEnum.adNumeric:
                                                    // Numeric columns here accept decimal text. For
                                                    // example, "2.5" is kept, while "abc" becomes null.
                                                    if (sNewValue.Length > 0 && decimal.TryParse(sNewValue, out dTemp))
                                                    {
                                                        Field(sValue, sFieldName).Value = sNewValue;
                                                    }
                                                    else
                                                    {
                                                        Field(sValue, sFieldName).Value = null;
                                                    }
                                                    break;
                                                default:
                                                    Field(sValue, sFieldName).Value = sNewValue;
                                                    break;
                                            }

                                        }
                                    }
                                }
                                else
                                {
                                    // The target record's plan ID is not mapped yet, so the whole
                                    // update waits for a later pass.
                                    lActive++;

                                    if (bPrepass)
                                    {
                                        vProc[(iPass + 1) % 2, lActive] = i;
                                    }
                                    else
                                    {
                                        vProc[(iPass + 1) % 2, lActive] = vProc[iPass % 2, i];
                                    }
                                }

                                break;

                            // Delete lines run immediately and are never deferred. A failure in
                            // Delete aborts the pass like any other line.
                            case "D":
                                Delete(sElementName);
                                break;
                        }
                    }
                    catch(System.Exception ex)
                    {
                          // Any failing line ends the whole pass. The rethrow keeps only the
                          // source and message of the original exception.
                          throw new Exception(ex.Source + ex.Message);
                    }
                }

                // Every line visited was deferred again, so nothing in this pass made progress.
                // The first time this happens, the queue is filtered; the second time, it throws.
                if (lActive == vProc.GetUpperBound(1))
                {
                    // No line could be resolved in this pass.
                    if (mbDeadLocked)
                    {
                        throw new Exception("SISXSet.ProcessExecutionPass, Processing Array in deadlock.");
                    }

                    // Advances the caller's iPass through ref so that the row just filled becomes
                    // the one being read. The filtered lines are then written back into the row
                    // this pass read, and the caller's own increment moves to that row next.
                    iPass++;
                    lActive = -1;

                    for (i = 0; i <= vProc.GetUpperBound(1); i++)
                    {
                        sLine = vLine[Convert.ToInt32(vProc[iPass % 2, i])].ToString();


                        sOperation = sLine.Substring(0, 1);
                        sElementName = sLine.Substring(1, 9).Trim();
                        sLastOperation = sLine.Substring(10, 1);
                        sXMark = sLine.Substring(11, 9).Trim();
                        sAssignedId = sLine.Substring(20, 1);


                        if (!string.IsNullOrEmpty(sXMark.Trim()))
                        {
                            // Only the first occurrence after index 0 is checked. A mark that
                            // first appears somewhere other than an element column causes the line
                            // to be dropped.
                            found = msExecutionPlan.IndexOf(sXMark, 1);
                            if (found > 0)
                            {
                                // The mark must sit in the element column of some line. For mark
                                // "123", found at 508, the character at 508 - (2 + 6) = 500 must
                                // be the '\n' that ends the previous line.
                                if ("\n".Equals(msExecutionPlan.Substring(Convert.ToInt32(found - (2 + (9 - sXMark.Length))), 1)))
                                {
                                    lActive++;
                                    vProc[(iPass + 1) % 2, lActive] = vProc[iPass % 2, i];
                                }
                            }
                        }
                        else
                        {
                            // A line without an XMark is kept only if Node returns a recordset for
                            // its element token. All other lines are dropped from the plan.
                            if (string.IsNullOrEmpty(sXMark))
                            {
                                    if (null != Node(sElementName, ""))
                                    {
                                        lActive++;
                                        vProc[(iPass + 1) % 2, lActive] = vProc[iPass % 2, i];
                                    }
                            }
                        }
                    }
                    // Set after filtering, so a second pass that makes no progress throws instead
                    // of looping forever. Nothing shown here clears the flag again.
                    mbDeadLocked = true;
                }

                // For example, with 10 lines in the queue and 3 deferred, lActive is 2, so vProc
                // becomes 2x3 and the next pass visits 3 lines.
                if (lActive > -1)
                {
                    vProc = ResizeArray<object>(vProc, 2, Convert.ToInt32(lActive) + 1);
                    return true;
                }
                return false;


            }
            catch (System.Exception ex)
            {
                  throw new Exception(ex.Source + ex.Message);
            }
        }


        // Copies the given range of an array into a new array.
        T[,] ResizeArray<T>(T[,] original, int newCol, int newRow)
        {
            var newArray = new T[newCol, newRow];

            // Both indices start at 0, so newRow must not exceed the columns of original. Here it
            // only ever shrinks vProc to the deferred count.
            for (int i = 0; i < newCol; i++)
            {
                for (int j = 0; j < newRow; j++)
                {
                    newArray[i, j] = original[i, j];
                }
            }
            return newArray;
        }


        /// <summary>
        /// Writes every record under each root ID in msRootID, and under their child nodes, as plan
        /// text that Execute can replay.
        /// </summary>
        public string CreateCopyExecutionPlan()
        {

            string sBuffer = "";
            long lStart = 0;

            try
            {
                bool temp;
                // Prevent view configuration
                temp = mbVirtualView;
                // Turned off for the traversal and restored only on the success path. If the
                // traversal throws, the flag stays false.
                mbVirtualView = false;

                long iSentry;
                object[] vRootIDArray;

                // msRootID is a comma-separated list, and each entry is walked as a top-level set
                // whose "A" lines get no parent column.
                vRootIDArray = msRootID.Split(',');

                // A 1-based write position into sBuffer. lStart starts at 0 and acts as the buffer
                // length that has been padded so far.
                iSentry = 1;

                for (int x = 0; x <= vRootIDArray.GetUpperBound(0); x++)
                {
                    // The arguments land crossed on purpose: iSentry becomes TraversePlan's lStart
                    // (the position) and lStart becomes its lTotalLen (the padded length).
                    TraversePlan(ref iSentry, ref lStart, ref sBuffer, vRootIDArray[x].ToString(), true);
                }

                string sResult;
                // Trim drops the unused padding spaces left after the last line.
                sResult = sBuffer.Trim();

                mbVirtualView = temp;
                return sResult;
            }
            catch (System.Exception exc)
            {
                throw new System.Exception(exc.Source + exc.Message);
            }
        }


        /// <summary>
        /// Appends the plan lines for every record of one node, then recurses into the node's
        /// children. The ref position and padded length carry on across calls, so the lines of
        /// every node land in one shared buffer.
        /// </summary>
        private void TraversePlan(ref long lStart, ref long lTotalLen, ref string sBuffer, string sNodeID, bool bTopSet)
        {
            try
            {
                // Positions the shared mrsNodeDef cursor on this node's definition. Its NodeName
                // and ChildIDList are read before any recursive call moves the cursor again.
                mrsNodeDef.Find("NodeID=" + sNodeID, 0, SearchDirectionEnum.adSearchForward, BookmarkEnum.adBookmarkFirst);

                string sElementName = mrsNodeDef.Fields["NodeName"].Value.ToString();
                string sRefMark;
                long lLinePosit;
                int iLineLen;
                string sOperator, sParentSetCol;
                int i;
                object vValue;
                int iLength;
                object[] vaChild;
                string sPadding;

                // The list is matched with commas on both sides, so it needs leading and trailing
                // commas. Names here are compared case-sensitively.
                if (msRefXSetIDList.Contains("," + sElementName + ","))
                {
                    sParentSetCol = "refXSetID";
                }
                else
                {
                    sParentSetCol = "ParentXSetID";
                }

                var node = Node(sNodeID, "");
                // Ensure node is positioned at beginning of recordset
                if (!(node.Filter).Equals((int)FilterGroupEnum.adFilterNone))
                {
                    node.Filter = FilterGroupEnum.adFilterNone;
                }
                else
                {
                    if (node.RecordCount > 0)
                    {
                        node.MoveFirst();
                    }
                }

                while (!node.EOF)
                {

                    // Keeps at least 5000 spaces ahead of the write position. The Remove/Insert
                    // pairs below overwrite padding in place, and Remove throws if the buffer runs
                    // short.
                    if ((lStart > (lTotalLen - 5000)))
                    {
                        lTotalLen = lTotalLen + 5000;
                        sPadding = new string(' ', 5000);
                        sBuffer = sBuffer + sPadding;
                    }


                    lLinePosit = lStart;
                    // Positions are 1-based, hence the -1. Each Remove/Insert pair overwrites
                    // padding characters in place rather than appending.
                    sBuffer = sBuffer.Remove(Convert.ToInt32(lStart) - 1, 1).Insert(Convert.ToInt32(lStart) - 1, "A");
                    lStart = lStart + 1;

                    // The first field is right-aligned to nine characters plus '#'. For example,
                    // 417 becomes "      417#". ProcessExecutionPass reads fixed columns, so these
                    // IDs must fit in nine characters.
                    sBuffer = sBuffer.Remove(Convert.ToInt32(lStart) - 1, 10).Insert(Convert.ToInt32(lStart) - 1, String.Format("{0,9}#", node.Fields[0].Value.ToString()));
                    
                    lStart = lStart + 10;

                    // Child records write their parent ID (from refXSetID or ParentXSetID) as a
                    // plan ID in columns 11-20. Top sets leave those columns blank, so Execute
                    // adds them at top level.
                    if (!bTopSet)
                    {
                        sBuffer = sBuffer.Remove(Convert.ToInt32(lStart) - 1, 10).Insert(Convert.ToInt32(lStart) - 1, String.Format("{0,9}#", node.Fields[sParentSetCol].Value.ToString()));
                    }

                    // Skips to column 26. Removing two characters while inserting one '\n' shrinks
                    // the padding by one but keeps the positions consistent.
                    lStart = lStart + 15;
                    sBuffer = sBuffer.Remove(Convert.ToInt32(lStart) - 1, 2).Insert(Convert.ToInt32(lStart) - 1, "\n");
                    lStart = lStart + 1;

                    // 27 characters have been written through the newline, so iLineLen is 24:
                    // columns 0-23 of the "A" line, which become the prefix of every "U" line for
                    // this record.
                    iLineLen =Convert.ToInt32(lStart) -Convert.ToInt32(lLinePosit) - 3;
                    sRefMark = sBuffer.Substring(Convert.ToInt32(lLinePosit) - 1, iLineLen);

                    
                    // Reuses the record's prefix as the "U" line, so each update names the same
                    // plan ID (with its '#') as the add.
                    sRefMark = sRefMark.Remove(0, 1).Insert(0, "U");


                    // Add in Attributes or other child nodes
                    for (i = 1; i <= node.Fields.Count - 1; i++)
                    {
                        // Field 0 is skipped because it is the ID already written, and empty
                        // values are skipped so they produce no line.
                        if (!string.IsNullOrEmpty(node.Fields[i].Value.ToString()))
                        {
                            // Parent links are carried by the "A" line's parent column, so they
                            // are not repeated as updates. The compare is case-sensitive here.
                            if (!node.Fields[i].Name.Equals("ParentXSETID"))
                            {
                                // Chapter fields hold child recordsets and are not written. Those
                                // children are reached through ChildIDList instead.
                                if (node.Fields[i].Type != DataTypeEnum.adChapter)
                                {
                                    vValue = node.Fields[i].Value;
                                    if (string.IsNullOrEmpty(vValue.ToString()))
                                    {
                                        vValue = "null";
                                    }

                                    sOperator = node.Fields[i].Name;

                                    // Marks ID-valued columns with '#' so Execute translates them
                                    // through colResolve. For example, 88 becomes "88#".
                                    if (sOperator.Equals("RefXSETID") || sOperator.Equals("IdXSETID") || sOperator.Equals("IdRefXSETID") || sOperator.Equals("VRefXSETID") || sOperator.Equals("ChildXSETID") || sOperator.Equals("PKGRefXSETID"))
                                    {
                                        // Special case for all NULL values
                                        if (!vValue.Equals("null"))
                                        {
                                            vValue = vValue + "#";
                                        }
                                    }

                                    // Each "U" line is the 24-character prefix, then the field
                                    // name padded to 30 characters, the value, and '\n'.
                                    sBuffer = sBuffer.Remove(Convert.ToInt32(lStart) - 1, iLineLen).Insert(Convert.ToInt32(lStart) - 1, sRefMark);
                                    lStart = lStart + iLineLen;
                                    sBuffer = sBuffer.Remove(Convert.ToInt32(lStart) - 1, 30).Insert(Convert.ToInt32(lStart) - 1, sOperator.PadRight(30));
                                    lStart = lStart + 30;
                                    vValue = vValue.ToString();
                                    iLength = vValue.ToString().Length;
                                    sBuffer = sBuffer.Remove(Convert.ToInt32(lStart) - 1, iLength).Insert(Convert.ToInt32(lStart) - 1, vValue.ToString());
                                    lStart = lStart + iLength;
                                    sBuffer = sBuffer.Remove(Convert.ToInt32(lStart) - 1, 2).Insert(Convert.ToInt32(lStart) - 1, "\n");
                                    lStart = lStart + 1;
                                }
                            }
                        }
                    }


                    node.MoveNext();
                }

                // Get child nodes
                if (!string.IsNullOrEmpty(mrsNodeDef.Fields["ChildIDList"].Value.ToString()))
                {
                    // Children are traversed only after all of this node's records, each as a
                    // non-top set, so their "A" lines carry a parent plan ID.
                    vaChild = mrsNodeDef.Fields["ChildIDList"].Value.ToString().Split(',');
                    for (i = 0; i <= vaChild.GetUpperBound(0); i++)
                    {
                        TraversePlan(ref lStart, ref lTotalLen, ref sBuffer, vaChild[i].ToString(), false);
                    }
                }
            }
            catch (System.Exception exc)
            {
                throw new System.Exception(exc.Source + exc.Message);
            }
        }




        /// <summary>
        /// Builds a record's key by joining the values of the columns listed in its node's KeyCol
        /// definition. It returns an empty string when the record is not found.
        /// </summary>
        public string Key(string sXSetID)
        {
            ADODB.Fields fsRecord;
            string sElementName;
            string sKeyCol;
            string sKey = "";

            try
            {
                fsRecord = this.Row(sXSetID);
                if (fsRecord != null)
                {

                    // The same ID is used to look up both the record and its node ID, which then
                    // locates the node definition.
                    sElementName = GetNodeID(sXSetID);

                    mrsNodeDef.Find("NodeID=" + sElementName, 0, SearchDirectionEnum.adSearchForward, BookmarkEnum.adBookmarkFirst);

                    sKeyCol = mrsNodeDef.Fields["KeyCol"].Value.ToString();
                    if (sKeyCol == null)
                        sKeyCol = "";

                    // Values are concatenated without separators. For example, KeyCol "Code,Seq"
                    // with values "AB" and "7" gives "AB7".
                    foreach (string s in sKeyCol.Split(','))
                    {
                        sKey = sKey + fsRecord[s].Value.ToString();
                    }
                }

                return sKey;

            }
            catch (System.Exception ex)
            {
                // Any failure returns whatever part of the key was built before it, without
                // rethrowing.
                return sKey;
            }
        }


        /// <summary>
        /// Normalizes text by trimming and upper-casing it. Text shorter than 15 characters is
        /// returned as the signature itself; longer text is reduced by HashKey.
        /// </summary>
        public string GenerateSignature(string strText)
        {
            strText = strText.Trim().ToUpper();
            int textLen = strText.Length;

            string signature;

            if (textLen < 15)
            {
                signature = strText;
            }
            else
            {
                signature = HashKey(strText);
            }

            return signature;
        }

        /// <summary>
        /// Shortens text of 15 or more characters by replacing groups of characters with the
        /// character whose code is their integer average.
        /// </summary>
        private string HashKey(string strText)
        {
            int i = 0;
            int j = 0;

            int TEXT_LENGTH;
            int TEXT_MIDDLE_LENGTH;
            int numOfIteration;
            int AVE_VALUE;
            string tmpKey = "";
            char[] AryText;


            TEXT_LENGTH = strText.Length;

            // For 30 or more characters, the text is split into 14 chunks of length / 15
            // characters. For example, 45 characters give chunks of 3, and the loop averages
            // indices 0-41.
            if ((TEXT_LENGTH >= 30))
            {
                TEXT_MIDDLE_LENGTH = 0;
                numOfIteration = TEXT_LENGTH / 15;
            }
            else
            {
                // For 15-29 characters, the first 30 - length characters are kept as is, and pairs
                // are averaged from index 2 × ((30 - length) / 2). For example, length 20 keeps 10
                // characters and starts averaging at index 10.
                TEXT_MIDDLE_LENGTH = 30 - TEXT_LENGTH;
                tmpKey = strText.Substring(0, TEXT_MIDDLE_LENGTH);
                numOfIteration = 2;
                TEXT_MIDDLE_LENGTH = TEXT_MIDDLE_LENGTH / 2;
            }

            try
            {
                AryText = strText.ToCharArray();

                // Builds one averaged character for each i up to 13, from the chunk at indices i*n
                // to (i+1)*n-1, where n is numOfIteration.
                for (i = TEXT_MIDDLE_LENGTH; (i <= 13); i++)
                {
                    AVE_VALUE = 0;

                    for (j = (i * numOfIteration) + 1; (j <= (i + 1) * numOfIteration); j++)
                    {
                        // For lengths 16-28, a chunk runs past the end of the text. The
                        // IndexOutOfRangeException lands in the catch, so length 20 returns 10
                        // kept characters plus 5 pair averages.
                        AVE_VALUE = AVE_VALUE + Convert.ToInt32(AryText[j - 1]);
                    }

                    tmpKey = tmpKey + ((char)(AVE_VALUE / numOfIteration));
                }


                // j now points just past the last chunk. One more character is appended, built
                // from the remaining positions and divided by their count, length - j + 1.
                AVE_VALUE = 0;

                for (i = j; (i <= TEXT_LENGTH); i++)
                {
                    AVE_VALUE = AVE_VALUE + Convert.ToInt32(AryText[j - 1]);


                }
                tmpKey = tmpKey + ((char)(AVE_VALUE / (TEXT_LENGTH - j + 1)));

                return tmpKey;
            }
            catch(System.Exception ex)
            {
                // Returns the key built so far. For shorter texts, this is how the result is
                // produced.
                return tmpKey;

            }

        }




        private void Class_Intialize()
        {
            // Sets logging to none for this set.
            geLogging = MMain.enumLog.elogNone;
        }

        private void Class_Terminate()
        {
            // Drops this set's references to its node collections and recordsets.
            mcolReference = null;
            mrsNodeDef = null;
            mcolNode = null;
            mrsNodeHeader = null;
            mrsCU = null;
        }



        /// <summary>
        /// Writes plan text for the records reached through each row's XLinkNodePath in
        /// rsXSETSXLINK. Each record is written once per link, with the same line layout as
        /// CreateCopyExecutionPlan.
        /// </summary>
        public string CreateExecutionPlan(ADODB.Recordset rsXSETSXLINK)
        {
            string sBuffer = "";
            long lStart = 0;

            try
            {
                bool temp;
                // Prevent view configuration
                temp = mbVirtualView;
                mbVirtualView = false;

                long iSentry;
                object[] vRootIDArray;

                CXLink clsNewXLink;

                vRootIDArray = msRootID.Split(',');

                iSentry = 1;

                // The recordset is rewound first, so every row is used whatever the caller's
                // cursor position.
                rsXSETSXLINK.MoveFirst();

                while (!rsXSETSXLINK.EOF)
                {
                    // A read-only link is opened for each path. The null arguments leave its field
                    // definition, reshape, XMarks, filter and multi-root options unset.
                    clsNewXLink = CreateXlink(rsXSETSXLINK.Fields["XLinkNodePath"].Value.ToString(), null, null, true, null, null, null, null, null);

                    // iSentry and lStart are crossed into TraverseXLink's position and
                    // padded-length parameters, as in CreateCopyExecutionPlan.
                    TraverseXLink(ref iSentry, ref lStart, ref sBuffer, ref clsNewXLink, true);

                    rsXSETSXLINK.MoveNext();
                }

                string sResult;
                sResult = sBuffer.Trim();

                mbVirtualView = temp;
                return sResult;
            }
            catch (System.Exception exc)
            {
                throw new System.Exception(exc.Source + exc.Message);
            }
        }




        /// <summary>
        /// Writes "A" and "U" lines for every set record referenced by the link's XMarks, in row
        /// and column order. A local in-memory recordset remembers which XSetIDs have already been
        /// written.
        /// </summary>
        private void TraverseXLink(ref long lStart, ref long lTotalLen, ref string sBuffer, ref CXLink clsxview, bool bTopSet)
        {
            try
            {
                var rs = new Recordset();
                object tempRef3 = Type.Missing;
                rs.Fields.Append("XSETID", DataTypeEnum.adInteger, 0, FieldAttributeEnum.adFldUpdatable, tempRef3);

                object tempRef4 = Type.Missing;
                object tempRef5 = Type.Missing;
                // With no source or connection, this opens as a disconnected recordset that lives
                // only for this call.
                rs.Open(tempRef4, tempRef5, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, 0);

                Fields fsRecord;
                string sElementName, sRefMark;
                long lLinePosit;
                int iLineLen;
                string sOperator, sParentSetCol;
                int i, j;
                string sPadding;
                object vValue;
                long lXMark;
                int iNumFields;
                object[] vaXMarks;


                if (clsxview.RecordCount() > 0)
                {
                    clsxview.MoveFirst();

                    iNumFields = clsxview.XViewFieldCount;
                    vaXMarks = new object[iNumFields + 1];

                    while (!clsxview.EOF())
                    {

                        for (j = 0; j <= iNumFields - 1; j++)
                        {

                            // Empty XMarks mean no record sits behind that column in this row, so
                            // they are skipped.
                            if (!string.IsNullOrEmpty(clsxview.XMarks(j)))
                            {

                                // int.Parse throws on non-numeric text, which aborts the whole
                                // plan.
                                lXMark = int.Parse((clsxview.XMarks(j)));

                                // A pending row is added before the duplicate check. Its bookmark
                                // is saved below so the check can return to it.
                                rs.AddNew(missingArgument, missingArgument);

                                mrsNodeDef.Find("NodeId=" + NodeID(lXMark.ToString()), 0, SearchDirectionEnum.adSearchForward, BookmarkEnum.adBookmarkFirst);
                                sElementName = mrsNodeDef.Fields["NodeName"].Value.ToString();

                                // Unlike TraversePlan, these list checks lowercase both sides, so
                                // names match case-insensitively. Nodes in NODE_HOLDER_LIST take
                                // their parent reference from VRefXSETID.
                                if (msRefXSetIDList.ToLower().Contains("," + sElementName.ToLower() + ","))
                                {
                                    sParentSetCol = "refXSetID";
                                }
                                else
                                {
                                    if (NODE_HOLDER_LIST.ToLower().Contains("," + sElementName.ToLower() + ","))
                                    {
                                        sParentSetCol = "VRefXSETID";
                                    }
                                    else
                                    {
                                        sParentSetCol = "ParentXSetID";
                                    }


                                }
                                // Check recordset for xsetid before adding

                                var vBKMark = rs.Bookmark;
                                // Searches from the first row for this XSetID. EOF means it has
                                // not been written yet in this link.
                                rs.MoveFirst();
                                rs.Find("xsetid=" + lXMark.ToString(), 0, SearchDirectionEnum.adSearchForward, BookmarkEnum.adBookmarkFirst);

                                if (rs.EOF)
                                {
                                    // Returns to the pending row and stamps it, so a later column
                                    // or row with the same XSetID finds it and is skipped.
                                    rs.Bookmark = vBKMark;
                                    rs.Fields["XSETID"].Value = lXMark;
                                    // Gets the full set record behind column j of the current link
                                    // row.
                                    fsRecord = clsxview.XSetRow(j);


                                    if ((lStart > (lTotalLen - 5000)))
                                    {
                                        lTotalLen = lTotalLen + 5000;
                                        sPadding = new string(' ', 5000);
                                        sBuffer = sBuffer + sPadding;
                                    }

                                    lLinePosit = lStart;

                                    sBuffer = sBuffer.Remove(Convert.ToInt32(lStart) - 1, 1).Insert(
                                        Convert.ToInt32(lStart) - 1, "A");
                                    lStart = lStart + 1;
                                    sBuffer = sBuffer.Remove(Convert.ToInt32(lStart) - 1, 10).Insert(
                                        Convert.ToInt32(lStart) - 1, fsRecord[0].Value.ToString().PadLeft(9) + "#");
                                    lStart = lStart + 10;

                                    // Only columns after the second get a parent plan ID. Records
                                    // from columns 0 and 1 get blank parent columns, so Execute
                                    // adds them at top level.
                                    if (j > 1)
                                    {
                                        sBuffer = sBuffer.Remove(Convert.ToInt32(lStart) - 1, 10).Insert(
                                            Convert.ToInt32(lStart) - 1, fsRecord[sParentSetCol].Value.ToString().PadLeft(9) + "#");

                                    }

                                    lStart = lStart + 15;
                                    sBuffer = sBuffer.Remove(Convert.ToInt32(lStart) - 1, 2).Insert(
                                        Convert.ToInt32(lStart) - 1, "\n");
                                    lStart = lStart + 1;

                                    // As in TraversePlan, this gives a 24-character prefix that
                                    // becomes each "U" line.
                                    iLineLen = Convert.ToInt32(lStart - lLinePosit - 3);
                                    sRefMark = sBuffer.Substring(Convert.ToInt32(lLinePosit) - 1, iLineLen);
                                    sRefMark = sRefMark.Remove(0, 1).Insert(0, "U");

                                    for (i = 1; i <= fsRecord.Count - 1; i++)
                                    {
                                        if (!string.IsNullOrEmpty(fsRecord[i].Value.ToString()))
                                        {
                                            sOperator = fsRecord[i].Name;

                                            // Compared in upper case, so any casing of
                                            // ParentXSETID is excluded.
                                            if (!sOperator.ToUpper().Equals("PARENTXSETID"))
                                            {
                                                if (fsRecord[i].Type != DataTypeEnum.adChapter)
                                                {
                                                    vValue = fsRecord[i].Value;

                                                    if (string.IsNullOrEmpty(vValue.ToString()))
                                                    {
                                                        vValue = "null";
                                                    }

                                                    if (sOperator.Equals("RefXSETID") || sOperator.Equals("IdXSETID") || sOperator.Equals("IdRefXSETID") || sOperator.Equals("VRefXSETID") || sOperator.Equals("ChildXSETID") || sOperator.Equals("PKGRefXSETID"))
                                                    {
                                                        // Special case for all NULL values
                                                        if (!vValue.Equals("null"))
                                                        {
                                                            vValue = vValue.ToString() + "#";
                                                        }

                                                    }

                                                    // The padding is checked again for every field, so a
                                                    // record with many long values cannot outrun the
                                                    // buffer.
                                                    if ((lStart > (lTotalLen - 5000)))
                                                    {
                                                        lTotalLen = lTotalLen + 5000;
                                                        sPadding = new string(' ', 5000);
                                                        sBuffer = sBuffer + sPadding;
                                                    }


                                                    sBuffer = sBuffer.Remove(Convert.ToInt32(lStart) - 1, iLineLen).Insert(
                                                        Convert.ToInt32(lStart) - 1, sRefMark);
                                                    lStart = lStart + iLineLen;
                                                    sBuffer = sBuffer.Remove(Convert.ToInt32(lStart) - 1, 30).Insert(
                                                        Convert.ToInt32(lStart) - 1, sOperator.PadRight(30));
                                                    lStart = lStart + 30;
                                                    vValue = vValue.ToString();
                                                    int iValue = vValue.ToString().Length;
                                                    sBuffer = sBuffer.Remove(Convert.ToInt32(lStart) - 1, iValue).Insert(
                                                        Convert.ToInt32(lStart) - 1, vValue.ToString());
                                                    lStart = lStart + iValue;
                                                    sBuffer = sBuffer.Remove(Convert.ToInt32(lStart) - 1, 2).Insert(
                                                        Convert.ToInt32(lStart) - 1, "\n");
                                                    lStart = lStart + 1;
                                                }
                                            }
                                        }
                                    }

                                }
                            }

                        }


                        for (i = 0; i <= iNumFields - 1; i++)
                        {
                            vaXMarks[i] = clsxview.XMarks(i);
                        }

                        clsxview.MoveNext();

                    }
                }

                // The dedupe recordset is closed when the link has been fully walked, so XSetIDs
                // are tracked per link, not across links.
                rs.Close();
                rs = null;

                return;
            }
            catch (System.Exception ex)
            {
                throw new System.Exception(ex.Source + ex.Message);
            }
        }

        /// <summary>
        /// Creates the legacy interop set and loads it with this set's recordsets, collections and
        /// header values. They are passed by ref, so Initialize can also replace any of those
        /// fields on this instance.
        /// </summary>
        public SISXSet.CXSet getLegacyXSet()
        {
            SISXSet.CXSet legacyXSetInterop = new SISXSet.CXSetClass();

            //Populate Legacy XSet
            legacyXSetInterop.Initialize(ref mcolNode, ref mrsNodeDef, ref mrsNodeHeader, ref mrsCU, ref msSourceType, ref mdtXSetDateTime, ref msControllingState, ref msLOB,
                ref msLOBType, ref msCompanyID, ref msNAICCode, ref mlCurrentID, ref mdtTransDTS, ref msTransStatus, ref mlDatabaseKey, ref mbtXSetVersion,
                ref msRootID, ref msRootChapter, ref msRootVID, ref msRootVChapter, ref msRootCUID, ref msRootCUChapter, ref msIDRefIndexKey, ref mbCUFlag, ref mcolCUID, ref mcolCUName);

            return legacyXSetInterop;
        }



    }
}
