// Stand-in for the legacy SISXSet COM library's CXSet: a plain holder of the state that the
// newer XSet hands over through Initialize (node recordsets, definitions and header values).
using System;

namespace SISXSet
{
    public class CXSet
    {
        public VBA.Collection Nodes { get; private set; }
        public ADODB.Recordset NodeDef { get; private set; }
        public ADODB.Recordset NodeHeader { get; private set; }
        public ADODB.Recordset CUDef { get; private set; }
        public string SourceType { get; private set; }
        public DateTime XSetDateTime { get; private set; }
        public string ControllingState { get; private set; }
        public string LOB { get; private set; }
        public string LOBType { get; private set; }
        public string CompanyID { get; private set; }
        public string NAICCode { get; private set; }
        public int CurrentID { get; private set; }
        public DateTime TransDTS { get; private set; }
        public string TransStatus { get; private set; }
        public int DatabaseKey { get; private set; }
        public byte XSetVersion { get; private set; }
        public string RootID { get; private set; }
        public string RootChapter { get; private set; }
        public string RootVID { get; private set; }
        public string RootVChapter { get; private set; }
        public string RootCUID { get; private set; }
        public string RootCUChapter { get; private set; }
        public string IDRefIndexKey { get; private set; }
        public bool CUFlag { get; private set; }
        public VBA.Collection CUIDs { get; private set; }
        public VBA.Collection CUNames { get; private set; }

        public bool Initialize(ref VBA.Collection colNode, ref ADODB.Recordset rsNodeDef, ref ADODB.Recordset rsNodeHeader,
            ref ADODB.Recordset rsCU, ref string sSourceType, ref DateTime dtXSetDateTime, ref string sControllingState,
            ref string sLOB, ref string sLOBType, ref string sCompanyID, ref string sNAICCode, ref int lCurrentID,
            ref DateTime dtTransDTS, ref string sTransStatus, ref int lDatabaseKey, ref byte btXSetVersion,
            ref string sRootID, ref string sRootChapter, ref string sRootVID, ref string sRootVChapter,
            ref string sRootCUID, ref string sRootCUChapter, ref string sIDRefIndexKey, ref bool bCUFlag,
            ref VBA.Collection colCUID, ref VBA.Collection colCUName)
        {
            Nodes = colNode;
            NodeDef = rsNodeDef;
            NodeHeader = rsNodeHeader;
            CUDef = rsCU;
            SourceType = sSourceType;
            XSetDateTime = dtXSetDateTime;
            ControllingState = sControllingState;
            LOB = sLOB;
            LOBType = sLOBType;
            CompanyID = sCompanyID;
            NAICCode = sNAICCode;
            CurrentID = lCurrentID;
            TransDTS = dtTransDTS;
            TransStatus = sTransStatus;
            DatabaseKey = lDatabaseKey;
            XSetVersion = btXSetVersion;
            RootID = sRootID;
            RootChapter = sRootChapter;
            RootVID = sRootVID;
            RootVChapter = sRootVChapter;
            RootCUID = sRootCUID;
            RootCUChapter = sRootCUChapter;
            IDRefIndexKey = sIDRefIndexKey;
            CUFlag = bCUFlag;
            CUIDs = colCUID;
            CUNames = colCUName;
            return true;
        }
    }

    public class CXSetClass : CXSet
    {
    }
}
