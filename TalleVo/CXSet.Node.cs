/*
 * Resolves a node key into an ADODB recordset of node records. The records come from recordsets
 * cached in mcolNode, and mrsNodeDef supplies the node definitions. A key without a dot can be one
 * of three things: a numeric XSetID (or, when it is four characters or fewer, a NodeID), a
 * node-holder name, or a node path. A dotted key gives a parent XSetID and a child node name; the
 * child is reached through the refXSetID list, the ID-reference index, a node holder, or a nested
 * recordset column on the parent row. Most paths clone the cached recordset so that Find and
 * Filter do not move the shared one. The clone is then narrowed by the caller's ADO filter
 * together with refXSetID, PKGRefXSetID or the LOB filter ID. sErrMsg is reset before each risky
 * step so the catch can report which stage failed.
 */
using System;

namespace TalleVo
{
    public partial class CXSet : MMain
    {
        /// <summary>
        /// Several lookup misses return null: an unknown node path, an empty parent NodeID, a
        /// failed clone, a missing child field, or a failed location reference. The catch also
        /// returns null for errors whose message is not a node or filter error. The catch rethrows
        /// the other errors as new exceptions.
        /// </summary>
        public ADODB.Recordset Node(string sNodeKey, string sFilter)
        {
            ADODB.Recordset rsNode;
            string sErrMsg = "";

            // Local Variables
            string sNodeID = "";
            string sCUID;
            string sNodeName = "";
            string sNodePath = "";
            string sReferenceXSetID = "";
            string sFilterList = "";
            string sXSetIDList = "";
            string sCUNode = "";
            bool bReadOnly = false;

            object vNode;
            object vKey;
            string sEscape;

            //Local Variables
            string[] sFilterArr;
            string sFilterCriteria;

            int lNodeKey;

            ADODB.Recordset recordsetReturn = null;

            try
            {

                // The flag is cleared on entry. The catch tests it to tell whether an error has
                // already been recorded during this call, and if so it rethrows with a "Node."
                // prefix instead of overwriting the stored description.
                mbLastErrSet = false;

                // Only the first two parts of a dotted key are read, as parent XSetID and child
                // node name; any further parts are ignored.
                sFilterArr = sNodeKey.Split('.');
        
                // A key without a dot is a numeric ID, a node-holder name or a node path, and the
                // tests below take them in that order.
                if (sFilterArr.Length == 1)
                {
        
                    // The key counts as numeric only when int.TryParse accepts it. Any other key,
                    // including a name, falls through to the node-holder and node-path branches.
                    if (int.TryParse(sNodeKey, out lNodeKey))
                    {
                        //Return child node of passed in XSetID. 
                        // Need to find NodeType based on passed in xsetID
            
                        //Get the NodeID from the XSetID
                        sErrMsg = "Error in XSetID. XSetID is invalid or has been deleted. Cannot find node.";
                        // The length decides how the number is read. A key such as "10245" is
                        // treated as an XSetID and mapped to its NodeID. A key such as "37" is
                        // used directly as a NodeID, and the request becomes read-only: the whole
                        // node recordset is returned, narrowed only by the LOB filter rules below.
                        if (sNodeKey.Length > 4)
                        {

                            sNodeID = GetNodeID(sNodeKey);
                        }
                        else
                        {
                            sNodeID = sNodeKey;
                            bReadOnly = true;
                        }

                        // All the list fields here are matched by wrapping the name in commas. An
                        // entry can only match if the list holds it with a comma on each side,
                        // which also keeps "5" from matching inside "15".
                        if (msRootCUID.Contains("," + sNodeID + ","))
                        {
                            vNode = sNodeID;
                            // Root CU nodes take their name from mcolCUID and leave sNodePath
                            // empty. So for them the NodePath-equals-NodeName test further down
                            // cannot succeed unless the name is also empty.
                            sNodeName = mcolCUID.Item(ref vNode).ToString();
                        }
                        else
                        {
                            ((ADODB.Recordset)mrsNodeDef).Find("NodeID=" + sNodeID, 0, ADODB.SearchDirectionEnum.adSearchForward, 1);
                            // The Find above passes bookmark 1 as its start, so it searches from
                            // the first record whatever the current position is. A miss leaves
                            // mrsNodeDef at EOF, and this Fields read then throws; the catch
                            // reports it with the XSetID message set above.
                            sNodeName = ((ADODB.Recordset)mrsNodeDef).Fields["NodeName"].Value.ToString();
                            sNodePath = ((ADODB.Recordset)mrsNodeDef).Fields["NodePath"].Value.ToString();
                        }
            
                        // Return the child node
                        sErrMsg = "Error in NodeID. Node does not exist in index. Cannot find node.";
                        vKey = sNodeID;
                        // Clone gives a recordset over the same cached data with its own cursor
                        // and Filter. Because of that, the Find and Filter calls below do not move
                        // the recordset stored in mcolNode.
                        rsNode = ((ADODB.Recordset)mcolNode.Item(ref vKey)).Clone(ADODB.LockTypeEnum.adLockUnspecified);
                        // Any filter on the clone is cleared so that the following Find and the
                        // read-only filters work on every record of the node.
                        if (!rsNode.Filter.Equals(0))
                        {
                            rsNode.Filter = 0;
                        }
                        // A read-only request (a short NodeID) returns the whole node. It skips
                        // the XSetID positioning below and applies only the LOB-based narrowing.
                        if (bReadOnly)
                        {
                            // For nodes listed in PACKAGE_LIST, and only while a LOB filter is
                            // set, the result is cut down to the single record whose XSetID is the
                            // current LOB filter ID.
                            if (PACKAGE_LIST.ToLower().Contains("," + sNodeName.ToLower() + ",") && !string.IsNullOrEmpty(msLOBFilter))
                            {
                                rsNode.Filter = "XSetID=" + msLOBFilterID;
                            }
                            else if (sNodeName.ToUpper().Equals("packageinfo".ToUpper()) || sNodeName.ToUpper().Equals("commlpackageinfo".ToUpper()))
                            {
                                // The packageinfo nodes are cut to the LOB filter record when a
                                // LOB filter exists; otherwise any filter is removed and all their
                                // rows are returned.
                                if (!string.IsNullOrEmpty(msLOBFilter))
                                {
                                    rsNode.Filter = "XSetID=" + msLOBFilterID;
                                }
                                else
                                {
                                    rsNode.Filter = 0;
                                }
                            }
                            else if (sNodeName.Equals("Locations"))
                            {
                                // Locations rows are matched on ParentXSETID, so this filter keeps
                                // the locations that belong to the current LOB filter ID. Without
                                // a LOB filter the Locations node keeps no filter.
                                if (!string.IsNullOrEmpty(msLOBFilter))
                                {
                                    rsNode.Filter = "ParentXSETID=" + msLOBFilterID;
                                }

                            }
                            else if (sNodeName.Equals("Location"))
                            {
                                // The cursor is placed on the first Location record, because its
                                // XSETID is passed to QueryLocationRef and may also become the
                                // filter below.
                                rsNode.MoveFirst();
                                if (!string.IsNullOrEmpty(msLOBFilter))
                                {

                                    // Element 0 of the QueryLocationRef result is used as the
                                    // reference, and only its first character is tested below:
                                    // a first digit above '0' narrows the node to the first location.
                                    sReferenceXSetID = QueryLocationRef(rsNode.Fields["XSETID"].Value.ToString(), null)[0].ToString();
                                    ((ADODB.Recordset)mrsNodeDef).Find("NodeID=" + sNodeID, 0, ADODB.SearchDirectionEnum.adSearchForward, 1);
                                    if (sReferenceXSetID.ToString()[0] > '0')
                                    {

                                        rsNode.Filter = "XSETID=" + rsNode.Fields["XSETID"].Value;

                                    }
                                }
                            }

                            // The read-only result leaves this method here, so the XSetID Find and
                            // the refXSetID handling below apply only to keys longer than four
                            // characters.
                            recordsetReturn = rsNode;
                            return recordsetReturn;
                        }
                        //Get the ParentXSetID of the child node and find the node in the tree
                        rsNode.Find("XSetID=" + sNodeKey, 0, ADODB.SearchDirectionEnum.adSearchForward, 1);

                        // This depends on the Find above having put the clone on the record whose
                        // XSetID is the key. Nodes named in msRefXSetIDList are narrowed to the
                        // rows sharing that record's refXSetID.
                        if (msRefXSetIDList.ToLower().Contains("," + sNodeName.ToLower() + ","))
                        {
                            //Get the ParentXSetID of the Child
                            sReferenceXSetID = (rsNode.Fields["refXSetID"].Value).ToString();
                            // A database null reads as an empty string through ToString, which is
                            // why the empty case is mapped to "0" here.
                            if (string.IsNullOrEmpty(sReferenceXSetID))
                            {
                                //Just in case we have nulls in the last record and not all nodes have ReferenceXsetID's
                                sReferenceXSetID = "0";
                            }

                            sErrMsg = "Error in Filter. Filter must be a valid ADO filter5.";
                            // As an example, with refXSetID 7 and the filter "A=1 or B=2" the
                            // split gives "A=1" and "B=2". The resulting filter is "(refXSetID=7
                            // AND A=1) OR (refXSetID=7 AND B=2)".
                            if (!string.IsNullOrEmpty(sFilter))
                            {
                                // ADO takes no OR inside an AND group, so the refXSetID
                                // condition is ANDed onto each OR term of the caller's filter.
                                rsNode.Filter = "(refXSetID=" + sReferenceXSetID + " AND " + string.Join(") OR (refXSetID=" + sReferenceXSetID + " AND ", System.Text.RegularExpressions.Regex.Split(sFilter, " or ", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) + ")";
                            }
                            else
                            {
                                // Without a caller filter, every row under the same refXSetID is
                                // returned, including the requested record.
                                rsNode.Filter = "refXSetID=" + sReferenceXSetID;
                            }

                            sErrMsg = "Error in NodeID. Node does not exist in index. Cannot find node.";

                            recordsetReturn = rsNode;
                        }
                        else
                        {
                            // A NodePath equal to the NodeName marks a node that sits directly
                            // under the root. The caller's filter is applied as given, with no
                            // parent restriction.
                            if (sNodePath.Equals(sNodeName))
                            {
                                // Node is member of root (CU) so it only has one child. Bia IC_CUID, IC_ClaimSupplemental. Return Node.
                                sErrMsg = "Error in Filter. Filter must be a valid ADO filter.";
                                if (!string.IsNullOrEmpty(sFilter))
                                {
                                    rsNode.Filter = sFilter;
                                }
                                else
                                {
                                    // MoveFirst is guarded by RecordCount because it cannot be
                                    // called on an empty recordset.
                                    if (rsNode.RecordCount > 0)
                                    {
                                        rsNode.MoveFirst();
                                    }
                                }

                                if (!string.IsNullOrEmpty(sFilter))
                                {
                                    rsNode.Filter = sFilter;
                                }
                                else
                                {
                                    if (rsNode.RecordCount > 0)
                                    {
                                        rsNode.MoveFirst();
                                    }
                                }

                                //Return Node
                                sErrMsg = "Error in NodeID. Node does not exist in index. Cannot find node.";

                                recordsetReturn = rsNode;
                            }
                            else
                            {
                                //Get the ParentXSetID of the Child
                                sReferenceXSetID = rsNode.Fields["ParentXSetID"].Value.ToString();
                                // The requested record's ParentXSetID is used to find the parent's
                                // node type. The recordset cached under that NodeID is then opened
                                // to reach the parent row.
                                sNodeID = GetNodeID(sReferenceXSetID);
                                rsNode = null;
                                sErrMsg = "Error in NodeID. Node does not exist in index. Cannot find node.";

                                vKey = sNodeID;

                                rsNode = ((ADODB.Recordset)mcolNode.Item(ref vKey)).Clone(ADODB.LockTypeEnum.adLockUnspecified);

                                //Find the ParentRecord
                                if (!rsNode.Filter.Equals(0))
                                {
                                    rsNode.Filter = 0;
                                }
                                // The parent row has to be current before its column is read,
                                // because the column read below takes its value from the current
                                // record.
                                rsNode.Find("XSetID=" + sReferenceXSetID, 0, ADODB.SearchDirectionEnum.adSearchForward, 1);

                                sErrMsg = "Error in NodeID. Node does not exist in index. Cannot find node.";
                                // On the parent row, the column named after the child node holds
                                // the child rows as a nested Recordset, and that nested recordset
                                // is the result. If the Find missed, the parent recordset sits at
                                // EOF and this read throws.
                                recordsetReturn = (ADODB.Recordset)rsNode.Fields[sNodeName].Value;

                                sErrMsg = "Error in Filter. Filter must be a valid ADO filter6.";
                                // Only the caller's filter is applied to the nested recordset.
                                // Without one, the nested recordset is returned as read.
                                if (!string.IsNullOrEmpty(sFilter))

                                    recordsetReturn.Filter = sFilter;
                            }
                        }
                    }
                    else if (NODE_HOLDER_LIST.ToLower().Contains("," + sNodeKey.ToLower() + ","))
                    {
                        //its a NodeHolder like Note, Contacts, Files, Tasks ect... Allow them to add a record
                        sErrMsg = "Error in NodeName. NodeName does not exist. Cannot add new record.";
                        ((ADODB.Recordset)mrsNodeDef).Find("NodePath='" + sNodeKey + "s'", 0, ADODB.SearchDirectionEnum.adSearchForward, 1);
                        // Holder nodes are defined under the plural path: the key with "s"
                        // appended, as in "Note" giving "Notes". The NodeID of that holder
                        // definition is what selects the cached recordset.
                        sNodeID = ((ADODB.Recordset)mrsNodeDef).Fields["NodeID"].Value.ToString();

                        //Get the Node Type from the collection
                        sErrMsg = "Error in NodeID. Node does not exist in index. Cannot find node.";

                        vKey = sNodeID;

                        rsNode = ((ADODB.Recordset)mcolNode.Item(ref vKey)).Clone(ADODB.LockTypeEnum.adLockUnspecified);

                        if (!rsNode.Filter.Equals(0))
                        {
                            rsNode.Filter = 0;
                        }
                        // The search is for the holder record whose refXSetID is 0. Its column
                        // named after the key holds the nested child rows.
                        rsNode.Find("refXSetID=0", 0, ADODB.SearchDirectionEnum.adSearchForward, 1);
                        // EOF means no holder record with refXSetID 0 exists yet, so a temporary
                        // one is made below to get at the structure of the nested recordset.
                        if (rsNode.EOF)
                        {
                            sErrMsg = "Error in NodeHolder. Cannot add record to NodeHolder. Cannot add new record.";
                            // AddNew adds a blank holder row, and the nested column of that row
                            // gives an empty child recordset with the right fields.
                            rsNode.AddNew();

                            sErrMsg = "Error in NodeID. Node deos not exist in index. Cannot find node.";
                            recordsetReturn = (ADODB.Recordset)rsNode.Fields[sNodeKey].Value;
                            // The temporary holder row is deleted straight after its nested
                            // recordset is read. The reference taken in the step above is kept and
                            // returned.
                            rsNode.Delete();
                            if (!string.IsNullOrEmpty(sFilter))
                            {
                                sErrMsg = "Error in Filter. Filter must be a valid ADO filter.";
                                recordsetReturn.Filter = sFilter;
                            }
                        }
                        else
                        {
                            sErrMsg = "Error in NodeID. Node does not exist in index. Cannot find node.";
                            // When a holder record exists, its nested recordset holds the existing
                            // child rows and is returned with the optional filter.
                            recordsetReturn = (ADODB.Recordset)rsNode.Fields[sNodeKey].Value;
                            if (!string.IsNullOrEmpty(sFilter))
                            {
                                sErrMsg = "Error in Filter. Filter must be a valid ADO filter7.";
                                recordsetReturn.Filter = sFilter;
                            }
                        }
                    }
                    else
                    {
                        //Get the NodeType collection from the NodeID passed in
                        sErrMsg = "Error in NodeName. NodeName does not exist. Cannot find node.";
                        // Names in msRootCUChapter are root chapters. mcolCUName maps them to a
                        // NodeID, and the name keeps the caller's casing.
                        if (msRootCUChapter.ToLower().Contains("," + sNodeKey.ToLower() + ","))
                        {
                            // Collection contains named Claim or ClaimSupplemental
                            vKey = sNodeKey;
                            sNodeID = mcolCUName.Item(ref vKey).ToString();
                            sNodeName = sNodeKey;
                        }
                        else
                        {
                            ((ADODB.Recordset)mrsNodeDef).Find("NodePath='" + sNodeKey + "'", 0, ADODB.SearchDirectionEnum.adSearchForward, 1);
                            // An unknown node path ends the call with null rather than an error.
                            if (((ADODB.Recordset)mrsNodeDef).BOF || ((ADODB.Recordset)mrsNodeDef).EOF)
                            {
                                // Not Found
                                return null;
                            }

                            sNodeID = ((ADODB.Recordset)mrsNodeDef).Fields["NodeID"].Value.ToString();
                            // The name is lowercased here, so the name tests below match whatever
                            // casing the caller used.
                            sNodeName = sNodeKey.ToLower();
                        }

                        sErrMsg = "Error in NodeID. Node does not exist in index. Cannot find node.";

                        vKey = sNodeID;
                        try
                        {
                            // If mcolNode has no recordset for this NodeID, the call returns null
                            // instead of raising the node error.
                            rsNode = ((ADODB.Recordset)mcolNode.Item(ref vKey)).Clone(ADODB.LockTypeEnum.adLockUnspecified);
                        }
                        catch
                        {
                            return null;
                        }
                        //Return Node
                        sErrMsg = "Error in Filter. Filter must be a valid ADO filter8.";
                        // For the packageinfo nodes, the caller's filter takes precedence. Failing
                        // that, the LOB filter record is used, and failing both, the filter is
                        // removed.
                        if (sNodeName.ToLower().Equals("packageinfo") || sNodeName.ToLower().Equals("commlpackageinfo"))
                        {
                            if (!string.IsNullOrEmpty(sFilter))
                            {
                                rsNode.Filter = sFilter;
                            }
                            else if (msLOBFilter.Length > 0)
                            {
                                // msLOBFilter is tested with .Length here, so it must not be null
                                // on this path.
                                rsNode.Filter = "XSetID=" + msLOBFilterID;
                            }
                            else
                            {
                                rsNode.Filter = 0;
                            }
                        }
                        else if (PACKAGE_LIST.ToLower().Contains("," + sNodeName.ToLower() + ",") && !string.IsNullOrEmpty(msLOBFilter))
                        {
                            // As an example, with package ID 12 and the filter "A=1 or B=2" the
                            // result is "(PKGRefXSetID=12 AND A=1) OR (PKGRefXSetID=12 AND B=2)".
                            if (!string.IsNullOrEmpty(sFilter))
                            {
                                // Package lists are limited to records whose PKGRefXSetID is the
                                // current package. ADO takes no OR inside an AND group, so the
                                // package condition is ANDed onto each OR term of the caller's filter.
                                rsNode.Filter = "(PKGRefXSetID=" + msLOBFilterID + " AND " + string.Join(") OR (PKGRefXSetID=" + msLOBFilterID + " AND ", System.Text.RegularExpressions.Regex.Split(sFilter, " or ", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) + ")";
                            }
                            else
                            {
                                // Without a caller filter, all records of this package node that
                                // belong to the current package are returned.
                                rsNode.Filter = "PKGRefXSetID=" + msLOBFilterID;
                            }
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(sFilter))
                            {
                                rsNode.Filter = sFilter;
                            }
                            else
                            {
                                // A clone that carries a filter is cleared. One with no filter but
                                // with rows is moved to its first record, so the caller starts at
                                // the top.
                                if (!rsNode.Filter.Equals(0))
                                {
                                    rsNode.Filter = 0;
                                }
                                else if (rsNode.RecordCount > 0)
                                {
                                    rsNode.MoveFirst();
                                }
                            }
                        }

                        sErrMsg = "Error in NodeID. Node does not exist in index. Cannot find node.";
                        recordsetReturn = rsNode;
                            
                        // This path returns as soon as it has built its result and does not reach
                        // the shared return at the end of the try.
                        return recordsetReturn;
                    }
                }
                else
                {
                    // A dotted key such as "12345.Notes" names a parent XSetID and a child node
                    // name. All the lookups below start from the parent.
                    sErrMsg = "Error in Parent XSetID. XSetID is invalid or has been deleted. Cannot return node.";
                    //We are looking for a child node of an XSetID
                    //Get the NodeID from the Parent XSetID
                    sNodeID = GetNodeID(sFilterArr[0]);

                    // If GetNodeID returns empty for the parent XSetID, the parent is unknown and
                    // null is returned instead of an error.
                    if (string.IsNullOrEmpty(sNodeID))
                    {
                        // Not Found
                        return null;
                    }
                    ((ADODB.Recordset)mrsNodeDef).Find("NodeID=" + sNodeID, 0, ADODB.SearchDirectionEnum.adSearchForward, 1);

                    // The parent's NodeName decides below how the reference XSetID is found and
                    // which IDREF_LIST entry is looked up.
                    sNodeName = ((ADODB.Recordset)mrsNodeDef).Fields["NodeName"].Value.ToString();

                    //Get the Record from the collection of most recently accessed nodes
                    sErrMsg = "Error in NodeID. Node does not exist in index. Cannot find node.";

                    vKey = sNodeID;

                    // The parent's cached recordset is cloned so that the Find below can search it
                    // without moving the shared copy.
                    rsNode = ((ADODB.Recordset)mcolNode.Item(ref vKey)).Clone(ADODB.LockTypeEnum.adLockUnspecified);

                    if (!rsNode.Filter.Equals(0))
                    {
                        rsNode.Filter = 0;
                    }
                    //We must find the parent so we can get the collection object    
                    rsNode.Find("XSetID=" + sFilterArr[0], 0, ADODB.SearchDirectionEnum.adSearchForward, 1);

                    // For a Location parent, the reference depends on the parent's NodeID and on
                    // the child name. Other parents use the first field of the parent row.
                    if (sNodeName.Equals("Location"))
                    {
                        // When NodeID returns "80" for the parent and the child is not itself
                        // Location, the reference comes from QueryLocationRef with the LOB filter
                        // ID. Element 0 of that result is used.
                        if (NodeID(sFilterArr[0]).Equals("80") && !sFilterArr[1].Equals("Location"))
                        {
                            try
                            {
                                sReferenceXSetID = QueryLocationRef(rsNode.Fields[0].Value.ToString(), msLOBFilterID)[0].ToString();
                            }
                            catch
                            {
                                // A failed location lookup sets the reference to null, and the
                                // null test below turns that into a null result.
                                sReferenceXSetID = null;
                            }
                        }
                        else
                        {
                            // The first field of the record found for the parent XSetID becomes
                            // the reference. If there are no rows, the reference stays empty.
                            if (rsNode.RecordCount > 0)
                            {
                                sReferenceXSetID = rsNode.Fields[0].Value.ToString();
                            }

                        }
                    }
                    else
                    {
                        // This relies on the Find above having placed the cursor on the parent's
                        // record. A missed Find leaves the cursor at EOF, and this read then
                        // throws.
                        if (rsNode.RecordCount > 0)
                        {
                            sReferenceXSetID = rsNode.Fields[0].Value.ToString();
                        }

                    }

                    // sReferenceXSetID starts as an empty string, so this is reached with null
                    // only after the catch above. An empty parent recordset carries the empty
                    // string on into the filters.
                    if (sReferenceXSetID == null)
                    {
                        return null;
                    }


                    //Check for the queried node name as both a child of Left Child or the queried node name available as a link from the LOB object
                    if (sNodeName.Equals("Locations"))
                    {
                        // A Locations parent is looked up in IDREF_LIST under the singular name
                        // Location.
                        sCUNode = "Location";
                    }
                    else
                    {
                        sCUNode = sNodeName;
                    }


                    // IDREF_LIST holds "parent.child" pairs. For a Locations parent and a child X,
                    // the list must contain ",location.x," for the index path to be taken.
                    if (IDREF_LIST.ToLower().Contains("," + sCUNode.ToLower() + "." + sFilterArr[1].ToString().ToLower() + ","))
                    {
                        //Return the  the Node. LOB Node
                        vNode = msIDRefIndexKey;
                        // The ID-reference index recordset stored under msIDRefIndexKey is
                        // filtered in place, not cloned. After the result is built its Filter is
                        // reset to 0, so that other lookups see every index row again.
                        if(PACKAGE_LIST.ToLower().Contains("," + sFilterArr[1].ToString().ToLower() + ","))
                        {
                            //The Claim or ClaimSupplemental Record
                            ((ADODB.Recordset)mcolNode.Item(ref vNode)).Filter = "IDXSetID=" + sReferenceXSetID + " AND IDrefNodeName='" + sFilterArr[1].ToString() + "'";
                        }
                        else
                        {
                            //its a LOBExtension object or just a link from another LOB or LOBExtension like touchpoints
                            ((ADODB.Recordset)mcolNode.Item(ref vNode)).Filter = "IDXSetID=" + sReferenceXSetID + " AND IDRefNodeName='" + sFilterArr[1].ToString() + "'";
                        }

                        //Check to see if the reference exists in the LOBIndex
                        if (((ADODB.Recordset)mcolNode.Item(ref vNode)).EOF)
                        {
                            //LOB node not filled or added yet
                            vKey = sNodeID;
                            // When no index row matches, the result is a clone of the parent's
                            // node filtered to XSetID=-1. The caller gets the recordset's fields
                            // with no rows, provided no record has XSetID -1.
                            rsNode = ((ADODB.Recordset)mcolNode.Item(ref vKey)).Clone(ADODB.LockTypeEnum.adLockUnspecified);
                            rsNode.Filter = "XSetID=-1";
                        }
                        else
                        {
                            // The target node type is taken from the IDRefXSetID of the first
                            // matching index row only. The later index rows are then checked
                            // against that one node's records.
                            sNodeID = GetNodeID(((ADODB.Recordset)mcolNode.Item(ref vNode)).Fields["IDRefXSetID"].Value.ToString());

                            vKey = sNodeID;
                            rsNode = ((ADODB.Recordset)mcolNode.Item(ref vKey)).Clone(ADODB.LockTypeEnum.adLockUnspecified);

                            // The caller's filter first narrows the target records. Only the
                            // XSetIDs that pass it are collected in the loop below.
                            if (!string.IsNullOrEmpty(sFilter))
                            {
                                rsNode.Filter = sFilter;
                            }
                            else
                            {
                                rsNode.Filter = 0;
                            }

                            //We need to get the XSetIDs
                            while (!rsNode.EOF)
                            {
                                // Every XSetID allowed by the caller's filter is collected, for
                                // example "5,9,". The test below puts a comma in front and matches
                                // ",ID,", so an ID such as 5 does not match inside 15.
                                sXSetIDList = sXSetIDList + rsNode.Fields[0].Value.ToString() + ",";
                                rsNode.MoveNext();
                            }

                            //Grab the IDXSetID that has already been moved and build an or string
                            while (!((ADODB.Recordset)mcolNode.Item(ref vNode)).EOF)
                            {
                                // As an example, with sXSetIDList "5,9," and index rows referring
                                // to 9 and 15, only 9 matches. sFilterList then becomes " OR
                                // XSetID=9".
                                if (("," + sXSetIDList).Contains("," + ((ADODB.Recordset)mcolNode.Item(ref vNode)).Fields["IDRefXSetID"].Value.ToString() + ","))
                                {
                                    sFilterList = sFilterList + " OR XSetID=" + ((ADODB.Recordset)mcolNode.Item(ref vNode)).Fields["IDRefXSetID"].Value.ToString();
                                }
                                ((ADODB.Recordset)mcolNode.Item(ref vNode)).MoveNext();
                            }

                            //Only return the LOB Nodes that are referenced
                            if (!string.IsNullOrEmpty(sFilterList))
                            {
                                vKey = sNodeID;
                                // Substring(4) removes the leading " OR ", so " OR XSetID=9 OR
                                // XSetID=12" becomes "XSetID=9 OR XSetID=12".
                                rsNode.Filter = sFilterList.Substring(4);
                            }
                            else
                            {
                                vKey = sNodeID;
                                // If none of the referenced records passed the caller's filter,
                                // XSetID=-1 returns an empty recordset that keeps the node's
                                // structure.
                                rsNode.Filter = "XSetID=-1";
                            }
                        }

                        ((ADODB.Recordset)mcolNode.Item(ref vNode)).Filter = 0;

                        //Return the filtered recordset
                        recordsetReturn = rsNode;

                    }
                    else
                    {
                        //See if this is a NodeHolder Type
                        if (NODE_HOLDER_LIST.ToLower().Contains("," + sFilterArr[1].ToString().ToLower() + ","))
                        {
                            //Find the NodePath for the nodename
                            ((ADODB.Recordset)mrsNodeDef).Find("NodePath='" + sFilterArr[1].ToString() + "s'", 0, ADODB.SearchDirectionEnum.adSearchForward, 1);

                            //Set the NodeID to the found nodename path ({nodename}s) node i.e. = IC_Notes
                            sNodeID = ((ADODB.Recordset)mrsNodeDef).Fields["NodeID"].Value.ToString();
                            // The holder definition sits under the plural path of the child name,
                            // as in "Note" giving "Notes". Its NodeID selects the cached holder
                            // recordset.
                            rsNode = null;
                            //Get the Recordset from the Collection
                            sErrMsg = "Error in NodeID. Node does not exist in index. Cannot find node.";

                            vKey = sNodeID;

                            rsNode = ((ADODB.Recordset)mcolNode.Item(ref vKey)).Clone(ADODB.LockTypeEnum.adLockUnspecified);

                            if (!rsNode.Filter.Equals(0))
                            {
                                rsNode.Filter = 0;
                            }
                            // If the holder and the parent are the same node type, the parent
                            // XSetID identifies the holder row directly. Otherwise the holder row
                            // points to the parent through refXSetID.
                            if (sNodeID.Equals(GetNodeID(sFilterArr[0])))
                            {
                                rsNode.Find("XSetID=" + sFilterArr[0], 0, ADODB.SearchDirectionEnum.adSearchForward, 1);
                            }
                            else
                            {
                                rsNode.Find("refXSetID=" + sFilterArr[0], 0, ADODB.SearchDirectionEnum.adSearchForward, 1);
                            }

                            //Check to see if it is an new record();
                            if (rsNode.EOF)
                            {
                                // When no holder row exists, a blank one is added only long enough
                                // to read its nested recordset's structure, and is then deleted.
                                sErrMsg = "Error in NodeHolder. Cannot add record to NodeHolder. Cannot add new record.";
                                //Add New as a way to get the structure
                                rsNode.AddNew();

                                sErrMsg = "Error in NodeID. Node does not exist in index. Cannot find node.";
                                // On the temporary row, the nested column named by the child gives
                                // an empty child recordset. That recordset is the result, and the
                                // temporary row is deleted on the next line.
                                recordsetReturn = (ADODB.Recordset)rsNode.Fields[sFilterArr[1].ToString()].Value;
                                rsNode.Delete();
                                if (!string.IsNullOrEmpty(sFilter))
                                {
                                    sErrMsg = "Error in Filter. Filter must be a valid ADO filter.";
                                    recordsetReturn.Filter = sFilter;
                                }
                            }
                            else
                            {
                                //Return the first child node
                                sErrMsg = "Error in NodeID. Node does not exist in index. Cannot find node.";
                                // The found holder row's nested column holds the child rows under
                                // this parent.
                                recordsetReturn = (ADODB.Recordset)rsNode.Fields[sFilterArr[1].ToString()].Value;
                                if (!string.IsNullOrEmpty(sFilter))
                                {
                                    sErrMsg = "Error in Filter. Filter must be valid ADO filter.";
                                    recordsetReturn.Filter = sFilter;
                                }
                            }
                        }
                        else
                        {
                            //Check to see if this is a reference node and get the NodeType from it   ///
                            if (msRefXSetIDList.ToLower().Contains("," + sFilterArr[1].ToString().ToLower() + ","))
                            {
                                //Get the NodeType collection from the NodeID passed in
                                sErrMsg = "Error in NodeName. NodeName does not exist. Cannot find node.";
                                // Root chapter names resolve to a NodeID through mcolCUName. This
                                // test is case-sensitive, unlike the lowercase list checks around
                                // it.
                                if (msRootCUChapter.Contains("," + sFilterArr[1].ToString() + ","))
                                {
                                    // Collection contains named Claim or ClaimSupplemental
                                    vKey = sFilterArr[1];
                                    sNodeID = mcolCUName.Item(ref vKey).ToString();

                                }
                                else
                                {
                                    ((ADODB.Recordset)mrsNodeDef).Find("NodePath='" + sFilterArr[1].ToString() + "'", 0, ADODB.SearchDirectionEnum.adSearchForward, 1);
                                    // The child name is looked up as a NodePath. A miss leaves
                                    // mrsNodeDef at EOF and this read throws, and the catch
                                    // reports it with the NodeName message.
                                    sNodeID = ((ADODB.Recordset)mrsNodeDef).Fields["NodeID"].Value.ToString();
                                }
                        
                                rsNode = null;

                                sErrMsg = "Error in NodeID. Node does not exist in index. Cannot find node.";

                                vKey = sNodeID;
                                try
                                {
                                    rsNode = ((ADODB.Recordset)mcolNode.Item(ref vKey)).Clone(ADODB.LockTypeEnum.adLockUnspecified);
                                }
                                catch
                                {
                                    // If mcolNode holds no recordset for the child's NodeID, the
                                    // call returns null.
                                    return null;
                                }
                                //Return the filtered recordset
                                sErrMsg = "Error in Filter. Filter must be a valid ADO filter1.";
                                if (!string.IsNullOrEmpty(sFilter))
                                {
                                    // Package children are limited to the current package with
                                    // PKGRefXSetID as well as refXSetID, but only while
                                    // msLOBFilter is not empty.
                                    if (PACKAGE_LIST.ToLower().Contains("," + sFilterArr[1].ToString().ToLower() + ",") && msLOBFilter != "")
                                    {
                                        if (sFilter.ToLower().Contains(" or "))
                                        {
                                            sFilterCriteria = "";
                                            // sFilterArr is reused here for the lowercased filter
                                            // terms, so the dotted key's parts are not available
                                            // after this point. Only the filter terms are read
                                            // from it from here on.
                                            sFilterArr = sFilter.ToLower().Split(new[] { " or " }, StringSplitOptions.RemoveEmptyEntries);
                                            foreach (string element in sFilterArr)
                                            {
                                                if (string.IsNullOrEmpty(sFilterCriteria))
                                                {
                                                    // Each term is trimmed and stripped of parentheses
                                                    // before it is wrapped. With reference 7, package 12
                                                    // and the filter "(A=1) or (B=2)", the result is
                                                    // "(refXSetID=7 AND PKGRefXSetID=12 AND a=1) OR
                                                    // (refXSetID=7 AND PKGRefXSetID=12 AND b=2)".
                                                    sFilterCriteria = "(refXSetID=" + sReferenceXSetID + " AND PKGRefXSetID=" + msLOBFilterID + " AND " + element.Trim().Replace("(", "").Replace(")", "") + ")";
                                                }
                                                else
                                                {
                                                    sFilterCriteria = sFilterCriteria + " OR (refXSetID=" + sReferenceXSetID + " AND PKGRefXSetID=" + msLOBFilterID + " AND " + element.Trim().Replace("(", "").Replace(")", "") + ")";
                                                }
                                            }
                                            rsNode.Filter = sFilterCriteria;
                                        }
                                        else
                                        {
                                            // A filter with no OR is kept whole inside its own
                                            // parentheses and ANDed with the reference and package
                                            // conditions.
                                            rsNode.Filter = "(refXSetID=" + sReferenceXSetID + ") AND (PKGRefXSetID=" + msLOBFilterID + ") AND (" + sFilter + ")";
                                        }
                                    }
                                    else
                                    {
                                        if (sFilter.ToLower().Contains(" or "))
                                        {
                                            sFilterCriteria = "";
                                            sFilterArr = sFilter.ToLower().Split(new[] { " or " }, StringSplitOptions.RemoveEmptyEntries);
                                            foreach (string element in sFilterArr)
                                            {
                                                if (string.IsNullOrEmpty(sFilterCriteria))
                                                {
                                                    // Here only refXSetID is ANDed onto each term. With
                                                    // reference 7 and the filter "a=1 or b=2", the
                                                    // result is "(refXSetID=7 AND a=1) OR (refXSetID=7
                                                    // AND b=2)".
                                                    sFilterCriteria = "(refXSetID=" + sReferenceXSetID + " AND " + element.Trim().Replace("(", "").Replace(")", "") + ")";
                                                }
                                                else
                                                {
                                                    sFilterCriteria = sFilterCriteria + " OR (refXSetID=" + sReferenceXSetID + " AND " + element.Trim().Replace("(", "").Replace(")", "") + ")";
                                                }
                                            }
                                            rsNode.Filter = sFilterCriteria;
                                        }
                                        else
                                        {
                                            rsNode.Filter = "(refXSetID=" + sReferenceXSetID + ") AND (" + sFilter + ")";
                                        }
                                    }
                                }
                                else
                                {
                                    if (PACKAGE_LIST.ToLower().Contains("," + sFilterArr[1].ToString().ToLower() + ",") && msLOBFilter != "")
                                    {
                                        // Without a caller filter, package children are narrowed
                                        // to the parent's reference and the current package.
                                        rsNode.Filter = "(refXSetID = " + sReferenceXSetID + ") AND (PKGRefXSetID=" + msLOBFilterID + ")";
                                    }
                                    else
                                    {
                                        // With no caller filter and no package rule, the child
                                        // rows under the parent reference are returned.
                                        rsNode.Filter = "refXSetID=" + sReferenceXSetID;
                                    }
                                }
                                sErrMsg = "Error in NodeID. Node does not exist in index. Cannot find node.";
                                recordsetReturn = rsNode;
                            }
                            else
                            {
                                sErrMsg = "Error in NodeID. Node does not exist in index. Cannot find node.";
                                // A Locations child under an active LOB filter is built from the
                                // Location node's records, not from the parent's nested column.
                                if (sFilterArr[1].ToString().ToLower().Equals("locations") && !string.IsNullOrEmpty(msLOBFilter))
                                {
                                    //Get the NodeID for the Location
                                    ((ADODB.Recordset)mrsNodeDef).Find("NodePath='Location'", 0, ADODB.SearchDirectionEnum.adSearchForward, 1);
                                    // vKey is taken from the first field of the Location
                                    // definition row. The same row is read again further down,
                                    // since mrsNodeDef is not searched again in between.
                                    vKey = ((ADODB.Recordset)mrsNodeDef).Fields[0].Value.ToString();
                                    //Clone to free up the cursor move and filter
                                    rsNode = ((ADODB.Recordset)mcolNode.Item(ref vKey)).Clone(ADODB.LockTypeEnum.adLockUnspecified);
                                    // The caller's filter decides which Location records take part
                                    // in the list of IDs built next.
                                    if (!string.IsNullOrEmpty(sFilter))
                                    {
                                        rsNode.Filter = sFilter;
                                    }
                                    else
                                    {
                                        rsNode.Filter = 0;
                                    }

                                    if (!string.IsNullOrEmpty(msLOBFilter))
                                    {
                                        //Get all the of the Locations for the Claim
                                        for (; !rsNode.EOF; rsNode.MoveNext())
                                        {
                                            // Each ID is added with a comma in front and a final
                                            // comma is appended. Records 4 and 8 give ",4,8,", so
                                            // any single ID can be matched as ",ID,".
                                            sFilterList = sFilterList + "," + rsNode.Fields[0].Value.ToString();
                                        }
                                        sFilterList = sFilterList + ",";
                                        //Get the LOB Object
                                        vKey = sNodeID;
                                        // The child column read here comes from the recordset
                                        // stored under the parent's NodeID itself, not from the
                                        // clone used for the earlier Find.
                                        rsNode = (ADODB.Recordset)((ADODB.Recordset)mcolNode.Item(ref vKey)).Fields[sFilterArr[1].ToString()].Value;

                                        // The list starts with a term that matches no record when
                                        // no record has XSetID -1. This keeps the final filter
                                        // valid even if nothing matches.
                                        sCUID = " OR XSetID=-1";

                                        //Get the LOB Extended record referenced by the ChildXSetID move through and return only the needed LOBXSet
                                        for (; !rsNode.EOF; rsNode.MoveNext())
                                        {
                                            // A child row is kept only when its ChildXSetID is one
                                            // of the Location IDs that passed the caller's filter.
                                            if (sFilterList.ToLower().Contains("," + rsNode.Fields["ChildXSetID"].Value.ToString().ToLower() + ","))
                                            {
                                                sCUID = sCUID + " OR XSetID=" + rsNode.Fields["ChildXSetID"].Value.ToString();
                                            }
                                        }


                                        // The row of mrsNodeDef that the Location Find left
                                        // current still supplies the key of the Location node
                                        // here.
                                        vKey = ((ADODB.Recordset)mrsNodeDef).Fields[0].Value.ToString();

                                        // This path returns the Location recordset held in
                                        // mcolNode, not a clone, so the filter below is set on
                                        // that shared object.
                                        recordsetReturn = (ADODB.Recordset)((ADODB.Recordset)mcolNode.Item(ref vKey));
                                        // Substring(4) removes the leading " OR ". With match 8, "
                                        // OR XSetID=-1 OR XSetID=8" becomes "XSetID=-1 OR
                                        // XSetID=8".
                                        recordsetReturn.Filter = sCUID.Substring(4);
                                    }
                                    else
                                    {
                                        recordsetReturn = rsNode;
                                    }
                                }
                                else
                                {

                                    if (sNodeName.Equals("Locations"))
                                    {

                                        // A Locations parent row carries its Location record's ID
                                        // in ChildXSetID. That Location record is the one whose
                                        // nested column is read.
                                        sFilterList = rsNode.Fields["ChildXSetID"].Value.ToString();
                                        ((ADODB.Recordset)mrsNodeDef).Find("NodePath='Location'", 0, ADODB.SearchDirectionEnum.adSearchForward, 1);
                                        vKey = ((ADODB.Recordset)mrsNodeDef).Fields[0].Value.ToString();

                                        rsNode = ((ADODB.Recordset)mcolNode.Item(ref vKey)).Clone(ADODB.LockTypeEnum.adLockUnspecified);
                                        // The Location clone is placed on the referenced record so
                                        // that its nested column for the child can be read.
                                        rsNode.Find("XSetID=" + sFilterList, 0, ADODB.SearchDirectionEnum.adSearchForward, 1);
                                        recordsetReturn = (ADODB.Recordset)rsNode.Fields[sFilterArr[1].ToString()].Value;

                                        if (!string.IsNullOrEmpty(sFilter))
                                        {
                                            sErrMsg = "Error in Filter. Filter must be a valid ADO filter2.";
                                            recordsetReturn.Filter = sFilter;
                                        }
                                        else
                                        {
                                            // With no caller filter, the nested recordset's filter
                                            // is removed so that every child row of the location
                                            // is returned.
                                            recordsetReturn.Filter = 0;
                                        }
                                    }
                                    else
                                    {
                                        try
                                        {
                                            // The parent row's nested column named by the child is
                                            // the result. If the parent has no such column, the
                                            // read fails and the call returns null.
                                            recordsetReturn = (ADODB.Recordset)rsNode.Fields[sFilterArr[1].ToString()].Value;
                                        }
                                        catch
                                        {
                                            return null;
                                        }
                                        if (!string.IsNullOrEmpty(sFilter))
                                        {
                                            sErrMsg = "Error in Filter. Filter must be a valid ADO filter3.";
                                            recordsetReturn.Filter = sFilter;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }

                // This is the common return for the non-read-only numeric paths and for all
                // dotted-key paths.
                return recordsetReturn;
            }
            catch (Exception e)
            {
                rsNode = null;
                // If an error was already recorded earlier in this call, the stored description is
                // left as it is and a new exception with a "Node." prefix is thrown.
                if (mbLastErrSet)
                {
                    throw new Exception("Node." + e.Message + e.Source);
                }
                // The error state is kept in fields so callers can read the source and description
                // after a null return.
                mbLastErrSet = true;
                msLastErrSource = "Node";
                sEscape = new string('\n', 2);
                // The stage message and the exception text are joined with a blank line, made from
                // two newline characters.
                msLastErrDescription = sErrMsg + sEscape + e.Message;
                // Every stage message starting with "Error in Node" (NodeID, NodeName, NodeHolder)
                // or "Error in Filter" is rethrown. The XSetID and Parent XSetID messages match
                // neither, so they end with a null return.
                if (msLastErrDescription.Contains("Error in Node") || msLastErrDescription.Contains("Error in Filter"))
                {
                    throw new Exception(mlLastErrNumber.ToString() + msLastErrSource + msLastErrDescription);
                }
                // A null result here means an error was recorded in the error fields. Callers can
                // tell it apart from a plain not-found null only through mbLastErrSet.
                return null;
            }
        }
    }
}
