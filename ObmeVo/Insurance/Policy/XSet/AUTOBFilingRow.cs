/*
 * Holds one filing entry as a data contract derived from XSetRow. Every member is nullable, so a
 * field that was never set can be told apart from zero or empty text, and nothing here is
 * validated.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Represents the necessary field settings for generating Auto FilingRow GarratixBinderTree.XSetData
    /// </summary>
    [DataContract()]
    public class AUTOBFilingRow : XSetRow
    {
        /// <summary>
        /// The serialized element name is taken from the property exactly, so this member appears
        /// as ParentXSetID and not as the ParentXSETID spelling that most other rows use.
        /// </summary>
        [DataMember()]
        public Int32? ParentXSetID { get; set; }
        [DataMember()]
        public Int32? LinkInd { get; set; }
        [DataMember()]
        public string FilingTCd { get; set; }
        [DataMember()]
        public string StateProvCd { get; set; }
        /// <summary>
        /// The docket numbers are decimal and not text, so leading zeros are not kept; "007" comes
        /// back as 7.
        /// </summary>
        [DataMember()]
        public decimal? LiabDocketNo { get; set; }
        [DataMember()]
        public string DOTRatingApplInd { get; set; }
        [DataMember()]
        public string LiabAuthType { get; set; }
        [DataMember()]
        public string CargoAuthType { get; set; }
        [DataMember()]
        public decimal? CargoDocketNo { get; set; }
        [DataMember()]
        public string BaseStateProvCd { get; set; }
    }
}
