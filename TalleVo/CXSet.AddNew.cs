/*
 * Adds a row to one of the per-node ADO recordsets held in mcolNode and returns the Fields of the
 * recordset that took the row. The key argument takes one of three forms. An existing XSetID adds
 * a new row beside that row in the same node. A bare node name adds a top-level row, first going
 * through a holder row when the name is a holder. A "parentXSetID.child" pair adds a child row
 * linked to that parent by ParentXSetID, refXSetID or an ID reference. Node metadata comes from
 * mrsNodeDef, and name lists such as PACKAGE_LIST, NODE_HOLDER_LIST, IDREF_LIST and
 * msRefXSetIDList decide which link columns the row gets. Each new XSetID is a node ID followed by
 * NextIDSequence(); it is stored in msLastXSetID on success, and a failure is rethrown with the
 * text of the step that was running.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using VBA;
using ADODB;

namespace TalleVo
{
    public partial class CXSet : MMain
    {
        /// <summary>
        /// Represents node add operations in the network.
        /// </summary>
        public ADODB.Fields AddNew(string sNodeKey)
        {
            // LinkInd field of the parent node's recordset, taken only in the dotted-key path; it
            // is written only when the child name is in msAnywhereList, and it is released with rs
            // before the method returns or rethrows.
            ADODB.Field sfld;
            ADODB.Recordset rs;
            // Text of the step now running. Each stage sets it before work that can fail, so the
            // catch block can put it in front of the raw error and show where the failure
            // happened.
            string sMsg = "";
            // The key split on dots. Only the first two parts are ever read, so "123.Phone.Extra"
            // is handled the same as "123.Phone".
            object[] vaNodeKeySplit;
            string sNodeID = "";
            string sNodeName = "";
            string sNodePath = "";
            // XSetID of the row being added, made by string concatenation of a node ID and
            // NextIDSequence(). For node ID "12" and a sequence value of 7 it is "127". It becomes
            // msLastXSetID on success.
            string sNextID = "";
            // XSetID written into the new row's ParentXSetID or refXSetID column. In the holder
            // paths it holds the holder row's XSetID.
            string sParentXSetID = "";
            // Value for the vrefXSetID column: copied from the sibling row, taken from the holder
            // row's refXSetID, or set to the parent key.
            string sOtherNodeID = "";
            // Holds two things in turn: first the parent name used for the IDREF_LIST lookup,
            // later the dotted NodePath of a plain child.
            string sMsg2 = "";
            // Receives the parsed number from int.TryParse; only the success flag is used.
            int A;
            object vaKey, vaIndex;
            object[] vaNames, vaValues;
            string[] strNames, strValues;
            object tKey1, tKey2, tKey3;
            object[] tNames, tValues;
            object tKey4;
            string A2;
            bool A3;
            try
            {
                // Cleared on entry, so the catch block can tell whether the flag was set again
                // while this call ran.
                mbLastErrSet = false;
                // A leading dot is dropped, so ".123.Phone" is handled as "123.Phone". An empty
                // key makes Substring throw at once, and the catch reports it with sMsg still
                // empty.
                A3 = (sNodeKey.Substring(0, 1) == ".");
                if (A3)
                {
                    sNodeKey = sNodeKey.Remove(0, 1);
                }
                // "123.Phone" splits into "123" and "Phone". A key with no dot gives a one-element
                // array.
                vaNodeKeySplit = sNodeKey.Split(new char[]
					{
						'.'
					});
                // A single part is either an XSetID of an existing row (if it parses as an int) or
                // a node name. Two or more parts go to the parent-and-child branch at the end.
                A3 = (vaNodeKeySplit.Length == 1);
                if (A3)
                {
                    A3 = int.TryParse(sNodeKey, out A);
                    if (A3)
                    {
                        // Set before GetNodeID and the lookups that follow, so an unknown or
                        // deleted XSetID is reported with this text.
                        sMsg = "Error in XSetID. XSetID is invalid or has been deleted. Cannot find node.";
                        // sNodeID picks both the mrsNodeDef row and the mcolNode recordset used
                        // below.
                        sNodeID = GetNodeID(sNodeKey);
                        // The root id list is comma-delimited, so the id is wrapped in commas to
                        // match it whole. Root ids take their name from mcolCUID and have
                        // no NodePath, so sNodePath stays empty.
                        A3 = msRootCUID.Contains("," + sNodeID + ",");
                        if (A3)
                        {
                            vaKey = sNodeID;
                            // Root nodes take their name from mcolCUID, keyed by node ID, instead
                            // of from mrsNodeDef.
                            sNodeName = ((object)((VBA._Collection)this.mcolCUID).Item(ref vaKey)).ToString();
                        }
                        else
                        {
                            ((ADODB._Recordset)this.mrsNodeDef).Find("NodeID=" + sNodeID, 0, ADODB.SearchDirectionEnum.adSearchForward, ADODB.BookmarkEnum.adBookmarkFirst);
                            // Find leaves the cursor at EOF when no row matches. Reading NodeName
                            // there raises an error, which the catch reports with sMsg.
                            sNodeName = ((object)((ADODB._Recordset)this.mrsNodeDef).Fields[(object)"NodeName"].Value).ToString();
                            sNodePath = ((object)((ADODB._Recordset)this.mrsNodeDef).Fields[(object)"NodePath"].Value).ToString();
                        }
                        tKey3 = sNodeID;
                        // mcolNode holds one recordset per node, keyed by node ID. The new row
                        // goes into the same recordset as the row the key names.
                        rs = (ADODB.Recordset)((VBA._Collection)this.mcolNode).Item(ref tKey3);
                        // A nonzero Filter would hide rows from Find, so it is reset to 0
                        // (adFilterNone) before the search for the key row.
                        A3 = !((object)((ADODB._Recordset)rs).Filter).Equals((object)0);
                        if (A3)
                        {
                            ((ADODB._Recordset)rs).Filter = (object)0;
                        }
                        ((ADODB._Recordset)rs).Find("XSetID=" + sNodeKey, 0, ADODB.SearchDirectionEnum.adSearchForward, ADODB.BookmarkEnum.adBookmarkFirst);
                        // The Find above puts rs on the existing row, whose link columns the new
                        // row copies. List tests here are case-insensitive and match whole
                        // entries: the name "Phone" matches ",phone," but not ",phones,".
                        A3 = NODE_HOLDER_LIST.ToLower().Contains("," + sNodeName.ToLower() + ",");
                        if (A3)
                        {
                            // Holder nodes: the new row becomes a sibling that shares the existing
                            // row's ParentXSetID and vrefXSetID. These reads raise an error if the
                            // key row was not found.
                            sParentXSetID = ((object)((ADODB._Recordset)rs).Fields[(object)"ParentXSetID"].Value).ToString();
                            sNextID = (sNodeID + this.NextIDSequence());
                            sOtherNodeID = ((object)((ADODB._Recordset)rs).Fields[(object)"vrefXSetID"].Value).ToString();
                            // Package nodes also get PKGRefXSetID. An empty msLOBFilterID is
                            // stored as null, not as an empty string.
                            A3 = PACKAGE_LIST.ToLower().Contains("," + sNodeName.ToLower() + ",");
                            if (A3)
                            {
                                tNames = new object[]
									{
										"XSetID",
										"ParentXSetID",
										"vrefXSetID",
										"PKGRefXSetID"
									};
                                tValues = new object[]
									{
										sNextID,
										sParentXSetID,
										sOtherNodeID,
										(string.IsNullOrEmpty(this.msLOBFilterID) ? null : this.msLOBFilterID)
									};
                                ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                            }
                            else
                            {
                                tNames = new object[]
									{
										"XSetID",
										"ParentXSetID",
										"vrefXSetID"
									};
                                tValues = new object[]
									{
										sNextID,
										sParentXSetID,
										sOtherNodeID
									};
                                ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                            }
                        }
                        else
                        {
                            // Nodes in msRefXSetIDList link to their parent through refXSetID, not
                            // ParentXSetID.
                            A3 = this.msRefXSetIDList.ToLower().Contains("," + sNodeName.ToLower() + ",");
                            if (A3)
                            {
                                sMsg = "Error adding new record.";
                                sNextID = (sNodeID + this.NextIDSequence());
                                // If the key row was not found, rs is at EOF and the new row is
                                // added without a refXSetID, instead of reading fields from a
                                // missing row.
                                A3 = !((ADODB._Recordset)rs).EOF;
                                if (A3)
                                {
                                    // An empty refXSetID is treated like a missing row: the new
                                    // row gets no reference.
                                    A3 = !string.IsNullOrEmpty(((object)((ADODB._Recordset)rs).Fields[(object)"refXSetID"].Value).ToString());
                                    if (A3)
                                    {
                                        // The copied refXSetID puts the new row under the same
                                        // referenced parent as the key row.
                                        sParentXSetID = ((object)((ADODB._Recordset)rs).Fields[(object)"refXSetID"].Value).ToString();
                                        A3 = PACKAGE_LIST.ToLower().Contains("," + sNodeName.ToLower() + ",");
                                        if (A3)
                                        {
                                            tNames = new object[]
												{
													"XSetID",
													"refXSetID",
													"PKGRefXSetID"
												};
                                            tValues = new object[]
												{
													sNextID,
													sParentXSetID,
													((string.IsNullOrEmpty(this.msLOBFilterID) ? null : this.msLOBFilterID))
												};
                                            ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                                        }
                                        else
                                        {
                                            strNames = new string[]
												{
													"XSetID",
													"refXSetID"
												};
                                            strValues = new string[]
												{
													sNextID,
													sParentXSetID
												};
                                            ((ADODB._Recordset)rs).AddNew(strNames, strValues);
                                        }
                                    }
                                    else
                                    {
                                        // Key row found but with no reference: only XSetID, plus
                                        // PKGRefXSetID for package nodes.
                                        A3 = PACKAGE_LIST.ToLower().Contains("," + sNodeName.ToLower() + ",");
                                        if (A3)
                                        {
                                            tNames = new object[]
												{
													"XSetID",
													"PKGRefXSetID"
												};
                                            tValues = new object[]
												{
													sNextID,
													(string.IsNullOrEmpty(this.msLOBFilterID) ? null : this.msLOBFilterID)
												};
                                            ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                                        }
                                        else
                                        {
                                            tNames = new object[]
												{
													"XSetID"
												};
                                            tValues = new object[]
												{
													sNextID
												};
                                            ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                                        }
                                    }
                                }
                                else
                                {
                                    // Same columns as the empty-reference case above, used when
                                    // the key row is missing.
                                    A3 = PACKAGE_LIST.ToLower().Contains("," + sNodeName.ToLower() + ",");
                                    if (A3)
                                    {
                                        tNames = new object[]
											{
												"XSetID",
												"PKGRefXSetID"
											};
                                        tValues = new object[]
											{
												sNextID,
												(string.IsNullOrEmpty(this.msLOBFilterID) ? null : this.msLOBFilterID)
											};
                                        ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                                    }
                                    else
                                    {
                                        tNames = new object[]
											{
												"XSetID"
											};
                                        tValues = new object[]
											{
												sNextID
											};
                                        ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                                    }
                                }
                            }
                            else
                            {
                                // A node whose NodePath equals its own name is at the top level,
                                // so its new row gets no parent column. Root nodes leave sNodePath
                                // empty, so unless their name is empty they go to the else branch.
                                A3 = sNodePath.Equals(sNodeName);
                                if (A3)
                                {
                                    sNextID = (sNodeID + this.NextIDSequence());
                                    // Set only after sNextID is built, so a failure in
                                    // NextIDSequence() is still reported with the invalid-XSetID
                                    // text.
                                    sMsg = "Error adding new record.";
                                    tNames = new object[]
										{
											"XSetID"
										};
                                    tValues = new object[]
										{
											sNextID
										};
                                    ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                                }
                                else
                                {
                                    sMsg = "Error adding new record.";
                                    // Otherwise the new row is a sibling under the same parent,
                                    // copying ParentXSetID from the key row. This read raises an
                                    // error if that row was not found.
                                    sParentXSetID = ((object)((ADODB._Recordset)rs).Fields[(object)"ParentXSetID"].Value).ToString();
                                    sNextID = (sNodeID + this.NextIDSequence());
                                    A3 = PACKAGE_LIST.ToLower().Contains("," + sNodeName.ToLower() + ",");
                                    if (A3)
                                    {
                                        tNames = new object[]
											{
												"XSetID",
												"ParentXSetID",
												"PKGRefXSetID"
											};
                                        tValues = new object[]
											{
												sNextID,
												sParentXSetID,
												(string.IsNullOrEmpty(this.msLOBFilterID) ? null : this.msLOBFilterID)
											};
                                        ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                                    }
                                    else
                                    {
                                        strNames = new string[]
											{
												"XSetID",
												"ParentXSetID"
											};
                                        strValues = new string[]
											{
												sNextID,
												sParentXSetID
											};
                                        ((ADODB._Recordset)rs).AddNew(strNames, strValues);
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        // Name key for a holder child. Its rows hang under one holder row in the
                        // node whose NodePath is the name plus "s"; for example, "Phone" looks up
                        // NodePath "Phones".
                        A3 = NODE_HOLDER_LIST.ToLower().Contains("," + sNodeKey.ToLower() + ",");
                        if (A3)
                        {
                            sMsg = "Error in NodeName. NodeNmae does not exist. Cannot add new record.";
                            ((ADODB._Recordset)this.mrsNodeDef).Find("NodePath='" + sNodeKey + "s'", 0, ADODB.SearchDirectionEnum.adSearchForward, ADODB.BookmarkEnum.adBookmarkFirst);
                            // If no NodeDef row has that path, this read at EOF raises the error
                            // reported with the message above.
                            sNodeID = ((object)((ADODB._Recordset)this.mrsNodeDef).Fields[(object)"NodeID"].Value).ToString();
                            tKey2 = sNodeID;
                            rs = (ADODB.Recordset)((VBA._Collection)this.mcolNode).Item(ref tKey2);
                            // The filter is cleared so the search below sees every holder row.
                            A3 = !((object)((ADODB._Recordset)rs).Filter).Equals((object)0);
                            if (A3)
                            {
                                ((ADODB._Recordset)rs).Filter = (object)0;
                            }
                            ((ADODB._Recordset)rs).Find("refXSetID=0", 0, ADODB.SearchDirectionEnum.adSearchForward, ADODB.BookmarkEnum.adBookmarkFirst);
                            // The holder row is the one with refXSetID 0, meaning it is tied to no
                            // parent row. Its first field's value becomes the child's
                            // ParentXSetID.
                            A3 = !((ADODB._Recordset)rs).EOF;
                            if (A3)
                            {
                                tKey4 = ((ADODB._Recordset)rs).Fields[(object)0].Value;
                                sParentXSetID = tKey4.ToString();
                            }
                            else
                            {
                                // No holder row exists yet, so one is created with refXSetID "0".
                                // Its new XSetID, prefixed with the holder node ID, becomes the
                                // child's parent.
                                sMsg = "Error in NodeHolder. Cannot add record to NodeHolder. Cannot add new record.";
                                sParentXSetID = (sNodeID + this.NextIDSequence());
                                A3 = PACKAGE_LIST.ToLower().Contains("," + sNodeKey.ToLower() + ",");
                                if (A3)
                                {
                                    tNames = new object[]
										{
											"XSetID",
											"refXSetID",
											"PKGRefXSetID"
										};
                                    strValues = new string[]
										{
											sParentXSetID,
											"0",
											(string.IsNullOrEmpty(this.msLOBFilterID) ? null : this.msLOBFilterID)
										};
                                    ((ADODB._Recordset)rs).AddNew(tNames, strValues);
                                }
                                else
                                {
                                    tNames = new object[]
										{
											"XSetID",
											"refXSetID"
										};
                                    tValues = new object[]
										{
											sParentXSetID,
											"0"
										};
                                    ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                                }
                            }
                            // mrsNodeDef is still on the holder's row, so its ChildIDList value is
                            // used as the node ID of the recordset that takes the child row.
                            sNodeID = ((object)((ADODB._Recordset)this.mrsNodeDef).Fields[(object)"ChildIDList"].Value).ToString();
                            // The name is set to the key, so the package check below tests the
                            // child name, as the holder check above does.
                            sNodeName = sNodeKey;
                            // The child's XSetID takes the child node ID as its prefix, not the
                            // holder's.
                            sNextID = (sNodeID + this.NextIDSequence());
                            sMsg = "Error adding new record.";
                            tKey1 = sNodeID;
                            rs = (ADODB.Recordset)((VBA._Collection)this.mcolNode).Item(ref tKey1);
                            A3 = PACKAGE_LIST.ToLower().Contains("," + sNodeName.ToLower() + ",");
                            if (A3)
                            {
                                tNames = new object[]
									{
										"XSetID",
										"ParentXSetID",
										"vrefXSetID",
										"PKGRefXSetID"
									};
                                // vrefXSetID is "0" because a bare name key names no parent row.
                                tValues = new object[]
									{
										sNextID,
										sParentXSetID,
										"0",
										(string.IsNullOrEmpty(this.msLOBFilterID) ? null : this.msLOBFilterID)
									};
                                ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                            }
                            else
                            {
                                tNames = new object[]
									{
										"XSetID",
										"ParentXSetID",
										"vrefXSetID"
									};
                                tValues = new object[]
									{
										sNextID,
										sParentXSetID,
										"0"
									};
                                ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                            }
                        }
                        else
                        {
                            // Plain name that is not a holder. Its node ID comes from mcolCUName
                            // for root CU chapters, otherwise from the mrsNodeDef row whose
                            // NodePath is exactly the name.
                            sMsg = "Error in NodeName. NodeName does not exist. Cannot find node.";
                            A3 = this.msRootCUChapter.ToLower().Contains("," + sNodeKey.ToLower() + ",");
                            if (A3)
                            {
                                vaKey = sNodeKey;
                                sNodeID = ((object)((VBA._Collection)this.mcolCUName).Item(ref vaKey)).ToString();
                                sNodeName = sNodeKey;
                            }
                            else
                            {
                                ((ADODB._Recordset)this.mrsNodeDef).Find("NodePath='" + sNodeKey + "'", 0, ADODB.SearchDirectionEnum.adSearchForward, ADODB.BookmarkEnum.adBookmarkFirst);
                                sNodeID = ((object)((ADODB._Recordset)this.mrsNodeDef).Fields[(object)"NodeID"].Value).ToString();
                                sNodeName = sNodeKey;
                            }
                            // Reference-list nodes get refXSetID 0, so the new row is tied to no
                            // parent.
                            A3 = this.msRefXSetIDList.ToLower().Contains("," + sNodeKey.ToLower() + ",");
                            if (A3)
                            {
                                sNextID = (sNodeID + this.NextIDSequence());
                                sMsg = "Error adding new record.";
                                vaKey = sNodeID;
                                rs = (ADODB.Recordset)((VBA._Collection)this.mcolNode).Item(ref vaKey);
                                A3 = PACKAGE_LIST.ToLower().Contains("," + sNodeName.ToLower() + ",");
                                if (A3)
                                {
                                    tNames = new object[]
										{
											"XSetID",
											"refXSetID",
											"PKGRefXSetID"
										};
                                    tValues = new object[]
										{
											sNextID,
											0,
											(string.IsNullOrEmpty(this.msLOBFilterID) ? null : this.msLOBFilterID)
										};
                                    ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                                }
                                else
                                {
                                    tNames = new object[]
										{
											"XSetID",
											"refXSetID"
										};
                                    tValues = new object[]
										{
											sNextID,
											0
										};
                                    ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                                }
                            }
                            else
                            {
                                // Any other top-level name gets only its XSetID, plus PKGRefXSetID
                                // for package nodes.
                                sNextID = (sNodeID + this.NextIDSequence());
                                sMsg = "Error adding new record.";
                                vaKey = sNodeID;
                                rs = (ADODB.Recordset)((VBA._Collection)this.mcolNode).Item(ref vaKey);
                                A3 = PACKAGE_LIST.ToLower().Contains("," + sNodeName.ToLower() + ",");
                                if (A3)
                                {
                                    tNames = new object[]
										{
											"XSetID",
											"PKGRefXSetID"
										};
                                    tValues = new object[]
										{
											sNextID,
											(string.IsNullOrEmpty(this.msLOBFilterID) ? null : this.msLOBFilterID)
										};
                                    ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                                }
                                else
                                {
                                    tNames = new object[]
										{
											"XSetID"
										};
                                    tValues = new object[]
										{
											sNextID
										};
                                    ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                                }
                            }
                        }
                    }
                }
                else
                {
                    // Dotted key: the first part is the parent row's XSetID, and the second is the
                    // child node's name or a numeric key for it.
                    sMsg = "Error in parent XSetID. XSetId is invalid or had been deleted. Cannot add new record.";
                    sNodeID = GetNodeID(vaNodeKeySplit[0].ToString());
                    ((ADODB._Recordset)this.mrsNodeDef).Find("NodeID=" + sNodeID, 0, ADODB.SearchDirectionEnum.adSearchForward, ADODB.BookmarkEnum.adBookmarkFirst);
                    // sNodeName is the parent node's name here; the child name stays in
                    // vaNodeKeySplit[1].
                    sNodeName = ((object)((ADODB._Recordset)this.mrsNodeDef).Fields[(object)"NodeName"].Value).ToString();
                    vaKey = sNodeID;
                    rs = (ADODB.Recordset)((VBA._Collection)this.mcolNode).Item(ref vaKey);
                    // The filter is cleared so the parent row can be found by XSetID.
                    A3 = !((object)((ADODB._Recordset)rs).Filter).Equals((object)0);
                    if (A3)
                    {
                        ((ADODB._Recordset)rs).Filter = (object)0;
                    }
                    ((ADODB._Recordset)rs).Find(("XSetID=" + vaNodeKeySplit[0]), 0, ADODB.SearchDirectionEnum.adSearchForward, ADODB.BookmarkEnum.adBookmarkFirst);
                    // Field 0 of the parent row becomes sParentXSetID. If the Find reached EOF,
                    // this read raises the error reported as a bad parent XSetID.
                    sParentXSetID = ((object)((ADODB._Recordset)rs).Fields[(object)0].Value).ToString();
                    tKey3 = sNodeID;
                    // An ADO Field shows the current row of its recordset, so sfld points at the
                    // parent row just found as long as that recordset is not moved.
                    sfld = ((ADODB._Recordset)(ADODB.Recordset)((VBA._Collection)this.mcolNode).Item(ref tKey3)).Fields[(object)"LinkInd"];
                    // A numeric second part is swapped for the NodeName of the mrsNodeDef row
                    // whose NodeId matches GetNodeID of it. From then on every check uses a name.
                    A3 = !(vaNodeKeySplit[1] == null || !int.TryParse(vaNodeKeySplit[1].ToString(), out A));
                    if (A3)
                    {
                        // The bookmark is saved and restored so mrsNodeDef stays on the parent's
                        // row. The plain-child branch later builds its path from that row's
                        // NodePath.
                        vaIndex = ((ADODB._Recordset)this.mrsNodeDef).Bookmark;
                        ((ADODB._Recordset)this.mrsNodeDef).Find("NodeId=" + this.GetNodeID(vaNodeKeySplit[1].ToString()), 0, ADODB.SearchDirectionEnum.adSearchForward, ADODB.BookmarkEnum.adBookmarkFirst);
                        vaNodeKeySplit[1] = ((ADODB._Recordset)this.mrsNodeDef).Fields[(object)"NodeName"].Value;
                        ((ADODB._Recordset)this.mrsNodeDef).Bookmark = vaIndex;
                    }
                    // A parent named "Locations" is looked up as "Location" in IDREF_LIST.
                    A3 = sNodeName.Equals("Locations");
                    if (A3)
                    {
                        sMsg2 = "Location";
                    }
                    else
                    {
                        sMsg2 = sNodeName;
                    }
                    // Pairs are matched as ",parent.child" with both sides lowercased; parent
                    // "Location" and child "Phone" test ",location.phone,".
                    A3 = IDREF_LIST.ToLower().Contains("," + sMsg2.ToLower() + "." + vaNodeKeySplit[1].ToString().ToLower() + ",");
                    if (A3)
                    {
                        // An ID-reference child is added to its own node with no parent column.
                        // The link to the parent is made afterwards by AddNewIDRef.
                        sNodeID = this.NodeID(vaNodeKeySplit[1].ToString());
                        sNextID = (sNodeID + this.NextIDSequence());
                        sMsg = "Error adding newrecord.";
                        rs = null;
                        vaKey = sNodeID;
                        rs = (ADODB.Recordset)((VBA._Collection)this.mcolNode).Item(ref vaKey);
                        A3 = PACKAGE_LIST.ToLower().Contains("," + vaNodeKeySplit[1].ToString().ToLower() + ",");
                        if (A3)
                        {
                            tNames = new object[]
								{
									"XSetID",
									"PKGRefXSetID"
								};
                            tValues = new object[]
								{
									sNextID,
									(string.IsNullOrEmpty(this.msLOBFilterID) ? null : this.msLOBFilterID)
								};
                            ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                        }
                        else
                        {
                            tNames = new object[]
								{
									"XSetID"
								};
                            tValues = new object[]
								{
									sNextID
								};
                            ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                        }
                        // Only a parent named exactly "Location" (not "Locations") has its XSetID
                        // mapped through QueryLocationRef. The first element of the result is what
                        // gets linked.
                        A3 = sNodeName.Equals("Location");
                        if (A3)
                        {
                            sParentXSetID = this.QueryLocationRef(sParentXSetID, (string)null)[0].ToString();
                        }
                        // Called after the child row exists, so sNextID already names a real row.
                        this.AddNewIDRef(sParentXSetID, sNextID);
                    }
                    else
                    {
                        // Holder child under a parent row. The holder node is found by NodePath
                        // equal to the child name plus "s".
                        A3 = NODE_HOLDER_LIST.ToLower().Contains("," + vaNodeKeySplit[1].ToString().ToLower() + ",");
                        if (A3)
                        {
                            ((ADODB._Recordset)this.mrsNodeDef).Find("NodePath='" + vaNodeKeySplit[1].ToString() + "s'", 0, ADODB.SearchDirectionEnum.adSearchForward, ADODB.BookmarkEnum.adBookmarkFirst);
                            sNodeID = ((object)((ADODB._Recordset)this.mrsNodeDef).Fields[(object)"NodeID"].Value).ToString();
                            rs = null;
                            vaKey = sNodeID;
                            rs = (ADODB.Recordset)((VBA._Collection)this.mcolNode).Item(ref vaKey);
                            A3 = !((object)((ADODB._Recordset)rs).Filter).Equals((object)0);
                            if (A3)
                            {
                                ((ADODB._Recordset)rs).Filter = (object)0;
                            }
                            // If the parent key belongs to the holder node itself, the holder row
                            // is that parent row. Otherwise the holder row is the one whose
                            // refXSetID points at the parent.
                            A3 = (vaNodeKeySplit[0] != null && sNodeID == this.GetNodeID(vaNodeKeySplit[0].ToString()));
                            if (A3)
                            {
                                ((ADODB._Recordset)rs).Find(("XSetID=" + vaNodeKeySplit[0]), 0, ADODB.SearchDirectionEnum.adSearchForward, ADODB.BookmarkEnum.adBookmarkFirst);
                            }
                            else
                            {
                                ((ADODB._Recordset)rs).Find(("refXSetID=" + vaNodeKeySplit[0]), 0, ADODB.SearchDirectionEnum.adSearchForward, ADODB.BookmarkEnum.adBookmarkFirst);
                            }
                            A3 = !((ADODB._Recordset)rs).EOF;
                            if (A3)
                            {
                                // Parsing as double and formatting again turns the stored
                                // reference into plain numeric text, for example "0042" becomes
                                // "42". An empty value raises an error.
                                sOtherNodeID = double.Parse((((ADODB._Recordset)rs).Fields[(object)"refXSetID"].Value).ToString() ?? "").ToString();
                                sParentXSetID = ((object)((ADODB._Recordset)rs).Fields[(object)0].Value).ToString();
                            }
                            else
                            {
                                // No holder row for this parent yet. One is created that
                                // references the parent key, and that key becomes the child's
                                // vrefXSetID.
                                sMsg = "Error in NodeHolder. Cannot add record to NodeHolder. Cannot add new record.";
                                sParentXSetID = (sNodeID + this.NextIDSequence());
                                A3 = PACKAGE_LIST.ToLower().Contains("," + vaNodeKeySplit[1].ToString().ToLower() + ",");
                                if (A3)
                                {
                                    tNames = new object[]
										{
											"XSetID",
											"refXSetID",
											"PKGRefXSetID"
										};
                                    tValues = new object[]
										{
											sParentXSetID,
											(vaNodeKeySplit[0].ToString()),
											(string.IsNullOrEmpty(this.msLOBFilterID) ? null : this.msLOBFilterID)
										};
                                    ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                                }
                                else
                                {
                                    tNames = new object[]
										{
											"XSetID",
											"refXSetID"
										};
                                    tValues = new object[]
										{
											sParentXSetID,
											(vaNodeKeySplit[0].ToString())
										};
                                    ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                                }
                                sOtherNodeID = vaNodeKeySplit[0].ToString();
                            }
                            // mrsNodeDef is still on the holder's NodeDef row, so ChildIDList
                            // gives the child node whose recordset takes the new row.
                            sNodeID = ((object)((ADODB._Recordset)this.mrsNodeDef).Fields[(object)"ChildIDList"].Value).ToString();
                            sNodeName = vaNodeKeySplit[1].ToString();
                            sNextID = (sNodeID + this.NextIDSequence());
                            sMsg = "Error adding new record.";
                            rs = null;
                            tKey1 = sNodeID;
                            rs = (ADODB.Recordset)((VBA._Collection)this.mcolNode).Item(ref tKey1);
                            // Package status is tested on the child name, since sNodeName now
                            // holds it.
                            A3 = PACKAGE_LIST.ToLower().Contains("," + sNodeName.ToLower() + ",");
                            if (A3)
                            {
                                tNames = new object[]
									{
										"XSetID",
										"ParentXSetID",
										"vrefXSetID",
										"PKGRefXSetID"
									};
                                tValues = new object[]
									{
										sNextID,
										sParentXSetID,
										sOtherNodeID,
										(string.IsNullOrEmpty(this.msLOBFilterID) ? null : this.msLOBFilterID)
									};
                                ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                            }
                            else
                            {
                                tNames = new object[]
									{
										"XSetID",
										"ParentXSetID",
										"vrefXSetID"
									};
                                tValues = new object[]
									{
										sNextID,
										sParentXSetID,
										sOtherNodeID
									};
                                ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                            }
                        }
                        else
                        {
                            // Reference-list child: linked to its parent through refXSetID, not
                            // ParentXSetID.
                            A3 = this.msRefXSetIDList.ToLower().Contains("," + vaNodeKeySplit[1].ToString().ToLower() + ",");
                            if (A3)
                            {
                                sMsg = "Error in NodeName. NodeName does not exist. Cannot find node.";
                                A3 = this.msRootCUChapter.ToLower().Contains("," + vaNodeKeySplit[1].ToString().ToLower() + ",");
                                if (A3)
                                {
                                    // For root CU chapters the node ID comes from mcolCUName,
                                    // keyed by the child name.
                                    vaKey = vaNodeKeySplit[1];
                                    sNodeID = ((object)((VBA._Collection)this.mcolCUName).Item(ref vaKey)).ToString();
                                }
                                else
                                {
                                    ((ADODB._Recordset)this.mrsNodeDef).Find("NodePath='" + vaNodeKeySplit[1].ToString() + "'", 0, ADODB.SearchDirectionEnum.adSearchForward, ADODB.BookmarkEnum.adBookmarkFirst);
                                    sNodeID = ((object)((ADODB._Recordset)this.mrsNodeDef).Fields[(object)"NodeID"].Value).ToString();
                                }
                                // A "Location" parent is mapped through QueryLocationRef unless
                                // the child is "location" itself. Only the child side of the
                                // comparison ignores case.
                                A3 = (sNodeName.Equals("Location") && vaNodeKeySplit[1].ToString().ToLower() != "location");
                                if (A3)
                                {
                                    sParentXSetID = this.QueryLocationRef(sParentXSetID, (string)null)[0].ToString();
                                }
                                // sNodeName switches from parent to child here, so the package and
                                // anywhere checks below test the child.
                                sNodeName = vaNodeKeySplit[1].ToString();
                                sNextID = (sNodeID + this.NextIDSequence());
                                sMsg = "Error adding new record.";
                                rs = null;
                                tKey2 = sNodeID;
                                rs = (ADODB.Recordset)((VBA._Collection)this.mcolNode).Item(ref tKey2);
                                A3 = PACKAGE_LIST.ToLower().Contains("," + sNodeName.ToLower() + ",");
                                if (A3)
                                {
                                    tNames = new object[]
										{
											"XSetID",
											"refXSetID",
											"PKGRefXSetID"
										};
                                    tValues = new object[]
										{
											sNextID,
											sParentXSetID,
											(string.IsNullOrEmpty(this.msLOBFilterID) ? null : this.msLOBFilterID)
										};
                                    ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                                }
                                else
                                {
                                    tNames = new object[]
										{
											"XSetID",
											"refXSetID"
										};
                                    tValues = new object[]
										{
											sNextID,
											sParentXSetID
										};
                                    ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                                }
                                // Children listed in msAnywhereList set the parent row's LinkInd
                                // to true through sfld.
                                A3 = this.msAnywhereList.ToLower().Contains("," + sNodeName.ToLower() + ",");
                                if (A3)
                                {
                                    sfld.Value = true;
                                }
                            }
                            else
                            {
                                // Plain child. Its NodeDef row has NodePath equal to the parent's
                                // path, a dot, and the child name; this depends on mrsNodeDef
                                // still being on the parent's row.
                                sMsg = "Error in NodeName. NodeName does not exist. Cannot add new record.";
                                sMsg2 = (((ADODB._Recordset)this.mrsNodeDef).Fields[(object)"NodePath"].Value).ToString() + "." + vaNodeKeySplit[1].ToString();
                                ((ADODB._Recordset)this.mrsNodeDef).Find("NodePath='" + sMsg2 + "'", 0, ADODB.SearchDirectionEnum.adSearchForward, ADODB.BookmarkEnum.adBookmarkFirst);
                                sNodeID = ((object)((ADODB._Recordset)this.mrsNodeDef).Fields[(object)"NodeID"].Value).ToString();
                                sNodeName = vaNodeKeySplit[1].ToString();
                                // When an LOB filter is active, a "locations" child is stored in a
                                // package-level Locations node instead.
                                A3 = (vaNodeKeySplit[1] != null && vaNodeKeySplit[1].ToString().ToLower().Equals("locations") && !string.IsNullOrEmpty(this.msLOBFilter));
                                if (A3)
                                {
                                    // LOBType "C" selects the CommlPackageInfo path; any other
                                    // value selects the PackageInfo path.
                                    A3 = this.LOBType.Equals("C");
                                    if (A3)
                                    {
                                        ((ADODB._Recordset)this.mrsNodeDef).Find("NodePath='CommlPackageInfo.Locations'", 0, ADODB.SearchDirectionEnum.adSearchForward, ADODB.BookmarkEnum.adBookmarkFirst);
                                    }
                                    else
                                    {
                                        ((ADODB._Recordset)this.mrsNodeDef).Find("NodePath='PackageInfo.Locations'", 0, ADODB.SearchDirectionEnum.adSearchForward, ADODB.BookmarkEnum.adBookmarkFirst);
                                    }
                                    vaKey = ((object)((ADODB._Recordset)this.mrsNodeDef).Fields[(object)"NodeID"].Value).ToString();
                                    rs = (ADODB.Recordset)((VBA._Collection)this.mcolNode).Item(ref vaKey);
                                    // The first package row's XSetID takes the package Locations
                                    // node ID as its prefix, and its ParentXSetID is "0".
                                    sParentXSetID = (((ADODB._Recordset)this.mrsNodeDef).Fields[(object)"NodeID"].Value + this.NextIDSequence());
                                    sMsg = "Error adding new record.";
                                    tNames = new object[]
										{
											"XSetID",
											"ParentXSetID"
										};
                                    tValues = new object[]
										{
											sParentXSetID,
											"0"
										};
                                    ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                                    // sNodeID is still the child Locations node ID found above, so
                                    // this second row takes that prefix. It is added to the same
                                    // package recordset, with msLOBFilterID as its parent and the
                                    // first row as ChildXSetID.
                                    sNextID = (sNodeID + this.NextIDSequence());
                                    vaNames = new object[]
										{
											"XSetID",
											"ParentXSetID",
											"ChildXSetID"
										};
                                    vaValues = new object[]
										{
											sNextID,
											this.msLOBFilterID,
											sParentXSetID
										};
                                    ((ADODB._Recordset)rs).AddNew(vaNames, vaValues);
                                    // sNodeID is switched to the package node, so the returned
                                    // Fields come from the recordset both rows went into.
                                    sNodeID = ((object)((ADODB._Recordset)this.mrsNodeDef).Fields[(object)"NodeID"].Value).ToString();
                                }
                                else
                                {
                                    sNextID = (sNodeID + this.NextIDSequence());
                                    sMsg = "Error adding new record.";
                                    rs = null;
                                    vaKey = sNodeID;
                                    rs = (ADODB.Recordset)((VBA._Collection)this.mcolNode).Item(ref vaKey);
                                    // PKGRefXSetID is written here only when msLOBFilterID is not
                                    // empty.
                                    A3 = (PACKAGE_LIST.ToLower().Contains("," + sNodeName.ToLower() + ",") && !string.IsNullOrEmpty(this.msLOBFilterID));
                                    if (A3)
                                    {
                                        tNames = new object[]
											{
												"XSetID",
												"ParentXSetID",
												"PKGRefXSetID"
											};
                                        tValues = new object[]
											{
												sNextID,
												sParentXSetID,
												(string.IsNullOrEmpty(this.msLOBFilterID) ? null : this.msLOBFilterID)
											};
                                        ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                                    }
                                    else
                                    {
                                        tNames = new object[]
											{
												"XSetID",
												"ParentXSetID"
											};
                                        tValues = new object[]
											{
												sNextID,
												sParentXSetID
											};
                                        ((ADODB._Recordset)rs).AddNew(tNames, tValues);
                                    }
                                }
                            }
                        }
                    }
                }
                // In each branch sNodeID ends as the node whose recordset took the final new row,
                // so that recordset's Fields are returned.
                vaKey = sNodeID;
                ADODB.Fields result = ((ADODB._Recordset)(ADODB.Recordset)((VBA._Collection)this.mcolNode).Item(ref vaKey)).Fields;
                rs = null;
                sfld = null;
                // Set only on success; the catch block clears it.
                this.msLastXSetID = sNextID;
                return result;
            }
            catch (System.Exception ex)
            {
                // Cleared so callers see no ID from a failed add.
                msLastXSetID = "";
                rs = null;
                sfld = null;

                // The flag was cleared on entry, so true here means the error was already recorded
                // during this call. The message then only gets the "AddNew." prefix, and the
                // msLastErr fields are not overwritten.
                A3 = this.mbLastErrSet;
                if (A3)
                {
                    throw new System.Exception("AddNew." + ex.Message + ex.Source);
                }
                else
                {
                    // The first time, the error is recorded: the source, and the text of the
                    // failing step joined to the raw error.
                    this.mbLastErrSet = true;
                    this.msLastErrSource = "AddNew";
                    // Two newlines separate the step text from the underlying error message.
                    A2 = new string('\n', 2);
                    this.msLastErrDescription = string.Concat(sMsg, A2, ex.Message);
                    // The thrown message joins mlLastErrNumber, the source and the description
                    // with no separators.
                    throw new System.Exception(this.mlLastErrNumber.ToString() + this.msLastErrSource + this.msLastErrDescription);
                }
            }
        }
    }
}
