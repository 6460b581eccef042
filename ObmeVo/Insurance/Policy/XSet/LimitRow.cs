/*
 * Extends XSetRow with a sequence number, code strings and two decimal amounts. Every member is
 * nullable, so an unset amount serializes as nil rather than as zero.
 */
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class LimitRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public string LimitAppliesToCd { get; set; }

        /// <summary>
        /// Seq is carried as given; nothing in this class assigns or checks it.
        /// </summary>
        [DataMember]
        public int? Seq { get; set; }

        [DataMember]
        public string ValuationTcd { get; set; }

        [DataMember]
        public decimal? LimitAmt { get; set; }

        [DataMember]
        public decimal? LimitFac { get; set; }
    }
}
