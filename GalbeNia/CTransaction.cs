/*
 * Records sets of XSETIDs and group codes for one transaction, then deletes the base XSET records
 * that the transaction left untouched. GetBaseXSETIDS walks the XSET tree from its top paths and
 * collects every XSETID. While records are processed, callers fill the keyed VBA collections
 * through the Add methods and query them through the matching Contains methods. DeleteOldRecords
 * then builds a keep-set from protected and omitted groups, using relation strings from the config
 * recordset, and deletes each passed-in base XSETID that is not kept, not updated and not in the
 * protected lists. Omitted groups live in three parallel lists that stay aligned by position:
 * AddOmittedGroup counts new names, AddOmittedGroupParentLOB appends that many parent entries, and
 * ResetOmittedCount restarts the count.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ADODB;
using MelnoZa;
using ZENNEZO;
using SISXVBA;
using VBA;
using TalleVo;

namespace GalbeNia
{
    /// <summary>
    /// RS_RELATION_STRING, RS_XSET_ID and GetPackageInfoXSetID are used unqualified below, so they
    /// come from the MMain base chain.
    /// </summary>
    public class CTransaction : GalbeNia.MMain
    {
        private const String CLASS_NAME = "CTransaction";

        /// <summary>
        /// VBA run-time error number for adding a key that a Collection already holds. COM reports
        /// it as an HRESULT whose low 16 bits carry this number.
        /// </summary>
        private const int VBA_ERR_KEY_EXISTS = 457;

        /// <summary>
        /// Collection of CHANGE instead of ADD
        /// </summary>
        private VBA.Collection mcolBaseXSETIDs;
        /// <summary>
        /// Collection for duplicated XSETIDS
        /// </summary>
        private VBA.Collection mcolDuplicatedXSetIDs;
        /// <summary>
        /// GroupKey of ignored Groups
        /// </summary>
        private VBA.Collection mcolIgnoredGroups;
        /// <summary>
        /// XSETIDS that are part of another LOB and not affected
        /// </summary>
        private List<string> mcolOmittedGroups;

        /// <summary>
        /// Parent LOB code for each omitted group, stored at the same index as the group in
        /// mcolOmittedGroups so DeleteOldRecords can look it up by IndexOf.
        /// </summary>
        private List<string> mcolOmittedGroupsParentLOB;

        /// <summary>
        /// Parent XSETID for each omitted group, aligned by index with mcolOmittedGroups and
        /// mcolOmittedGroupsParentLOB.
        /// </summary>
        private List<int> mcolOmittedGroupsParentXSetID;

        /// <summary>
        /// This is to keep track of the omitted Groups
        /// </summary>
        private int iOmittedCount = 0;
        /// <summary>
        /// XSetIDs that failed the add process
        /// This should be marked or removed at the end of the process
        /// </summary>
        private VBA.Collection mcolSuspectXSetIDs;
        /// <summary>
        /// XSETIDs that should be omitted after a CHANGE Record
        /// </summary>
        private VBA.Collection mcolUpdatedXSetIDs;
        /// <summary>
        /// This will store all xsetids found in XSET system
        /// </summary>
        private VBA.Collection mcolXSetIds;

        /// <summary>
        /// Group codes that DeleteOldRecords walks. They can be replaced through the PolicyGroups
        /// setter, and DeleteOldRecords adds the omitted groups to them.
        /// </summary>
        private VBA.Collection mcolPolicyGroups;

        /// <summary>
        /// Factory for the VBA collections built in the constructor. The helper methods below
        /// create their own factory instead.
        /// </summary>
        private SISXVBA.Main initializer = new SISXVBA.MainClass();

        /// <summary>
        /// Every collection starts empty, so Contains calls made before any Add return false rather
        /// than failing on null.
        /// </summary>
        public CTransaction()
        {
            mcolBaseXSETIDs = initializer.CreateVBACollection();
            mcolDuplicatedXSetIDs = initializer.CreateVBACollection();
            mcolOmittedGroups = new List<string>();
            mcolOmittedGroupsParentLOB = new List<string>();
            mcolOmittedGroupsParentXSetID = new List<int>();
            iOmittedCount = 0;
            mcolSuspectXSetIDs = initializer.CreateVBACollection();
            mcolUpdatedXSetIDs = initializer.CreateVBACollection();
            mcolXSetIds = initializer.CreateVBACollection();
            mcolIgnoredGroups = initializer.CreateVBACollection();
            mcolPolicyGroups = initializer.CreateVBACollection();
        }

        /// <summary>
        /// Add base XSetID in the Collection
        /// </summary>
        /// <param name="lXSetID"></param>
        public void AddBaseXSetID(int lXSetID)
        {
            // The key is the decimal string of the ID, which is the same form ContainsBaseXSetID
            // looks up, so adding 42 stores the key "42".
            try
            {
                object varXSetID = lXSetID;
                object key = lXSetID.ToString();
                object before = System.Reflection.Missing.Value;
                object after = System.Reflection.Missing.Value;
                mcolBaseXSETIDs.Add(varXSetID, key, before, after);
            }
            catch (System.Runtime.InteropServices.COMException eCom)
            {
                // Masks the HRESULT down to its low word. For example, 0x800A01C9 becomes 0x01C9,
                // which is 457, the duplicate-key case. Only that code is ignored; any other COM
                // error is rethrown with its number, source and message joined together.
                Int32 iErrNumber = eCom.ErrorCode & 0xFFFF;
                switch (iErrNumber)
                {
                    case VBA_ERR_KEY_EXISTS:
                        // Ignore - don't add to the Collection more than once.
                        break;
                    default:
                        throw new Exception(iErrNumber + eCom.Source + eCom.Message);
                }
            }
        }

        /// <summary>
        /// Check if the Base XSetID exist in the collection..
        /// </summary>
        /// <param name="lXSetID"></param>
        /// <returns></returns>
        public Boolean ContainsBaseXSetID(int lXSetID)
        {
            return CollectionContains(this.mcolBaseXSETIDs, lXSetID.ToString());
        }

        /// <summary>
        /// Add XSetIDs that are duplicated to the collection
        /// </summary>
        /// <param name="lXSetID"></param>
        public void AddDuplicatedXSetID(int lXSetID)
        {
            // Every exception from Add is swallowed here, the duplicate-key case included, so
            // adding the same ID twice leaves one entry and raises nothing.
            try
            {
                object varXSetID = lXSetID;
                object key = lXSetID.ToString();
                object before = System.Reflection.Missing.Value;
                object after = System.Reflection.Missing.Value;
                mcolDuplicatedXSetIDs.Add(varXSetID, key, before, after);
            }
            catch (Exception)
            {
            }
        }
        
        /// <summary>
        /// Check the collection if it contains the given XSetID
        /// </summary>
        /// <param name="lXSetID"></param>
        /// <returns></returns>
        public Boolean ContainsDuplicatedXSetID(int lXSetID)
        {
            return CollectionContains(this.mcolDuplicatedXSetIDs, lXSetID.ToString());
        }

        /// <summary>
        /// Add ignored groups to the collection
        /// </summary>
        /// <param name="sGroupName"></param>
        public void AddOmittedGroup(string sGroupName)
        {
            try
            {
                // A name that is already listed is neither added again nor counted. The counter
                // therefore matches the number of new names, which is how many parent entries
                // AddOmittedGroupParentLOB will append.
                if (!this.mcolOmittedGroups.Contains(sGroupName))
                {
                    this.mcolOmittedGroups.Add(sGroupName);
                    iOmittedCount++;
                }
            }
            catch { }
        }

        /// <summary>
        /// Call this after AddOmittedGroupParentLOB, so that the next batch of omitted groups does
        /// not receive a second set of parent entries.
        /// </summary>
        public void ResetOmittedCount()
        {
            iOmittedCount = 0;
        }

        public void AddOmittedGroupParentLOB(string sLOBCode, int iParentXSetID)
        {
            try
            {
                // Appends one LOB and one parent ID for each group counted since the last reset.
                // For example, after adding "A" and "B", calling this with ("X", 7) appends X,X
                // and 7,7, so both groups line up with their parents by index. With a count of
                // zero, nothing is appended.
                for (int iCtr = iOmittedCount; iCtr > 0; iCtr--)
                {
                    mcolOmittedGroupsParentLOB.Add(sLOBCode);
                    mcolOmittedGroupsParentXSetID.Add(iParentXSetID);
                }
            }
            catch { }
        }

        /// <summary>
        /// Check the collection if the groupName is existing
        /// </summary>
        /// <param name="sGroupName"></param>
        /// <returns></returns>
        public Boolean ContainsOmittedGroup(string sGroupName)
        {
            // Uses the List's default string comparison, so the match is case-sensitive. The
            // lookups in the VBA collections ignore case.
            return this.mcolOmittedGroups.Contains(sGroupName);
        }

        /// <summary>
        /// Add groupKey of the ignored groups to the collection
        /// </summary>
        /// <param name="sGroupKey"></param>
        public void AddIgnoredGroup(string sGroupKey)
        {
            try
            {
                // The group key serves both as the stored item and as the lookup key, so
                // ContainsIgnoredGroup can find it by the same string.
                object groupKey = sGroupKey;
                
                object after = System.Reflection.Missing.Value;
                object before = System.Reflection.Missing.Value;
                
                mcolIgnoredGroups.Add(groupKey, groupKey, before, after);
            }
            catch (System.Data.SqlClient.SqlException SQLEx)
            {
                throw new System.Exception(SQLEx.Number + SQLEx.Source + SQLEx.Message);

            }
        }

        /// <summary>
        /// Check if the collection contains the given groupkey
        /// </summary>
        /// <param name="sGroupKey"></param>
        /// <returns></returns>
        public Boolean ContainsIgnoredGroup(string sGroupKey)
        {
            return this.CollectionContains(this.mcolIgnoredGroups, sGroupKey);
        }

        /// <summary>
        /// Add the XSetIDs that failed to add to the collection
        /// </summary>
        /// <param name="lXSetID"></param>
        public void AddSuspectXSetID(int lXSetID)
        {
            try
            {
                object varXSetID = lXSetID;
                object key = lXSetID.ToString();
                object after = System.Reflection.Missing.Value;

                // The same Missing value fills both the before and the after arguments, so the
                // item is appended at the end.
                this.mcolSuspectXSetIDs.Add(varXSetID, key, after, after);
            }
            catch (System.Runtime.InteropServices.COMException eCOM)
            {
                Int32 iErrNumber = eCOM.ErrorCode & 0xFFFF;
                switch (iErrNumber)
                {
                    case VBA_ERR_KEY_EXISTS:
                        break;
                    default:
                        throw new Exception(iErrNumber + eCOM.Source + eCOM.Message);
                }
            }
        }

        /// <summary>
        /// Check the collection if it contains the XSetID that 
        /// failed in the add process.
        /// </summary>
        /// <param name="lXSetID"></param>
        /// <returns></returns>
        public Boolean ContainsSuspectXSetID(int lXSetID)
        {
            return CollectionContains(mcolSuspectXSetIDs, lXSetID.ToString());
        }

        /// <summary>
        /// Add XSetID to the collection maintenance
        /// </summary>
        /// <param name="lXSetID"></param>
        public void AddUpdatedXSetID(int lXSetID)
        {
            try
            {
                object varXSetID = lXSetID;
                object key = lXSetID.ToString();
                object before = System.Reflection.Missing.Value;
                object after = System.Reflection.Missing.Value;

                this.mcolUpdatedXSetIDs.Add(varXSetID, key, before, after);
            }
            catch (System.Data.SqlClient.SqlException SQLEx)
            {
                throw new System.Exception(SQLEx.Number + SQLEx.Source + SQLEx.Message);
            }
            catch (System.Runtime.InteropServices.COMException eCom)
            {
                // This switch has no default branch, so every COM error, not only the duplicate
                // key, ends here without being rethrown.
                Int32 iErrnumber = eCom.ErrorCode & 0xFFFF;
                switch (iErrnumber)
                {
                    case VBA_ERR_KEY_EXISTS:
                        // Ignore duplicate key error.
                        break;
                }
            }
        }

        /// <summary>
        /// Search for the xsetID if it exist
        /// </summary>
        /// <param name="lXSetID"></param>
        /// <returns></returns>
        public Boolean ContainsUpdatedXSetID(int lXSetID)
        {
            return CollectionContains(this.mcolUpdatedXSetIDs, lXSetID.ToString());
        }
        /// <summary>
        /// Delete the old records in the XSET System which are supposed to be Unchanged
        /// </summary>
        /// <param name="clsXSet">Company XSET Object</param>
        /// <param name="rsConfig">AL3 Config Recordset</param>
        /// <param name="clsAL3Config">AL3Config in our class</param>
        /// <param name="colBaseXSetIDs">Base XSETIDs collection</param>
        public void DeleteOldRecords(TalleVo.CXSet clsXSet,
            ADODB.Recordset rsConfig, ZENNEZO.CAL3Config clsAL3Config,
            VBA.Collection colBaseXSetIDs)
        {

            // These hold the parent LOB and parent XSETID of the omitted group that is currently
            // being processed.
            int lOmittedCount = 0;
            string sOmittedLOB = "";
            int iOmittedParentXSetID = 0;
            try
            {
                // For company ERIE on LOB PUMBR, the groups 5VEH and 5DRV are marked as omitted.
                // Setting the count to 2 makes the next call append two parent entries, one for
                // each group. The reset afterwards keeps later counting separate. Any exception in
                // this block is swallowed and processing goes on.
                if (clsXSet.LOB == "PUMBR")
                {
                    if (clsXSet.CompanyID.ToUpper() == "ERIE")
                    {
                        mcolOmittedGroups.Add("5VEH");
                        mcolOmittedGroups.Add("5DRV");
                        iOmittedCount = 2;
                        iOmittedParentXSetID = GetPackageInfoXSetID(ref clsXSet, "PUMBR");
                        AddOmittedGroupParentLOB("PUMBR", iOmittedParentXSetID);
                        ResetOmittedCount();
                        iOmittedParentXSetID = 0;
                    }
                }
            }
            catch { }

            clsXSet.LOBFilter = "";
            string sRelationString;
            long lXSetID;
            int lXSetIDsCount = 0;

            SISXVBA.Main vbaMain = new SISXVBA.MainClass();
            Collection colProtectRecordCheckForDeletion = vbaMain.CreateVBACollection();

            // The keep-set of XSETID strings gathered from protected and omitted groups. A base ID
            // found here is not deleted.
            Collection colRecordStateUnchanged = vbaMain.CreateVBACollection();

            // Adds each omitted group to the policy groups unless it is already there, so the loop
            // below covers omitted groups too.
            foreach(string sValue in mcolOmittedGroups)
            {
                if (!CollectionContains(mcolPolicyGroups, sValue))
	            {
                    object col;
                    col = sValue;
		  	        object key;
                    key = sValue;
                    object misCol;
                    misCol = System.Reflection.Missing.Value;
            	
                    try
                    {
                        mcolPolicyGroups.Add(col, key, misCol, misCol);
                    }
                    catch { } 
          	    }
            }

            // Positions in a VBA Collection start at 1, so the loop runs from 1 to Count
            // inclusive.
            for (Int32 iCtr = 1; iCtr <= mcolPolicyGroups.Count(); iCtr++)
            {
                object var;
                var = iCtr;
                string sGroup = mcolPolicyGroups.Item(ref var).ToString();

                object objFind;

                // Limits the config rows to this group's sequence-00 rows. With no match,
                // RecordCount is 0, MoveFirst is skipped and the loop below does not run, because
                // EOF is already true.
                rsConfig.Filter = "GroupID = '" + sGroup + "' AND Seq = '00'";
                if (rsConfig.RecordCount > 0)
                    rsConfig.MoveFirst();

                while (!rsConfig.EOF)
                {
                
                    // An empty relation string means the group has no relationship to follow, so
                    // the row adds nothing to the keep-set.
                    sRelationString = rsConfig.Fields[RS_RELATION_STRING].Value.ToString().Trim();
                    if (sRelationString.Length > 0)
                    {
                        // Protected groups keep the records this download did not update;
                        // updated records are kept anyway.
                        if (clsAL3Config.IsGroupProtected(sGroup))
                        {
                            lXSetIDsCount = 0;

                            // Each XSETID that the relation string reaches is tested against the
                            // updated set. Only IDs missing from that set are added to the
                            // keep-set, and only once each.
                            Collection colTemp = GetAllXSetIds(sRelationString, clsXSet);

                            lXSetIDsCount = colTemp.Count();

                            for (int iCntr = 1; iCntr <= lXSetIDsCount; iCntr++)
                            {
                                objFind = iCntr;
                                if (!CollectionContains(this.mcolUpdatedXSetIDs, colTemp.Item(ref objFind).ToString()))
                                {
                                    object objCol;
                                    objCol = colTemp.Item(ref objFind);
                                    object objkey;
                                    objkey = colTemp.Item(ref objFind);

                                    object objMisCol;
                                    objMisCol = System.Reflection.Missing.Value;
                                    if (!CollectionContains(colRecordStateUnchanged, objCol.ToString())) {
                                        colRecordStateUnchanged.Add(objCol, objkey, objMisCol, objMisCol);
                                    }
                                    
                                }
                            }

                        }
                        else
                        {
                            // A group that is neither protected nor omitted adds nothing here, so
                            // its base records remain open to deletion.
                            if (this.ContainsOmittedGroup(sGroup))
                            {
                                lXSetIDsCount = 0;
                                // IndexOf returns the first position of the group, and the parent
                                // lists are read at that same position. ElementAt throws if the
                                // parent lists are shorter than that index, and nothing in this
                                // method catches it.
                                lOmittedCount = mcolOmittedGroups.IndexOf(sGroup);
                                sOmittedLOB = mcolOmittedGroupsParentLOB.ElementAt(lOmittedCount);
                                iOmittedParentXSetID = mcolOmittedGroupsParentXSetID.ElementAt(lOmittedCount);

                                // Uses the overload that takes the parent LOB, the parent XSETID
                                // and the group code. For 5VEH and 6PVH it builds the link from
                                // the parent XSETID.
                                Collection colTemp2 = GetAllXSetIds(sRelationString, clsXSet, 
                                                                sOmittedLOB, iOmittedParentXSetID, sGroup);
                                
                                lXSetIDsCount = colTemp2.Count();

                                for (int iCntr = 1; iCntr <= lXSetIDsCount; iCntr++)
                                {
                                    objFind = iCntr;
                                    object objCol;
                                    objCol = colTemp2.Item(ref objFind);
                                    object objkey;
                                    objkey = colTemp2.Item(ref objFind);

                                    object objMisCol;
                                    objMisCol = System.Reflection.Missing.Value;

                                    if (!CollectionContains(colRecordStateUnchanged, objCol.ToString()))
                                    {
                                        colRecordStateUnchanged.Add(objCol, objkey, objMisCol, objMisCol);
                                    }

                                    //Parent XsetID
                                    String parentXsetID = clsXSet.ParentXSetID(objCol.ToString());
                                    // An empty or null parent string means the record has no
                                    // parent. Otherwise the parent is also added to the keep-set,
                                    // so it survives along with its child.
                                    if ( !String.IsNullOrEmpty(parentXsetID))
                                    {
                                        objCol = parentXsetID;
                                        objkey = parentXsetID;
                                        if (!CollectionContains(colRecordStateUnchanged, objCol.ToString()))
                                        {
                                            colRecordStateUnchanged.Add(objCol, objkey, objMisCol, objMisCol);
                                        }
                                    }
                                }
                            }
                            
                        }
                        
                    }

                    rsConfig.MoveNext();
                }
            }

            // XSETIDs from the two protected recordsets of the XSET object. These are never
            // deleted.
            List<int> colIgnoreLOB = IgnoreLOB(clsXSet);
            object varColBaseXSetIDs;
            // A base ID is deleted only when all four checks miss. For example, with base {10, 11,
            // 12}, keep-set {11} and updated {12}, only 10 is deleted, and only if it is not on
            // the ignore list.
            if (colBaseXSetIDs.Count() > 0)
            {
                lXSetIDsCount = colBaseXSetIDs.Count();

                for (int iCntr = 1; iCntr <= lXSetIDsCount; iCntr++)
                {
                    varColBaseXSetIDs = iCntr;
                    lXSetID = Convert.ToInt64(colBaseXSetIDs.Item(ref varColBaseXSetIDs));
                    if (!CollectionContains(colRecordStateUnchanged, lXSetID.ToString()))
                    {
                        if (!CollectionContains(colProtectRecordCheckForDeletion, lXSetID.ToString()))
                        {
                            if (!CollectionContains(mcolUpdatedXSetIDs, lXSetID.ToString()))
                            {
                                if (!colIgnoreLOB.Contains(Convert.ToInt32(lXSetID)))
                                {
                                    try
                                    {
                                        // A failed delete is swallowed, so the remaining base IDs
                                        // are still processed.
                                        clsXSet.Delete(lXSetID.ToString());
                                    }
                                    catch { }
                                }
                            }
                        }
                    }
                }
            }
            colProtectRecordCheckForDeletion = null;
        }
        /// <summary>
        /// Reads the first field of every row in ProtectedEDPXSetIDs and then in
        /// ProtectedEQPFLXSetIDs into one list. A recordset that is null, or whose cursor is
        /// already at EOF, adds nothing. Otherwise it is rewound to the first row before it is
        /// read.
        /// </summary>
        private List<int> IgnoreLOB(TalleVo.CXSet clsXSet)
        {
            List<int> tempArray = new List<int>();

            if (clsXSet.ProtectedEDPXSetIDs != null)
            {
                if (!clsXSet.ProtectedEDPXSetIDs.EOF)
                {
                    clsXSet.ProtectedEDPXSetIDs.MoveFirst();
                    while (!clsXSet.ProtectedEDPXSetIDs.EOF)
                    {
                        tempArray.Add(Convert.ToInt32(clsXSet.ProtectedEDPXSetIDs.Fields[0].Value));
                        clsXSet.ProtectedEDPXSetIDs.MoveNext();
                    }
                }
            }

            if (clsXSet.ProtectedEQPFLXSetIDs != null)
            {
                if (!clsXSet.ProtectedEQPFLXSetIDs.EOF)
                {
                    clsXSet.ProtectedEQPFLXSetIDs.MoveFirst();

                    while (!clsXSet.ProtectedEQPFLXSetIDs.EOF)
                    {
                        tempArray.Add(Convert.ToInt32(clsXSet.ProtectedEQPFLXSetIDs.Fields[0].Value));
                        clsXSet.ProtectedEQPFLXSetIDs.MoveNext();
                    }
                }
            }
            return tempArray;
        }

        /// <summary>
        /// Collects each distinct XSETID that the relation string links together. An empty relation
        /// string returns an empty collection.
        /// </summary>
        private Collection GetAllXSetIds(string sRelationString, CXSet clsXSet)
        {
            CXLink Xlink;
            Collection colReturns;

            SISXVBA.Main initializer = new SISXVBA.MainClass();
            colReturns = initializer.CreateVBACollection();
            if (sRelationString.Length > 0)
            {
                Xlink = clsXSet.CreateXlink(sRelationString, "", "", true,
                                                    "", "", "",
                                                    "", "");
                //The Relationship String
                object[] arrRelations = sRelationString.Split(',');
                
                while (!Xlink.EOF())
                {
                    for (int cntArray = 0; cntArray < arrRelations.Length; cntArray++)
                    {
                        string xsetID = Xlink.GetXSetField(RS_XSET_ID, cntArray + 1).ToString();
                        // Empty values are skipped, so a link row can add fewer IDs than there are
                        // parts.
                        if (xsetID.Length > 0)
                        {
                            
                            object varXSetID = xsetID;
                            object key = xsetID;
                            object before = System.Reflection.Missing.Value;
                            object after = System.Reflection.Missing.Value;

                            try
                            {
                                // An XSETID seen on an earlier row raises the duplicate-key error,
                                // which is swallowed, so each ID appears once.
                                colReturns.Add(varXSetID, key, before, after);
                            }
                            catch { }

                        }
                    }
                    Xlink.MoveNext();
                }
            }
            return colReturns;
        }

        /// <summary>
        /// Works like the two-argument overload but chooses how the link is built from the group
        /// code. It can also add the Locations references for 5VEH.
        /// </summary>
        private Collection GetAllXSetIds(string sRelationString, CXSet clsXSet,
                                         string sParentLOB, int iParentXSetID, string sGroupCode)
        {
            CXLink Xlink;
            
            Collection colReturns;

            SISXVBA.Main initializer = new SISXVBA.MainClass();
            colReturns = initializer.CreateVBACollection();

            int iCntr;

            if (sRelationString.Length > 0)
            {
                //The Relationship String
                switch (sGroupCode)
                {
                    // For 5VEH and 6PVH the link is built with false in place of true and with the
                    // parent XSETID as the last argument. Every other group builds it exactly as
                    // the two-argument overload does.
                    case "5VEH":
                        Xlink = clsXSet.CreateXlink(sRelationString, "", "", false,
                                                            "", "", "",
                                                            "", iParentXSetID);
                        break;
                    case "6PVH":
                        Xlink = clsXSet.CreateXlink(sRelationString, "", "", false,
                                                            "", "", "",
                                                            "", iParentXSetID);
                        break;
                    default:
                    Xlink = clsXSet.CreateXlink(sRelationString, "", "", true,
                                                            "", "", "",
                                                            "", "");
                        break;
                }

                object[] arrRelations = sRelationString.Split(',');

                while (!Xlink.EOF())
                {
                    for (iCntr = 0; iCntr < arrRelations.Length; iCntr++)
                    {
                        string xsetID = Xlink.GetXSetField(RS_XSET_ID, iCntr + 1).ToString();

                        if (xsetID.Length > 0)
                        {
                            object varXSetID = xsetID;
                            object key = xsetID;
                            object before = System.Reflection.Missing.Value;
                            object after = System.Reflection.Missing.Value;

                            try
                            {
                                colReturns.Add(varXSetID, key, before, after);
                                // Each 5VEH record also brings in the XSETIDs that QueryIDRef
                                // returns for "Locations", so those records are kept as well. This
                                // code runs inside the same try as the Add above, so it is skipped
                                // when that Add hits a duplicate.
                                if (sGroupCode == "5VEH")
                                {
                                    object[] idRefVehDrvs;
                                    idRefVehDrvs = clsXSet.QueryIDRef("Locations", string.Empty, xsetID);

                                    foreach (object refXset in idRefVehDrvs)
                                    {
                                        if (xsetID.Length > 0)
                                        {
                                            varXSetID = refXset.ToString();
                                            key = varXSetID;
                                            colReturns.Add(varXSetID, key, before, after);
                                        }
                                    }
                                }
                            }
                            catch { }
                        }
                    }
                    Xlink.MoveNext();
                }
            }
            return colReturns;
        }
        /// <summary>
        /// This will Check if the given Collection will contain the given Key
        /// </summary>        
        /// <param name="colCollection">The collection</param>
        /// <param name="sKey">Key to be check</param>
        /// <returns>True if key is in the collection, False if it is not.</returns>
        private Boolean CollectionContains(VBA.Collection colCollection, string sKey)
        {
            try
            {
                object colItem;
                colItem = sKey;
                colItem = colCollection.Item(ref colItem);
                return true;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// This will recursively step though the relationship and store it in
        /// a collection mColXSetIDs
        /// </summary>
        /// <param name="clsXSet">The XSET Object</param>
        /// <returns></returns>
        internal VBA.Collection GetBaseXSETIDS(CXSet clsXSet)
        {
            object[] o;
            o = clsXSet.TopSet();
            foreach (object obj in o)
            {
                GetChildId(clsXSet, obj.ToString());
            }
            return this.mcolXSetIds;
        }

        /// <summary>
        /// Write-only. It replaces the collection that DeleteOldRecords walks, so callers should
        /// set it before that call.
        /// </summary>
        internal VBA.Collection PolicyGroups
        {
            set { this.mcolPolicyGroups = value; }
        }
        /// <summary>
        /// Adds the XSETIDs of the super node at sFromPath, then visits each child path of the form
        /// parent.child and recurses into it. For example, from "A" with child "B", the ids of
        /// "A.B" are added and then the children of "A.B" are visited.
        /// </summary>
        private void GetChildId(CXSet clsXSet, string sFromPath)
        {
            object varChildId;
            object[,] aValues;
            int iRowCount;
            Recordset rsSuperNode = clsXSet.SuperNode(sFromPath);
         
            if (rsSuperNode != null)
            {
                
                if (rsSuperNode.RecordCount > 0)
                {
                    
                    // GetRows with -1 reads every row from the first bookmark, limited to the
                    // XSETID column. The array is indexed [field, row], so column 0 holds the IDs.
                    aValues = (object[,])rsSuperNode.GetRows(-1, BookmarkEnum.adBookmarkFirst, "XSETID");
                    object key;
                    object colItem;
                    // With a single column, Length equals the number of rows, so the do-while
                    // reads each row once.
                    if (aValues.Length > 0)
                    {
                        iRowCount = 0;
                        do
                        {
                            key = aValues[0, iRowCount].ToString();
                            colItem = System.Reflection.Missing.Value;
                            try
                            {
                                // Duplicates are swallowed here. This matters because a recursive
                                // call re-reads a node whose IDs the caller's child loop has just
                                // added.
                                this.mcolXSetIds.Add(key, key, colItem, colItem);
                            }
                            catch { }

                            iRowCount = iRowCount + 1;
                        } while (iRowCount < aValues.Length);
                    }
                }
            }

            object varChildNameValue;
            foreach (object temp in clsXSet.ChildName(sFromPath))
            {
                varChildNameValue = temp;
                try
                {
                    varChildId = varChildNameValue;
                    // Children with an empty name are skipped, so they are neither read nor
                    // recursed into.
                    if (varChildId.ToString() != "")
                    {
                        rsSuperNode = clsXSet.SuperNode(sFromPath + "." + (varChildId.ToString()));
                        if (rsSuperNode != null)
                        {
                            if (rsSuperNode.RecordCount > 0)
                            {
                                aValues = (object[,])rsSuperNode.GetRows(-1, BookmarkEnum.adBookmarkFirst, "XSETID");
                                object key;
                                object colItem;
                                if (aValues.Length > 0)
                                {
                                    iRowCount = 0;
                                    do
                                    {
                                        key = aValues[0, iRowCount].ToString();
                                        colItem = System.Reflection.Missing.Value;
                                        // This Add has no local catch. A duplicate-key error jumps
                                        // to the loop's catch and skips the recursion for that
                                        // child.
                                        this.mcolXSetIds.Add(key, key, colItem, colItem);

                                        iRowCount = iRowCount + 1;
                                    } while (iRowCount < aValues.Length);
                                }
                                
                            }
                            
                        }
                        // Recurses into the child path. Its own first block re-adds the IDs just
                        // added here, and the catch in that block absorbs the duplicates.
                        GetChildId(clsXSet, sFromPath + "." + (varChildId.ToString()));
                        
                    }
                }
                catch
                {
                }
            }
            rsSuperNode = null;

        }

    }
}
