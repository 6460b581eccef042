/*
 * Records a nullable integer duration, a signature indicator and a signed date on an XSetRow
 * subclass. SignedDt may be set even when SignatureInd is null; nothing links the two.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class MedicalInfoRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public int? TimeUnderPhysicianCare { get; set; }

        [DataMember]
        public string SignatureInd { get; set; }

        [DataMember]
        public DateTime? SignedDt { get; set; }
    }
}
