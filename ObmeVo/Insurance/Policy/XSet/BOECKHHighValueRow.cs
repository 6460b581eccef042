/*
 * Records a replacement-cost worksheet as a data contract on XSetRow. It holds location and
 * inspection dates, construction codes, areas for the main structure, the basement kinds, the
 * garage and other features, and cost amounts ending in TotalReplacementCost. The class computes
 * nothing, so the component costs and the totals are independent values and agree only if whoever
 * fills the row makes them agree.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Represents the necessary field settings for generating BOECKHHighValueXSID GarratixBinderTree.XSetData
    /// </summary>
    [DataContract()]
    public class BOECKHHighValueRow : XSetRow
    {
        [DataMember()]
        public Int32? ParentXSETID { get; set; }
        [DataMember()]
        public Int32? LinkInd { get; set; }
        /// <summary>
        /// IterationNo is a plain nullable Int32 with no uniqueness rule here, so two rows can
        /// carry the same number.
        /// </summary>
        [DataMember()]
        public Int32? IterationNo { get; set; }
        [DataMember()]
        public string ZipCD { get; set; }
        [DataMember()]
        public DateTime? InspectionDt { get; set; }
        [DataMember()]
        public DateTime? LocMultiplierDt { get; set; }
        [DataMember()]
        public Int32? BaseCostYr { get; set; }
        [DataMember()]
        public string ConstClsCD { get; set; }
        [DataMember()]
        public string MaterialCD { get; set; }
        [DataMember()]
        public string HillsideCD { get; set; }
        [DataMember()]
        public Int32? TotalArea { get; set; }
        /// <summary>
        /// Costs and areas are Int32 and cannot hold fractions, so a computed 184,350.60 has to be
        /// rounded or truncated by the caller before it is stored.
        /// </summary>
        [DataMember()]
        public Int32? BaseCostAmt { get; set; }
        [DataMember()]
        public Int32? BaseResdCostAmt { get; set; }
        [DataMember()]
        public Int32? UBasementArea { get; set; }
        [DataMember()]
        public Int32? PFBasementArea { get; set; }
        [DataMember()]
        public Int32? FBasementArea { get; set; }
        [DataMember()]
        public Int32? BasementCostAmt { get; set; }
        [DataMember()]
        public string GarageTCd { get; set; }
        [DataMember()]
        public Int32? GarageArea { get; set; }
        [DataMember()]
        public Int32? DeckArea { get; set; }
        [DataMember()]
        public Int32? EnclBreezeArea { get; set; }
        [DataMember()]
        public Int32? EnclPorchArea { get; set; }
        [DataMember()]
        public Int32? GreenhouseArea { get; set; }
        [DataMember()]
        public Int32? SprinklerArea { get; set; }
        [DataMember()]
        public Int32? UnfinishedArea { get; set; }
        [DataMember()]
        public string OtherFeaturesDesc { get; set; }
        [DataMember()]
        public Int32? TotalOtherAddFeature { get; set; }
        [DataMember()]
        public Int32? TotalAddFeature { get; set; }
        [DataMember()]
        public Int32? TotalABRCostAmt { get; set; }
        /// <summary>
        /// LocMultiplier is the only decimal factor in the row. Multiplying an Int32 cost by it
        /// gives a decimal, for example 200000 × 1.07 = 214000.00, which must be converted before
        /// it can go into any of the Int32 cost fields.
        /// </summary>
        [DataMember()]
        public decimal? LocMultiplier { get; set; }
        [DataMember()]
        public Int32? TotalReplacementCost { get; set; }
    }
}
