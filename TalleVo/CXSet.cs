/*
 * Keeps an XSet in memory as ADO recordsets, one per node, held in mcolNode and keyed by node ID,
 * with mrsNodeDef mapping node paths and names to those IDs. Each method first runs Find on
 * mrsNodeDef for a node path and reads the node ID from the current row. The path is the
 * CommlPackageInfo variant when LOBType is "C" and the PackageInfo variant otherwise. It then
 * adds, finds or filters rows in that node's recordset. New XSetIDs are the node ID followed by
 * NextIDSequence(). Setting LOBFilter creates or finds the package row whose XSetID becomes
 * LOBFilterID, which the IDRef and location methods then use as the parent reference. Failures are
 * recorded once in the LastErr fields and rethrown.
 */
using System;
using System.Collections.Generic;
using VBA;
using System.Xml;


namespace TalleVo
{
    public partial class CXSet : MMain
    {
        
        private const string LOCATIONS_NODE_ID_COMMERCIAL = "2810";
        private const string LOCATIONS_NODE_ID_PERSONAL = "2811";

        private string msSourceType;
        private System.DateTime mdtXSetDateTime;
        private string msControllingState;
        private string msLOB;
        private string msLOBType;
        private string msCompanyID;
        private string msNAICCode;
        private Int32 mlCurrentID;
        private System.DateTime mdtTransDTS;
        private string msTransStatus;       //--------------------------------------------
        private Int32 mlDatabaseKey;
        private byte mbtXSetVersion;
        private bool mbVirtualView;
        private string msLastXSetID;
        /// <summary>
        /// Shared error state. The first failure in a method sets this flag, fills source and
        /// description, and throws. A second failure while the flag is still set throws a shorter
        /// message without overwriting the stored details. AddNewIDRef, AddNewLocationRef and
        /// QueryLocationRef clear the flag on entry.
        /// </summary>
        private bool mbLastErrSet;
        private string msLastErrDescription;
        private string msLastErrSource;
        private Int64 mlLastErrNumber;
        /// <summary>
        /// Key/value store used by SetReferenceValue, GetReferenceValue and HasReferenceValue.
        /// Assigning ClearRefernce replaces it with an empty collection.
        /// </summary>
        private Collection mcolReference;
        /// <summary>
        /// Node definition rows. Find moves this recordset's cursor, so every caller reads the node
        /// ID from the current row right after its own Find and before any other Find.
        /// </summary>
        private ADODB.Recordset mrsNodeDef;
        private string msRootID;
        private string msRootVID;
        private string msRootChapter;
        private string msRootVChapter;
        private string msRootCUID;
        private string msRootCUChapter;
        private string msRefXSetIDList;
        private string msAnywhereList;
        /// <summary>
        /// Serves both as the mcolNode key of the IDRef recordset and as the prefix of each new
        /// IDRef XSetID in AddNewIDRef.
        /// </summary>
        private string msIDRefIndexKey;
        /// <summary>
        /// Node ID to recordset. Items are cast to ADODB.Recordset wherever they are read.
        /// </summary>
        private Collection mcolNode;
        private ADODB.Recordset mrsNodeHeader;
        private ADODB.Recordset mrsCU;
        private bool mbCUFlag;
        private Collection mcolCUID;
        private Collection mcolCUName;
        private ADODB.Recordset mrsPolicyHeader;
        private bool mbDeadLocked;
        private string msExecutionPlan;
        private string msGenericXML;

        private int miXSETHeaderID;
        public int XSETHeaderID
        {
            get { return miXSETHeaderID; }
            set { miXSETHeaderID = value; }
        }
        private ADODB.Recordset mrsProtectedEDPXSetIDs;
        public ADODB.Recordset ProtectedEDPXSetIDs {
            get { return mrsProtectedEDPXSetIDs; }
            set { mrsProtectedEDPXSetIDs = value; }
        }
        private ADODB.Recordset mrsProtectedEQPFLXSetIDs;
        public ADODB.Recordset ProtectedEQPFLXSetIDs {
            get { return mrsProtectedEQPFLXSetIDs; }
            set { mrsProtectedEQPFLXSetIDs = value; }
        }

        /// <summary>
        /// Setting a LOB code makes sure a package-info row with that LOBCd exists, and stores that
        /// row's XSetID in msLOBFilterID. The setter therefore needs msLOBType, mrsNodeDef and
        /// mcolNode already loaded.
        /// </summary>
        public string LOBFilter
        {
            get
            {
                return msLOBFilter;
            }
            set
            {
                msLOBFilter = value;
                string sPackageInfoID;
                string[] sqlArray;
                string[] valueArray;

                // An empty or null code clears LOBFilterID, so later location calls fall back to
                // having no parent package row.
                if (string.IsNullOrEmpty(value))
                {
                    msLOBFilterID = "";
                    return;
                }

                // Create the PackagInfo Segment XSetID.
                if (msLOBType.Equals("C"))
                {
                    mrsNodeDef.Find("NodePath='CommlPackageInfo'", 0, ADODB.SearchDirectionEnum.adSearchForward, 1);
                }
                else
                {
                    mrsNodeDef.Find("NodePath='PackageInfo'", 0, ADODB.SearchDirectionEnum.adSearchForward, 1);
                }

                // The first column of the found node definition row is the node ID, used as the
                // key into mcolNode. Before searching by LOBCd, the package recordset's filter is
                // removed, so Find sees every row and not just a previously filtered subset.
                sPackageInfoID = mrsNodeDef.Fields[0].Value.ToString();

                // Ignore the Virtual Collection for the time being
                if (!((ADODB.Recordset)mcolNode.Item(sPackageInfoID)).Filter.Equals(0))
                    ((ADODB.Recordset)mcolNode.Item(sPackageInfoID)).Filter = 0;
                ((ADODB.Recordset)mcolNode.Item(sPackageInfoID)).Find("LOBCd='" + msLOBFilter + "'", 0, ADODB.SearchDirectionEnum.adSearchForward, 1);

                // Create the record if there does not exist one. Other wise use the existing XSetID
                if (((ADODB.Recordset)mcolNode.Item(sPackageInfoID)).EOF)
                {
                    // No row has this LOBCd, so a new one is added with XSetID = node ID + next
                    // sequence, for example node ID "40" with sequence 17 gives "4017".
                    msLOBFilterID = mrsNodeDef.Fields[0].Value.ToString() + NextIDSequence();

                    sqlArray = new string[] { "XSetID", "LOBCd" };
                    valueArray = new string[] { msLOBFilterID, msLOBFilter };
                    ((ADODB.Recordset)mcolNode.Item(sPackageInfoID)).AddNew(missingArgument, missingArgument);

                    for (int i = 0; i < sqlArray.Length; i++)
                    {
                        ((ADODB.Recordset)mcolNode.Item(sPackageInfoID)).Fields[sqlArray[i]].Value = valueArray[i];
                    }

                    ((ADODB.Recordset)mcolNode.Item(sPackageInfoID)).Update(missingArgument, missingArgument);

                }
                else
                {
                    // Reuses the existing row's XSetID, read from its first column, so setting the
                    // same code twice does not add a second row.
                    msLOBFilterID = ((ADODB.Recordset)mcolNode.Item(sPackageInfoID)).Fields[0].Value.ToString();
                }
            }
        }

        /// <summary>
        /// The XSetID of the package-info row chosen by the last LOBFilter assignment, or "" when
        /// the filter is empty.
        /// </summary>
        public string LOBFilterID
        {
            get
            {
                return msLOBFilterID;
            }
        }
        // ------------------------------------


        public ADODB.Recordset PolicyHeader
        {
            set
            {
                mrsPolicyHeader = value;
            }
            get
            {
                return mrsPolicyHeader;
            }
        }

        public string SourceType
        {
            set
            {
                string sNewType = value;
                sNewType = sNewType.ToUpper();
                // The value is upper-cased before the check, so "x" is stored as "X". On rejection
                // the exception is thrown and the previous value is kept.
                if ("ASXC".Contains(sNewType))
                {
                    msSourceType = sNewType;
                }
                else
                {
                    throw new System.Exception("SISXSet." + "Property Set SourceType, Invalid Source Type...must be the following" + '\r' + '\n' +
                        '\r' + '\n' +
                        "    'A' - AL3" + '\r' + '\n' +
                        "    'X' - XML" + '\r' + '\n' +
                        "    'S' - VELTEVIK" + '\r' + '\n' +
                        "    'C' -Company");
                }
            }
            get
            {
                return msSourceType;
            }
        }

        public System.DateTime FileDateTime
        {
            get
            {
                return mdtXSetDateTime;
            }
        }

        public string ControllingState
        {
            set
            {
                msControllingState = value;
            }
            get
            {
                return msControllingState;
            }
        }

        public string LOB
        {
            get
            {
                return msLOB;
            }
        }

        public string LOBType
        {
            get
            {
                return msLOBType;
            }
        }

        public string CompanyID
        {
            set
            {
                msCompanyID = value;
            }
            get
            {
                return msCompanyID;
            }
        }

        public string NAICCode
        {
            set
            {
                msNAICCode = value;
            }
            get
            {
                return msNAICCode;
            }
        }

        public System.DateTime TransDTS
        {
            set
            {
                mdtTransDTS = value;
            }
            get
            {
                return mdtTransDTS;
            }
        }

        public string TransStatus
        {
            set
            {
                msTransStatus = value;
            }
            get
            {
                return msTransStatus;
            }
        }

        /// <summary>
        /// The stored key is Int32 and is widened to Int64 on return.
        /// </summary>
        public Int64 DatabaseKey
        {
            get
            {
                return mlDatabaseKey;
            }
        }

        public byte XSetVersion
        {
            get
            {
                return mbtXSetVersion;
            }
        }

        public bool VirtualView
        {
            set
            {
                mbVirtualView = value;
            }
            get
            {
                return mbVirtualView;
            }
        }

        public Int64 LastErrNumber
        {
            get
            {
                return mlLastErrNumber;
            }
        }

        public string LastErrSource
        {
            get
            {
                return msLastErrSource;
            }
        }

        public string LastErrDescription
        {
            get
            {
                return msLastErrDescription;
            }
        }

        public string LastXSetID
        {
            get
            {
                return msLastXSetID;
            }
        }

        /// <summary>
        /// Exposes mlCurrentID, which nothing in this file writes.
        /// </summary>
        public Int64 LastIDUsed
        {
            get
            {
                return mlCurrentID;
            }
        }
        /// <summary>
        /// Keep track of the current Generic XML.  The value must be well-formed XML.
        /// </summary>
        public string GenericXML
        {
            // The value is parsed with XmlDocument.LoadXml only to check it. The parsed document
            // is thrown away and the raw string is what gets stored.
            set
            {
                XmlDocument oXml = new XmlDocument();
                bool bIsValid = false;

                try
                {
                    oXml.LoadXml(value);
                    bIsValid = true;
                }
                catch
                {
                    bIsValid = false;
                }

                // Any parse failure is caught above and turned into this flag, so invalid XML
                // throws here and leaves the previously stored XML unchanged.
                if (bIsValid)
                {
                    msGenericXML = value;
                }
                else
                {
                    throw new System.Exception(" SISXSet.CXSet.GenericXML , Invalid XML: \r\n" +oXml);
                }
            }
            get
            {
                return msGenericXML;
            }
        }
        /// <summary>
        ///    expose the Node Collection.
        /// </summary>
        internal Collection ColNodes
        {
            get
            {
                return mcolNode;
            }
        }
        /// <summary>
        /// Return the CUIDs.
        /// </summary>
        internal string CUIDs
        {
            get
            {
                return msRootCUID;
            }
        }
        /// <summary>
        /// Return the root chapter.
        /// </summary>
        internal string CUChapters
        {
            get
            {
                return msRootChapter;
            }
        }

        /// <summary>
        /// Return the CU definition recordset.
        /// </summary>
        internal ADODB.Recordset CUDef
        {
            get
            {
                return mrsCU;
            }
        }
        //------------------------------------------------------------------

        public Collection ClearRefernce
        {
            // The assigned value is ignored. Any assignment simply replaces the reference
            // collection with a new empty one.
            set
            {
                mcolReference = new Collection();
            }
        }

        /// <summary>
        /// Gets or sets whether the set is being exported.
        /// </summary>
        public bool isExport
        {
            get
            {

                return mIsExport;
            }
            set
            {
                mIsExport = value;
            }
        }

        /// <summary>
        /// Stores vValue under sKey, overwriting any existing entry. It returns false both when the
        /// key was new and when it was replaced.
        /// </summary>
        public bool SetReferenceValue(string sKey, object vValue)
        {
            object sKeyObject = sKey;
            object vValueObject = vValue;
            object oIndex = missingArgument;
            try
            {
                mcolReference.Add(vValueObject, sKeyObject, oIndex, oIndex);
                return false;   //not found
            }
            catch (System.Exception)
            {
                // Add throws when the key already exists. The old entry is removed, with any error
                // from Remove ignored, and the value is added again. An error from this second Add
                // propagates to the caller.
                try
                {
                    mcolReference.Remove(sKeyObject);
                }
                catch
                {
                }
                mcolReference.Add(vValueObject, sKeyObject, oIndex, oIndex);
                return false;
            }
        }

        /// <summary>
        /// Throws when sKey is not present. Call HasReferenceValue first when absence is possible.
        /// </summary>
        public object GetReferenceValue(string sKey)
        {
            object sKeyObject = sKey;
            return mcolReference.Item(sKeyObject);
        }
        /// <summary>
        /// Detects a key by trying to read it. A missing key makes Item throw, which is reported as
        /// false.
        /// </summary>
        public bool HasReferenceValue(string sKey)
        {
            object sKeyObject = sKey;
            object oResult;
            bool bFound = false;
            try
            {
                // An empty collection returns false without attempting a lookup.
                if (mcolReference.Count() > 0)
                {
                    oResult = mcolReference.Item(sKeyObject);
                    bFound = true;
                }
            }
            catch
            {
                bFound = false;
            }
            return bFound;
        }

        /// <summary>
        /// Copy the coverage of the record referencing sFromXSetID
        /// to new records referencing each of the comma separated sToXXsetIDs.
        /// </summary>
        public bool CopyCoverages(string sFromXSetID, string sToXXsetIDs)
        {

            // Finds the Coverages node's recordset and the first row whose refXSetID equals
            // sFromXSetID. For each ID in sToXXsetIDs it adds a new row with a fresh XSetID, that
            // refXSetID and the source row's Coverage. It returns true whether or not a source row
            // was found.
            ADODB.Recordset rsClone;
            string sErrHelp = "";
            string sRefXSetNodeID;
            string[] sNewIDs;
            object iCol;
            string sErrorVbCrLf2;
            try
            {
                //Get the Xset id index value
                sErrHelp =
                    "Error in Copy Coverages. Cannot add new Record";
                // The last Find argument, 1, is adBookmarkFirst, so the search starts at the first
                // row whatever the cursor position. When nothing matches, the recordset ends at
                // EOF.
                mrsNodeDef.Find("NodePath='Coverages'", 0,
                    ADODB.SearchDirectionEnum.adSearchForward, 1);
                sRefXSetNodeID = mrsNodeDef.Fields["NodeId"].Value.ToString();
                iCol = sRefXSetNodeID;
                ((ADODB.Recordset)mcolNode.Item(iCol)).Find("refXSetID=" + sFromXSetID, 0,
                    ADODB.SearchDirectionEnum.adSearchForward, 1);
                // No row references sFromXSetID, so nothing is copied, but the method still
                // returns true.
                if (!(((ADODB.Recordset)mcolNode.Item(iCol)).EOF))
                {
                    //Clone the recordset and paste it.
                    rsClone = (ADODB.Recordset)((ADODB.Recordset)mcolNode.Item(iCol)).Clone(ADODB.LockTypeEnum.adLockUnspecified);


                    // Rows are added through an ADO clone, which shares data with the node's
                    // recordset but keeps its own cursor. The original stays on the source row
                    // while new rows are written. For example, "7,9" yields two new rows, with
                    // refXSetID 7 and 9.
                    sNewIDs = sToXXsetIDs.Split(',');
                    for (int j = 0; j <= sNewIDs.GetUpperBound(0);j++ )
                    {
                        rsClone.AddNew(missingArgument, missingArgument);
                        // The sequence is padded to five digits and appended to the node ID, for
                        // example node ID "31" and sequence 42 give "3100042".
                        rsClone.Fields["XSetID"].Value = sRefXSetNodeID + string.Format("{0:00000}",
                            NextIDSequence());
                        rsClone.Fields["refXSetID"].Value = sNewIDs[j];
                        // Read from the original recordset, which is still positioned on the
                        // source row found above.
                        rsClone.Fields["Coverage"].Value = ((ADODB.Recordset)mcolNode.Item(iCol)).Fields["Coverage"].Value;

                        rsClone.Update(missingArgument, missingArgument);
                    }
                }
                return true;
            }
            catch (System.Exception ex)
            {
                // This method does not clear mbLastErrSet on entry. A flag left set by an earlier
                // failure sends it down this short-message branch.
                if (mbLastErrSet)
                {
                    throw new System.Exception("CopyCoverages." + ex.Message + ex.Source);
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "CopyCoverages";
                    sErrorVbCrLf2 = new string('\n', 2);
                    msLastErrDescription = sErrHelp + sErrorVbCrLf2 + ex.Message;
                    throw new System.Exception(mlLastErrNumber + msLastErrSource +           msLastErrDescription);
                }
            }
        }


        /// <summary>
        /// Adds an IDRef record holding the IDRef node names and XSetIDs.
        /// </summary>
        public bool AddNewIDRef(string sIDXSetID, string sIDRefXSetID)
        {
            // Resolves the node names of both XSetIDs through GetNodeID and mrsNodeDef. It then
            // adds one row to the IDRef recordset with a new XSetID, the two node names and the
            // two XSetIDs. While a LOB filter is active, the row also gets PKGRefXSetID.
            string sErrHelp = "";
            string sNodeID;
            string sNodeName;
            string sRefXsetNodeID;
            string sRefNodeName;
            string sSearchKey;
            object[] sqlValueArray, valueArray;
            object sIDRefObject;
            string sErrorVbCrLf2;
            try
            {
                // Cleared so that a failure in this call records its own source and description,
                // not those of an earlier call.
                mbLastErrSet = false;
                sErrHelp =
                    "Error in sIDXSetID. XSetID is invalid. Cannot add new record.";

                // sErrHelp is changed before each stage, so the error text names the step that
                // failed: resolving the ID, resolving the ref ID, or adding the row.
                sNodeID = GetNodeID(sIDXSetID);
                mrsNodeDef.Find("NodeID=" + sNodeID, 0,
                    ADODB.SearchDirectionEnum.adSearchForward, 1);
                sNodeName = mrsNodeDef.Fields["NodeName"].Value.ToString();

                sErrHelp =
                    "Error in sIDRefXSetID. XSetID is invalid. Cannot add new records.";
                sRefXsetNodeID = GetNodeID(sIDRefXSetID);
                mrsNodeDef.Find("NodeID=" + sRefXsetNodeID, 0,
                    ADODB.SearchDirectionEnum.adSearchForward, 1);
                sRefNodeName = mrsNodeDef.Fields["NodeName"].Value.ToString();

                sErrHelp = "Error adding new record.";

                // New XSetID = IDRef key followed by the next sequence value.
                sSearchKey = msIDRefIndexKey + NextIDSequence();
                // With a LOB filter set, the row is tied to the package-info row from LOBFilterID
                // through PKGRefXSetID. Otherwise that column is left out of the field list.
                if (!string.IsNullOrEmpty(msLOBFilter))
                {
                    object[] sqlArray = { "XSetID", "PKGRefXSetID","IDNodeName", "IDXSetID", "IDRefNodeName", "IDRefXSetID" };
                    sqlValueArray = sqlArray;
                    object[] valueArrray = { sSearchKey, msLOBFilterID, sNodeName, sIDXSetID, sRefNodeName, sIDRefXSetID };
                    valueArray = valueArrray;

                    sIDRefObject = msIDRefIndexKey;
                    ((ADODB.Recordset)mcolNode.Item(sIDRefObject)).AddNew(sqlValueArray, valueArray);
                }
                else
                {
                    object[] sqlArray = { "XSetID", "IDNodeName", "IDXSetID", "IDRefNodeName", "IDRefXSetID" };
                    sqlValueArray = sqlArray;
                    object[] valueArrray = { sSearchKey, sNodeName, sIDXSetID, sRefNodeName, sIDRefXSetID };
                    valueArray = valueArrray;

                    sIDRefObject = msIDRefIndexKey;
                    ((ADODB.Recordset)mcolNode.Item(sIDRefObject)).AddNew(sqlValueArray, valueArray);
                }

                return true;
            }
            catch (System.Exception ex)
            {
                if (mbLastErrSet)
                {
                    throw new System.Exception(",AddNewIDRef." + ex.Message + ex.Source);
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "AddNewIDRef";
                    sErrorVbCrLf2 = new string('\n', 2);
                    msLastErrDescription = sErrHelp + sErrorVbCrLf2 + ex.Message;
                    throw new System.Exception(
                        mlLastErrNumber + msLastErrSource + msLastErrDescription);
                }
            }

        }

        /// <summary>
        /// Adds a location reference record.
        /// </summary>
        public bool AddNewLocationRef(string sXSetID, string sLOBXSetID)
        {

            // Adds a Locations row with a new XSetID whose ChildXSetID is sXSetID and whose
            // ParentXSetID depends on sLOBXSetID. Empty uses LOBFilterID, all digits is used as
            // given, and any other text is treated as a LOB code and looked up in the package-info
            // recordset. On success the new ID is stored in LastXSetID.
            string sErrHelp = "";
            string sCurrRecXSetID;
            int tempValue;  //hold Parsed value returned from TryParse
            object sPackageInfoID;
            string[] sqlArray;
            string[] valueArray;
            object[] vBindArray;
            object[] vValueArray;
            object j;
            string sErrorVbCrLf2;
            try
            {
                mbLastErrSet = false;
                sErrHelp =
                    "Error in sIDXSetID. XSetID is invalid. Cannot add new record.";

                if (msLOBType.Equals("C"))
                {
                    mrsNodeDef.Find("NodePath='CommlPackageInfo.Locations'", 0,
                        ADODB.SearchDirectionEnum.adSearchForward, 1);
                }
                else
                {
                    mrsNodeDef.Find("NodePath='PackageInfo.Locations'", 0,
                        ADODB.SearchDirectionEnum.adSearchForward, 1);
                }


                // sPackageInfoID here holds the Locations node ID. It must be taken now, because
                // the LOB code branch later runs Find on mrsNodeDef again and moves it to the
                // package-info row.
                sCurrRecXSetID = mrsNodeDef.Fields[0].Value.ToString() + NextIDSequence();
                sPackageInfoID = mrsNodeDef.Fields[0].Value.ToString();

                // No LOB given: the parent is the current LOBFilterID.
                if (string.IsNullOrEmpty(sLOBXSetID))
                {
                    sqlArray = new string[] { "XSetID", "ParentXSetID", "ChildXSetID" };
                    valueArray = new string[] { sCurrRecXSetID, msLOBFilterID, sXSetID };

                    ((ADODB.Recordset)mcolNode.Item(sPackageInfoID)).AddNew(missingArgument, missingArgument);

                    for (int i = 0; i < sqlArray.Length; i++)
                    {
                        // Empty values are skipped, so when no LOB filter is set, ParentXSetID is
                        // left unassigned on the new row.
                        if (!valueArray[i].Equals(""))
                        {
                            ((ADODB.Recordset)mcolNode.Item(sPackageInfoID)).Fields[sqlArray[i]].Value = valueArray[i];
                        }
                    }
                    ((ADODB.Recordset)mcolNode.Item(sPackageInfoID)).Update(missingArgument, missingArgument);
                }
                else
                {
                    // An all-digit value such as "512" is taken to be the parent XSetID itself and
                    // is written without lookup.
                    if (int.TryParse(sLOBXSetID, out tempValue))
                    {

                        {
                            sqlArray = new string[] { "XSetID", "ParentXSetID", "ChildXSetID" };
                            valueArray = new string[] { sCurrRecXSetID, sLOBXSetID, sXSetID };

                            ((ADODB.Recordset)mcolNode.Item(sPackageInfoID)).AddNew(missingArgument, missingArgument);
                            for (int i = 0; i < sqlArray.Length; i++)
                            {
                                ((ADODB.Recordset)mcolNode.Item(sPackageInfoID)).Fields[sqlArray[i]].Value = valueArray[i];
                            }
                            ((ADODB.Recordset)mcolNode.Item(sPackageInfoID)).Update(missingArgument, missingArgument);
                        }
                    }
                    else
                    {
                        // Any other value is a LOB code. Its package-info row's XSetID becomes the
                        // parent.
                        if (msLOBType.Equals("C"))
                        {
                            mrsNodeDef.Find("NodePath='CommlPackageInfo'", 0, ADODB.SearchDirectionEnum.adSearchForward, 1);
                        }
                        else
                        {
                            mrsNodeDef.Find("NodePath='PackageInfo'", 0, ADODB.SearchDirectionEnum.adSearchForward, 1);
                        }

                        j = ((object)mrsNodeDef.Fields[0].Value).ToString();

                        // Ignore the Virtual Collection for the time being
                        if (!((ADODB.Recordset)mcolNode.Item(j)).Filter.Equals(0))
                            ((ADODB.Recordset)mcolNode.Item(j)).Filter = 0;

                        ((ADODB.Recordset)mcolNode.Item(j)).Find("LOBCd='" + sLOBXSetID + "'", 0, ADODB.SearchDirectionEnum.adSearchForward, 1);

                        // If no package row has this LOBCd, the recordset is at EOF and reading
                        // XSetID raises an ADO error. That error is reported through the catch
                        // below.
                        sLOBXSetID = ((object)((ADODB.Recordset)mcolNode.Item(j)).Fields["XSetID"].Value).ToString();
                        object[] bindingArray = { "XSetID", "ParentXSetID", "ChildXSetID" };
                        vBindArray = bindingArray;

                        object[] valueArr = { sCurrRecXSetID, sLOBXSetID, sXSetID };
                        vValueArray = valueArr;

                        ((ADODB.Recordset)mcolNode.Item(sPackageInfoID)).AddNew(vBindArray, vValueArray);
                    }
                }

                // Recorded only after the row was added, so LastXSetID keeps its previous value
                // when the call fails.
                msLastXSetID = sCurrRecXSetID;
                return true;
            }
            catch (System.Exception ex)
            {
                if (mbLastErrSet)
                {
                    throw new System.Exception(",AddNewLocationRef." + ex.Message + ex.Source);
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "AddNewLocationRef";
                    sErrorVbCrLf2 = new string('\n', 2);
                    msLastErrDescription = sErrHelp + sErrorVbCrLf2 + ex.Message;
                    throw new System.Exception(
                        mlLastErrNumber + msLastErrSource + msLastErrDescription);
                }
            }
        }

        /// <summary>
        /// Adds the fields of rsInfo to new segment records.
        /// </summary>
        /// <param name="rsInfo"></param>
        public void AddRSInfo(ADODB.Recordset rsInfo)
        {

            // Copies the current row of rsInfo into new segment records. Field names have the form
            // "Segment.Field". A new segment record is created through AddNew each time the prefix
            // differs from the previous field's prefix. For example, "A.x", "A.y", "B.z" gives two
            // records, while "A.x", "B.y", "A.z" gives three.
            bool bAdded = false;
            ADODB.Fields nC = null;
            string[] info;
            string segment = "";

            // An empty recordset, with both BOF and EOF set, adds nothing.
            if (!(rsInfo.BOF&&rsInfo.EOF))
            {
                foreach (ADODB.Field field in rsInfo.Fields)
                {
                    try
                    {
                        info = field.Name.Split('.');

                        /* assume that the fields are grouped segment after
                         * segment and that a change in prefix indicates a
                         * segment transition
                         */
                        if (info[0] != segment)
                        {
                            try
                            {
                                // segment is updated only when AddNew succeeds. After a failure,
                                // each following field with the same prefix tries AddNew again,
                                // and the fields stay unwritten while bAdded is false.
                                nC = AddNew(info[0]);
                                segment = info[0];
                                bAdded = true;
                            }
                            catch (System.Exception)
                            {
                                bAdded = false; 
                            }
                           
                        }

                        string bindNote;
                        if (bAdded)
                        {
                            
                            
                                // A field name without a dot makes info[1] throw. That error and
                                // any failure writing the value are swallowed by the outer catch,
                                // and the loop continues with the next field.
                                bindNote = info[1];
                                nC[bindNote].Value = field.Value;

                            System.Diagnostics.Debug.Print("Added" + nC + "to" + field.Value);
                        }
                    }
                    catch (System.Exception)
                    {
                    }
                }
            }
        }


        /// <summary>
        /// Query the location references of sXSetID.
        /// </summary>
        /// <param name="sXSetID"></param>
        /// <param name="sLOBXSetID"></param>
        /// <returns></returns>
        public object[] QueryLocationRef(string sXSetID, object sLOBXSetID)
        {
            // Sets a filter on the Locations recordset for rows whose ChildXSetID is sXSetID and
            // returns the first column of every matching row. The filter stays applied after
            // return.
            string sErrHelp =
                "Error in sIDSetID. XSetID is invalid. Cannot query Location Ref.";
            object[] rsData;
            int j;
            int iTemp;
            ADODB.Recordset[] rsLocation;
            object iRefNode = new object();
            object iPackageNode;
            string sErrorVbCrLf2;
            try
            {
                mbLastErrSet = false;
                rsLocation = new ADODB.Recordset[mcolNode.Count()];
                //Now get all data for this location
                //Get the Xset id index value
                if (msLOBType.Equals("C"))
                {
                    mrsNodeDef.Find("NodePath='CommlPackageInfo.Locations'", 0,
                        ADODB.SearchDirectionEnum.adSearchForward, 1);
                }
                else
                {
                    mrsNodeDef.Find("NodePath='PackageInfo.Locations'", 0,
                        ADODB.SearchDirectionEnum.adSearchForward, 1);
                }

                iRefNode = mrsNodeDef.Fields[0].Value.ToString();

                // null means the current LOB filter is used. With LOBFilterID empty, the filter
                // becomes "(ParentXSetID=Null) AND (ChildXSetID=5)" for sXSetID "5", which matches
                // rows with no parent.
                if (sLOBXSetID == null)
                {
                    ((ADODB.Recordset)mcolNode.Item(iRefNode)).Filter =
                        "(ParentXSetID=" +
                        ((string.IsNullOrEmpty(msLOBFilterID)) ? "Null" : msLOBFilterID) +
                        ") AND (ChildXSetID=" + sXSetID + ")";
                }
                else
                {

                    // An empty string ignores the parent and matches on ChildXSetID alone.
                    if (sLOBXSetID.ToString() == "")
                    {
                        ((ADODB.Recordset)mcolNode.Item(iRefNode)).Filter =
                            "ChildXSetID=" + sXSetID;
                    }
                    else if (int.TryParse(sLOBXSetID.ToString(), out iTemp))
                    {

                        ((ADODB.Recordset)mcolNode.Item(iRefNode)).Filter =
                            "(ParentXSetID='" + sLOBXSetID + "') AND (ChildXSetID='" + sXSetID + "')";
                    }
                    else
                    {

                        // A non-numeric value is a LOB code. It is resolved to its package-info
                        // row's XSetID, and that XSetID becomes the ParentXSetID in the filter. An
                        // unknown code leaves that recordset at EOF, and reading XSetId raises an
                        // error.
                        if (msLOBType.Equals("C"))
                        {
                            mrsNodeDef.Find("NodePath='CommlPackageInfo'", 0, ADODB.SearchDirectionEnum.adSearchForward, 1);
                        }
                        else
                        {
                            mrsNodeDef.Find("NodePath='PackageInfo'", 0, ADODB.SearchDirectionEnum.adSearchForward, 1);
                        }
                        iPackageNode = ((object)mrsNodeDef.Fields[0].Value).ToString();

                        // Ignore the Virtual Collection for the time being
                        if (!((ADODB.Recordset)mcolNode.Item(iPackageNode)).Filter.Equals(0))
                            ((ADODB.Recordset)mcolNode.Item(iPackageNode)).Filter = 0;

                        ((ADODB.Recordset)mcolNode.Item(iPackageNode)).Find("LOBCd='" + sLOBXSetID + "'", 0, ADODB.SearchDirectionEnum.adSearchForward, 1);

                        sLOBXSetID = ((ADODB.Recordset)mcolNode.Item(iPackageNode)).Fields["XSetId"].Value;


                        ((ADODB.Recordset)mcolNode.Item(iRefNode)).Filter =
                        "(ParentXSetID=" + sLOBXSetID + ") AND (ChildXSetID=" + sXSetID + ")";
                    }
                }

                // When no rows match, the result depends on isExport: a zero-length array
                // normally, or null when exporting.
                if (((ADODB.Recordset)mcolNode.Item(iRefNode)).RecordCount == 0 &&
                    mIsExport == false)
                {
                    return new System.Array[0];
                }
                else if (((ADODB.Recordset)mcolNode.Item(iRefNode)).RecordCount == 0 &&
                    mIsExport == true)
                {
                    return null;
                }
                else
                {
                    // Setting Filter moves the recordset to the first matching row, so the loop
                    // reads every match from the start into an array sized by RecordCount.
                    rsData = new object[((ADODB.Recordset)mcolNode.Item(iRefNode)).RecordCount];
                    j = 0;

                    while (!((ADODB.Recordset)mcolNode.Item(iRefNode)).EOF)
                    {
                        rsData[j] = ((ADODB.Recordset)mcolNode.Item(iRefNode)).Fields[0].Value;
                        j++;
                        ((ADODB.Recordset)mcolNode.Item(iRefNode)).MoveNext();
                    }

                    return rsData;
                }
            }
            catch (System.Exception ex)
            {
                // On the first failure the message combines mlLastErrNumber, the source name and
                // the description (the stage text plus the original message). A later failure
                // while the flag is still set adds only the method name, the message and the
                // source.
                if (mbLastErrSet)
                {
                    throw new System.Exception("QueryLocationRef." + ex.Message + ex.Source);
                }
                else
                {
                    mbLastErrSet = true;
                    msLastErrSource = "QueryLocationRef";
                    sErrorVbCrLf2 = new string('\n', 2);
                    msLastErrDescription = sErrHelp + sErrorVbCrLf2 + ex.Message;
                    throw new System.Exception(
                        mlLastErrNumber + msLastErrSource + msLastErrDescription);
                }
            }
        }


    }
}
