/*
 * Holds one classification row as a data contract: codes and descriptions as strings, two rates as
 * decimals and a few nullable ids. It stores values only, so any derivation of premium from these
 * rates happens outside this class.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class GeneralLiabilityClassificationRow : XSetRow
    {
        [DataMember]
        public int? RefXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// FixedId is a String while InterestIdNo and HazardNo are int?, so these identifiers do
        /// not share a type and cannot be compared directly.
        /// </summary>
        [DataMember]
        public String FixedId { get; set; }

        [DataMember]
        public String SublineCd { get; set; }

        [DataMember]
        public String ClsCd { get; set; }

        [DataMember]
        public String ClsCdDesc { get; set; }

        /// <summary>
        /// Exposure is held as text, not as a number, so arithmetic on it needs a parse that can
        /// fail on non-numeric input.
        /// </summary>
        [DataMember]
        public String Exposure { get; set; }

        [DataMember]
        public String TerritoryCd { get; set; }

        [DataMember]
        public String StateCd { get; set; }

        [DataMember]
        public int? InterestIdNo { get; set; }

        [DataMember]
        public String PremBasisCd { get; set; }

        [DataMember]
        public String AlternateWordingCd { get; set; }

        [DataMember]
        public String SuffixCd { get; set; }

        /// <summary>
        /// PremOpRt and ProdRt are decimal?, which keeps base-10 rate values exact, and null marks
        /// a rate that was not supplied.
        /// </summary>
        [DataMember]
        public decimal? PremOpRt { get; set; }

        [DataMember]
        public decimal? ProdRt { get; set; }

        [DataMember]
        public String IfAnyRtgBasisInd { get; set; }

        [DataMember]
        public int? HazardNo { get; set; }

    }
}
