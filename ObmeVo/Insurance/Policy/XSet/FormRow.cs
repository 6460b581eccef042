/*
 * Holds one row of descriptive text, an edition date and several reference ids as a data contract,
 * serialized by property name with no logic of its own.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class FormRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public int? VRefXSETID { get; set; }

        /// <summary>
        /// This is spelled PkgRefXSETID, while some sibling rows use PKGRefXSETID; data member
        /// names are case-sensitive, so the two do not map onto each other when serialized.
        /// </summary>
        [DataMember]
        public int? PkgRefXSETID { get; set; }

        [DataMember]
        public int? IterationNo { get; set; }

        /// <summary>
        /// FrmNo, FrmDesc, FrmName and FrmDataArea are free strings with no length or format limits
        /// set here.
        /// </summary>
        [DataMember]
        public String FrmNo { get; set; }

        [DataMember]
        public String FrmDesc { get; set; }

        [DataMember]
        public String FrmName { get; set; }

        [DataMember]
        public String FrmDataArea { get; set; }

        [DataMember]
        public String CopyrightOwnerCd { get; set; }

        [DataMember]
        public DateTime? EditionDt { get; set; }

        [DataMember]
        public String CopyrightOwner { get; set; }

    }
}
