/*
 * Holds one record of related lookup values as a plain mutable object. These are the
 * line-of-business, state, company and NAIC codes; the AL3 group, reference value and sequence;
 * the parent group, node and filter; and a function id with its parameter. Each property reads or
 * writes its backing field directly, with no checks or conversions.
 */
namespace ZENNEZO
{
    public class CAL3RefItem
    {
        private string sLOBType;
        private string sLOB;
        private string sStateCd;
        private string sCompanyCd;
        private string sNAICCd;
        private string sAL3Group;
        private string sRefValue;
        /// <summary>
        /// No constructor assigns this, so it stays 0 until set, just as unset string fields stay
        /// null.
        /// </summary>
        private int iSeq;
        private string sParentGroup;
        private string sParentNode;
        private string sParentFilter;
        private int iFunctionId;
        private string sFunctionParam;

        public string LOBType
        {
            get { return sLOBType; }
            set { sLOBType = value; }
        }
        public string LOB
        {
            get { return sLOB; }
            set { sLOB = value; }
        }
        public string StateCd
        {
            get { return sStateCd; }
            set { sStateCd = value; }
        }
        public string CompanyCd
        {
            get { return sCompanyCd; }
            set { sCompanyCd = value; }
        }
        public string NAICCd
        {
            get { return sNAICCd; }
            set { sNAICCd = value; }
        }

        public string AL3Group
        {
            get { return sAL3Group; }
            set { sAL3Group = value; }
        }

        public string RefValue
        {
            get { return sRefValue; }
            set { sRefValue = value; }
        }

        public int Seq
        {
            get { return iSeq; }
            set { iSeq = value; }
        }

        public string ParentGroup
        {
            get { return sParentGroup; }
            set { sParentGroup = value; }
        }

        public string ParentNode
        {
            get { return sParentNode; }
            set { sParentNode = value; }
        }

        public string ParentFilter
        {
            get { return sParentFilter; }
            set { sParentFilter = value; }
        }

        /// <summary>
        /// Stored as an int like Seq; callers decide what a given id selects, because nothing here
        /// interprets it.
        /// </summary>
        public int FunctionId
        {
            get { return iFunctionId; }
            set { iFunctionId = value; }
        }

        public string FunctionParam
        {
            get { return sFunctionParam; }
            set { sFunctionParam = value; }
        }
    }
}
