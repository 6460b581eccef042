using System;
using ADODB;
using VBA;

namespace GalbeNia
{
    /// <summary>
    /// This data structure will hold
    /// the queueing elements
    /// </summary>
    public class CQueue
    {
        /// <summary>
        /// Link whose record rows IndexStart and IndexEnd refer to. No range checks are made
        /// against it here.
        /// </summary>
        private TalleVo.CXLink mXLink;
        private int mlIndexStart;
        private int mlIndexEnd;
        private int mlXSetID;
        private int mlProcType;
        private string msAL3ID = "";
        /// <summary>
        /// Recordset of ID reference rows. It may be empty or null, so callers need to check for
        /// both before moving through it.
        /// </summary>
        private Recordset mrsIDRef;

        /// <summary>
        /// XLink Object in SIS
        /// </summary>
        public TalleVo.CXLink XLink
        {
            get { return mXLink; }
            set { mXLink = value; }
        }

        /// <summary>
        /// Index start of XLink
        /// </summary>
        public int IndexStart
        {
            get { return mlIndexStart; }
            set { mlIndexStart = value; }
        }

        /// <summary>
        /// Index end of XLink
        /// </summary>
        public int IndexEnd
        {
            get { return mlIndexEnd; }
            set { mlIndexEnd = value; }
        }
        /// <summary>
        /// XSetId of the queue
        /// </summary>
        public int XSetID
        {
            get { return mlXSetID; }
            set { mlXSetID = value; }
        }
        /// <summary>
        /// Procedures for the record
        /// </summary>
        public int ProcType
        {
            get { return mlProcType; }
            set { mlProcType = value; }
        }
        /// <summary>
        /// AL3ID form database
        /// </summary>
        public string AL3ID { get { return msAL3ID; } set { msAL3ID = value; } }

        /// <summary>
        /// IDREf Rows
        /// <para>This may produce a recordset that is empty</para>
        /// </summary>
        public Recordset IDRef
        {
            get { return mrsIDRef; }
            set { mrsIDRef = value; }
        }
    }
}
