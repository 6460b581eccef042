/*
 * Holds one licence record as nullable fields on an XSetRow subclass. DataContractSerializer
 * writes only the DataMember properties, after the members of the base class.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class LicenseInfoRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public string DrvLicenseNo { get; set; }

        [DataMember]
        public string StateCd { get; set; }

        [DataMember]
        public string LicenseClsCd { get; set; }

        /// <summary>
        /// LicensedDt, LicenseExpDt and FstLCSDt are each nullable and set on their own. Nothing
        /// here orders them, so an expiry date earlier than a licensed date is stored as given.
        /// </summary>
        [DataMember]
        public DateTime? LicensedDt { get; set; }

        [DataMember]
        public DateTime? LicenseExpDt { get; set; }

        [DataMember]
        public DateTime? FstLCSDt { get; set; }

        [DataMember]
        public string LicenseStatus { get; set; }

        /// <summary>
        /// Height and Weight are whole-number nullable ints, so a null stays distinct from zero.
        /// </summary>
        [DataMember]
        public int? Height { get; set; }

        [DataMember]
        public int? Weight { get; set; }

        [DataMember]
        public string HairColor { get; set; }

        [DataMember]
        public string EyeColor { get; set; }
    }
}
