using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// The followup to a Document (Attachment) specified on the Binder XSet.
    /// </summary>
    [DataContract()]
    public class AttachmentRow : XSetRow
    {
        /// <summary>
        /// This is the DocumentSetID from the GarratixBinderTree
        /// </summary>
        [DataMember()]
        public Int32? RefXSETID { get; set; }
        /// <summary>
        /// LinkInd is nullable, so a row can travel without any link indicator and the receiver
        /// must accept null here.
        /// </summary>
        [DataMember()]
        public Int32? LinkInd { get; set; }
        /// <summary>
        /// PKGRefXSETID is a second, separate reference from RefXSETID; both may be null
        /// independently.
        /// </summary>
        [DataMember()]
        public Int32? PKGRefXSETID { get; set; }
        /// <summary>
        /// Attachment type e.g. BusinessInterruption
        /// </summary>
        [DataMember()]
        public string AttachmentTcd { get; set; }
        /// <summary>
        /// Description Text
        /// </summary>
        [DataMember()]
        public string AttachmentDesc { get; set; }
        /// <summary>
        /// e.g. Insured
        /// </summary>
        [DataMember()]
        public string ResponsibilityCd { get; set; }
        /// <summary>
        /// AddDesc is free text kept apart from AttachmentDesc, so the two should not be merged
        /// when mapping.
        /// </summary>
        [DataMember()]
        public string AddDesc { get; set; }
    }
}
