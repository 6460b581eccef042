/*
 * Holds one row with a parent id, LinkInd and a single code string as a data contract.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class HomeRatingCreditRow : XSetRow
    {
        /// <summary>
        /// The id is cased ParentXSetId here, unlike ParentXSETID on sibling rows, so it serializes
        /// under a different element name.
        /// </summary>
        [DataMember]
        public int? ParentXSetId { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public String HomeRtgCdtCd { get; set; }

    }
}
