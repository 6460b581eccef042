/*
 * Holds one row of descriptive text and an estimated amount as a data contract under a RefXSETID
 * and LinkInd, with no logic.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class LiabilityLossInfoRow : XSetRow
    {

        [DataMember]
        public int? RefXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// TypeCd and InsInterestCd are unvalidated strings, so any code text, empty or null, is
        /// stored.
        /// </summary>
        [DataMember]
        public String TypeCd { get; set; }

        [DataMember]
        public String InsInterestCd { get; set; }

        [DataMember]
        public String Description { get; set; }
        /// <summary>
        /// Where Seen Description
        /// </summary>
        [DataMember]
        public String WhereSeenDesc { get; set; }
        /// <summary>
        /// When seen desription
        /// </summary>
        [DataMember]
        public String WhenSeenDesc { get; set; }
        /// <summary>
        /// Estimated amount
        /// </summary>
        [DataMember]
        public decimal? EstmAmt { get; set; }

    }
}
