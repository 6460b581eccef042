/*
 * Removes rows from the in-memory ADO recordsets kept in the node collection, and loads, swaps or
 * hands back the state those recordsets and header values make up. Delete finds a row by XSetID in
 * its node's recordset and deletes it, along with its parent row when it was the last child of a
 * holder node. It then strips every IDRef row that names the id on either side. DeleteLocationRef
 * and DeleteIDRef locate rows through ADO filters, and DeleteLocationRef hands its match on to
 * Delete. The delete methods depend on mcolNode, mrsNodeDef and msIDRefIndexKey, which Initialize
 * stores, and they report errors through the shared mbLastErrSet, mlLastErrNumber and msLastErr
 * fields before throwing.
 */
using System;
using ADODB;
using VBA;
namespace TalleVo
{
    public partial class CXSet : MMain
    {
        #region " Non DB Functions"

        /// <summary>
        /// Returns true on success and otherwise throws, so callers never see false; all changes
        /// are made to the in-memory recordsets held in mcolNode.
        /// </summary>
        public bool Delete(string sXSetID)
        {
            // sMessage is reassigned as the method moves from lookup to deletion, so the catch
            // block reports which stage failed.
            string sMessage = "";
            string sNodePath;
            string sRecordId;
            try
            {
                // Cleared first so the catch block can tell the method's own not-found error (flag
                // already set) from an unexpected exception.
                mbLastErrSet = false;
                //check required system parameters
                sMessage = "Error in XSetID. XSetID is invalid or has been deleted. Cannot delete record.";
                //Get the node id
                string key = GetNodeID(sXSetID);
                //figure out whether node is a popup child
                mrsNodeDef.Find("NodeID=" + key, 0, SearchDirectionEnum.adSearchForward, 1);
                // Find starts at bookmark 1, the first record, so the search covers the whole
                // recordset wherever the cursor was; the node name decides the holder and Location
                // handling below.
                sNodePath = mrsNodeDef.Fields["NodeName"].Value.ToString();
                // Collection.Item takes its key by ref as an object, hence the boxed copy that is
                // reused for every lookup.
                object oKey = key;
                // Filter equals 0 when no filter is set; any other filter is cleared so Find can
                // see rows a previous filter had hidden.
                if (!((Recordset)mcolNode.Item(ref oKey)).Filter.Equals(0))
                {
                    //remove filter
                    ((Recordset)mcolNode.Item(ref oKey)).Filter = 0;
                }
                //locate requested XSetID
                ((Recordset)mcolNode.Item(ref oKey)).Find("XSetID=" + sXSetID, 0, SearchDirectionEnum.adSearchForward, 1);
                // EOF right after Find means no row has this XSetID.
                if (((Recordset)mcolNode.Item(ref oKey)).EOF)
                {
                    //record not found
                    mbLastErrSet = true;
                    mlLastErrNumber = 5000;
                    msLastErrSource = "Delete";
                    msLastErrDescription = sMessage;
                    // Thrown with mbLastErrSet already true, so the catch block only prefixes it
                    // and leaves the stored error fields as set here.
                    throw new Exception(mlLastErrNumber + "," + msLastErrSource + "," + msLastErrDescription);
                }
                sMessage = "Error deleting record. Cannot delete record.";
                // Matches when the lowercased node name occurs anywhere inside the lowercased
                // NODE_HOLDER_LIST string.
                if (NODE_HOLDER_LIST.ToLower().Contains(sNodePath.ToLower()))
                {
                    //this is a popup child
                    sRecordId = ((Recordset)mcolNode.Item(ref oKey)).Fields["ParentXSetID"].Value.ToString();
                    ((Recordset)mcolNode.Item(ref oKey)).Delete();
                    ((Recordset)mcolNode.Item(ref oKey)).Find("ParentXSetID=" + sRecordId, 0, SearchDirectionEnum.adSearchForward, 1);
                    // After the child is deleted, a fresh search from the first record for another
                    // row with the same ParentXSetID; EOF means the deleted row was the parent's
                    // only child.
                    if (((Recordset)mcolNode.Item(ref oKey)).EOF)
                    {
                        //only record for this parent - delete the parent record too
                        key = GetNodeID(sRecordId);
                        // From here oKey addresses the parent's node recordset; it is reset to the
                        // IDRef key before the IDRef cleanup.
                        oKey = key;
                        if (!((Recordset)mcolNode.Item(ref oKey)).Filter.Equals(0))
                        {
                            //remove filter
                            ((Recordset)mcolNode.Item(ref oKey)).Filter = 0;
                        }
                        //locate requested Recordset for parent recordId
                        ((Recordset)mcolNode.Item(ref oKey)).Find("XSetID=" + sRecordId, 0, SearchDirectionEnum.adSearchForward, 1);
                        // The parent row is deleted only if it is found; a missing parent is not
                        // an error.
                        if (!((Recordset)mcolNode.Item(ref oKey)).EOF)
                        {
                            //record found - now delete
                            ((Recordset)mcolNode.Item(ref oKey)).Delete();
                        }
                    }
                }
                else
                {
                    ((Recordset)mcolNode.Item(ref oKey)).Delete();
                }
                // Unlike the holder check above, this is an exact, case-sensitive comparison with
                // "Location".
                if (sNodePath.Equals("Location"))
                {
                    //make sure LOB rows are preserved if requested
                    if (!String.IsNullOrEmpty(msLOBFilter))
                    {
                        // When a LOB filter is active, sXSetID is replaced by the first value
                        // returned from QueryLocationRef, so the IDRef cleanup below targets that
                        // id instead.
                        sXSetID = QueryLocationRef(sXSetID, null)[0].ToString();
                    }
                }
                //take care of IDRef and ensure any additional rows with xsetid as id or idref are removed
                oKey = msIDRefIndexKey;
                ((Recordset)mcolNode.Item(ref oKey)).Filter = "(IDXSetID=" + sXSetID + ") OR (IDRefXSetID=" + sXSetID + ")";
                // The filter leaves visible only rows where the id appears as IDXSetID or as
                // IDRefXSetID.
                if (((Recordset)mcolNode.Item(ref oKey)).RecordCount > 0)
                {
                    // Delete leaves the cursor on the removed row, so MoveFirst goes back to the
                    // first remaining filtered row; the loop ends when none are left and EOF is
                    // true.
                    while (!((Recordset)mcolNode.Item(ref oKey)).EOF)
                    {
                        //more records to delete
                        ((Recordset)mcolNode.Item(ref oKey)).Delete();
                        ((Recordset)mcolNode.Item(ref oKey)).MoveFirst();
                    }
                }
                //take out the row filter if there was one for the idref table
                if (!((Recordset)mcolNode.Item(ref oKey)).Filter.Equals(0))
                {
                    //remove filter
                    ((Recordset)mcolNode.Item(ref oKey)).Filter = 0;
                }
                // The IDRef filter was cleared above, so later users of that recordset see all its
                // rows.
                return true;
            }
            catch (Exception Ex)
            {
                // Errors the method raised itself are only prefixed with "Delete."; any other
                // exception gets this method's source and stage message stored, while
                // mlLastErrNumber keeps whatever value it already held.
                if (mbLastErrSet)
                {
                    throw new Exception("Delete." + Ex.Message + Ex.Source);
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "Delete";
                    // The stage message and the underlying exception text are separated by two
                    // newlines.
                    msLastErrDescription = sMessage + new string('\n', 2) + Ex.Message;
                    throw new Exception(mlLastErrNumber + msLastErrSource + msLastErrDescription);
                }
            }
        }    //end of Delete 

        /// <summary>
        /// Deletes only the row that the filter leaves current; returns true or throws, in the same
        /// error pattern as Delete.
        /// </summary>
        public bool DeleteIDRef(string sIDXSetID, string sIDRefXSetID)
        {
            string sMessage = "";
            try
            {
                mbLastErrSet = false;
                //check required system parameters
                sMessage = "Error in sIDXSetID or sIDredXSetID. Cannot be found IDRef table. Cannot delete record";
                //get recordset
                object oKey = msIDRefIndexKey;
                ((Recordset)mcolNode.Item(ref oKey)).Filter = "IDXSetID=" + sIDXSetID + " AND IDrefXSetID=" + sIDRefXSetID;
                // EOF right after the filter is applied means no row matches the id pair.
                if (((Recordset)mcolNode.Item(ref oKey)).EOF)
                {
                    //XSetID not found
                    mbLastErrSet = true;
                    mlLastErrNumber = 5000;
                    msLastErrSource = "DeleteIDRef";
                    msLastErrDescription = sMessage;
                    // Unlike Delete, this message starts with the flag value itself.
                    throw new Exception(mbLastErrSet + "," + mlLastErrNumber + "," + msLastErrSource + "," + msLastErrDescription);
                }
                sMessage = "Error deleting record. Cannot delete record.";
                ((Recordset)mcolNode.Item(ref oKey)).Delete();
                return true;
            }
            catch (Exception Ex)
            {
                if (mbLastErrSet)
                {
                    throw new Exception("DeleteIDRef." + Ex.Message + Ex.Source);
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "DeleteIDRef";
                    msLastErrDescription = sMessage + new string('\n', 2) + Ex.Message;
                    throw new Exception(mlLastErrNumber + msLastErrSource + msLastErrDescription);
                }
            }
        }

        /// <summary>
        /// Finds the Locations node row linking the given parent (LOB) id to sXSetID and deletes it
        /// through Delete; returns true even when nothing matches.
        /// </summary>
        public bool DeleteLocationRef(string sXSetID, string sLOBXSetID)
        {
            string sMessage = "";
            object key;
            try
            {
                mbLastErrSet = false;
                //check required system parameters
                sMessage = "Error in sIDXSetID. XSetID is invalid. Cannot add new record.";
                // The node path searched for depends on whether msLOBType is exactly "C".
                if (msLOBType.Equals("C"))
                {
                    //get the Node Key
                    ((Recordset)mrsNodeDef).Find("NodePath='CommlPackageInfo.Locations'", 0, SearchDirectionEnum.adSearchForward, 1);
                }
                else
                {
                    //get the Node Key
                    ((Recordset)mrsNodeDef).Find("NodePath='PackageInfo.Locations'", 0, SearchDirectionEnum.adSearchForward, 1);
                }
                // The first field of the matched node-definition row is the collection key; if
                // Find matched nothing, reading it at EOF throws and the generic catch path runs.
                key = ((Recordset)mrsNodeDef).Fields[0].Value.ToString();
                // A null or empty LOB id falls back to the stored msLOBFilterID.
                if (String.IsNullOrEmpty(sLOBXSetID))
                {
                    //use stored lob xsetid for filter
                    ((Recordset)mcolNode.Item(ref key)).Filter = "(ParentXSetID=" + msLOBFilterID + ") " + "AND (ChildXSetID=" + sXSetID + ")";
                }
                else
                {
                    //use argument xsetid for filter
                    ((Recordset)mcolNode.Item(ref key)).Filter = "(ParentXSetID=" + sLOBXSetID + ") " + "AND (ChildXSetID=" + sXSetID + ")";
                }
                // Only the first matching row's first field is passed to Delete; an exception from
                // Delete arrives with mbLastErrSet already true and is just prefixed here.
                if (!((Recordset)mcolNode.Item(ref key)).EOF)
                {
                    //record(s) found
                    Delete(((Recordset)mcolNode.Item(ref key)).Fields[0].Value.ToString());
                }
                return true;
            }
            catch (Exception Ex)
            {
                if (mbLastErrSet)
                {
                    throw new Exception("DeleteLocationRef." + Ex.Message + Ex.Source);
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "DeleteLocationRef";
                    msLastErrDescription = sMessage + new string('\n', 2) + Ex.Message;
                    throw new Exception(mlLastErrNumber + msLastErrSource + msLastErrDescription);
                }
            }
        }

        //create a new Xset using the ADO recordsets created by the InitXSet method (Property Let Special)
        public bool Initialize(Collection colNode, Recordset rsNodeDef, Recordset rsNodeHeader, Recordset rsCU, string sSourceType, 
                DateTime dtXSetDateTime, string sControllingState, string sLOB, string sLOBType, string sCompanyID, string sNAICCode, 
                long lCurrentID, DateTime dtTransDTS, string sTransStatus, long lDatabaseKey, byte btXSetVersion, string sIDs, string sChapters, string sVIDs, 
                string sVChapters, string sCUIDs, string sCUChapters, string sIDRefIndexKey, bool bCUFlag, Collection colCUID, Collection colCUName)
        {
            SISXVBA.Main vba = new SISXVBA.MainClass();
            mcolNode = vba.CreateVBACollection();
            try
            {
                // Each call starts mcolReference as a new empty collection, dropping any
                // references kept from an earlier set.
                mcolReference = vba.CreateVBACollection();
                // The caller's collection and recordsets are stored by reference, so deletes made
                // through this class change the caller's objects too.
                mcolNode = colNode;
                mrsNodeDef = rsNodeDef;
                mrsNodeHeader = rsNodeHeader;
                mrsCU = rsCU;
                mcolCUID = colCUID;
                mcolCUName = colCUName;
                //Initialize local variable(s) to class.
                msSourceType = sSourceType;
                mdtXSetDateTime = dtXSetDateTime;
                msControllingState = sControllingState;
                msLOB = sLOB;
                msLOBType = sLOBType;
                msCompanyID = sCompanyID;
                msNAICCode = sNAICCode;
                // Convert.ToInt32 throws an OverflowException for values outside the int range;
                // for example, 3000000000 makes Initialize return false, while the fields assigned
                // above stay set.
                mlCurrentID = Convert.ToInt32(lCurrentID);
                mdtTransDTS = dtTransDTS;
                msTransStatus = sTransStatus;
                mlDatabaseKey = Convert.ToInt32(lDatabaseKey);
                mbtXSetVersion = btXSetVersion;
                msRootID = sIDs;
                msRootVID = sVIDs;
                msRootCUID = sCUIDs;
                msRootChapter = sChapters;
                msRootVChapter = sVChapters;
                msRootCUChapter = sCUChapters;
                msIDRefIndexKey = sIDRefIndexKey;
                //for filters
                mbCUFlag = bCUFlag;
                // Substring(1) drops the first character of the CU chapter string, so "xAB"
                // appends "AB" to each base list; null or empty falls back to the base lists
                // alone.
                if (!String.IsNullOrEmpty(msRootCUChapter))
                {
                    msRefXSetIDList = REFXSETID_LIST + msRootCUChapter.Substring(1);
                    msAnywhereList = ANYWHERE_LIST + msRootCUChapter.Substring(1);
                }
                else
                {
                    msRefXSetIDList = REFXSETID_LIST;
                    msAnywhereList = ANYWHERE_LIST;
                }
                return true;
            }
            catch (Exception)
            {
                // Any failure is reported by returning false instead of throwing, unlike the
                // delete methods.
                return false;
            }
        }    //end of Initialize

        //for IsDirty/equivalency check
        internal bool GetCU(ref Collection colNode, bool bCUFlag)
        {
            // Hands the stored node collection back through colNode and returns the stored CU flag
            // rather than the argument.
            try
            {
                colNode = mcolNode;
                return mbCUFlag;
            }
            catch
            {
                return false;
            }
        }    //end of GetCU

        //for IsDirty/equivalency check
        internal bool PutCU(Collection colNode, bool bCUFlag, Recordset rsCU, Collection colCUID, Collection colCUName, string sCUIDs, string sCUChapters)
        {
            // Replaces the CU recordset, collections and root strings, then rebuilds the two
            // filter lists with the same rule Initialize uses.
            try
            {
                //property set
                mbCUFlag = bCUFlag;
                mrsCU = rsCU;
                mcolCUID = colCUID;
                mcolCUName = colCUName;
                msRootCUID = sCUIDs;
                msRootCUChapter = sCUChapters;
                if (!String.IsNullOrEmpty(msRootCUChapter))
                {
                    msRefXSetIDList = REFXSETID_LIST + msRootCUChapter.Substring(1);
                    msAnywhereList = ANYWHERE_LIST + msRootCUChapter.Substring(1);
                }
                else
                {
                    msRefXSetIDList = REFXSETID_LIST;
                    msAnywhereList = ANYWHERE_LIST;
                }
                return true;
            }
            catch
            {
                return false;
            }
        }    //end of PutCU

        /// <summary>
        /// Copies the stored state back out through the ref parameters, widening the int fields
        /// back to long; it returns false only if an assignment throws.
        /// </summary>
        internal bool Terminate(ref Collection colNode, ref Recordset rsNodeHeader, ref Recordset rsCU, ref string sCUIDs, ref string sCUChapters, 
                ref string sSourceType, ref string sControllingState, ref string sLOB, 
                ref string sLOBType, ref string sCompanyID, ref string sNAICCode, ref long lCurrentID, ref DateTime dtTransDTS, ref string sTransStatus, 
                ref long lDatabaseKey, ref byte btXSetVersion)
        {
            try
            {
                colNode = mcolNode;
                rsNodeHeader = mrsNodeHeader;
                rsCU = mrsCU;
                sCUIDs = msRootCUID;
                sCUChapters = msRootCUChapter;
                sSourceType = msSourceType;
                sControllingState = msControllingState;
                sLOB = msLOB;
                sLOBType = msLOBType;
                sCompanyID = msCompanyID;
                sNAICCode = msNAICCode;
                lCurrentID = mlCurrentID;
                dtTransDTS = mdtTransDTS;
                sTransStatus = msTransStatus;
                lDatabaseKey = mlDatabaseKey;
                btXSetVersion = mbtXSetVersion;
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }    //end of Terminate

        public Recordset Node(string sNodeKey)
        {
            // Delegates to the two-argument Node overload with an empty second argument.
            return Node(sNodeKey, "");
        }

        #endregion
    }    //end of XSet Classs
}
