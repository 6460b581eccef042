/*
 * Copies data from an XSet object graph into an AL3 node tree. The copy is driven by a mapping
 * recordset (rsConfig) whose rows are grouped by GroupID: the first row of a group carries the
 * RelationString used to open an XLink, and each following row maps an XsetPath at a RowRelation
 * level to the AL3 field named by the group code plus Seq. ProcessSingleGroup and ProcessXLink (or
 * ProcessXLinks for repeating groups) do the generic mapping, while the Process routines named
 * after group codes hard-code the field layouts for coverages, questions, states and similar
 * groups. State is shared through static fields (logging level, prefix) and through the passed-in
 * CQueue, whose XLink, XSetID and AL3ID carry the current link and node keys between calls. Rows
 * with Remarks or CompanyUnique children go through ProcessLinks, which records each XSETID in a
 * collection so those children are emitted at most once per collection, and most methods either
 * swallow errors or log only SqlException through LogErrors.
 */
using System;
using System.Collections.Generic;
using ZENNEZO;
using TalleVo;
using MelnoZa;
using ADODB;
using VBA;
using System.Data.SqlClient;
using System.IO;
using System.Reflection;
using System.Linq;


namespace GalbeNia
{
    /// <summary>
    /// The mapping work is done by instance methods, while configuration lives in static fields, so
    /// every MMain instance shares one logging level and one prefix. No constructor or instance
    /// field is declared, so an instance carries no state of its own between calls.
    /// </summary>
    public class MMain
    {
        #region Enums
        /// <summary>
        /// Read by LogErrors and DumpNode, where elogLogErrors and elogLogAll both turn on the same
        /// file writes. elogNone, the value an unset static holds, writes nothing.
        /// </summary>
        public enum enumLog
        {
            elogNone = 0,
            elogLogErrors = 1,
            elogLogAll = 2
        }
        public enum enumXSETAddUpdate
        {
            xsReset = -1,
            xsAdded = 1,
            xsUpdate = 2
        }
        #endregion

        #region Constants
        /// <summary>
        /// Column names in the mapping recordset. GroupID selects a group, RelationString on a
        /// group's first row opens the XLink, Seq forms the AL3 field suffix, XsetPath names the
        /// source field and RowRelation gives the level passed to GetXSetField. RS_XSET_ID is also
        /// used as the field name read back from XLink rows.
        /// </summary>
        public const string RS_GROUP_NAME = "GroupID";
        public const string RS_RELATION_STRING = "RelationString";
        public const string RS_SEQ = "Seq";
        public const string RS_XSET_ID = "XSetID";
        public const string RS_XSET_FIELD = "XsetPath";
        public const string RS_XSET_LEVEL = "RowRelation";
        #endregion

        #region Class Wide Varibles
        /// <summary>
        /// Shared by all instances. The two log methods write to disk only when this is
        /// elogLogErrors or elogLogAll.
        /// </summary>
        public static enumLog geLogging;
        /// <summary>
        /// Prepended to node names such as PolicyInfo and DriverInfo. If it is left null, the
        /// concatenation yields the bare node name, because C# treats a null string operand as
        /// empty.
        /// </summary>
        public static string gsCommlPrefix;
        #endregion

        #region Result of Last Execution
        public static enumXSETAddUpdate meXSETResult;
        public const string NODE_HOLDER_LIST = ",additionalinterest,coverage,questionanswer,form,nameinfo,";
        #endregion
        #region Misc Functions
        /// <summary>
        /// Returns vDefault in place of a null vValue, or of one that is the empty-string literal.
        /// Any other value is returned unchanged.
        /// </summary>
        public static object ConvertNull(object vValue, object vDefault)
        {
            if (vValue == "" || vValue == null)
            {
                return vDefault;
            }
            else
            {
                return vValue;
            }
        }
        /// <summary>
        /// Points rsConfig at the mapping rows of one AL3 group and reports whether that group has
        /// anything to map. The filter always tests GroupID and, when sConfigFilter is non-empty,
        /// ANDs it in: node 5BPI with filter XOR='A' gives (GroupID='5BPI') AND (XOR='A'). rsConfig
        /// is one shared recordset, so every later read by the caller sees this filter until some
        /// method changes it.
        /// </summary>
        private bool FilterConfigFile(ref Recordset rsConfig, string sNodeName, string sConfigFilter)
        {
            try
            {
                string sFilter;
                // Execute filter to just get the mapping records for the node we are using.
                if (sConfigFilter != "")
                {
                    sFilter = "(GroupID='" + sNodeName + "') AND (" + sConfigFilter + ")";
                }
                else
                {
                    sFilter = "(GroupID='" + sNodeName + "')";
                }
                // In ADO, assigning Filter repositions the cursor on the first visible row. When
                // the text already matches, the assignment is skipped and the cursor keeps its
                // position unless the MoveFirst below runs.
                if (rsConfig.Filter.ToString() != sFilter)
                {
                    rsConfig.Filter = sFilter;
                }
                // With two or more rows the cursor is rewound to the first one. Callers read that
                // row as the header holding RelationString and then step past it with MoveNext.
                if (rsConfig.RecordCount > 1)
                {
                    rsConfig.MoveFirst();
                }
                // A group with a single row therefore reports false and is treated as having no
                // mappings. Any exception, such as one from a malformed sConfigFilter, is also
                // reported as false.
                return (rsConfig.RecordCount > 1);
            }
            catch (Exception)
            {
                return false;
            }
        }
        /// <summary>
        /// Builds a fixed-width name string from a name row, choosing the layout by the upper-cased
        /// first letter of nametcd. Widths come from String.Format alignment, which pads on the
        /// right to the given width but never truncates, so a longer value pushes every later
        /// column along. Returns null when a needed field is missing or its value cannot be read.
        /// </summary>
        private object FormatName(Fields oFields)
        {
            try
            {
                object retvalue;
                // Stays "0" when nametcd is null or empty, which matches no case and selects the
                // default C layout. A DBNull value also converts to an empty string, so it takes
                // the same path.
                string whichlength = "0";
                if (!((oFields["nametcd"].Value == null) || (oFields["nametcd"].Value.ToString() == "")))
                {
                    whichlength = oFields["nametcd"].Value.ToString().Substring(0, 1).ToUpper();
                }

                switch (whichlength)
                {
                    case "P":
                        // P layout: P plus eight spaces, then the first name in 16 columns, the
                        // middle name in 11 and the last name in 20. When no value overflows, the
                        // suffix starts at column 57; the suffix is trimmed but not padded.
                        retvalue = "P        " + String.Format("{0,-16}", oFields["fname"].Value) + String.Format("{0,-11}", oFields["mname"].Value) + String.Format("{0,-20}", oFields["lname"].Value) + oFields["namesuffix"].Value.ToString().Trim();
                        break;
                    case "F":
                        // F layout: F, then the name prefix padded to at least one column, the
                        // first name in 27 and the last name in 20. An empty prefix still takes
                        // one space, so the first name starts at column 3.
                        retvalue = "F" + String.Format("{0,-1}", oFields["nameprefix"].Value) + String.Format("{0,-27}", oFields["fname"].Value) + String.Format("{0,-20}", oFields["lname"].Value) + oFields["namesuffix"].Value.ToString().Trim();
                        break;
                    case "G":
                        // G layout: G, the first name in 30 columns, then the trimmed last name
                        // with no padding.
                        retvalue = "G" + String.Format("{0,-30}", oFields["fname"].Value) + oFields["lname"].Value.ToString().Trim();
                        break;
                    case "D":
                        // D layout has no leading letter: it holds only the first name, padded to
                        // 60 columns.
                        retvalue = String.Format("{0,-60}", oFields["fname"].Value);
                        break;
                    default:
                        // Default layout, taken for the "0" marker and for any unlisted letter: C,
                        // the first name in 52 columns, then indexname as stored and untrimmed.
                        retvalue = "C" + String.Format("{0,-52}", oFields["fname"].Value) + oFields["indexname"].Value.ToString();
                        break;
                }
                return retvalue;
            }
            catch (Exception)
            {
                // Callers hand this null straight to ValueSet as the field value.
                return null;
            }
        }



        #endregion

        #region Standard AL3 out Functions
        /// <summary>
        /// Returns the XSETID of the PolicyInfo row, adding a row when the node exists but is
        /// empty. The node name is gsCommlPrefix plus PolicyInfo, and when Node returns null no row
        /// is added and the result is 0. A new row is added through an XLink whose relation string
        /// has the form :&lt;prefix&gt;policyinfo::0; its LinkInd is set to 1 and its XSETID is
        /// read back at level 1.
        /// </summary>
        public static int GetPolicyXSETID(CXSet objXSet)
        {
            Recordset oRs;
            int xsetid = 0;

            // 1. Get the PolicyInfo node
            oRs = objXSet.Node(MMain.gsCommlPrefix + "PolicyInfo", null);
            if (oRs != null)
            {
                // Both EOF and BOF being true is ADO's test for an empty recordset. Otherwise the
                // cursor is rewound so the first PolicyInfo row supplies the id, even if an
                // earlier caller left the cursor elsewhere.
                if (!(oRs.EOF && oRs.BOF))
                {
                    oRs.MoveFirst();
                    // We have the PolicyInfo, use the XSETID from it.
                    xsetid = System.Convert.ToInt32(oRs.Fields["XSETID"].Value);
                }
                else
                {
                    // We dont have PolicyInfo, create it and save it.
                    CXLink oLinkPolicy;
                    // This method catches nothing. An id that cannot convert to an integer, or a
                    // failure in creating the link, raises an exception to the caller.
                    oLinkPolicy = objXSet.CreateXlink(":" + MMain.gsCommlPrefix + "policyinfo::0", "", "", "", "", "", "", "", "");
                    oLinkPolicy.AddNew("");
                    oLinkPolicy.SetXSetField("linkind", 1, 0);
                    // Update data object
                    xsetid = System.Convert.ToInt32(oLinkPolicy.GetXSetField(RS_XSET_ID, 1));
                    // Dispose of object just created
                    oLinkPolicy = null;
                }
            }
            return xsetid;
        }

        /// <summary>
        /// Maps one non-repeating AL3 group. It opens an XLink from the group's RelationString,
        /// unless bNoXLinkLoading keeps the link already in clsQueue, and for each mapping row it
        /// reads a value from the link and writes it to the node that was LastNodeKey at entry.
        /// Field names are the node code plus the row's Seq, so Seq 13 on 6WAS addresses 6WAS13.
        /// Every exception, including the empty-RelationString one raised below, is caught and
        /// dropped, so a failure leaves the node partly filled.
        /// </summary>
        public void ProcessXLink(string sLinkRootXMark, string sLinkParentXMark, string sLinkFilter,
                                    string sConfigFilter, ref Recordset rsConfig, ref CXSet clsXSet,
                                    ref AL3 clsAL3, ref CQueue clsQueue, bool bNoXLinkLoading,
                                    ref Collection colLinks, string sParentKey, string sLevel,
                                    string sAL3Node, bool bRepeating, ref CCodeList oCodeList)
        {
            string sAL3Key = "";

            try
            {
                if (bRepeating == true)
                {
                    // Repeating groups take the same arguments down the multi-row path and return
                    // at once. Anything other than SqlException thrown there lands in this
                    // method's catch-all.
                    ProcessXLinks(sLinkRootXMark, sLinkParentXMark, sLinkFilter, sConfigFilter, ref rsConfig, ref clsXSet,
                                    ref clsAL3, ref clsQueue, bNoXLinkLoading, ref colLinks, sParentKey, sLevel,
                                    sAL3Node, bRepeating, ref oCodeList);
                    return;
                }

                // Captured before any mapping, so every ValueSet below targets the node the caller
                // created last; nothing in this path adds nodes.
                sAL3Key = clsAL3.LastNodeKey;
                if (FilterConfigFile(ref rsConfig, sAL3Node, sConfigFilter))
                {
                    // With bNoXLinkLoading set, the link already in clsQueue is read from its
                    // current row. If that link is null, nothing is mapped.
                    if (!bNoXLinkLoading)
                    {
                        // A null RelationString raises an exception that the outer handler
                        // swallows, so the group is skipped without any trace.
                        if (rsConfig.Fields[RS_RELATION_STRING].Value == null)
                        {
                            throw new Exception("SISXSettoAL3, Empty Relationstring.");
                        }
                        // A failure to create the link is ignored, which leaves clsQueue.XLink
                        // holding whatever link it held before this call.
                        try
                        {
                            // create the XLink recordset
                            clsQueue.XLink = clsXSet.CreateXlink(rsConfig.Fields[RS_RELATION_STRING].Value.ToString(),
                                 null, null, false, sLinkParentXMark, sLinkRootXMark, sLinkFilter, null, null);
                        }
                        catch { }
                    }
                    //move to next record
                    rsConfig.MoveNext();
                    // The MoveNext just above steps off the header row, so the loop below starts
                    // at the first field mapping. A null link maps nothing and leaves AL3ID alone,
                    // while an empty link blanks AL3ID in the else branch.
                    if (clsQueue.XLink != null)
                    {
                        // XSetID is taken from level 1 of the current link row with an (int) cast.
                        // That cast needs the boxed value to be an Int32; anything else throws
                        // into the catch-all.
                        if (!clsQueue.XLink.EOF())
                        {
                            // Make sure our base queue has the correct XSetID
                            clsQueue.XSetID = (int)clsQueue.XLink.GetXSetField(RS_XSET_ID, 1);
                            // for each field in config recordset defined for this node we need to take the field
                            // get the value from the xsetnet xlink object and store on al3
                            string sLinkInd;
                            string sXSETID;
                            string sXsetValue;
                            object vXSetValue;

                            // One pass over the group's remaining mapping rows. Each row takes
                            // exactly one of three branches, chosen by upper-casing XsetPath: an
                            // ordinary field path, the %ROWPRESENCE flag or the %NAMEFORMAT name
                            // builder.
                            while (!(rsConfig.EOF))
                            {
                                // Get SIS Code and clean it up
                                sXsetValue = rsConfig.Fields["SISCdName"].Value.ToString().Trim();
                                // Get data from XLink if it is defined and assigned on AL3 according to definition
                                vXSetValue = "";

                                if ((rsConfig.Fields["XSetPath"].Value.ToString().ToUpper() != "%NAMEFORMAT") && (rsConfig.Fields["XSetPath"].Value.ToString().ToUpper() != "%ROWPRESENCE"))
                                {
                                    // A RowRelation above zero selects that level of the link, and
                                    // a read failure there leaves the value empty so the field is
                                    // skipped. A null, empty or non-positive RowRelation reads
                                    // level 0 with no inner guard, so a failure there ends the
                                    // whole group.
                                    if (((rsConfig.Fields[RS_XSET_LEVEL].Value != null) && (rsConfig.Fields[RS_XSET_LEVEL].Value.ToString() != "")) && Convert.ToInt32(rsConfig.Fields[RS_XSET_LEVEL].Value) > 0)
                                    {
                                        // this needs to be in a try catch as there us a posibility that the column is not in the linked xset row, no way of knwoing in advance unfortunatly
                                        try
                                        {
                                            vXSetValue = clsQueue.XLink.GetXSetField(rsConfig.Fields["XSetPath"].Value.ToString(), Convert.ToInt32(rsConfig.Fields[RS_XSET_LEVEL].Value));
                                        }
                                        catch { };
                                    } else
                                    {
                                        vXSetValue = clsQueue.XLink.GetXSetField(rsConfig.Fields["XSetPath"].Value.ToString(), 0);
                                    }
                                    // Empty values are never written, so a field absent from the
                                    // XSet leaves that AL3 field untouched.
                                    if (vXSetValue.ToString() != "")
                                    {
                                        if (sXsetValue == "")
                                        {
                                            // Without a SISCdName, the XSet value is written as
                                            // read.
                                            clsAL3.ValueSet(sAL3Key, sAL3Node + rsConfig.Fields[RS_SEQ].Value.ToString(), vXSetValue);
                                        }
                                        else
                                        {
                                            // If this is required then do it.

                                            object n = oCodeList.GetSISCode(clsXSet.LOBFilter, sXsetValue, vXSetValue.ToString(),
                                                        CCodeList.enumCodeType.CODE, CCodeList.enumCodeType.SISCODE, CCodeList.enumDescription.SHORT);
                                            // The code list named by SISCdName is queried for the
                                            // set's LOBFilter. A non-empty result replaces the
                                            // value and an empty one keeps the raw value.
                                            // GetSISCode has no inner try here, so an exception
                                            // from it ends the group.
                                            if (n.ToString() != "")
                                            {
                                                vXSetValue = n;
                                            }
                                            clsAL3.ValueSet(sAL3Key, sAL3Node + rsConfig.Fields[RS_SEQ].Value.ToString(), vXSetValue);
                                        }
                                    }
                                }
                                else if (rsConfig.Fields["XSetPath"].Value.ToString().ToUpper().Equals("%ROWPRESENCE"))
                                {
                                    // %ROWPRESENCE writes Y when the row at RowRelation has an
                                    // XSETID and writes nothing otherwise; it never writes N.
                                    vXSetValue = clsQueue.XLink.GetXSetField("XSETID", Convert.ToInt32(rsConfig.Fields[RS_XSET_LEVEL].Value));
                                    if (vXSetValue.ToString() != "")
                                    {
                                        vXSetValue = "Y";
                                        clsAL3.ValueSet(sAL3Key, sAL3Node + rsConfig.Fields[RS_SEQ].Value.ToString(), vXSetValue);
                                    }
                                }
                                else if (rsConfig.Fields["XSetPath"].Value.ToString().ToUpper().Equals("%NAMEFORMAT"))
                                {
                                    // %NAMEFORMAT passes the whole XSet row at RowRelation to
                                    // FormatName. Nothing is written when there is no row at that
                                    // level.
                                    if (clsQueue.XLink.XSetRow(Convert.ToInt32(rsConfig.Fields[RS_XSET_LEVEL].Value)) != null)
                                    {
                                        clsAL3.ValueSet(sAL3Key, sAL3Node + rsConfig.Fields[RS_SEQ].Value.ToString(), FormatName(clsQueue.XLink.XSetRow(Convert.ToInt32(rsConfig.Fields[RS_XSET_LEVEL].Value))));
                                    }
                                }
                                rsConfig.MoveNext();
                            }

                            // Do some special conversions here
                            if (sAL3Node == "6WAS")
                            {
                                // 6WAS takes one extra field. The link's level-1 RefXSetID selects
                                // a Watercraft row, and that row's CompanyBoatNo is written to
                                // 6WAS13 after the config mappings have run.
                                if (clsXSet.Node("Watercraft", "XSETID=" + clsQueue.XLink.GetXSetField("RefXSetID", 1)).RecordCount > 0)
                                {
                                    clsAL3.ValueSet(sAL3Key, "6WAS13", clsXSet.Node("Watercraft", "XSETID=" + clsQueue.XLink.GetXSetField("RefXSetID", 1)).Fields["CompanyBoatNo"].Value);
                                }
                            }
                            // Handle all recursive nodes (we need this cause we have to send formaction)
                            switch (sAL3Node)
                            {
                                // These four groups skip the child search. Every other group looks
                                // for both Remarks and CompanyUnique children under the link's
                                // level-1 XSETID.
                                case "5LHG":
                                case "APGN":
                                case "APTV":
                                case "APTA":
                                    break;
                                default:
                                    // Get the linkind and xsetid just loaded
                                    sLinkInd = clsQueue.XLink.GetXSetField("LinkInd", 1).ToString();
                                    sXSETID = clsQueue.XLink.GetXSetField(RS_XSET_ID, 1).ToString();
                                    // Even though some of these dont have to be real XSet nodes we concider everything a node here
                                    if (clsXSet.ChildRow(sXSETID, "Remarks", 0) != null)
                                    {
                                        // Both child checks call ProcessLinks with the same
                                        // XSETID. If the AL3 node is not blank, the first call
                                        // records the id in colLinks and emits remarks and
                                        // company-unique rows together, so the second call finds
                                        // the id and does nothing.
                                        ProcessLinks(sAL3Key, sLevel, sAL3Node, sXSETID, rsConfig, clsXSet, clsAL3, ref clsQueue, ref colLinks);
                                    }
                                    if (clsXSet.ChildRow(sXSETID, "CompanyUnique", 0) != null)
                                    {
                                        ProcessLinks(sAL3Key, sLevel, sAL3Node, sXSETID, rsConfig, clsXSet, clsAL3, ref clsQueue, ref colLinks);
                                    }
                                    break;
                            }
                        }
                        else
                        {
                            // Ten spaces is the blank AL3ID. ProcessSingleGroup's 5ISI check
                            // treats an AL3ID that trims to empty as unset.
                            clsQueue.AL3ID = "          ";
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Repeating counterpart of ProcessXLink: it walks every row of the XLink and writes each
        /// one into its own AL3 node. The first row uses the caller's last node, and each later row
        /// gets a sibling added under sParentKey with AddNew(sLevel + sAL3Node). The filter on
        /// rsConfig is saved and restored around ProcessLinks, because that call can re-filter the
        /// same recordset to group 5RMK. Only SqlException is logged here; other exceptions travel
        /// back to ProcessXLink's catch-all.
        /// </summary>
        private void ProcessXLinks(string sLinkRootXMark, string sLinkParentXMark, string sLinkFilter,
                                    string sConfigFilter, ref Recordset rsConfig, ref CXSet clsXSet,
                                    ref AL3 clsAL3, ref CQueue clsQueue, bool bNoXLinkLoading,
                                    ref Collection colLinks, string sParentKey, string sLevel,
                                    string sAL3Node, bool bRepeating, ref CCodeList oCodeList)
        {
            // Key of the node being filled. It starts at the caller's last node and is replaced
            // after each link row with the key of the newly added sibling.
            string sAL3Key = clsAL3.LastNodeKey;
            try
            {
                if (FilterConfigFile(ref rsConfig, sAL3Node, sConfigFilter))
                {
                    string sLinkInd;
                    string sXSETID;
                    string sXsetValue;
                    object vXSetValue;

                    // The null-RelationString check applies to every group, 6COM included, even
                    // though 6COM builds its own relation string below.
                    if (bNoXLinkLoading == false)
                    {
                        if (rsConfig.Fields[RS_RELATION_STRING].Value == null)
                        {
                            throw new Exception("SISXSettoAL3, Empty Relationstring.");
                        }
                        string sRelationString;

                        // 6COM builds its relation string from sLinkFilter, so a filter X gives
                        // :Communication:X:0, and it passes no separate filter. All other groups
                        // use the row's RelationString and pass sLinkFilter separately.
                        if (sAL3Node == "6COM")
                        {
                            sRelationString = ":Communication:" + sLinkFilter + ":0";
                            clsQueue.XLink = clsXSet.CreateXlink(sRelationString, null, null, true, sLinkParentXMark, sLinkRootXMark, null, null, null);
                        }
                        else
                        {
                            sRelationString = rsConfig.Fields[RS_RELATION_STRING].Value.ToString();
                            clsQueue.XLink = clsXSet.CreateXlink(sRelationString, null, null, false, sLinkParentXMark, sLinkRootXMark, sLinkFilter, null, null);
                        }
                    }

                    // Steps off the header row for the first link row only.
                    rsConfig.MoveNext();
                    if (clsQueue.XLink != null)
                    {
                        if (!clsQueue.XLink.EOF())
                        {
                            // for each field in config recordset defined for this node we need to take the field
                            // get the value from the xsetnet xlink object and store on al3

                            clsQueue.XLink.MoveFirst();
                            // Each iteration handles one link row. clsQueue.XSetID is refreshed
                            // from the row's level-1 id, so after each row it names the row just
                            // written.
                            while (!clsQueue.XLink.EOF())
                            {
                                int xsetid = 0;
                                // TryParse leaves xsetid at 0 when the id is empty or not numeric,
                                // so unlike ProcessXLink a bad id does not abort the loop.
                                int.TryParse(clsQueue.XLink.GetXSetField(RS_XSET_ID, 1).ToString(), out xsetid);
                                clsQueue.XSetID = xsetid;

                                while (!(rsConfig.EOF))
                                {
                                    // Get SIS Code and clean it up
                                    sXsetValue = ((rsConfig.Fields["SISCdName"].Value.ToString() ?? "").Trim());

                                    // Every branch requires a non-empty RowRelation, so a mapping
                                    // row without one is skipped entirely. Ordinary paths are read
                                    // with no inner try, unlike ProcessXLink, so a missing column
                                    // makes an exception leave this method.
                                    if ((rsConfig.Fields["XSetPath"].Value.ToString().ToUpper() != "%NAMEFORMAT") && (rsConfig.Fields["XSetPath"].Value.ToString().ToUpper() != "%ROWPRESENCE") && (!String.IsNullOrEmpty(rsConfig.Fields[RS_XSET_LEVEL].Value.ToString())))
                                    {

                                        vXSetValue = clsQueue.XLink.GetXSetField(rsConfig.Fields["XSetPath"].Value.ToString(), Convert.ToInt32(rsConfig.Fields[RS_XSET_LEVEL].Value));
                                        if (vXSetValue.ToString() != "")
                                        {
                                            if (sXsetValue == "")
                                            {
                                                clsAL3.ValueSet(sAL3Key, sAL3Node + rsConfig.Fields[RS_SEQ].Value, vXSetValue);
                                            }
                                            else
                                            {
                                                // If this is required then do it.
                                                object o = oCodeList.GetSISCode(clsXSet.LOBFilter, sXsetValue, vXSetValue.ToString(),
                                                            CCodeList.enumCodeType.CODE, CCodeList.enumCodeType.SISCODE, CCodeList.enumDescription.SHORT);
                                                // Same translation rule as ProcessXLink: a non-empty
                                                // code-list result replaces the raw value.
                                                if (o.ToString() != "")
                                                {
                                                    vXSetValue = o;
                                                }
                                                clsAL3.ValueSet(sAL3Key, sAL3Node + rsConfig.Fields[RS_SEQ].Value, vXSetValue);
                                            }
                                        }
                                    }
                                    else if ((rsConfig.Fields["XSetPath"].Value.ToString().ToUpper() == "%ROWPRESENCE") && (!String.IsNullOrEmpty(rsConfig.Fields[RS_XSET_LEVEL].Value.ToString())))
                                    {
                                        // Same presence test as ProcessXLink: an XSETID at the
                                        // RowRelation level yields Y, and otherwise nothing is
                                        // written.
                                        vXSetValue = clsQueue.XLink.GetXSetField("XSETID", Convert.ToInt32(rsConfig.Fields[RS_XSET_LEVEL].Value));
                                        if (vXSetValue.ToString() != "")
                                        {
                                            vXSetValue = "Y";
                                            clsAL3.ValueSet(sAL3Key, sAL3Node + rsConfig.Fields[RS_SEQ].Value.ToString(), vXSetValue);
                                        }
                                    }
                                    else if ((rsConfig.Fields["XSetPath"].Value.ToString().ToUpper() == "%NAMEFORMAT") && (!String.IsNullOrEmpty(rsConfig.Fields[RS_XSET_LEVEL].Value.ToString())))
                                    {
                                        // Same name-building rule as ProcessXLink, applied to the
                                        // current link row.
                                        if (clsQueue.XLink.XSetRow(Convert.ToInt32(rsConfig.Fields[RS_XSET_LEVEL].Value)) != null)
                                        {
                                            clsAL3.ValueSet(sAL3Key, sAL3Node + rsConfig.Fields[RS_SEQ].Value.ToString(), FormatName(clsQueue.XLink.XSetRow(Convert.ToInt32(rsConfig.Fields[RS_XSET_LEVEL].Value))));
                                        }
                                    }
                                    rsConfig.MoveNext();
                                }

                                // this filter is to hold the existing filter
                                string s_holdfilter = rsConfig.Filter.ToString();
                                // Only 5LHG skips the child search in this repeating path, whereas
                                // ProcessXLink also skips APGN, APTV and APTA.
                                if (sAL3Node != "5LHG")
                                {
                                    // Get the linkind and xsetid just loaded
                                    sLinkInd = clsQueue.XLink.GetXSetField("LinkInd", 1).ToString();
                                    sXSETID = clsQueue.XLink.GetXSetField(RS_XSET_ID, 1).ToString();
                                    // Even though some of these dont have to be real XSet nodes we concider everything a node here
                                    if (clsXSet.ChildRow(sXSETID, "Remarks", 0) != null)
                                    {
                                        ProcessLinks(sAL3Key, sLevel, sAL3Node, sXSETID, rsConfig, clsXSet, clsAL3, ref clsQueue, ref colLinks);
                                    }
                                    if (clsXSet.ChildRow(sXSETID, "CompanyUnique", 0) != null)
                                    {
                                        ProcessLinks(sAL3Key, sLevel, sAL3Node, sXSETID, rsConfig, clsXSet, clsAL3, ref clsQueue, ref colLinks);
                                    }
                                }

                                // Restores the group filter that ProcessLinks may have replaced.
                                // In ADO this assignment also moves the cursor to the first
                                // visible row.
                                rsConfig.Filter = s_holdfilter;

                                // move to the next records to get the complete set
                                clsQueue.XLink.MoveNext();
                                // A sibling node is added only when another link row follows, so
                                // no empty trailing node is created. sParentKey and sLevel must
                                // describe where the caller created the first node, since siblings
                                // are added there.
                                if (clsQueue.XLink.EOF() == false)
                                {
                                    sAL3Key = clsAL3.AddNew(sLevel + sAL3Node, sParentKey);
                                }

                                // MoveFirst puts rsConfig on the group's first row, the header, so
                                // later link rows start their mapping pass there rather than one
                                // row further on as the first pass did.
                                rsConfig.MoveFirst();
                            }

                            // Puts the link back on its final row instead of leaving it at EOF
                            // when clsQueue.XLink is handed back.
                            clsQueue.XLink.MoveLast();
                        }
                        else
                        {
                            // An empty link blanks AL3ID with the same ten-space value as
                            // ProcessXLink.
                            clsQueue.AL3ID = "          ";
                        }
                    }
                }
            }
            catch (SqlException ex)
            {
                // The group code is appended to the source so the log line shows which node
                // failed.
                LogErrors(ex.Number, ex.Message, ex.Source + ":" + sAL3Node);
            }
        }

        /// <summary>
        /// Emits the remark (5RMK) and company-unique children of one XSet row under the AL3 node
        /// sAL3Key, one level deeper than sAL3Level. colLinks is the guard: Item throws for an
        /// unknown key, and only that path does any work, so an XSETID already present causes
        /// nothing to happen. The id is recorded only when the target AL3 node is not blank, so a
        /// blank node leaves the id free for a later call. Only SqlException is logged; other
        /// errors reach the caller.
        /// </summary>
        private void ProcessLinks(string sAL3Key, string sAL3Level, string sAL3Node, string sXSetID,
                                    Recordset rsConfig, CXSet clsXSet, AL3 clsAL3, ref CQueue clsQueue, ref Collection colLinks)
        {
            string sAL3NLevel = "";
            object sURL;
            // A private queue holds the remark and company-unique links, and the caller's clsQueue
            // is not modified here.
            CQueue clsQueueLocal = new CQueue();
            try
            {
                // first check that this xsetid has not already been used
                int iTemp;
                object vTemp = sXSetID;
                try
                {

                    // Succeeds only for an id already in colLinks. The value read is not used;
                    // success just means this row was handled before.
                    iTemp = Convert.ToInt32(colLinks.Item(ref vTemp)); //success 

                }
                catch
                {
                    // All of the emission runs inside this catch block, so an exception raised
                    // here bypasses the inner handler and reaches the outer one, which handles
                    // only SqlException.
                    if (!clsAL3.IsBlank(sAL3Key))
                    {
                        // first load the XSetid to prevent duplication
                        object vAddArgument = true;
                        // The id goes into colLinks before any child is written, so a repeat call
                        // for the same row, such as the second child check in ProcessXLink, finds
                        // it and stops.
                        object vAddKey = sXSetID;
                        object vAddOptional = Missing.Value;
                        colLinks.Add(ref vAddArgument, ref vAddKey, ref vAddOptional, ref vAddOptional);

                        // Raises the level by keeping the first character and incrementing the
                        // last digit: 12 becomes 13, and a one-character level such as 2 becomes
                        // 23 because its first and last character are the same. A last digit of 9
                        // gives three characters (19 becomes 110), and a non-digit last character
                        // throws.
                        sAL3Level = sAL3Level.Substring(0, 1) + System.Convert.ToString(System.Convert.ToInt32(sAL3Level.Substring(sAL3Level.Length - 1, 1)) + 1);
                        // Balanced by RemoveLevel after the company-unique rows, so the children
                        // are added one level down.
                        clsAL3.AddLevel();

                        // look for remarks
                        if (FilterConfigFile(ref rsConfig, "5RMK", ""))
                        {
                            // Check for remarks recordset
                            if (clsXSet.NodePath(clsXSet.NodeID(sXSetID.ToString())) == "Location")
                            {
                                // For a Location row, the refxsetid filter uses the first id
                                // returned by QueryLocationRef instead of the row's own id.
                                string[] locNode = (string[])clsXSet.QueryLocationRef(sXSetID, "");
                                sURL = ":Remarks:refxsetid=" + locNode[0] + ":0";
                                clsQueueLocal.XLink = clsXSet.CreateXlink(sURL.ToString(), null, null, true, null, null, null, null, null);

                            }
                            else
                            {
                                // Other rows filter remarks on their own id, so id 42 gives
                                // :Remarks:refxsetid=42:0.
                                sURL = ":Remarks:refxsetid=" + sXSetID.ToString() + ":0";
                                clsQueueLocal.XLink = clsXSet.CreateXlink(sURL.ToString(), null, null, true, null, null, null, null, null);
                            }

                            // move to next rs
                            rsConfig.MoveNext();
                            // The 5RMK header row was stepped over just above. Each remark row
                            // gets its own 5RMK node under sAL3Key, with one ValueSet per mapping
                            // row read at level 1 of the remarks link.
                            if (!(clsQueueLocal.XLink.EOF()))
                            {
                                while (!(clsQueueLocal.XLink.EOF()))
                                {
                                    sAL3NLevel = clsAL3.AddNew(sAL3Level + "5RMK", sAL3Key);
                                    while (!(rsConfig.EOF))
                                    {
                                        clsAL3.ValueSet(sAL3NLevel, "5RMK" + rsConfig.Fields[RS_SEQ].Value, clsQueueLocal.XLink.GetXSetField(rsConfig.Fields["XSetPath"].Value.ToString(), 1));
                                        rsConfig.MoveNext();
                                    }
                                    clsQueueLocal.XLink.MoveNext();
                                    // MoveFirst followed by MoveNext rewinds to the first mapping
                                    // row after the header, so every remark sees the full mapping
                                    // list.
                                    rsConfig.MoveFirst();
                                    rsConfig.MoveNext();
                                }
                            }
                        }

                        // Now do the Company Unique Recordset
                        if (clsXSet.NodePath(clsXSet.NodeID(sXSetID.ToString())) == "Location")
                        {
                            object[] locNode = clsXSet.QueryLocationRef(sXSetID, "");
                            // Runs whether or not the 5RMK group had mappings. Company-unique rows
                            // are selected by a refXSetID filter passed apart from the relation
                            // string, with the QueryLocationRef id used again for Location rows.
                            sURL = ":CompanyUnique::0";
                            clsQueueLocal.XLink = clsXSet.CreateXlink(sURL.ToString(), null, null, false, null,
                                                                        null, "refXSetID=" + locNode[0].ToString(), null, null);

                        }
                        else
                        {
                            sURL = ":CompanyUnique::0";
                            clsQueueLocal.XLink = clsXSet.CreateXlink(sURL.ToString(), null, null, false, null,
                                                                        null, "refXSetID=" + sXSetID.ToString(), null, null);
                        }

                        int iCounter = 1;
                        string sCUData;

                        if (clsQueueLocal.XLink != null)
                        {
                            while (!clsQueueLocal.XLink.EOF())
                            {
                                // NEW VERSION IS REQUIRED TO ADD '007' BEFORE THE LENGTH SINCE THE LENGTH CAN NOW BE 106
                                sCUData = clsQueueLocal.XLink.GetXSetField("RawData", 1).ToString();
                                // Rewrites characters 4 to 6 of RawData with the record's own
                                // length in three digits. A 106-character record gets 106 there
                                // and keeps length 106, and a 95-character one gets 095; a length
                                // of 1000 or more writes four digits and makes the record one
                                // character longer.
                                sCUData = sCUData.Remove(4, 3).Insert(4, string.Format("{0:000}", sCUData.Length));

                                // Rows whose GroupName is com.SISUnique are stepped over without
                                // producing a node.
                                if (clsQueueLocal.XLink.GetXSetField("GroupName", 1).ToString() != "com.SISUnique")
                                {
                                    // Characters 10 and 11 of the record become the level and its
                                    // first four characters the group code, so the new node's type
                                    // comes from the data rather than from config. The whole
                                    // rewritten record is stored in field 7UNQ01.
                                    sAL3Level = sCUData.Substring(10, 2);
                                    sAL3NLevel = clsAL3.AddNew(sAL3Level + sCUData.Substring(0, 4), sAL3Key);
                                    clsAL3.ValueSet(sAL3NLevel, "7UNQ01", sCUData);
                                }
                                clsQueueLocal.XLink.MoveNext();
                                iCounter++;
                            }
                        }
                        clsAL3.RemoveLevel();
                    }
                    clsQueueLocal = null;
                    return;
                }
            }
            catch (SqlException ex)
            {
                LogErrors(ex.Number, ex.Message, ex.Source);
            }
        }

        /// <summary>
        /// Emits company-unique records that belong to no XSet row, selected with refXSetID=0. Each
        /// record becomes its own AL3 node, and its level, group code and parent key are all read
        /// from fixed positions of RawData. AddLevel and RemoveLevel bracket every record. Only
        /// SqlException is logged, and its handler reads GroupName from the local link to build the
        /// log source.
        /// </summary>
        public void ProcessCUCompanyUnique(Recordset rsConfig, CXSet clsXSet, AL3 clsAl3, ref CQueue clsQueue)
        {
            string sAL3Key;
            string sAL3Level;
            string sAL3NLevel;
            CQueue clsQueueLocal = new CQueue();

            try
            {
                // 1. Do the Company Unique Recordset
                clsQueueLocal.XLink = clsXSet.CreateXlink(":CompanyUnique::0", null, null, false, null,
                                                          null, "refXSetID=0", null, null);
                // A null link skips the loop.
                if (clsQueueLocal.XLink != null)
                {
                    int iCounter = 1;
                    while (!clsQueueLocal.XLink.EOF())
                    {
                        // NEW VERSION IS REQUIRED TO ADD '007' BEFORE THE LENGTH SINCE THE LENGTH CAN NOW BE 106
                        string sCUData = clsQueueLocal.XLink.GetXSetField("RawData", 1).ToString();
                        // Level, and on the next lines the parent key, are read from the record
                        // before its length is rewritten, so the positions are those of the stored
                        // record.
                        sAL3Level = sCUData.Substring(10, 2);
                        clsAl3.AddLevel();
                        // Characters 20-21, then 16-19, then 22-25 are joined: with XY at 20, ABCD
                        // at 16 and 1234 at 22 the parent key is XYABCD1234.
                        sAL3Key = sCUData.Substring(20, 2) + sCUData.Substring(16, 4) + sCUData.Substring(22, 4);
                        // Same length rewrite as in ProcessLinks: positions 4 to 6 receive the
                        // record length in three digits.
                        sCUData = sCUData.Remove(4, 3).Insert(4, string.Format("{0:000}", sCUData.Length));

                        // com.SISUnique rows still pass through AddLevel and RemoveLevel but add
                        // no node.
                        if (clsQueueLocal.XLink.GetXSetField("GroupName", 1).ToString() != "com.SISUnique")
                        {
                            sAL3NLevel = clsAl3.AddNew(sAL3Level + sCUData.Substring(0, 4), sAL3Key);
                            clsAl3.ValueSet(sAL3NLevel, "7UNQ01", sCUData);
                        }
                        clsQueueLocal.XLink.MoveNext();
                        iCounter++;

                        clsAl3.RemoveLevel();
                    }
                }
                clsQueueLocal = null;
            }
            catch (SqlException ex)
            {
                LogErrors(ex.Number, ex.Message, ex.Source + ":" + clsQueueLocal.XLink.GetXSetField("GroupName", 1));
            }
        }

        /// <summary>
        /// Builds one AL3 group node under sAL3Parent and fills it in two passes chosen by the
        /// group's two XOR values. The first pass calls ProcessXLink with sNodeID as root mark and
        /// the first XOR. The second pass opens its own link from the second XOR's RelationString,
        /// parented on sXSetIDParent or sPolicyID depending on the group. At the end clsQueue.XLink
        /// holds the second-pass link, or for 5BPI with no second-pass rows the link from the first
        /// pass. Several failures return early, leaving the node already created.
        /// </summary>
        public void ProcessSingleGroup(string sNodeID, string sPolicyID, ref CXSet clsXSet, ref AL3 clsAL3,
                                        ref Recordset rsConfig, ref CQueue clsQueue, string sAL3Parent,
                                        ref Collection colXlink, string sLevel, string sAL3Node, ref CCodeList oCodeList, ref string sXSetIDParent)
        {
            string sAL3Key;

            int p;

            string sXSetID;
            string[] sXORArray = new string[2];
            string sXsetValue;
            string sConfigFilter;
            object vXSetValue;
            object vName = 0;
            CQueue clsQueue5BPINested;
            CQueue clsQueueLocal = new CQueue();

            try
            {
                // Create the node of this recordset
                clsAL3.AL3Key = clsAL3.AddNew(sLevel + sAL3Node, sAL3Parent);
                // Key of the new node, used for every write below. The three groups listed next
                // also store it as clsQueue.AL3ID.
                sAL3Key = clsAL3.LastNodeKey;

                switch (sAL3Node)
                {
                    case "5BPI":
                    case "6PUS":
                    case "5ISI":
                        clsQueue.AL3ID = sAL3Key;
                        break;
                }


                // get the two distinct XOR's for this node.
                FilterConfigFile(ref rsConfig, sAL3Node, "");

                // Reads the XOR of the group's first two rows. An empty XOR becomes the text NULL
                // and any other value is quoted, so A gives 'A' and the later filter reads
                // XOR='A'. Fewer than two rows, or an XOR Value that is null, returns at once and
                // leaves the node empty.
                for (p = 0; p <= 1; p++)
                {
                    if (!(rsConfig.BOF && rsConfig.EOF) && rsConfig.Fields["XOR"].Value != null)
                    {

                        sXORArray[p] = String.IsNullOrEmpty(rsConfig.Fields["XOR"].Value.ToString()) ? "NULL" : "'" + rsConfig.Fields["XOR"].Value.ToString() + "'";
                        rsConfig.MoveNext();
                    }
                    else
                    {
                        return;
                    }
                }


                // The first pass re-filters the same group to the first XOR's rows. It writes into
                // the node created above because that node is LastNodeKey.
                ProcessXLink(sNodeID, "", "", "XOR=" + sXORArray[0].Trim(), ref rsConfig, ref clsXSet, ref clsAL3, ref clsQueue,
                                false, ref colXlink, "", sLevel, sAL3Node, false, ref oCodeList);

                // Hold this link for use later
                clsQueue5BPINested = clsQueue;

                // Get DriverNo for 6PVH from IdREF
                if (sAL3Node == "6PVH")
                {
                    try
                    {

                        // 6PVH field 07 gets the CompanyDrvNo of the row reached from the IDREF
                        // entry whose IdXSETID equals the XSetID left by the first pass. Any
                        // failure in this lookup ends the method before the second pass.
                        clsAL3.ValueSet(sAL3Key, sAL3Node + "07", clsXSet.Row((clsXSet.Node("IDREF", "IdXSETID=" + clsQueue.XSetID)).Fields["IdRefXSETID"].Value.ToString())["CompanyDrvNo"].Value);
                    }
                    catch
                    {
                        return;
                    }
                }

                // Execute the real XOR
                sConfigFilter = "XOR=" + sXORArray[1];
                // The second-pass filter uses sXORArray[1] untrimmed, either quoted or NULL.
                if (FilterConfigFile(ref rsConfig, sAL3Node, sConfigFilter))
                {
                    // The groups listed hang their second-pass link from sXSetIDParent, and all
                    // other groups from sPolicyID.
                    switch (sAL3Node)
                    {
                        case "6HRU":
                        case "APTR":
                        case "APTB":
                        case "6PUS":
                        case "6PVH":
                        case "6GCM":
                        case "AMME":
                        case "APTA":
                        case "APTD":
                        case "CIAI":
                        case "DFAI":
                            clsQueueLocal.XLink = clsXSet.CreateXlink(rsConfig.Fields[RS_RELATION_STRING].Value.ToString(), null, null, false, sXSetIDParent, null, null, null, null);
                            break;
                        default:
                            clsQueueLocal.XLink = clsXSet.CreateXlink(rsConfig.Fields[RS_RELATION_STRING].Value.ToString(), null, null, false, sPolicyID, null, null, null, null);
                            break;
                    }

                    // XSetID is filled from the second-pass link only when the first pass left it
                    // at 0. A failed conversion ends the method here.
                    if (clsQueue.XSetID == 0)
                    {
                        try
                        {
                            clsQueue.XSetID = System.Convert.ToInt32(clsQueueLocal.XLink.GetXSetField(RS_XSET_ID, 1));
                        }
                        catch
                        {
                            return;
                        }
                    }
                    // Shift to this subconfig and start loading it to al3
                    rsConfig.MoveNext();
                    // The MoveNext above steps off the second XOR's header row. A null or empty
                    // link falls to the else branches, which blank AL3ID except for 5BPI, 6PUS and
                    // 5ISI, whose AL3ID already holds this node's key.
                    if (clsQueueLocal.XLink != null)
                    {
                        if (!(clsQueueLocal.XLink.EOF()))
                        {
                            // drivervehicle needs to be handled diffently as its fields are filled based on the way which we link.
                            switch (sAL3Node)
                            {
                                // 6HRU and 6PVH write driver assignments instead of the config
                                // mappings. Each DriverVehicle row under the policy whose
                                // VehRefXSETID equals sNodeID contributes the driver's
                                // CompanyDrvNo and the row's UsePct as a field pair.
                                case "6HRU":
                                case "6PVH":
                                    Recordset oRsDeclared = clsXSet.Node(sPolicyID + ".DriverVehicle", "");
                                    // Pairs start at field 26 and step by two: 26/27, 28/29, up to
                                    // 34/35. After the fifth pair iSeq is 36 and the loop stops,
                                    // so at most five drivers are written.
                                    int iSeq = 26;

                                    if (oRsDeclared != null)
                                    {

                                        // Narrows the DriverVehicle rows to this vehicle, and
                                        // MoveFirst starts from the first match.
                                        oRsDeclared.Filter = "VehRefXSETID=" + sNodeID;
                                        oRsDeclared.MoveFirst();
                                        while (!(oRsDeclared.EOF))
                                        {
                                            //Get CompanyDrvNo For Driver XSETID
                                            clsXSet.Node(gsCommlPrefix + "DriverInfo", "").Filter = "XSetID=" + oRsDeclared.Fields["DrvRefXSETID"].Value;
                                            clsAL3.ValueSet(sAL3Key, sAL3Node + iSeq.ToString(), clsXSet.Node(gsCommlPrefix + "DriverInfo", "").Fields["CompanyDrvNo"].Value);
                                            clsAL3.ValueSet(sAL3Key, sAL3Node + (iSeq + 1).ToString(), oRsDeclared.Fields["UsePct"].Value);
                                            iSeq += 2;
                                            oRsDeclared.MoveNext();
                                            clsQueueLocal.XLink.MoveNext();
                                            if (iSeq > 35) { break; }
                                        }
                                    }
                                    break;
                                default:
                                    // For each required config mapping we need to load this up to
                                    while (!(rsConfig.EOF))
                                    {
                                        // Get SIS Code and clean it up
                                        sXsetValue = rsConfig.Fields["SISCdName"].Value.ToString().Trim();

                                        // A DrvRefXSETID mapping is resolved to the driver's
                                        // CompanyDrvNo instead of the raw id, and its RowRelation
                                        // is cast with (int), so it must be boxed as Int32. After
                                        // the MoveNext, the branches below process the next
                                        // mapping row in the same iteration.
                                        if (rsConfig.Fields["XSetPath"].Value.ToString() == "DrvRefXSETID")
                                        {
                                            clsXSet.Node(gsCommlPrefix + "DriverInfo", "").Filter = "XSetID=" + clsQueueLocal.XLink.GetXSetField(rsConfig.Fields["XSetPath"].Value.ToString(), (int)rsConfig.Fields[RS_XSET_LEVEL].Value);
                                            clsAL3.ValueSet(sAL3Key, sAL3Node + rsConfig.Fields[RS_SEQ].Value, clsXSet.Node(gsCommlPrefix + "DriverInfo", "").Fields["CompanyDrvNo"].Value);
                                            rsConfig.MoveNext();
                                        }

                                        // Get data from XLink if it is defined and assigned on AL3 according to definition
                                        if ((rsConfig.Fields["XSetPath"].Value.ToString().ToUpper() != "%NAMEFORMAT") && (rsConfig.Fields["XSetPath"].Value.ToString().ToUpper() != "%ROWPRESENCE"))
                                        {
                                            try
                                            {
                                                // A read failure here ends the whole method, not
                                                // just this field, and the remaining mappings stay
                                                // unwritten.
                                                vXSetValue = clsQueueLocal.XLink.GetXSetField(rsConfig.Fields["XSetPath"].Value.ToString(), System.Convert.ToInt32(rsConfig.Fields[RS_XSET_LEVEL].Value));
                                            }
                                            catch
                                            {
                                                return;
                                            }

                                            if (vXSetValue.ToString() != "")
                                            {
                                                if (sXsetValue == "")
                                                {
                                                    clsAL3.ValueSet(sAL3Key, sAL3Node + rsConfig.Fields[RS_SEQ].Value.ToString(), vXSetValue);
                                                }
                                                else
                                                {
                                                    // If this is required then do it.
                                                    try
                                                    {
                                                        // Exceptions from this code-list lookup are ignored,
                                                        // so a failed lookup does not stop the group.
                                                        vName = oCodeList.GetSISCode(clsXSet.LOB, sXsetValue, vXSetValue.ToString(),
                                                                                        CCodeList.enumCodeType.CODE, CCodeList.enumCodeType.SISCODE,
                                                                                        CCodeList.enumDescription.SHORT);
                                                    }
                                                    catch
                                                    {
                                                    }
                                                    if (vName.ToString() != "")
                                                    {
                                                        vXSetValue = vName;
                                                    }
                                                    clsAL3.ValueSet(sAL3Key, sAL3Node + rsConfig.Fields[RS_SEQ].Value.ToString(), vXSetValue);
                                                }
                                                clsAL3.ValueSet(sAL3Key, sAL3Node + rsConfig.Fields[RS_SEQ].Value.ToString(), vXSetValue);
                                            }
                                        }
                                        else if (rsConfig.Fields["XSetPath"].Value.ToString().ToUpper() == "%ROWPRESENCE")
                                        {
                                            // Presence flag as in ProcessXLink: Y when the row at
                                            // RowRelation has an XSETID.
                                            vXSetValue = clsQueueLocal.XLink.GetXSetField("XSETID", System.Convert.ToInt32(rsConfig.Fields[RS_XSET_LEVEL].Value));
                                            if (vXSetValue.ToString() != "")
                                            {
                                                vXSetValue = "Y";
                                                clsAL3.ValueSet(sAL3Key, sAL3Node + rsConfig.Fields[RS_SEQ].Value.ToString(), vXSetValue);
                                            }
                                        }
                                        else if (rsConfig.Fields["XSetPath"].Value.ToString().ToUpper() == "%NAMEFORMAT")
                                        {
                                            // Name building as in ProcessXLink, read from the
                                            // second-pass link.
                                            if (clsQueueLocal.XLink.XSetRow(System.Convert.ToInt32(rsConfig.Fields[RS_XSET_LEVEL].Value)) != null)
                                            {
                                                clsAL3.ValueSet(sAL3Key, sAL3Node + rsConfig.Fields[RS_SEQ].Value.ToString(), FormatName(clsQueueLocal.XLink.XSetRow(System.Convert.ToInt32(rsConfig.Fields[RS_XSET_LEVEL].Value))));
                                            }
                                        }
                                        rsConfig.MoveNext();
                                    }
                                    break;
                            }
                            // Do some specific conversions here
                            // Special handling for 5ISI
                            if (sAL3Node == "5ISI" && clsQueue.AL3ID.Trim() == "") { clsQueue.AL3ID = sAL3Key; }

                            // Recursive nodes
                            if (sAL3Node != "6PIS" && sAL3Node != "APGN")
                            {
                                // Every group except 6PIS and APGN searches the second-pass link's
                                // level-1 row for remarks and company-unique children and emits
                                // them through ProcessLinks, with colXlink as the guard. Any error
                                // in this block is ignored.
                                string fileLinkInd = string.Empty;

                                try
                                {
                                    var fileLinkIndValue = clsQueueLocal.XLink.GetXSetField("LinkInd", 1);
                                    if (fileLinkIndValue != null)
                                    {
                                        fileLinkInd = fileLinkIndValue.ToString();
                                    }

                                    sXSetID = clsQueueLocal.XLink.GetXSetField(RS_XSET_ID, 1).ToString();

                                    // Even though some of these dont have to be real XSet nodes we concider everything a node here
                                    if (clsXSet.ChildRow(sXSetID, "Remarks", 0) != null)
                                    {
                                        ProcessLinks(sAL3Key, sLevel, sAL3Node, sXSetID, rsConfig, clsXSet, clsAL3, ref clsQueue, ref colXlink);
                                    }
                                    if (clsXSet.ChildRow(sXSetID, "CompanyUnique", 0) != null)
                                    {
                                        ProcessLinks(sAL3Key, sLevel, sAL3Node, sXSetID, rsConfig, clsXSet, clsAL3, ref clsQueue, ref colXlink);
                                    }
                                }
                                catch
                                {
                                }
                            }
                        }
                        else
                        {
                            // These three groups keep the AL3ID set when the node was created, and
                            // every other group gets the ten-space blank.
                            if (sAL3Node != "5BPI" && sAL3Node != "6PUS" && sAL3Node != "5ISI")
                            {
                                clsQueue.AL3ID = "          ";
                            }
                        }
                    }
                    else
                    {
                        if (sAL3Node != "5BPI" && sAL3Node != "6PUS" && sAL3Node != "5ISI")
                        {
                            clsQueue.AL3ID = "          ";
                        }
                    }
                    // For 5BPI with a null or empty second-pass link, clsQueue keeps the link from
                    // the first pass, because clsQueue5BPINested refers to the same CQueue object.
                    // Otherwise the second-pass link replaces it.
                    if ((clsQueueLocal.XLink == null || clsQueueLocal.XLink.RecordCount() == 0) && sAL3Node == "5BPI")
                    {
                        clsQueue.XLink = clsQueue5BPINested.XLink;
                    }
                    else
                    {
                        clsQueue.XLink = clsQueueLocal.XLink;
                    }
                }
            }
            catch (SqlException ex)
            {
                LogErrors(ex.Number, ex.Message, ex.Source + ":" + sAL3Node);
            }
        }

        /// <summary>
        /// Adds one AL3 node for sAL3Node under sParentKey and maps it through ProcessXLink. The
        /// exception is a 5GNA group under a 5ISI key: it then adds up to two 5GNA nodes, one for
        /// the EmploymentInfo of the insured with InsTcd 'I' and one for the insured with InsTcd
        /// 'C', each linked from that EmploymentInfo row's XSETID. The new key is stored in
        /// clsQueue.AL3ID before each ProcessXLink call, which fills it as the last node, and each
        /// call gets an empty config filter. Only SqlException is logged.
        /// </summary>
        public void Process5ISIChild(string sLinkRootXMark, string sLinkParentXMark, string sLinkFilter,
                                        string sConfigFilter, ref Recordset rsConfig, ref CXSet clsXSet,
                                        ref AL3 clsAL3, ref CQueue clsQueue, bool bNoXLinkLoading,
                                        ref Collection colLinks, string sParentKey, string sLevel, string sAL3Node,
                                        bool bRepeating, ref CCodeList oCodeList)
        {
            Recordset oRs;
            string sInsidParent = "";
            string sInsidChild = "";
            string sInsidParentXMark = "";
            string sInsidChildXMark = "";

            oRs = clsXSet.Node("Insured", "InsTcd='I'");
            try
            {
                if (oRs != null)
                {
                    // The Filter is set to the same InsTcd text passed to Node. The first matching
                    // row's XSETID becomes the parent insured id, which stays empty when there is
                    // none.
                    oRs.Filter = "InsTcd='I'";
                    if (!(oRs.EOF && oRs.BOF))
                    {
                        oRs.MoveFirst();
                        sInsidParent = oRs.Fields["XSETID"].Value.ToString();
                    }
                }
                oRs = clsXSet.Node("Insured", "InsTcd='C'");
                if (oRs != null)
                {
                    oRs.Filter = "InsTcd='C'";
                    if (!(oRs.EOF && oRs.BOF))
                    {
                        oRs.MoveFirst();
                        sInsidChild = oRs.Fields["XSETID"].Value.ToString();
                    }
                }

                // IndexOf > 0 requires 5ISI after the first character of the key, so a key that
                // begins with 5ISI takes the single-node path.
                if ((sParentKey.IndexOf("5ISI") > 0) && (sAL3Node == "5GNA"))
                {
                    // With no 'I' insured the path is just .EmploymentInfo. A null result or an
                    // empty recordset leaves the mark empty, so no node is added.
                    oRs = clsXSet.Node(sInsidParent + ".EmploymentInfo", "");
                    if (oRs != null)
                    {
                        if (!(oRs.EOF && oRs.BOF))
                        {
                            oRs.MoveFirst();
                            sInsidParentXMark = oRs.Fields["XSETID"].Value.ToString();
                        }
                    }
                    if (sInsidParentXMark.Length > 0)
                    {
                        // The node is added only when an EmploymentInfo id was found, so an
                        // insured without employment data produces no 5GNA.
                        clsQueue.AL3ID = clsAL3.AddNew(sLevel + sAL3Node, sParentKey);
                        ProcessXLink(sLinkRootXMark, sInsidParentXMark, sLinkFilter, "", ref rsConfig, ref clsXSet,
                                        ref clsAL3, ref clsQueue, false, ref colLinks, sParentKey, sLevel,
                                        sAL3Node, bRepeating, ref oCodeList);
                    }

                    // The same lookup is repeated for the 'C' insured, adding a second 5GNA
                    // sibling under the same parent key.
                    oRs = clsXSet.Node(sInsidChild + ".EmploymentInfo", "");
                    if (oRs != null)
                    {
                        if (!(oRs.EOF && oRs.BOF))
                        {
                            oRs.MoveFirst();
                            sInsidChildXMark = oRs.Fields["XSETID"].Value.ToString();
                        }
                    }

                    if (sInsidChildXMark.Length > 0)
                    {
                        clsQueue.AL3ID = clsAL3.AddNew(sLevel + sAL3Node, sParentKey);
                        ProcessXLink(sLinkRootXMark, sInsidChildXMark, sLinkFilter, "", ref rsConfig, ref clsXSet,
                                        ref clsAL3, ref clsQueue, false, ref colLinks, sParentKey, sLevel,
                                        sAL3Node, bRepeating, ref oCodeList);
                    }
                }
                else
                {
                    // Default path: one node, linked through the caller's sLinkParentXMark.
                    clsQueue.AL3ID = clsAL3.AddNew(sLevel + sAL3Node, sParentKey);
                    ProcessXLink(sLinkRootXMark, sLinkParentXMark, sLinkFilter, "", ref rsConfig, ref clsXSet,
                                    ref clsAL3, ref clsQueue, false, ref colLinks, sParentKey, sLevel,
                                    sAL3Node, bRepeating, ref oCodeList);
                }
            }
            catch (SqlException ex)
            {
                LogErrors(ex.Number, ex.Message, ex.Source + ":" + sAL3Node);
            }
        }

        /// <summary>
        /// Writes one 6CVA node under sAL3Parent for each Coverage row below sLinkParentXMark, or
        /// below the top-level Coverage node when the mark is blank. Each node takes the coverage
        /// code, translated through the CoverageCd list when possible, its dates, amounts and
        /// description. It also takes values from the coverage's first Form row, its Limit rows
        /// with Seq 1 and 2, its first Deductible row and up to four Option rows. Any exception
        /// ends the loop, so coverages after a failing one produce no node.
        /// </summary>
        public void Process6CVA(string sLinkParentXMark, ref CXSet clsXSet, ref AL3 clsAL3, ref Recordset rsConfig,
                                    string sAL3Parent, string sLevel, ref CCodeList oCodeList)
        {
            string sAL3Key;
            Recordset oRs;
            string sLocalParentXMark;
            int xsetid;
            Recordset oRsLocal;
            object vCGLCode;
            object vName = null;
            try
            {
                // First we have to find the Coverage root
                if (sLinkParentXMark.Trim() != "" && sLinkParentXMark.Trim().Length != 0)
                {
                    // A mark of only spaces counts as blank; any other mark has its children read
                    // from <mark>.coverage.
                    sLocalParentXMark = sLinkParentXMark + ".coverage";
                }
                else
                {
                    sLocalParentXMark = "Coverage";
                }

                oRs = clsXSet.Node(sLocalParentXMark, "");
                while (!(oRs.EOF))
                {
                    // AL3Key is set to the new node and LastNodeKey re-read, so both name the
                    // current coverage's node for the writes below.
                    clsAL3.AL3Key = clsAL3.AddNew(sLevel + "6CVA", sAL3Parent);
                    sAL3Key = clsAL3.LastNodeKey;
                    vCGLCode = oRs.Fields["covcd"].Value.ToString();
                    try
                    {
                        vName = oCodeList.GetSISCode(clsXSet.LOBFilter, "CoverageCd", vCGLCode.ToString(),
                                                    CCodeList.enumCodeType.CODE, CCodeList.enumCodeType.SISCODE,
                                                    CCodeList.enumDescription.SHORT);
                    }
                    catch
                    {
                    }
                    // The translated code replaces covcd only when both are non-empty; an empty
                    // translation keeps the raw code.
                    if (vCGLCode.ToString() != "" && vName.ToString() != "")
                    {
                        vCGLCode = vName;
                    }
                    clsAL3.ValueSet(sAL3Key, "6CVA01", vCGLCode);
                    // Appending "" turns a null or DBNull field into an empty string, so missing
                    // values are written as empty strings rather than failing.
                    clsAL3.ValueSet(sAL3Key, "6CVA24", oRs.Fields["EffDt"].Value + ""); // EffectiveDt
                    clsAL3.ValueSet(sAL3Key, "6CVA25", oRs.Fields["ExpDt"].Value + ""); // ExpirationDt
                    clsAL3.ValueSet(sAL3Key, "6CVA04", oRs.Fields["CoInsPct"].Value + ""); // CoInsPct
                    clsAL3.ValueSet(sAL3Key, "6CVA05", oRs.Fields["rate"].Value + ""); // Rate
                    clsAL3.ValueSet(sAL3Key, "6CVA06", oRs.Fields["CurTermAmt"].Value + ""); // CurTermAmt
                    clsAL3.ValueSet(sAL3Key, "6CVA07", oRs.Fields["netchangeamt"].Value + ""); // NetChangeAmt
                    clsAL3.ValueSet(sAL3Key, "6CVA08", oRs.Fields["processingorder"].Value + ""); // ProcessingOrder
                    // Sub tags
                    clsAL3.ValueSet(sAL3Key, "6CVA14", oRs.Fields["DeductibleDiscPct"].Value + ""); // DeductibleDiscPct
                    clsAL3.ValueSet(sAL3Key, "6CVA22", oRs.Fields["DiscSurchargePrem"].Value + ""); // DiscSurchargePrem
                    clsAL3.ValueSet(sAL3Key, "6CVA23", oRs.Fields["CovDesc"].Value + ""); // CovDesc
                    // The (int) cast needs the xsetid field boxed as Int32. The id then prefixes
                    // child paths such as <id>.Form and <id>.Limit.
                    xsetid = (int)oRs.Fields["xsetid"].Value;
                    // Only the first Form row is used.
                    oRsLocal = clsXSet.Node(xsetid + ".Form", "");
                    if (oRsLocal.RecordCount > 0) // FormNo
                    {
                        clsAL3.ValueSet(sAL3Key, "6CVA09", oRsLocal.Fields["FrmNo"].Value + ""); // FormNo
                        clsAL3.ValueSet(sAL3Key, "6CVA26", oRsLocal.Fields["EditionDt"].Value + ""); // EditionDt
                    }
                    // Limits are picked by Seq: Seq 1 goes to 6CVA11 and Seq 2 to 6CVA12, and
                    // other Seq values are not written.
                    oRsLocal = clsXSet.Node(xsetid + ".Limit", "Seq='1'");
                    if (oRsLocal.RecordCount > 0)
                    {
                        clsAL3.ValueSet(sAL3Key, "6CVA11", oRsLocal.Fields["LimitAmt"].Value + ""); // LimitAmt Seq 1
                    }
                    oRsLocal = clsXSet.Node(xsetid + ".Limit", "Seq='2'");
                    if (oRsLocal.RecordCount > 0)
                    {
                        clsAL3.ValueSet(sAL3Key, "6CVA12", oRsLocal.Fields["LimitAmt"].Value + "");  // LimitAmt Seq 2
                    }

                    // Only the first Deductible row is written.
                    oRsLocal = clsXSet.Node(xsetid + ".Deductible", "");
                    if (oRsLocal.RecordCount > 0)
                    {
                        clsAL3.ValueSet(sAL3Key, "6CVA13", oRsLocal.Fields["deductibleamt"].Value + "");  // Deductible 1
                        clsAL3.ValueSet(sAL3Key, "6CVA21", oRsLocal.Fields["deductibleTCD"].Value + "");
                    }

                    // Option rows fill pairs in order: the first goes to 15/16, the second to
                    // 17/18 and the third to 19/20. A fourth option contributes only its optioncd,
                    // to 6CVA22, a field that also received DiscSurchargePrem earlier in this
                    // loop.
                    oRsLocal = clsXSet.Node(xsetid + ".option", "");
                    if (oRsLocal.RecordCount > 0)
                    {

                        clsAL3.ValueSet(sAL3Key, "6CVA15", oRsLocal.Fields["optioncd"].Value + "");
                        clsAL3.ValueSet(sAL3Key, "6CVA16", oRsLocal.Fields["benefitscd"].Value + "");
                        oRsLocal.MoveNext();
                        if (!(oRsLocal.EOF))
                        {
                            clsAL3.ValueSet(sAL3Key, "6CVA17", oRsLocal.Fields["optioncd"].Value + "");
                            clsAL3.ValueSet(sAL3Key, "6CVA18", oRsLocal.Fields["benefitscd"].Value + "");
                            oRsLocal.MoveNext();
                        }
                        if (!(oRsLocal.EOF))
                        {
                            clsAL3.ValueSet(sAL3Key, "6CVA19", oRsLocal.Fields["optioncd"].Value + "");
                            clsAL3.ValueSet(sAL3Key, "6CVA20", oRsLocal.Fields["benefitscd"].Value + "");
                            oRsLocal.MoveNext();
                        }
                        if (!(oRsLocal.EOF))
                        {
                            clsAL3.ValueSet(sAL3Key, "6CVA22", oRsLocal.Fields["optioncd"].Value + "");
                        }
                    }

                    oRs.MoveNext();
                }
                oRsLocal = null;
                oRs = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Same pattern as Process6CVA for 5CVG nodes, with a different field layout. It reads
        /// Limit Seq 1 to 3, Deductible Seq 1 to 4, up to six Option rows, and values from
        /// CommlCovInfo and CommlCoverageSupplement. Errors end the method without trace.
        /// </summary>
        public void Process5CVG(string sLinkParentXMark, ref CXSet clsXSet, ref AL3 clsAL3, ref Recordset rsConfig,
                                    string sAL3Parent, string sLevel, ref CCodeList oCodeList)
        {
            try
            {
                string sLocalParentXMark;
                string sAL3Key;
                Recordset oRs;
                int xsetid;
                Recordset oRsLocal;
                object vCGLCode;
                object vName = null;
                // The length test uses the untrimmed mark, but a mark of only spaces still fails
                // the Trim() test and counts as blank.
                if (sLinkParentXMark.Trim() != "" && sLinkParentXMark.Length != 0)
                {
                    sLocalParentXMark = sLinkParentXMark + ".coverage";
                }
                else
                {
                    sLocalParentXMark = "Coverage";
                }

                oRs = clsXSet.Node(sLocalParentXMark, "");
                while (!(oRs.EOF))
                {
                    // One node per coverage row, made current through AL3Key and read back through
                    // LastNodeKey.
                    clsAL3.AL3Key = clsAL3.AddNew(sLevel + "5CVG", sAL3Parent);
                    sAL3Key = clsAL3.LastNodeKey;
                    vCGLCode = oRs.Fields["covcd"].Value.ToString();
                    try
                    {
                        vName = oCodeList.GetSISCode(clsXSet.LOBFilter, "CoverageCd", vCGLCode.ToString(),
                                                    CCodeList.enumCodeType.CODE, CCodeList.enumCodeType.SISCODE,
                                                    CCodeList.enumDescription.SHORT);
                    }
                    catch
                    {
                    }
                    if (vCGLCode.ToString() != "" && vName.ToString() != "")
                    {
                        vCGLCode = vName;
                    }
                    clsAL3.ValueSet(sAL3Key, "5CVG01", vCGLCode);
                    clsAL3.ValueSet(sAL3Key, "5CVG57", oRs.Fields["EffDt"].Value + "");
                    clsAL3.ValueSet(sAL3Key, "5CVG58", oRs.Fields["ExpDt"].Value + "");
                    clsAL3.ValueSet(sAL3Key, "5CVG59", oRs.Fields["CoInsPct"].Value + "");
                    clsAL3.ValueSet(sAL3Key, "5CVG55", oRs.Fields["rate"].Value + "");

                    clsAL3.ValueSet(sAL3Key, "5CVG26", oRs.Fields["CurTermAmt"].Value + "");
                    clsAL3.ValueSet(sAL3Key, "5CVG27", oRs.Fields["netchangeamt"].Value + "");
                    clsAL3.ValueSet(sAL3Key, "5CVG54", oRs.Fields["CovDesc"].Value + "");
                    // Child paths below are built from this id, and a value not boxed as Int32
                    // throws out of the loop.
                    xsetid = (int)oRs.Fields["xsetid"].Value;

                    oRsLocal = clsXSet.Node(xsetid + ".Form", "");
                    if (oRsLocal.RecordCount > 0)
                    {
                        clsAL3.ValueSet(sAL3Key, "5CVG60", oRsLocal.Fields["FrmNo"].Value + "");
                        clsAL3.ValueSet(sAL3Key, "5CVG61", oRsLocal.Fields["EditionDt"].Value + "");
                    }
                    // Limit Seq 1, 2 and 3 map to 5CVG04, 07 and 10.
                    oRsLocal = clsXSet.Node(xsetid + ".Limit", "Seq='1'");
                    if ((oRsLocal.RecordCount > 0))
                    {
                        clsAL3.ValueSet(sAL3Key, "5CVG04", oRsLocal.Fields["LimitAmt"].Value + "");
                    }
                    oRsLocal = clsXSet.Node(xsetid + ".Limit", "Seq='2'");
                    if ((oRsLocal.RecordCount > 0))
                    {
                        clsAL3.ValueSet(sAL3Key, "5CVG07", oRsLocal.Fields["LimitAmt"].Value + "");
                    }
                    oRsLocal = clsXSet.Node(xsetid + ".Limit", "Seq='3'");
                    if ((oRsLocal.RecordCount > 0))
                    {
                        clsAL3.ValueSet(sAL3Key, "5CVG10", oRsLocal.Fields["LimitAmt"].Value + "");
                    }
                    // Deductible Seq 1 to 4 map to the amount/type pairs 13/14, 16/17, 19/20 and
                    // 22/23.
                    oRsLocal = clsXSet.Node(xsetid + ".Deductible", "Seq='1'");
                    if ((oRsLocal.RecordCount > 0))
                    {
                        clsAL3.ValueSet(sAL3Key, "5CVG13", oRsLocal.Fields["deductibleamt"].Value + "");
                        clsAL3.ValueSet(sAL3Key, "5CVG14", oRsLocal.Fields["deductibleTCD"].Value + "");
                    }
                    oRsLocal = clsXSet.Node(xsetid + ".Deductible", "Seq='2'");
                    if ((oRsLocal.RecordCount > 0))
                    {
                        clsAL3.ValueSet(sAL3Key, "5CVG16", oRsLocal.Fields["deductibleamt"].Value + "");
                        clsAL3.ValueSet(sAL3Key, "5CVG17", oRsLocal.Fields["deductibleTCD"].Value + "");
                    }
                    oRsLocal = clsXSet.Node(xsetid + ".Deductible", "Seq='3'");
                    if ((oRsLocal.RecordCount > 0))
                    {
                        clsAL3.ValueSet(sAL3Key, "5CVG19", oRsLocal.Fields["deductibleamt"].Value + "");
                        clsAL3.ValueSet(sAL3Key, "5CVG20", oRsLocal.Fields["deductibleTCD"].Value + "");
                    }
                    oRsLocal = clsXSet.Node(xsetid + ".Deductible", "Seq='4'");
                    if ((oRsLocal.RecordCount > 0))
                    {
                        clsAL3.ValueSet(sAL3Key, "5CVG22", oRsLocal.Fields["deductibleamt"].Value + "");
                        clsAL3.ValueSet(sAL3Key, "5CVG23", oRsLocal.Fields["deductibleTCD"].Value + "");
                    }
                    // Options one to three fill the optioncd/benefitscd pairs 42/45, 43/46 and
                    // 44/47. Options four to six add only their optioncd, to 51, 52 and 53, and
                    // later options are ignored.
                    oRsLocal = clsXSet.Node(xsetid + ".option", "");
                    if (oRsLocal.RecordCount > 0)
                    {

                        clsAL3.ValueSet(sAL3Key, "5CVG42", oRsLocal.Fields["optioncd"].Value + "");
                        clsAL3.ValueSet(sAL3Key, "5CVG45", oRsLocal.Fields["benefitscd"].Value + "");
                        oRsLocal.MoveNext();
                        if (!(oRsLocal.EOF))
                        {
                            clsAL3.ValueSet(sAL3Key, "5CVG43", oRsLocal.Fields["optioncd"].Value + "");
                            clsAL3.ValueSet(sAL3Key, "5CVG46", oRsLocal.Fields["benefitscd"].Value + "");
                            oRsLocal.MoveNext();
                        }
                        if (!(oRsLocal.EOF))
                        {
                            clsAL3.ValueSet(sAL3Key, "5CVG44", oRsLocal.Fields["optioncd"].Value + "");
                            clsAL3.ValueSet(sAL3Key, "5CVG47", oRsLocal.Fields["benefitscd"].Value + "");
                            oRsLocal.MoveNext();
                        }
                        if (!(oRsLocal.EOF))
                        {
                            clsAL3.ValueSet(sAL3Key, "5CVG51", oRsLocal.Fields["optioncd"].Value + "");
                            oRsLocal.MoveNext();
                        }
                        if (!(oRsLocal.EOF))
                        {
                            clsAL3.ValueSet(sAL3Key, "5CVG52", oRsLocal.Fields["optioncd"].Value + "");
                            oRsLocal.MoveNext();
                        }
                        if (!(oRsLocal.EOF))
                        {
                            clsAL3.ValueSet(sAL3Key, "5CVG53", oRsLocal.Fields["optioncd"].Value + "");
                            oRsLocal.MoveNext();
                        }
                    }

                    // Only the first row of CommlCovInfo and of CommlCoverageSupplement is read.
                    oRsLocal = clsXSet.Node(xsetid + ".CommlCovInfo", "");
                    if (oRsLocal.RecordCount > 0)
                    {
                        clsAL3.ValueSet(sAL3Key, "5CVG34", oRsLocal.Fields["YesNoInd1"].Value + "");
                    }
                    oRsLocal = clsXSet.Node(xsetid + ".CommlCoverageSupplement", "");
                    if (oRsLocal.RecordCount > 0)
                    {
                        clsAL3.ValueSet(sAL3Key, "5CVG63", oRsLocal.Fields["CurRetroDt"].Value + "");
                        clsAL3.ValueSet(sAL3Key, "5CVG64", oRsLocal.Fields["ProposedRetroDt"].Value + "");
                    }
                    oRs.MoveNext();
                }
                oRsLocal = null;
                oRs = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Writes a single 6CAS node from the first coveredauto row: its effective date goes to
        /// 6CAS01 and 6CAS47. The coveredautosymbol children supply SymbolCd values, placed by
        /// matching their CovCd against the SisCode of the 6CAS mapping rows. Both sides are sorted
        /// as strings and walked together like a merge. Every exception is caught and dropped.
        /// </summary>
        public void Process6CAS(string sLinkParentXMark, ref CXSet clsXSet, ref AL3 clsAL3, ref Recordset rsConfig,
                                    string sAL3Parent, string sLevel, CCodeList oCodeList)
        {
            string sLocalParentXMark;
            string sAL3Key;
            Recordset oRs;
            // Starts as an empty Recordset and is replaced by the symbol rows only when a
            // coveredauto row exists.
            Recordset oRsLocal = new Recordset();

            try
            {
                if (sLinkParentXMark.Trim() != "" && sLinkParentXMark.Length != 0)
                {
                    sLocalParentXMark = sLinkParentXMark + ".coveredauto";
                }
                else
                {
                    sLocalParentXMark = "coveredauto";
                }

                // The node is added even when no coveredauto row exists.
                clsAL3.AL3Key = clsAL3.AddNew(sLevel + "6CAS", sAL3Parent);
                sAL3Key = clsAL3.LastNodeKey;
                oRs = clsXSet.Node(sLocalParentXMark, "");
                if (!(oRs.EOF))
                {
                    oRsLocal = clsXSet.Child(oRs.Fields["xsetid"].Value.ToString(), "coveredautosymbol", "");
                    // Sort records as below the one and only use is to decipher which symbols have been added.
                    // If the sort was numeric this would be a lot easier
                    oRsLocal.Sort = "CovCd";
                    clsAL3.ValueSet(sAL3Key, "6CAS01", oRs.Fields["EffDt"].Value);
                    clsAL3.ValueSet(sAL3Key, "6CAS47", oRs.Fields["EffDt"].Value);
                }

                // The mapping rows are re-filtered and sorted by SISCode then Seq, so both sides
                // advance in the same order. This replaces any filter the caller left on rsConfig.
                rsConfig.Filter = "(GroupID='6CAS')";
                rsConfig.Sort = "SISCode, Seq";
                while (!(rsConfig.EOF))
                {
                    // Mapping rows without a SisCode are passed over.
                    if (!(rsConfig.Fields["SisCode"].Value == null || rsConfig.Fields["SisCode"].Value.ToString() == ""))
                    {
                        int iTemp;
                        string vSISCode = rsConfig.Fields["SisCode"].Value.ToString();
                        iTemp = System.Convert.ToInt32(rsConfig.Fields[RS_SEQ].Value);
                        // With config codes 1, 2 and 3 and symbols 1 and 3: code 1 matches and
                        // writes its SymbolCd to 6CAS plus the two-digit Seq, and the symbol
                        // cursor moves on. Code 2 is less than the current symbol 3, so it is
                        // skipped. Code 3 then matches.
                        if (oRsLocal.Fields["CovCd"].Value != null && oRsLocal.Fields["CovCd"].Value.ToString() == vSISCode)
                        {
                            clsAL3.ValueSet(sAL3Key, "6CAS" + String.Format("{0:00}", iTemp), oRsLocal.Fields["SymbolCd"].Value.ToString());
                            oRsLocal.MoveNext();
                        }
                        else if (String.Compare(vSISCode, oRsLocal.Fields["CovCd"].Value.ToString()) > 0)
                        {
                            // When the config code is greater, symbols are skipped until one is
                            // not less. MovePrevious then undoes the MoveNext below, so the same
                            // config row is tested again against the new symbol.
                            while (String.Compare(vSISCode, oRsLocal.Fields["CovCd"].Value.ToString()) > 0)
                            {
                                oRsLocal.MoveNext();
                            }
                            rsConfig.MovePrevious();
                        }
                    }

                    rsConfig.MoveNext();
                }

                oRsLocal = null;
                oRs = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Same pattern as Process6CVA for 6CVH nodes. For each coverage it writes the code and
        /// coverage fields, the first Form row, Limit Seq 1 and 2, up to three Deductible rows, up
        /// to four Option rows and the first CreditOrSurcharge row. Errors end the method without
        /// trace.
        /// </summary>
        public void Process6CVH(string sLinkParentXMark, ref CXSet clsXSet, ref AL3 clsAL3, ref Recordset rsConfig,
                                    string sAL3Parent, string sLevel, ref CCodeList oCodeList)
        {
            string sAL3Key;
            Recordset oRs;
            int xsetid;
            Recordset oRsLocal;

            object vCGLCode;
            object vName = null;
            string sLocalParentXMark = "";
            try
            {
                // First we have to find the Coverage root
                if (sLinkParentXMark.Trim() != "" && sLinkParentXMark.Trim().Length != 0)
                {
                    sLocalParentXMark = sLinkParentXMark + ".coverage";
                }
                else
                {
                    sLocalParentXMark = "Coverage";
                }

                oRs = clsXSet.Node(sLocalParentXMark, "");
                while (!(oRs.EOF))
                {
                    clsAL3.AL3Key = clsAL3.AddNew(sLevel + "6CVH", sAL3Parent);
                    sAL3Key = clsAL3.LastNodeKey;
                    // The coverage code is translated through the CoverageCd list exactly as in
                    // Process6CVA.
                    vCGLCode = oRs.Fields["covcd"].Value.ToString();
                    try
                    {
                        vName = oCodeList.GetSISCode(clsXSet.LOBFilter, "CoverageCd", vCGLCode.ToString(),
                                                    CCodeList.enumCodeType.CODE, CCodeList.enumCodeType.SISCODE,
                                                    CCodeList.enumDescription.SHORT);
                    }
                    catch
                    {
                    }
                    if (vCGLCode.ToString() != "" && vName.ToString() != "")
                    {
                        vCGLCode = vName;
                    }
                    clsAL3.ValueSet(sAL3Key, "6CVH01", vCGLCode);
                    clsAL3.ValueSet(sAL3Key, "6CVH29", oRs.Fields["EffDt"].Value + ""); // EffectiveDt
                    clsAL3.ValueSet(sAL3Key, "6CVH30", oRs.Fields["ExpDt"].Value + ""); // ExpirationDt
                    clsAL3.ValueSet(sAL3Key, "6CVH04", oRs.Fields["CoInsPct"].Value + ""); // CoInsPct
                    clsAL3.ValueSet(sAL3Key, "6CVH05", oRs.Fields["rate"].Value + ""); // Rate
                    clsAL3.ValueSet(sAL3Key, "6CVH06", oRs.Fields["CurTermAmt"].Value + ""); // CurTermAmt
                    clsAL3.ValueSet(sAL3Key, "6CVH07", oRs.Fields["netchangeamt"].Value + ""); // NetChangeAmt
                    clsAL3.ValueSet(sAL3Key, "6CVH08", oRs.Fields["processingorder"].Value + ""); // ProcessingOrder
                    clsAL3.ValueSet(sAL3Key, "6CVH23", oRs.Fields["TerritoryCd"].Value + ""); // TerritoryCd
                    clsAL3.ValueSet(sAL3Key, "6CVH26", oRs.Fields["CovDesc"].Value + ""); // CovDesc
                    // Child paths below are built from this id, which must be boxed as Int32.
                    xsetid = (int)oRs.Fields["xsetid"].Value;
                    oRsLocal = clsXSet.Node(xsetid + ".Form", "");
                    if (oRsLocal.RecordCount > 0) // FormNo
                    {
                        clsAL3.ValueSet(sAL3Key, "6CVH09", oRsLocal.Fields["FrmNo"].Value + ""); // FormNo
                        clsAL3.ValueSet(sAL3Key, "6CVH31", oRsLocal.Fields["EditionDt"].Value + ""); // EditionDt

                    }
                    // Limit Seq 1 goes to 6CVH11 and Seq 2 to 6CVH28.
                    oRsLocal = clsXSet.Node(xsetid + ".Limit", "Seq='1'");
                    if ((oRsLocal.RecordCount > 0))
                    {
                        clsAL3.ValueSet(sAL3Key, "6CVH11", oRsLocal.Fields["LimitAmt"].Value + ""); // LimitAmt Seq 1
                    }
                    oRsLocal = clsXSet.Node(xsetid + ".Limit", "Seq='2'");
                    if ((oRsLocal.RecordCount > 0))
                    {
                        clsAL3.ValueSet(sAL3Key, "6CVH28", oRsLocal.Fields["LimitAmt"].Value + "");  // LimitAmt Seq 2
                    }

                    // Deductibles are taken in row order rather than by Seq: amounts go to 12, 13
                    // and 14 and types to 15, 16 and 17.
                    oRsLocal = clsXSet.Node(xsetid + ".Deductible", "");
                    if ((oRsLocal.RecordCount > 0))
                    {
                        clsAL3.ValueSet(sAL3Key, "6CVH12", oRsLocal.Fields["deductibleamt"].Value + "");  // Deductible 1
                        clsAL3.ValueSet(sAL3Key, "6CVH15", oRsLocal.Fields["deductibleTCD"].Value + "");
                        oRsLocal.MoveNext();
                        if (!(oRsLocal.EOF)) // Deductible 2
                        {
                            clsAL3.ValueSet(sAL3Key, "6CVH13", oRsLocal.Fields["deductibleamt"].Value + "");
                            clsAL3.ValueSet(sAL3Key, "6CVH16", oRsLocal.Fields["deductibleTCD"].Value + "");
                            oRsLocal.MoveNext();
                        }
                        if (!(oRsLocal.EOF)) // Deductible 3
                        {
                            clsAL3.ValueSet(sAL3Key, "6CVH14", oRsLocal.Fields["deductibleamt"].Value + "");
                            clsAL3.ValueSet(sAL3Key, "6CVH17", oRsLocal.Fields["deductibleTCD"].Value + "");
                            oRsLocal.MoveNext();
                        }
                    }

                    oRsLocal = clsXSet.Node(xsetid + ".option", "");
                    if ((oRsLocal.RecordCount > 0))
                    {

                        // The first option supplies both OptionValue (18) and OptionCd (19). The
                        // next three supply only OptionCd, to 20, 21 and 22.
                        clsAL3.ValueSet(sAL3Key, "6CVH18", oRsLocal.Fields["OptionValue"].Value + "");
                        clsAL3.ValueSet(sAL3Key, "6CVH19", oRsLocal.Fields["OptionCd"].Value + "");
                        oRsLocal.MoveNext();
                        if (!(oRsLocal.EOF))
                        {
                            clsAL3.ValueSet(sAL3Key, "6CVH20", oRsLocal.Fields["OptionCd"].Value + "");
                            oRsLocal.MoveNext();
                        }
                        if (!(oRsLocal.EOF))
                        {
                            clsAL3.ValueSet(sAL3Key, "6CVH21", oRsLocal.Fields["OptionCd"].Value + "");
                            oRsLocal.MoveNext();
                        }
                        if (!(oRsLocal.EOF))
                        {
                            clsAL3.ValueSet(sAL3Key, "6CVH22", oRsLocal.Fields["OptionCd"].Value + "");
                            oRsLocal.MoveNext();
                        }
                    }

                    // Only the first CreditOrSurcharge row is written, its amount to 25 and its
                    // code to 27.
                    oRsLocal = clsXSet.Node(xsetid + ".CreditOrSurcharge", "");
                    if ((oRsLocal.RecordCount > 0))
                    {
                        clsAL3.ValueSet(sAL3Key, "6CVH25", oRsLocal.Fields["CdtSurchargeAmt"].Value + "");  // SurchargeAmt
                        clsAL3.ValueSet(sAL3Key, "6CVH27", oRsLocal.Fields["CdtSurchargeCd"].Value + ""); // SurchargeCd
                    }


                    oRs.MoveNext();
                }
                oRsLocal = null;
                oRs = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Packs QuestionAnswer rows into 5UQG nodes at two fields per question: the question code,
        /// translated through the QuestionCd list when possible, then its YesNoCd. Ten questions
        /// fill fields 01 to 20 of one node, and a new node is added only when another row remains.
        /// Errors end the method without trace.
        /// </summary>
        public void Process5UQG(string sLinkParentXMark, ref CXSet clsXSet, ref AL3 clsAL3, ref Recordset rsConfig,
                                    string sAL3Parent, ref CCodeList oCodeList, string sLevel)
        {
            string sAL3Key;
            Recordset oRs;
            string sLocalParentXMark;
            object vName = null;
            object vIndicator;

            try
            {
                // First we have to find the QuestionAnswer root
                if (sLinkParentXMark.Trim() != "" && sLinkParentXMark.Trim().Length != 0)
                {
                    sLocalParentXMark = sLinkParentXMark + ".QuestionAnswer";
                }
                else
                {
                    sLocalParentXMark = "QuestionAnswer";
                }

                oRs = clsXSet.Node(sLocalParentXMark, "");
                int iCounter = 0;
                // The first node is created even when there are no QuestionAnswer rows.
                clsAL3.AL3Key = clsAL3.AddNew(sLevel + "5UQG", sAL3Parent);
                sAL3Key = clsAL3.LastNodeKey;
                while (!(oRs.EOF))
                {
                    // A question whose QuestionCd is empty writes nothing.
                    vIndicator = oRs.Fields["QuestionCd"].Value;
                    if (vIndicator.ToString() != "")
                    {
                        try
                        {
                            vName = oCodeList.GetSISCode(clsXSet.LOBFilter, "QuestionCd", vIndicator.ToString(),
                                                        CCodeList.enumCodeType.CODE, CCodeList.enumCodeType.SISCODE,
                                                        CCodeList.enumDescription.SHORT);
                        }
                        catch
                        {
                        }
                        if (vName.ToString() != "")
                        {
                            vIndicator = vName;
                        }
                        // Field numbers come from iCounter, so the third row uses 05 and 06.
                        clsAL3.ValueSet(sAL3Key, "5UQG" + String.Format("{0:00}", iCounter + 1), vIndicator);
                        clsAL3.ValueSet(sAL3Key, "5UQG" + String.Format("{0:00}", iCounter + 2), oRs.Fields["YesNoCd"].Value.ToString());
                    }

                    // The counter advances even for rows with an empty QuestionCd, so such a row
                    // leaves its two fields unwritten rather than letting the next question move
                    // up.
                    iCounter = iCounter + 2;
                    oRs.MoveNext();
                    if (!(oRs.EOF))
                    {
                        // At 20 the node is full, and if rows remain a new node starts at 01
                        // again. For 23 questions this gives three nodes holding 10, 10 and 3
                        // questions.
                        if (iCounter % 20 == 0)
                        {
                            clsAL3.AL3Key = clsAL3.AddNew(sLevel + "5UQG", sAL3Parent);
                            sAL3Key = clsAL3.LastNodeKey;
                            iCounter = 0;
                        }
                    }
                }
                oRs = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Copies child rows of sChildNode into the current AL3 node (LastNodeKey) by pairing them
        /// with the mapping rows of group sAL3Group, optionally narrowed by sXOR. The nth child row
        /// supplies the field named by the nth mapping row's XSETPath, written to the group code
        /// plus the two-digit Seq. It stops when either child rows or mapping rows run out, and it
        /// swallows every error.
        /// </summary>
        public void ProcessRCC(string sLinkParentXMark, ref CXSet clsXSet, ref AL3 clsAL3, ref Recordset rsConfig,
                                string sAL3Parent, ref CCodeList oCodeList, string sLevel, string sAL3Group,
                                string sXOR, string sChildNode)
        {
            string sAL3Key;
            Recordset oRs;
            string sLocalParentXMark;
            object vCGLCode;
            object vName = null;
            try
            {
                // First we have to find the child node root
                if (sLinkParentXMark.Trim() != "" && sLinkParentXMark.Trim().Length != 0)
                {
                    sLocalParentXMark = sLinkParentXMark + "." + sChildNode;
                }
                else
                {
                    sLocalParentXMark = sChildNode;
                }

                oRs = clsXSet.Node(sLocalParentXMark, "");
                // For group ABCD and XOR A the filter becomes Groupid='ABCD' AND XOR='A'; an empty
                // sXOR leaves only the group test.
                string localFilter = "Groupid='" + sAL3Group + "'";

                if (sXOR != "")
                {
                    localFilter = localFilter + " AND XOR='" + sXOR + "'";
                }

                rsConfig.Filter = localFilter;
                rsConfig.MoveFirst();
                // Skips the header row, so the first child row pairs with the first mapping row.
                rsConfig.MoveNext();
                sAL3Key = clsAL3.LastNodeKey;
                while (!(oRs.EOF))
                {
                    // The field name comes from the current mapping row. With three child rows and
                    // five mapping rows of Seq 1 to 5, fields 01 to 03 are written from the three
                    // child rows.
                    vCGLCode = oRs.Fields[rsConfig.Fields["XSETPath"].Value].Value.ToString();
                    if (vCGLCode.ToString() != "")
                    {
                        vName = "";
                        if (vName.ToString() != "")
                        {
                            vCGLCode = vName;
                        }

                        clsAL3.ValueSet(sAL3Key, sAL3Group + String.Format("{0:00}", rsConfig.Fields[RS_SEQ].Value), vCGLCode);
                    }
                    oRs.MoveNext();
                    rsConfig.MoveNext();
                    // Ends when the mapping rows run out, even if child rows remain.
                    if (rsConfig.EOF) { break; }
                }
                oRs = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Maps one group as yes/no flags. Every mapping row reads its XsetPath at RowRelation from
        /// the link's current row; any non-empty value other than N is written as Y, an N is
        /// written as N, and an empty or unreadable value writes nothing. Writes go to the caller's
        /// last node, and only SqlException is logged.
        /// </summary>
        public void ProcessAPTT(string sLinkRootXMark, string sLinkParentXMark, string sLinkFilter,
                                string sConfigFilter, ref Recordset rsConfig, ref CXSet clsXSet,
                                ref AL3 clsAL3, ref CQueue clsQueue, bool bNoXLinkLoading,
                                ref Collection colLinks, string sParentKey, string sLevel,
                                string sAL3Node, bool bRepeating, ref CCodeList oCodeList)
        {
            try
            {
                // Captured before mapping, so all flags go to the node the caller created last.
                string sAL3Key = clsAL3.LastNodeKey;
                if (FilterConfigFile(ref rsConfig, sAL3Node, sConfigFilter))
                {
                    if (bNoXLinkLoading == false)
                    {
                        if (rsConfig.Fields[RS_RELATION_STRING].Value == null)
                        {
                            // This exception is not a SqlException, so it leaves the method and
                            // reaches the caller.
                            throw new Exception("SISXSettoAL3, Empty Relationstring.");
                        }

                        clsQueue.XLink = clsXSet.CreateXlink(rsConfig.Fields[RS_RELATION_STRING].Value.ToString(),
                                                            null, null, false, sLinkParentXMark,
                                                            sLinkRootXMark, sLinkFilter, null, null);
                    }

                    rsConfig.MoveNext();
                    if (clsQueue.XLink != null)
                    {
                        if (!clsQueue.XLink.EOF())
                        {
                            // The (int) cast needs an Int32 id, and a cast failure also goes back
                            // to the caller.
                            clsQueue.XSetID = (int)clsQueue.XLink.GetXSetField(RS_XSET_ID, 1);
                            while (!(rsConfig.EOF))
                            {
                                string sXsetValue = rsConfig.Fields["SISCdName"].Value.ToString();

                                object vXSetValue = "";
                                // Get data from XLink if it is defined and assigned on AL3 according to definition
                                try
                                {
                                    // A read failure leaves the value empty, so that flag is
                                    // skipped.
                                    vXSetValue = clsQueue.XLink.GetXSetField(rsConfig.Fields["XSetPath"].Value.ToString(), System.Convert.ToInt32(rsConfig.Fields[RS_XSET_LEVEL].Value));
                                }
                                catch { }
                                // T and 1 both become Y, N stays N, and an empty value leaves the
                                // field untouched.
                                if ((vXSetValue.ToString() != "") && (vXSetValue.ToString() != "N"))
                                {
                                    clsAL3.ValueSet(sAL3Key, sAL3Node + rsConfig.Fields[RS_SEQ].Value, "Y");
                                }
                                else if (vXSetValue.ToString() != "")
                                {
                                    clsAL3.ValueSet(sAL3Key, sAL3Node + rsConfig.Fields[RS_SEQ].Value, vXSetValue);
                                }
                                rsConfig.MoveNext();
                            }
                        }
                    }
                }
            }
            catch (SqlException ex)
            {
                LogErrors(ex.Number, ex.Message, ex.Source);
            }
        }

        /// <summary>
        /// Maps every row of the link into the same AL3 node, the LastNodeKey at entry, translating
        /// each value through the code list named by SISCdName. When the link has a field
        /// definition, the mapping rows are re-filtered for each link row by XOR equal to that
        /// row's TypeName, giving each type its own set of mappings. Only SqlException is logged.
        /// </summary>
        public void ProcessAPT(string sLinkRootXMark, string sLinkParentXMark, string sLinkFilter,
                                string sConfigFilter, ref Recordset rsConfig, ref CXSet clsXSet,
                                ref AL3 clsAL3, ref CQueue clsQueue, bool bNoXLinkingLoading,
                                ref Collection colLinks, string sParentKey, string sLevel,
                                string sAL3Node, bool bRepeating, ref CCodeList oCodeList)
        {
            try
            {
                string sAL3Key = clsAL3.LastNodeKey;
                if (FilterConfigFile(ref rsConfig, sAL3Node, sConfigFilter))
                {
                    if (bNoXLinkingLoading == false)
                    {
                        if (rsConfig.Fields[RS_RELATION_STRING].Value == null)
                        {
                            throw new Exception("SISXSettoAL3, Empty Relationstring.");
                        }

                        clsQueue.XLink = clsXSet.CreateXlink(rsConfig.Fields[RS_RELATION_STRING].Value.ToString(),
                                                            null, null, false, sLinkParentXMark,
                                                            sLinkRootXMark, sLinkFilter, null, null);
                    }

                    rsConfig.MoveNext();
                    if (clsQueue.XLink != null)
                    {
                        // No header-row check is made on the link itself; a null link maps
                        // nothing.
                        while (!(clsQueue.XLink.EOF()))
                        {
                            if (clsQueue.XLink.FieldDefinition.Length > 0)
                            {
                                // This filter replaces the group filter with a test on XOR alone,
                                // and assigning it rewinds rsConfig to the first match, so each
                                // link row starts a fresh pass. Without a field definition,
                                // rsConfig stays at EOF after the first link row and later rows
                                // write nothing.
                                rsConfig.Filter = "XOR = '" + clsQueue.XLink.GetXSetField("TypeName", 1) + "'";
                            }

                            // The id must be boxed as Int32 for this cast; otherwise the exception
                            // leaves the method.
                            clsQueue.XSetID = (int)clsQueue.XLink.GetXSetField(RS_XSET_ID, 1);
                            string sXsetValue;
                            object vXSetValue;
                            while (!(rsConfig.EOF))
                            {
                                sXsetValue = (rsConfig.Fields["SISCdName"].Value + "").Trim();

                                // The read, the (int) cast of RowRelation and the lookup have no
                                // inner try, so a failure in any of them ends the method.
                                vXSetValue = clsQueue.XLink.GetXSetField(rsConfig.Fields["XSetPath"].Value.ToString(), (int)rsConfig.Fields[RS_XSET_LEVEL].Value);
                                object n = oCodeList.GetSISCode(clsXSet.LOBFilter, sXsetValue, vXSetValue.ToString(),
                                                          CCodeList.enumCodeType.CODE, CCodeList.enumCodeType.SISCODE,
                                                          CCodeList.enumDescription.SHORT);
                                if ((vXSetValue.ToString() != "") && (n != ""))
                                {
                                    vXSetValue = n;
                                }
                                // Empty values are not written. Several link rows can write the
                                // same field names of one node, and the writes happen in link
                                // order.
                                if (vXSetValue.ToString() != "")
                                {
                                    clsAL3.ValueSet(sAL3Key, sAL3Node + rsConfig.Fields[RS_SEQ].Value.ToString(), vXSetValue);
                                }
                                rsConfig.MoveNext();
                            }

                            clsQueue.XLink.MoveNext();
                        }
                    }
                }
            }
            catch (SqlException ex)
            {
                LogErrors(ex.Number, ex.Message, ex.Source);
            }
        }

        /// <summary>
        /// Maps a group in two parts from two links. Mapping rows before the first row with Seq 17
        /// read from the group's own link, and rows from there on read level 1 of the first
        /// WaterCraft row with WaterUnitTcd 'PA'. Values are translated through the code list named
        /// by SISCdName when a translation exists. All errors are swallowed.
        /// </summary>
        public void ProcessAPTX(string sLinkRootXMark, string sLinkParentXMark, string sLinkFilter,
                                string sConfigFilter, ref Recordset rsConfig, ref CXSet clsXSet,
                                ref AL3 clsAL3, ref CQueue clsQueue, bool bNoXLinkingLoading,
                                ref Collection colLinks, string sParentKey, string sLevel,
                                string sAL3Node, bool bRepeating, ref CCodeList oCodeList)
        {
            string sXsetValue;
            object vXSetValue;
            object vName = "";
            string sAL3Key = clsAL3.LastNodeKey;
            try
            {
                if (FilterConfigFile(ref rsConfig, sAL3Node, sConfigFilter))
                {
                    if (bNoXLinkingLoading == false)
                    {
                        if (rsConfig.Fields[RS_RELATION_STRING].Value == null)
                        {
                            throw new Exception("SISXSettoAL3, Empty Relationstring.");
                        }

                        clsQueue.XLink = clsXSet.CreateXlink(rsConfig.Fields[RS_RELATION_STRING].Value.ToString(),
                                                            null, null, false, sLinkParentXMark, sLinkRootXMark,
                                                            sLinkFilter, null, null);
                    }

                    rsConfig.MoveNext();
                    if (clsQueue.XLink != null)
                    {
                        if (!clsQueue.XLink.EOF())
                        {
                            // As in ProcessAPT, a field definition switches the mapping rows to
                            // those whose XOR equals the link row's TypeName.
                            if (clsQueue.XLink.FieldDefinition.Length > 0)
                            {
                                rsConfig.Filter = "XOR = '" + clsQueue.XLink.GetXSetField("TypeName", 1) + "'";
                            }

                            clsQueue.XSetID = (int)clsQueue.XLink.GetXSetField(RS_XSET_ID, 1);
                            while (!(rsConfig.EOF))
                            {
                                sXsetValue = (rsConfig.Fields["SISCdName"].Value + "").Trim();
                                vXSetValue = "";
                                // Seq 17 is the split point: the break leaves rsConfig on that
                                // row, so the watercraft pass below starts there. With no Seq 17,
                                // the first pass runs to EOF and the watercraft pass maps nothing.
                                // If the first link is null or empty, the watercraft pass starts
                                // at the first mapping row instead.
                                if (System.Convert.ToInt32(rsConfig.Fields[RS_SEQ].Value) == 17) { break; }

                                try
                                {
                                    // A read failure leaves the value empty, so that field is
                                    // skipped.
                                    vXSetValue = clsQueue.XLink.GetXSetField(rsConfig.Fields["XSetPath"].Value.ToString(), System.Convert.ToInt32(rsConfig.Fields[RS_XSET_LEVEL].Value));
                                    vName = oCodeList.GetSISCode(clsXSet.LOBFilter, sXsetValue, vXSetValue.ToString(),
                                                              CCodeList.enumCodeType.CODE, CCodeList.enumCodeType.SISCODE,
                                                              CCodeList.enumDescription.SHORT);
                                }
                                catch { }
                                // The translation replaces the value only when both are non-empty.
                                if ((vXSetValue.ToString() != "") && (vName.ToString() != ""))
                                {
                                    vXSetValue = vName;
                                }
                                if (vXSetValue.ToString() != "")
                                {
                                    clsAL3.ValueSet(sAL3Key, sAL3Node + rsConfig.Fields[RS_SEQ].Value.ToString(), vXSetValue);
                                }
                                rsConfig.MoveNext();
                            }
                        }
                    }

                    // Separate search just for watercraft
                    clsQueue.XLink = clsXSet.CreateXlink(":WaterCraft:WaterUnitTcd='PA':0", null, null, false, sLinkParentXMark, sLinkRootXMark, sLinkFilter, null, null);
                    // The cursor is placed on the first row once the link is known to have rows,
                    // so the watercraft pass reads the first matching row.
                    if (!(clsQueue.XLink.EOF()))
                    {
                        clsQueue.XLink.MoveFirst();
                        // clsQueue.XLink now holds the watercraft link, whatever
                        // bNoXLinkingLoading said, and it keeps that link after return.
                        while (!(rsConfig.EOF))
                        {
                            sXsetValue = (rsConfig.Fields["SISCdName"].Value.ToString()).Trim();
                            // Watercraft fields are always read at level 1, whatever RowRelation
                            // says, and the lookup runs without an inner try, so an error here
                            // ends the method.
                            vXSetValue = clsQueue.XLink.GetXSetField(rsConfig.Fields["XSetPath"].Value.ToString(), 1);
                            vName = oCodeList.GetSISCode(clsXSet.LOBFilter, sXsetValue, vXSetValue.ToString(),
                                                       CCodeList.enumCodeType.CODE, CCodeList.enumCodeType.SISCODE,
                                               CCodeList.enumDescription.SHORT);
                            if ((vXSetValue.ToString() != "") && (vName.ToString() != ""))
                            {
                                vXSetValue = vName;
                            }
                            if (vXSetValue.ToString() != "")
                            {
                                clsAL3.ValueSet(sAL3Key, sAL3Node + rsConfig.Fields[RS_SEQ].Value.ToString(), vXSetValue);
                            }

                            rsConfig.MoveNext();
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Appends one tab-separated line to GalbeNiaError.log in the assembly's folder, when
        /// logging is on. Only SqlException is caught and rethrown; I/O errors propagate to the
        /// caller.
        /// </summary>
        public void LogErrors(int lNumber, string strDescription, string strSource)
        {
            try
            {
                // Both non-None levels log errors, so elogLogErrors and elogLogAll behave the same
                // here.
                if (geLogging == enumLog.elogLogErrors || geLogging == enumLog.elogLogAll)
                {

                    // The log sits beside the executing assembly, and opening with append true
                    // keeps earlier entries.
                    TextWriter writer = new StreamWriter(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\\GalbeNiaError.log", true);
                    writer.Write("Date:" + DateTime.Now + "\t");
                    writer.Write("Error#:" + lNumber + "\t");
                    writer.Write("Description:" + strDescription + "\t");
                    writer.Write("Source:" + strSource + "\t");
                    // Each entry ends with a bare \n rather than Environment.NewLine.
                    writer.Write("\n");
                    writer.Close();
                    writer = null;
                }
            }
            catch (SqlException ex)
            {
                // Wraps the SqlException as a plain Exception whose message joins number, source
                // and message with no separator.
                throw new Exception(ex.Number + ex.Source + ex.Message);
            }
        }

        /// <summary>
        /// Appends a trace line to GalbeNiaNodes.log, under the same logging switch and with the
        /// same error handling as LogErrors.
        /// </summary>
        public void DumpNode(string sRoot, string sParent, string sParentKey, string sLevel, string sGroup, string sRepeating)
        {
            try
            {
                // Uses the same switch as LogErrors, so node tracing is on whenever error logging
                // is.
                if (geLogging == enumLog.elogLogErrors || geLogging == enumLog.elogLogAll)
                {
                    // Writes the Group, Date, Root, Parent, ParentKey and Reapeating entries
                    // separated by tabs. Apart from Date, each label and its value are joined
                    // without a colon.
                    TextWriter writer = new StreamWriter(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\\GalbeNiaNodes.log", true);
                    writer.Write("Group" + sGroup + "\t");
                    writer.Write("Date:" + DateTime.Now + "\t");
                    writer.Write("Root" + sRoot + "\t");
                    writer.Write("Parent" + sParent + "\t");
                    writer.Write("ParentKey" + sParentKey + "\t");
                    writer.Write("Reapeating" + sRepeating + "\t");
                    writer.Write("\n");
                    writer.Close();
                    writer = null;
                }
            }
            catch (SqlException ex)
            {
                throw new Exception(ex.Number + ex.Source + ex.Message);
            }
        }

        /// <summary>
        /// For LOBType C or P, sets objXSet.LOBFilter to sLOBCode and returns the resulting
        /// LOBFilterID as an int. Any other LOBType returns 0 and leaves LOBFilter unchanged. The
        /// mapping methods pass clsXSet.LOBFilter to their code-list lookups, so the value set here
        /// is the one they use afterwards.
        /// </summary>
        public static int GetPackageInfoXSetID(ref CXSet objXSet, string sLOBCode)
        {
            int iReturn = 0;
            switch (objXSet.LOBType)
            {
                case "C":
                    objXSet.LOBFilter = sLOBCode;
                    try
                    {
                        // Any conversion failure yields 0, the same result as an unsupported
                        // LOBType, so callers cannot tell the two apart.
                        iReturn = System.Convert.ToInt32(objXSet.LOBFilterID);
                    }
                    catch { iReturn = 0; }
                    break;
                case "P":
                    objXSet.LOBFilter = sLOBCode;
                    try
                    {
                        iReturn = System.Convert.ToInt32(objXSet.LOBFilterID);
                    }
                    catch { iReturn = 0; }
                    break;
            }
            return iReturn;
        }

        /// <summary>
        /// Writes QuestionAnswer answers into one AL3 node by looking each question's code up among
        /// the mapping rows. The row whose SISCode equals the QuestionCd gives the Seq, and YesNoCd
        /// is written to the group code plus that two-digit Seq. Questions without a matching
        /// mapping row are skipped. For 6GIC, CIAI, 6SPI and BOPS no node is added and the answers
        /// go to the caller's last node, and all errors are swallowed.
        /// </summary>
        public void ProcessQuestionAnswer(string sGroupName, string sLinkParentXMark, ref CXSet clsXSet, ref AL3 clsAL3,
                                            ref Recordset rsConfig, string sAL3Parent, CCodeList oCodeList, string sLevel, string sFilter)
        {
            try
            {
                string sAL3Key;
                Recordset oRs;
                string sLocalParentXMark;
                object vIndicator;

                // First we have to find the QuestionAnswer root
                if (sLinkParentXMark.Trim() != "" && sLinkParentXMark.Trim().Length != 0)
                {
                    sLocalParentXMark = sLinkParentXMark + ".QuestionAnswer";
                }
                else
                {
                    sLocalParentXMark = "QuestionAnswer";
                }

                oRs = clsXSet.Node(sLocalParentXMark, "");
                // sFilter fully replaces rsConfig's filter, so the caller must pass one that
                // selects this group's mapping rows.
                rsConfig.Filter = sFilter;
                switch (sGroupName)
                {
                    case "6GIC":
                    case "CIAI":
                    case "6SPI":
                    case "BOPS":
                        break;
                    default:
                        clsAL3.AL3Key = clsAL3.AddNew(sLevel + sGroupName, sAL3Parent);
                        break;
                }

                sAL3Key = clsAL3.LastNodeKey;

                while (!(oRs.EOF))
                {
                    // Appending "" makes a null code an empty string, which is skipped.
                    vIndicator = oRs.Fields["QuestionCd"].Value + "";
                    if (vIndicator.ToString() != "")
                    {
                        rsConfig.MoveFirst();
                        // Each question restarts the search from the first mapping row, so mapping
                        // order does not matter. A code with no match leaves rsConfig at EOF and
                        // nothing is written.
                        rsConfig.Find("SISCode = '" + vIndicator + "'", 0, SearchDirectionEnum.adSearchForward, 1);
                        if (!(rsConfig.EOF))
                        {
                            // Seq 7, for instance, writes YesNoCd to the group code plus 07.
                            int iOrder = System.Convert.ToInt32(rsConfig.Fields["Seq"].Value);

                            clsAL3.ValueSet(sAL3Key, sGroupName + String.Format("{0:00}", iOrder), oRs.Fields["YesNoCd"].Value + "");
                        }
                    }
                    oRs.MoveNext();
                }
                oRs = null;
            }
            catch
            {
            }
        }

        public void ProcessIncludeExcludeState(string sGroupName, string sLinkParentXMark, ref CXSet clsXSet, ref AL3 clsAL3,
                                                ref Recordset rsConfig, string sAL3Parent, ref CCodeList oCodeList, string sLevel, string sFilter)
        {
            try
            {
                string sAL3Key;
                Recordset oRs = clsXSet.Node("IncludeExcludeState", "");
                rsConfig.Filter = sFilter;

                object vVal;
                int iCount;

                string sValue = "I";
                for (int i = 1; i <= 2; i++)
                {
                    oRs.Filter = "IncludedExcludedCd = '" + sValue + "'";
                    if (oRs.RecordCount > 0)
                    {
                        clsAL3.AL3Key = clsAL3.AddNew(sLevel + sGroupName, sAL3Parent);
                        sAL3Key = clsAL3.LastNodeKey;
                        iCount = 1;
                        clsAL3.ValueSet(sAL3Key, sGroupName + String.Format("{0:00}", iCount), (sValue ?? ""));
                        iCount = iCount + 1;
                        while (!(oRs.EOF))
                        {
                            vVal = oRs.Fields["StateCd"].Value + "";
                            if (vVal.ToString() != "")
                            {
                                clsAL3.ValueSet(sAL3Key, sGroupName + String.Format("{0:00}", iCount), vVal);
                                iCount = iCount + 1;
                            }
                            oRs.MoveNext();
                        }
                    }
                    sValue = "E";
                }
                oRs = null;
            }
            catch
            {
            }
        }

        /// <summary>
        /// Fills reason fields on the current AL3 node (LastNodeKey) from a link built from the
        /// RelationString of the first row matching sFilter. The mapping rows after that first row
        /// alternate: the 1st, 3rd, 5th and so on write ReasonCd, while the 2nd, 4th and so on
        /// write ReasonDesc and then advance the link. All errors are swallowed.
        /// </summary>
        public void Process5CSI(string sGroupName, string sLinkParentXMark, ref CXSet clsXSet, ref AL3 clsAL3,
                                ref Recordset rsConfig, string sAL3Parent, ref CCodeList oCodeList, string sLevel, string sFilter)
        {
            string sAL3Key;
            int iTemp;
            int iCounter;
            CQueue clsQueueLocal = new CQueue();

            try
            {
                // Assigning the filter places the cursor on the first matching row, whose
                // RelationString opens the link.
                rsConfig.Filter = sFilter;
                clsQueueLocal.XLink = clsXSet.CreateXlink(rsConfig.Fields[RS_RELATION_STRING].Value.ToString(),
                                                        null, null, false, sLinkParentXMark, null, null, null, null);
                if (clsQueueLocal.XLink != null)
                {
                    sAL3Key = clsAL3.LastNodeKey;
                    // Steps past the row whose RelationString opened the link.
                    rsConfig.MoveNext();
                    iCounter = 1;
                    while (!(rsConfig.EOF))
                    {
                        iTemp = Convert.ToInt32(rsConfig.Fields[RS_SEQ].Value);
                        // With four mapping rows of Seq 1 to 4, fields 01 and 02 get the first
                        // reason's code and description and 03 and 04 the second's. The field
                        // number comes from Seq, while the choice of code or description comes
                        // from the row's position.
                        if (iCounter % 2 == 1)
                        {
                            clsAL3.ValueSet(sAL3Key, sGroupName + String.Format("{0:00}", iTemp),
                                            clsQueueLocal.XLink.GetXSetField("ReasonCd", 1)); // Reason Code
                        }
                        else
                        {
                            clsAL3.ValueSet(sAL3Key, sGroupName + String.Format("{0:00}", iTemp),
                                            clsQueueLocal.XLink.GetXSetField("ReasonDesc", 1)); // Reason Description
                            clsQueueLocal.XLink.MoveNext();
                        }

                        iCounter = iCounter + 1;
                        rsConfig.MoveNext();
                    }
                }
            }
            catch
            {
            }
        }
        #endregion
    }
}
