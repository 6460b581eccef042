/*
 * Resolves XSetIDs, NodeIDs and dotted NodePaths and returns per-node ADODB record sets, using two
 * shared structures: mrsNodeDef, whose rows give each NodeID its NodePath and NodeName, and
 * mcolNode, which holds one record set per NodeID keyed by the NodeID string. The lookup methods
 * move the mrsNodeDef cursor with Find, and the node methods set or clear Filter and move cursors
 * on the shared record sets, so each call can change what the next one sees. Public methods reset
 * mbLastErrSet on entry. The first method to fail records the source and description, and each
 * enclosing method adds its own name as a prefix.
 */
using System;
using ADODB;
using VBA;
using TALROVEX;

namespace TalleVo
{
    /// <summary>
    /// Represents an XSet.xml in which the typical Parent->Child, HolderName->Holder and RefXSetID->ID relationships are established.
    /// </summary>
    public partial class CXSet :MMain
    {
        #region generic methods

 
        /// <summary>
        /// Returns the PackageInfo or CommlPackageInfo record. Refter whether this is Business of Commercial
        /// </summary>
        /// <returns>Packageinfo or CommlPackageInfo where LOB WHERE</returns>
        public ADODB.Recordset PackageNode()
        {
            string stError = "";
            try
            {
                //Clear previous error
                mbLastErrSet = false;

                // The message is set before the lookups so that a failed Find or a key not present
                // in mcolNode is reported with this description.
                stError = "Error returning Package Node.";

                // Only the exact value "C" selects the commercial root; any other LOB type value
                // falls back to PackageInfo.
                if (msLOBType.Equals("C"))
                {
                    // Find with start 1 searches from the first row of mrsNodeDef, so the result
                    // does not depend on where an earlier lookup left the shared cursor.
                    mrsNodeDef.Find("NodePath='CommlPackageInfo'", 0,
                    SearchDirectionEnum.adSearchForward, 1);
                }
                else
                {
                    mrsNodeDef.Find("NodePath='PackageInfo'", 0,
                    SearchDirectionEnum.adSearchForward, 1);
                }
                
                // If no NodeDef row matched, the cursor sits at EOF, reading the field raises an
                // error, and the catch below reports it with stError.
                string stNodeID = mrsNodeDef.Fields["NodeID"].Value.ToString();
                object stKEY = stNodeID;
                ADODB.Recordset rS = null;
                // The NodeID string is the key into mcolNode; the collection API takes its key by
                // reference as an object, hence the boxed copy.
                rS = (ADODB.Recordset)mcolNode.Item(ref stKEY);
                // Filter is a variant that equals 0 when no filter is set; other methods leave
                // filters on these shared record sets, so it is cleared before the whole package
                // set is returned.
                if (!(rS.Filter).Equals(0))
                {
                    rS.Filter = 0;
                }
                return rS;
            }
            catch (Exception ex)
            {
                // A true flag means a nested call in this class has already recorded its error, so
                // only this method's name is prefixed and the recorded source and description are
                // kept.
                if (mbLastErrSet)
                {
                    throw new Exception("PackageNode." + ex.Message + ex.Source);
                }
                else
                {
                // First failure in the chain: record where it happened and the step text from
                // stError, separated from the underlying message by two line feeds.
                mbLastErrSet = true;
                msLastErrSource = "PackageNode";
                string strLInefeed = new string('\n', 2);
                msLastErrDescription = stError + strLInefeed + ex.Message;

                throw new Exception(mlLastErrNumber.ToString() 
                    + msLastErrSource
                    + msLastErrDescription);
                }
            }
        }
     
        /// <summary>
        /// Returns the Locations node record set (unfiltered) of the current LOB ( Commercial or Business ) packageinfo node
        /// </summary>
        /// <returns>Locations Record Set</returns>
        public ADODB.Recordset LocationsNode(bool bSuperNode)
        {
            // Passing an empty filter makes the two-argument overload fall back on msLOBFilterID
            // when bSuperNode is false.
            return LocationsNode(bSuperNode,"");
        }
        /// <summary>
        /// Returns the Locations node record set (unfiltered) of the current LOB ( Commercial or Business ) packageinfo node
        /// </summary>
        /// <param name="bSuperNode">Boolean based on whether supernode to be used.</param>
        /// <returns>Locations Record Set</returns>
        public ADODB.Recordset LocationsNode(bool bSuperNode, string sLOBFilterID)
        {
            string stError = "";

            try
            {
                //Clear previous error
                mbLastErrSet = false;

                stError = "Error returning Locations Node.";

                // With bSuperNode true the whole Locations node record set is returned; otherwise
                // only the Locations nested in one package row are returned.
                if (bSuperNode)
                {
                    if (msLOBType.Equals("C"))
                    {
                        mrsNodeDef.Find("NodePath='CommlPackageInfo.Locations'", 0,
                        SearchDirectionEnum.adSearchForward, 1);
                    }
                    else
                    {
                        mrsNodeDef.Find("NodePath='PackageInfo.Locations'", 0,
                        SearchDirectionEnum.adSearchForward, 1);
                    }
                    string stNodeID = mrsNodeDef.Fields["NodeID"].Value.ToString();
                    object stKEY = stNodeID;
                    ADODB.Recordset rS = null;

                    rS = (ADODB.Recordset)mcolNode.Item(ref stKEY);
                    // Assigning 0 clears any filter left by SuperNode or another caller, so the
                    // Locations rows of every package are visible.
                    rS.Filter = 0;

                    return rS;
                }
                else
                {
                    if (msLOBType.Equals("C"))
                    {
                        mrsNodeDef.Find("NodePath='CommlPackageInfo'", 0,
                        SearchDirectionEnum.adSearchForward, 1);
                    }
                    else
                    {
                        mrsNodeDef.Find("NodePath='PackageInfo'", 0,
                        SearchDirectionEnum.adSearchForward, 1);
                    }

                    string stNodeID = mrsNodeDef.Fields["NodeID"].Value.ToString();
                    object stKEY = stNodeID;
                    ADODB.Recordset rS = null;

                    //But the nested is only the current locations
                    if (!String.IsNullOrEmpty(sLOBFilterID))
                    {
                        // The explicit argument takes precedence over the stored msLOBFilterID;
                        // passing "5" positions the package record set on the row with XSetID=5
                        // even when msLOBFilterID holds another value.
                        rS = (ADODB.Recordset)mcolNode.Item(ref stKEY);
                        // This Find moves the cursor of the shared package record set, and it
                        // searches only the rows that the set's current filter leaves visible.
                        rS.Find("XSetID=" + sLOBFilterID, 0,
                    SearchDirectionEnum.adSearchForward, 1);

                        // The Locations field of a package row holds a nested record set, so its
                        // value is cast and returned directly; its rows are the Locations of that
                        // one package.
                        return (ADODB.Recordset)rS.Fields["Locations"].Value;
                    }
                    else if (!String.IsNullOrEmpty(msLOBFilterID))
                    {
                        rS = (ADODB.Recordset)mcolNode.Item(ref stKEY);
                        rS.Find("XSetID=" + msLOBFilterID, 0,
                    SearchDirectionEnum.adSearchForward, 1);

                        return (ADODB.Recordset)rS.Fields["Locations"].Value;
                    }
                    else
                    {
                        // Without any package filter there is no single package to read from, so
                        // null is returned; LocationNode checks for this before building its
                        // filter.
                        return null;
                    }                   
                }
            }
            catch (Exception ex)
            {
                if (mbLastErrSet)
                {
                    throw new Exception("LocationsNode." + ex.Message + ex.Source);
                }
                else
                {
                mbLastErrSet = true;
                msLastErrSource = "LocationsNode";
                string strLInefeed = new string('\n', 2);
                msLastErrDescription = stError + strLInefeed + ex.Message;

                throw new Exception(mlLastErrNumber.ToString() 
                    + msLastErrSource
                    + msLastErrDescription);
                }
            }
        }
        /// <summary>
        /// Returns the Location node record set, either with its filter cleared (bSuperNode true)
        /// or filtered to the Location rows whose XSetIDs appear as ChildXSETID in the current
        /// package's Locations. The non-super path calls the one-argument LocationsNode, so the
        /// package comes from msLOBFilterID. The filter stays on the shared Location record set
        /// after the call returns.
        /// </summary>
        internal ADODB.Recordset LocationNode(bool bSuperNode, string sLOBFilterID)
        {
            string stError = "";
            string stNodeID = "";
            string stFind = "";
            ADODB.Recordset rS = null;
            ADODB.Recordset rsLocations = null; 

            try
            {
                //Clear previous error
                mbLastErrSet = false;
                stError = "Error returning Location Node.";

                if (bSuperNode)
                {
                    // The Location node is found by its bare path, so this lookup does not depend
                    // on msLOBType.
                    mrsNodeDef.Find("NodePath='Location'", 0,
                        SearchDirectionEnum.adSearchForward, 1);
                    stNodeID = mrsNodeDef.Fields["NodeID"].Value.ToString();
                    object stKEY = stNodeID;
                    rS = (ADODB.Recordset)mcolNode.Item(ref stKEY);
                    rS.Filter = 0;
                    return rS;
                }
                else
                {
                    mrsNodeDef.Find("NodePath='Location'", 0,
                        SearchDirectionEnum.adSearchForward, 1);
                    stNodeID = mrsNodeDef.Fields["NodeID"].Value.ToString();

                    rsLocations = LocationsNode(false);
                    if(rsLocations != null)
                    {
                        // BOF and EOF together mean the package has no Locations; the filter
                        // XSETID=NULL is used then instead of an empty filter string.
                        if(rsLocations.BOF && rsLocations.EOF)
                        {
                            stFind = " XSETID=NULL";
                        }
                        else
                        {
                            if(!rsLocations.EOF)
                            {
                                rsLocations.MoveFirst();
                            }
                            while(!rsLocations.EOF)
                            {
                                // Builds an OR list of the child XSetIDs: children 100200001 and
                                // 100200002 give "XSETID=100200001 OR XSETID=100200002 OR " before
                                // trimming. The loop leaves the nested Locations cursor at EOF.
                                stFind = stFind + "XSETID=" + rsLocations.Fields["ChildXSETID"].Value.ToString() + " OR ";
                                rsLocations.MoveNext();
                            }
                            if(!String.IsNullOrEmpty(stFind))
                            {
                                // Removes the trailing " OR " (four characters) added by the last
                                // pass of the loop.
                                stFind = stFind.Substring(0, stFind.Length - 4);
                            }
                        }
                    }


                    object stKEY = stNodeID;
                    rS = (ADODB.Recordset)mcolNode.Item(ref stKEY);

                    // This filter is still in place on the shared set when other callers read it;
                    // calling this method with bSuperNode true resets it with Filter = 0.
                    rS.Filter = stFind;
                    return rS;
                }
            }
            catch (Exception ex)
            {
                if (mbLastErrSet)
                {
                    throw new Exception("LocationNode." + ex.Message + ex.Source);
                }
                else
                {
                 mbLastErrSet = true;
                msLastErrSource = "LocationNode";
                string strLInefeed = new string('\n', 2);
                msLastErrDescription = stError + strLInefeed + ex.Message;
        
                throw new Exception(mlLastErrNumber.ToString() 
                    + msLastErrSource
                    + msLastErrDescription);
                   
                }
            }
        }

        /// <summary>
        /// Returns the NodePath based on the NodeID or AcordID name in NodeDef.
        /// </summary>
        /// <param name="sNodeID">NodeID in NodeDef</param>
        /// <returns>NodePath</returns>
        public string NodePath(string sNodeID)
        {
            string stError = "";
            object[] stSegmentList;
            string stNodePath;
            int i;
            try
            {
                //Clear previous error
                mbLastErrSet = false;

                // Only the first two segments are examined; in a dotted key the first segment is
                // treated as an XSetID and the second as a child name.
                stSegmentList = sNodeID.Split('.');
                

                // An upper bound of 0 means the input contains no dot.
                if(stSegmentList.GetUpperBound(0)==0)
                {
                    
                    // A numeric key of more than four characters is taken as an XSetID and reduced
                    // to its NodeID, so "123400001" becomes "1234". Shorter numbers are used as
                    // NodeIDs directly.
                    if (int.TryParse(sNodeID, out i))
                    {
                        //If sNodeID is an XSetID, find the NodeID associated with it
                        if (sNodeID.Length > 4)
                        {
                            sNodeID = GetNodeID(sNodeID);
                        }
                        stError = "Error in NodeID. Cannot find NodeID.";
                        mrsNodeDef.Find("NodeID=" + sNodeID, 0,
                            SearchDirectionEnum.adSearchForward, 1);

                        // string.Concat turns a null field value into an empty string instead of
                        // throwing.
                        stNodePath = string.Concat(mrsNodeDef.Fields["NodePath"].Value);
             
                    }
                    else
                    {
                        // A non-numeric name without dots is returned unchanged as the path.
                        stNodePath = sNodeID;
                    }
                }
                else
                {
                    // Holder names are compared case-insensitively and map to the holder path
                    // form: a second segment "Item", with Item in NODE_HOLDER_LIST, gives
                    // "Items.Item". The first segment is not used in this case.
                    if(NODE_HOLDER_LIST.ToLower().Contains("," + stSegmentList[1].ToString().ToLower() + ","))
                    {
                        stError = "Error in NodeID. Cannot find NodeID.";
                        stNodePath = stSegmentList[1].ToString() + "s." + stSegmentList[1].ToString();
                    }
                    else
                    {
                        // For names in msRefXSetIDList the second segment alone is returned as the
                        // path; this membership test is case-sensitive, unlike the holder test
                        // above.
                        if(msRefXSetIDList.Contains("," + stSegmentList[1].ToString() + ","))
                        {
                            stNodePath = stSegmentList[1].ToString();
                        }
                        else
                        {
                            // Otherwise the child path is the parent's NodePath plus the child
                            // name: for "123400001.Address", with node 1234 stored at "Location",
                            // the result is "Location.Address".
                            sNodeID = GetNodeID(stSegmentList[0].ToString());
                            stError = "Error in NodeID. Cannot find NodeID.";
                            mrsNodeDef.Find("NodeID=" + sNodeID, 0,
                                SearchDirectionEnum.adSearchForward, 1);

                            stNodePath = mrsNodeDef.Fields["NodePath"].Value.ToString() + "." + stSegmentList[1].ToString();
                        }
                    }
                }
                return stNodePath;
            }
            catch (Exception ex)
            {
                if (mbLastErrSet)
                {
                    throw new Exception("NodePath." + ex.Message + ex.Source);
                }
                else
                {
                mbLastErrSet = true;
                msLastErrSource = "NodePath";
                string strLInefeed = new string('\n', 2);
                msLastErrDescription = stError + strLInefeed + ex.Message;

                throw new Exception(mlLastErrNumber.ToString() 
                    + msLastErrSource
                    + msLastErrDescription);
                }
            }
        }

        /// <summary>
        /// Returns the Node ID of the element in section 3 xml
        /// </summary>
        /// <param name="sNodePath"></param>
        /// <returns></returns>
        public string NodeID(string sNodePath)
        {
            string stError = "";
            string stNodeID;
            object[] stSegmentList;
            int i;

            try
            {
                //Clear previous error
                mbLastErrSet = false;

                stSegmentList = sNodePath.Split('.');

                if(stSegmentList.GetUpperBound(0)==0)
                {
                    // A bare number is read as an XSetID; GetNodeID keeps all but its last five
                    // characters, so a number of five characters or fewer yields an empty string.
                    if(int.TryParse(sNodePath,out i))
                    {
                        stNodeID = GetNodeID(sNodePath);
                    }
                    else
                    {
                        // A bare holder name is expanded to its holder path before the lookup, so
                        // "Item" becomes "Items.Item". Unlike in NodePath, this membership test is
                        // case-sensitive.
                        if(NODE_HOLDER_LIST.Contains("," + sNodePath + ","))
                        {
                            sNodePath = sNodePath + "s." + sNodePath;
                        }
                        stError = "Error in NodeID. Cannot find NodeID.";
                        mrsNodeDef.Find("NodePath='" + sNodePath + "'", 0, SearchDirectionEnum.adSearchForward, 1);
                        // If the path is not in NodeDef, reading the field at EOF fails and the
                        // catch reports stError.
                        stNodeID = mrsNodeDef.Fields["NodeID"].Value.ToString() ?? "";
                    }
                }
                else
                {
                    // A dotted key with a numeric first segment is an XSetID followed by a child
                    // name; any other dotted key is looked up as a complete NodePath.
                    if (int.TryParse(stSegmentList[0].ToString(), out i))
                    {
                        if(NODE_HOLDER_LIST.Contains("," + stSegmentList[1].ToString() + ","))
                        {
                            stError = "Error in NodeID. Cannot find NodeID.";
                            mrsNodeDef.Find("NodePath='" + stSegmentList[1].ToString()
                                + "s." + stSegmentList[1].ToString() + "'", 0,
                                SearchDirectionEnum.adSearchForward, 1);
                            stNodeID = mrsNodeDef.Fields["NodeID"].Value.ToString();
                        }
                        else
                        {
                            if(msRefXSetIDList.Contains("," + stSegmentList[1].ToString() + ","))
                            {//Don't need to add the sub branch to the error because the path will determine the unique error
                                stError = "Error in NodeID. Cannot find NodeID.";
                                mrsNodeDef.Find("NodePath='" + stSegmentList[1].ToString() + "'", 0,
                                SearchDirectionEnum.adSearchForward, 1);
                                stNodeID = mrsNodeDef.Fields["NodeID"].Value.ToString() ?? "";
                            }
                            else
                            {
                                // Two lookups: the XSetID's NodeID gives the parent NodePath, then
                                // the parent path plus the child name gives the child's NodeID.
                                // sNodePath is reused to hold first the NodeID and then the parent
                                // path.
                                sNodePath = GetNodeID(stSegmentList[0].ToString());
                                stError = "Error in NodeID. Cannot find NodeID.";
                                mrsNodeDef.Find("NodeID=" + sNodePath, 0,
                                SearchDirectionEnum.adSearchForward, 1);
                                sNodePath = mrsNodeDef.Fields["NodePath"].Value.ToString();

                                mrsNodeDef.Find("NodePath='" + sNodePath + "." + stSegmentList[1].ToString() + "'", 0,
                                    SearchDirectionEnum.adSearchForward, 1);

                                stNodeID = mrsNodeDef.Fields["NodeID"].Value.ToString() ?? "";
                            }
                        }
                    }
                    else
                    {
                    // The whole dotted key must match a stored NodePath exactly; no holder or
                    // Locations rewriting is applied on this path.
                    stError = "Error in NodeID. Cannot find NodeID. Could be due to the NodePath being Virtual.";
                    mrsNodeDef.Find("NodePath='" + sNodePath + "'", 0,
                        SearchDirectionEnum.adSearchForward, 1);

                    stNodeID = mrsNodeDef.Fields["NodeID"].Value.ToString();
                    }
                }

                return stNodeID;
            }
            catch (Exception ex)
            {
                if (mbLastErrSet)
                {
                    throw new Exception("NodeID." + ex.Message + ex.Source);
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "NodeID";
                    string strLInefeed = new string('\n', 2);
                    msLastErrDescription = stError + strLInefeed + ex.Message;

                    throw new Exception(mlLastErrNumber.ToString()
                        + msLastErrSource
                        + msLastErrDescription);
                }
            }
        }
        /// <summary>
        /// Returns an ADODB.Fields object that contains row information of the Record with the given XSetID
        /// </summary>
        /// <param name="sXSetID">XSetID</param>
        /// <returns>A single row ADODB.Fields object</returns>
        public ADODB.Fields Row(string sXSetID)
        {
            string stError = "";
            string sNodeID = "";
            ADODB.Recordset rS;
             
            object stKEY;
             try
            {
                //Clear previous error
                mbLastErrSet = false;
                stError = "Error in XSetID. XSetID is invalid or has been deleted. Cannot return now.";
                // The NodeID taken from the XSetID selects which node record set in mcolNode holds
                // the row.
                sNodeID = GetNodeID(sXSetID);

                stKEY = sNodeID;
                // Clone gives a separate cursor over the same records, so the Find below does not
                // move the cursor of the shared record set in mcolNode.
                rS = ((ADODB.Recordset)mcolNode.Item(ref stKEY)).Clone(LockTypeEnum.adLockUnspecified);
                // The clone's filter is cleared so that a filter left by LocationNode or SuperNode
                // cannot hide the row.
                if (!(rS.Filter).Equals(0))
                {
                    rS.Filter = 0;
                }

                rS.Find("XSetID=" + sXSetID, 0,
                    SearchDirectionEnum.adSearchForward, 1);

                // The Fields object is bound to the clone's current row; when no row matched, the
                // clone is at EOF and reading values from it fails for the caller.
                ADODB.Fields rw = rS.Fields;
                if(rS.EOF || rS.BOF)
                {
                    // msLastXSetID holds the first field of the found row, or an empty string when
                    // the XSetID was not found.
                    msLastXSetID = "";
                }
                else
                {
                    msLastXSetID = rS.Fields[0].Value.ToString();
                }

                
                return rw;
            }
            catch (Exception ex)
            {
                if (mbLastErrSet)
                {
                    throw new Exception("Row."+ ex.Message + ex.Source);
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "Row";
                    string strLInefeed = new string('\n', 2);
                    msLastErrDescription = stError + strLInefeed + ex.Message;

                    throw new Exception(mlLastErrNumber.ToString()
                        + msLastErrSource
                        + msLastErrDescription);
                }
            }
        }
        /// <summary>
        /// Returns one field of the row with the given XSetID, or null when that row has no field
        /// of the given name. Failures inside Row propagate; because Row sets mbLastErrSet, they
        /// come back here prefixed with "Field.".
        /// </summary>
        public ADODB.Field Field(string sXSetID, string sFieldName)
        {
            string stError = "";
            ADODB.Fields rw;
            ADODB.Field fld;

            try
            {
                //Clear previous error
                mbLastErrSet = false;

                stError = "Error: Cannot find row for XSETID '" + sXSetID + "'";
                rw = Row(sXSetID);

                stError = "Error: Cannot find field '" + sFieldName + "'"
                    + "for XSETID '" + sXSetID + "'";
                try
                {
                // An unknown field name throws from the Fields indexer; the inner catch turns that
                // into null instead of an error.
                fld = rw[sFieldName];
                }
                catch
                { return null; }
                return fld;
            }
            catch (Exception ex)
            {
                if (mbLastErrSet)
                {
                    throw new Exception("Field." + ex.Message + ex.Source);
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "Field";
                    string strLInefeed = new string('\n', 2);
                    msLastErrDescription = stError + strLInefeed + ex.Message;

                    throw new Exception(mlLastErrNumber.ToString()
                        + msLastErrSource
                        + msLastErrDescription);
                }
            }
        }

        /// <summary>
        /// Returns the NodeID of a given xsetID
        /// </summary>
        /// <param name="sXSetID"></param>
        /// <returns></returns>
        private string GetNodeID(string sXSetID)
        {
            string stError = "";
            string sNodeID ="";

            try
            {
                stError = "Error in XSetID. Cannot find NodeID.";
                
                // 4 - (9 - length) equals length - 5, so the last five characters are dropped:
                // "123400001" (nine) gives "1234", "1234500001" (ten) gives "12345", and anything
                // of five characters or fewer gives an empty string.
                if (4 - (9 - sXSetID.Length) > 0)
                    sNodeID = sXSetID.Substring(0, 4 - (9 - sXSetID.Length));
                else
                    sNodeID = "";

                return sNodeID;
            }
            catch (Exception ex)
            {
                // This method does not reset mbLastErrSet on entry, so a flag left set by an
                // earlier failure makes this catch add only the method-name prefix.
                if (mbLastErrSet)
                {
                    throw new Exception("GetNodeID." + ex.Message + ex.Source);
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "GetNodeID";
                    string strLInefeed = new string('\n', 2);
                    msLastErrDescription = stError + strLInefeed + ex.Message;

                    throw new Exception(mlLastErrNumber.ToString()
                        + msLastErrSource
                        + msLastErrDescription);
                }
            }
        }
        /// <summary>
        /// Returns the super node when given either a valid nodepath or nodeID of the cascade node
        /// </summary>
        /// <param name="sNodePath"></param>
        /// <returns></returns>
        public ADODB.Recordset SuperNode(string sNodePath)
        {
            ADODB.Recordset rS;
            string stError = "";
            object[] stSegmentList;
            string sNodeID = "", sIndex;
            int i, j, k;
            string stParentXSetIDFilter = "";
            object stKEY;

            try
            {
                //Clear previous error
                mbLastErrSet = false;

                // A numeric argument is a NodeID, or an XSetID when it is longer than four
                // characters. This branch changes no filter and returns the node record set as it
                // stands.
                if (int.TryParse(sNodePath, out j))
                {
                    stError = "Error in NodeID. Cannot return SuperNode.";
                    sNodeID = sNodePath;
                    //If this an XSETID, first figure out what the NodePath is
                    if(sNodePath.Length > 4)
                    {
                        stError = "Error in XSetID. The XSetID is valid or has been deleted. Cannot return SuperNode.";
                        sNodeID = GetNodeID(sNodePath);
                    }
                }
                else
                {
                    //Need to find all child locations for a specific building. When LOBFilter set, this is the default
                    if(sNodePath.ToLower().EndsWith("locations") && !String.IsNullOrEmpty(msLOBFilter))
                    {
                        // For a path ending in "locations" with an LOB filter set, the result is
                        // the Location node record set filtered to the children of the current
                        // package, not the Locations set itself.
                        mrsNodeDef.Find("NodePath='" + sNodePath + "'", 0,
                            SearchDirectionEnum.adSearchForward, 1);
                        sNodeID = mrsNodeDef.Fields["NodeID"].Value.ToString();
                        stKEY = sNodeID;

                        ((ADODB.Recordset)mcolNode.Item(ref stKEY)).Filter = "ParentXSetID="+ msLOBFilterID;
                        // The Locations set is first filtered to rows whose ParentXSetID is
                        // msLOBFilterID, and each row's ChildXSetID becomes one "XSetID=" term.
                        // The Locations set keeps this filter and is left at EOF.
                        while (!(((ADODB.Recordset)mcolNode.Item(ref stKEY)).EOF))
                        {
                            stParentXSetIDFilter = stParentXSetIDFilter + " OR XSetID=" + ((ADODB.Recordset)mcolNode.Item(ref stKEY)).Fields["ChildXSetID"].Value.ToString();
                            ((ADODB.Recordset)mcolNode.Item(ref stKEY)).MoveNext();
                        }
                        if (!String.IsNullOrEmpty(stParentXSetIDFilter))
                        {
                            // Each term was added with a leading " OR ", so dropping four
                            // characters removes only the first one: " OR XSetID=7 OR XSetID=9"
                            // becomes "XSetID=7 OR XSetID=9".
                            stParentXSetIDFilter = stParentXSetIDFilter.Substring(4);
                        }

                        mrsNodeDef.Find("NodePath='Location'", 0,
                            SearchDirectionEnum.adSearchForward, 1);
                        sNodeID = mrsNodeDef.Fields["NodeID"].Value.ToString();
                        stKEY = sNodeID;

                        // With no child locations the Location filter is cleared, so every
                        // Location row is visible rather than none.
                        if (!String.IsNullOrEmpty(stParentXSetIDFilter))
                        {
                            ((ADODB.Recordset)mcolNode.Item(ref stKEY)).Filter = stParentXSetIDFilter;
                        }
                        else
                        {
                            ((ADODB.Recordset)mcolNode.Item(ref stKEY)).Filter = 0;
                        }

                    }
                    else if ((sNodePath.Trim().ToLower().Equals("location.sublocation") || sNodePath.Trim().ToLower().Equals("location.address"))
                        && !String.IsNullOrEmpty(msLOBFilter))
                    {
                        //Get a list of the parent locations first, ParentXSetID will be the LocationXSetID
                        stParentXSetIDFilter = "";
                        // The Location set, filtered by LocationNode to the current package,
                        // supplies the parent XSetIDs of the sub-locations or addresses. With no
                        // Locations, the filter becomes ParentXSetID=NULL.
                        if(LocationNode(false,"").RecordCount.Equals(0))
                        {
                            stParentXSetIDFilter = stParentXSetIDFilter + " OR ParentXSetID=NULL";
                        }
                        else
                        {
                            ADODB.Recordset rsTemp = new ADODB.Recordset();
                            rsTemp = LocationNode(false,"");

                            while (!(rsTemp.EOF))
                            {
                                // Each Location row adds one ParentXSetID term, so Locations 11
                                // and 12 give "ParentXSetID=11 OR ParentXSetID=12" once the
                                // leading " OR " is removed below.
                                stParentXSetIDFilter = stParentXSetIDFilter + " OR ParentXSetID=" + rsTemp.Fields["XSetID"].Value.ToString();
                                rsTemp.MoveNext();
                            }
                        }
                        if (!String.IsNullOrEmpty(stParentXSetIDFilter))
                        {
                            stParentXSetIDFilter = stParentXSetIDFilter.Substring(4);
                        }

                        //Now get Each Location's ParentXSetID
                        mrsNodeDef.Find("NodePath='"+ sNodePath + "'", 0,
                            SearchDirectionEnum.adSearchForward, 1);
                        // The filter goes on the node named by sNodePath itself, which is the
                        // record set returned at the end.
                        sNodeID = mrsNodeDef.Fields["NodeID"].Value.ToString();
                        stKEY = sNodeID;

                        if (!String.IsNullOrEmpty(stParentXSetIDFilter))
                        {
                            ((ADODB.Recordset)mcolNode.Item(ref stKEY)).Filter = stParentXSetIDFilter;
                        }
                        else
                        {
                            ((ADODB.Recordset)mcolNode.Item(ref stKEY)).Filter = 0;
                        }
                    }
                    else
                    {
                        // Other paths are cut down to the form NodeDef stores. The scan runs from
                        // the last segment to the first and stops at the first rule that matches.
                        stSegmentList = sNodePath.Split(".".ToCharArray());

                        //Find the actual NodePath for a nested segment because every NodeID is unique.
                        for (i = stSegmentList.Length; i>0; i--)
                        {
                            if (i > 1)
                            {
                                // For segment pairs, a previous segment "locations" is read as
                                // "Location", so an IDREF_LIST entry "location.x" matches
                                // "...Locations.x"; on a match the path restarts at the current
                                // segment.
                                if (stSegmentList[i - 2].ToString().ToLower().Equals("locations"))
                                {
                                    sIndex = "Location";
                                }
                                else
                                {
                                    sIndex = stSegmentList[i - 2].ToString();
                                }

                                if (IDREF_LIST.ToLower().Contains("," + sIndex.ToLower()
                                    + "." + stSegmentList[i - 1].ToString().ToLower() + ","))
                                {
                                    // Appending "." lets the last segment, which has no trailing
                                    // dot, still be found.
                                    sNodePath = sNodePath.Substring((sNodePath + ".").IndexOf(
                                        stSegmentList[i - 1].ToString() + ".", 0));
                                    break;
                                }
                            }
                            if (stSegmentList[i - 1].ToString().Equals("Locations"))
                            {
                                // Nine is the length of "Locations": "X.Locations.Y" becomes
                                // "Location" + ".Y" = "Location.Y".
                                sNodePath = "Location" + sNodePath.Substring(sNodePath.IndexOf("Locations") + 9);
                                break;
                            }
                            if (NODE_HOLDER_LIST.ToLower().Contains("," + stSegmentList[i - 1].ToString().ToLower() + ","))
                            {
                                // A holder segment Y restarts the path at Y and prefixes "Ys.", so
                                // "A.Item.B", with Item a holder, becomes "Items.Item.B".
                                sNodePath = stSegmentList[i - 1].ToString() + "s."
                                    + sNodePath.Substring((sNodePath + ".").IndexOf(
                                    stSegmentList[i - 1].ToString() + ".", 0));
                                break;
                            }
                            if (msRefXSetIDList.ToLower().Contains("," + stSegmentList[i - 1].ToString().ToLower() + ","))
                            {
                                // j sums the lengths of the earlier segments without their dots,
                                // so the search starts no later than segment i. In "." + path +
                                // "." the index of "." + Y + "." equals Y's index in the unpadded
                                // path: "A.B.C" gives 4 for C.
                                j = 0;
                                for (k = 0; k < i - 1; k++)
                                {
                                    j = j + stSegmentList[k].ToString().Length;
                                }
                                sNodePath = sNodePath.Substring(("." + sNodePath + ".").IndexOf(
                                    "." + stSegmentList[i - 1].ToString() + ".", j));
                                break;
                            }
                        }

                        stError = "Error in NodePath. Cannot return SuperNode.";
                        // Paths listed in msRootCUChapter map to a NodeID through mcolCUName
                        // instead of NodeDef; the test looks for "," + path + "." in that list.
                        if (msRootCUChapter.Contains("," + sNodePath + "."))
                        {
                            stKEY = sNodePath;
                            sNodeID = mcolCUName.Item(ref stKEY).ToString();
                        }
                        else
                        {
                            mrsNodeDef.Find("NodePath='" + sNodePath + "'", 0,
                            SearchDirectionEnum.adSearchForward, 1);

                            // A path that NodeDef does not contain returns null rather than
                            // raising an error.
                            if (mrsNodeDef.BOF || mrsNodeDef.EOF)
                            {
                                return null;
                            }

                            sNodeID = mrsNodeDef.Fields["NodeID"].Value.ToString();
                        }

                        stKEY = sNodeID;
                        // A NodeID with no record set in mcolNode also returns null.
                        try
                        {
                                rS = (ADODB.Recordset)mcolNode.Item(ref stKEY);
                        }
                        catch
                        {
                            return null;
                        }
                        // A filtered set is cleared; a set that is already unfiltered is rewound
                        // to its first row when it has any rows.
                        if (!(rS.Filter).Equals(0))
                        {
                            rS.Filter = 0;
                        }
                        else
                        {
                            if (rS.RecordCount > 0)
                            { rS.MoveFirst(); }
                        }
                    }
                }
                // All successful branches end here and return the collection entry for sNodeID,
                // including any filter set above.
                stKEY = sNodeID;
                return (ADODB.Recordset)mcolNode.Item(ref stKEY); ;
            }
            catch (Exception ex)
            {
                if (mbLastErrSet)
                {
                    throw new Exception("SuperNode." + ex.Message + ex.Source);
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "SuperNode";
                    string strLInefeed = new string('\n', 2);
                    msLastErrDescription = stError + strLInefeed + ex.Message;

                    throw new Exception(mlLastErrNumber.ToString()
                        + msLastErrSource
                        + msLastErrDescription);
                }
            }
        }

        /// <summary>
        /// Returns true if the NodePath has IDREF related segments.
        /// </summary>
        /// <param name="sNodePath"></param>
        /// <returns></returns>
        private bool IsIDREFRelation(string sNodePath)
        {
            // The returned flag depends only on whether any segment is found in IDREF_LIST,
            // NODE_HOLDER_LIST or msRefXSetIDList; the rewrites of sNodePath stay local to this
            // method.
            object[] stSegmentList = sNodePath.Split(".".ToCharArray());
            bool bIdRef = false;
            string sIndex;

            for (int i = stSegmentList.GetUpperBound(0); i >= 0; i--)
            {
                if (i > 0)
                {
                    if (stSegmentList[i - 1].ToString().ToLower().Equals("locations"))
                    {
                        sIndex = "Locations";
                    }
                    else
                    {
                        sIndex = stSegmentList[i - 1].ToString();
                    }

                    // This test matches any IDREF_LIST entry that begins with the previous
                    // segment, whatever the current segment is, and it is case-sensitive.
                    if (IDREF_LIST.Contains("," + sIndex + "."))
                    {
                        sNodePath = sNodePath.Substring((sNodePath + ".").IndexOf(stSegmentList[i].ToString(),1) - 1);
                        bIdRef = true;
                    }
                }
                if (stSegmentList[i].ToString().Equals("Locations"))
                {
                    sNodePath = "Location" + sNodePath.Substring(sNodePath.IndexOf("Locations") + 8);
                }
                if (NODE_HOLDER_LIST.Contains("," + stSegmentList[i].ToString() + ","))
                {
                    sNodePath = stSegmentList[i].ToString() + "s."
                        + sNodePath.Substring((sNodePath + ".").IndexOf(stSegmentList[i] + ".", 0));
                    bIdRef = true;
                }
                if (msRefXSetIDList.Contains("," + stSegmentList[i] + ","))
                {
                    sNodePath = sNodePath.Substring(("." + sNodePath + ".").IndexOf("." +
                    stSegmentList[i].ToString() + ".", 0));
                    bIdRef = true;
                }
            }

            return bIdRef;
        }

        /// <summary>
        /// Returns the next ID as a five-digit string in the form of 00001, 00002 and so on.
        /// </summary>
        /// <returns></returns>
        private string NextIDSequence()
        {
            // The shared counter is incremented before formatting, so a counter at 7 yields
            // "00008"; values above 99999 print with more than five digits.
            mlCurrentID = mlCurrentID + 1;
            return String.Format("{0:00000}", mlCurrentID);
        }
        /// <summary>
        /// Retuns the ParentXSetID as defined in the GetXSetRs()
        /// </summary>
        /// <param name="sNodeKey"></param>
        /// <returns></returns>
        public string ParentXSetID(string sNodeKey)
        {
            string stError = "";
            object[] stSegmentList;
            string stNodeID = "", stNodeName = "", stNodePath = "";
            int j;
            string stParentXSetID;
            object stKEY;
            try
            {
                //Clear previous error
                mbLastErrSet = false;

                // A dotted key is an XSetID followed by a child name, so its parent is the first
                // segment as given. A bare non-numeric key yields an empty string.
                stSegmentList = sNodeKey.Split('.');

                if(stSegmentList.GetUpperBound(0) == 0)
                {
                    if (int.TryParse(sNodeKey, out j))
                    {
                        stError = "Error in XSetID. XSetID is invalid or has been deleted. Cannot return ParentXSetID.";
                        stNodeID = GetNodeID(sNodeKey);

                        mrsNodeDef.Find("NodeID=" + stNodeID, 0,
                            SearchDirectionEnum.adSearchForward, 1);

                        stNodeName = mrsNodeDef.Fields["NodeName"].Value.ToString();
                        stNodePath = mrsNodeDef.Fields["NodePath"].Value.ToString();

                        // A node whose NodeName equals its NodePath has a single-segment path, and
                        // an empty string is returned for it.
                        if (stNodeName.Equals(stNodePath))
                        {
                            return "";
                        }
                        else
                        {
                            stKEY = stNodeID;
                            // The filter is cleared so that the Find reaches the row. The Find
                            // leaves the shared record set's cursor on that row, and the field
                            // reads below depend on it.
                            if (!(((ADODB.Recordset)mcolNode.Item(ref stKEY)).Filter).Equals(0))
                            {
                                ((ADODB.Recordset)mcolNode.Item(ref stKEY)).Filter = 0;
                            }

                            //Assumes XSetID is valid, if not will get an error
                            ((ADODB.Recordset)mcolNode.Item(ref stKEY)).Find("XSetID=" + sNodeKey, 0, 
                                SearchDirectionEnum.adSearchForward, 1);

                            // For a holder item the parent is the holder row, and the holder's
                            // refXSetID is returned. The holder row is searched in the record set
                            // of its own NodeID.
                            if (NODE_HOLDER_LIST.Contains("," + stNodeName + ","))
                            {
                                stParentXSetID = ((ADODB.Recordset)mcolNode.Item(ref stKEY)).Fields["ParentXSetID"].Value.ToString();
                                stNodeID = GetNodeID(stParentXSetID);
                                stKEY = stNodeID;

                                if (!(((ADODB.Recordset)mcolNode.Item(ref stKEY)).Filter).Equals(0))
                                {
                                    ((ADODB.Recordset)mcolNode.Item(ref stKEY)).Filter = 0;
                                }

                                ((ADODB.Recordset)mcolNode.Item(ref stKEY)).Find("XSetID=" + stParentXSetID, 0,
                                SearchDirectionEnum.adSearchForward, 1);

                                return ((ADODB.Recordset)mcolNode.Item(ref stKEY)).Fields["refXSetID"].Value.ToString();
                            }
                            else
                            {
                                // Nodes in msRefXSetIDList take their parent from their own
                                // refXSetID column; all other nodes use ParentXSetID.
                                if (msRefXSetIDList.Contains("," + stNodeName + ","))
                                {
                                    return ((ADODB.Recordset)mcolNode.Item(ref stKEY)).Fields["refXSetID"].Value.ToString();
                                }
                                else
                                {
                                    return ((ADODB.Recordset)mcolNode.Item(ref stKEY)).Fields["ParentXSetID"].Value.ToString();
                                }
                            }

                        }
                    }
                    else
                    {
                        return "";
                    }
                }
                else
                {
                    return stSegmentList[0].ToString();
                }
            }
            catch (Exception ex)
            {
                if (mbLastErrSet)
                {
                    throw new Exception("ParentXSetID." + ex.Message + ex.Source);
                }
                else
                {
                mbLastErrSet = true;
                msLastErrSource = "ParentXSetID";
                string strLInefeed = new string('\n', 2);
                msLastErrDescription = stError + strLInefeed + ex.Message;

                throw new Exception(mlLastErrNumber.ToString() 
                    + msLastErrSource
                    + msLastErrDescription);
                }
            }
        }
        #endregion generic methods
    }
}
