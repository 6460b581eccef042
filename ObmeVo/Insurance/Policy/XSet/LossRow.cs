/*
 * Records a single loss entry on an XSetRow subclass. It holds dates, location fields, descriptive
 * text, money amounts and counts, all as nullable DataMember properties. None is computed from
 * another, so TotalLossAmt, TotalPaidAmt, TotalExpenseAmt and the probable amounts can disagree.
 * Callers that set one must set the others themselves.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class LossRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// LossHistoryId is a nullable int distinct from the inherited row identity; nothing here
        /// ties the two together.
        /// </summary>
        [DataMember]
        public int? LossHistoryId { get; set; }

        [DataMember]
        public string CovCd { get; set; }

        [DataMember]
        public string LOBCd { get; set; }

        [DataMember]
        public string LOBSubCd { get; set; }

        /// <summary>
        /// LossDt, ClaimNoticeDt and ClosedDt are independent nullable dates; no ordering among
        /// them is checked.
        /// </summary>
        [DataMember]
        public DateTime? LossDt { get; set; }

        [DataMember]
        public string LossLocCd { get; set; }

        [DataMember]
        public int? LossLocNo { get; set; }

        [DataMember]
        public string LossLocDesc { get; set; }

        [DataMember]
        public string LossDesc { get; set; }

        [DataMember]
        public decimal? TotalPaidAmt { get; set; }

        [DataMember]
        public decimal? ProbableIncurredAmt { get; set; }

        /// <summary>
        /// The Ind and Cd members are plain strings, so any text, an empty string or null
        /// round-trips unchanged.
        /// </summary>
        [DataMember]
        public string ClaimSettledInd { get; set; }

        [DataMember]
        public string CatastropheCd { get; set; }

        [DataMember]
        public int? CatastropheNo { get; set; }

        [DataMember]
        public string CatastropheLossInd { get; set; }

        [DataMember]
        public DateTime? ClaimNoticeDt { get; set; }

        [DataMember]
        public decimal? ProbableEIAmt { get; set; }

        [DataMember]
        public decimal? TotalExpenseAmt { get; set; }

        [DataMember]
        public DateTime? ClosedDt { get; set; }

        /// <summary>
        /// AccConvRptYrs and NumLosses are nullable ints; null means unset, which serializers and
        /// callers see as different from 0.
        /// </summary>
        [DataMember]
        public int? AccConvRptYrs { get; set; }

        [DataMember]
        public decimal? TotalLossAmt { get; set; }

        [DataMember]
        public int? NumLosses { get; set; }
    }
}
