/*
 * Holds one occupancy entry as a data contract on XSetRow: a class code and description, equipment
 * and building values, boiler flags, and several group codes for limits and deductibles. Each
 * member is serialized under its property name, so renaming a property changes the element that it
 * reads and writes.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Necessary fields for generating an XSetRow for the BMOccupancyRate set
    /// </summary>
    [DataContract()]
    public class BMOccupancyRateRow : XSetRow
    {
        [DataMember()]
        public Int32? RefXSETID { get; set; }
        [DataMember()]
        public Int32? LinkInd { get; set; }
        [DataMember()]
        public Int32? PKGRefXSETID { get; set; }
        [DataMember()]
        public string OccupancyClsCd { get; set; }
        [DataMember()]
        public string OccupancyDesc { get; set; }
        /// <summary>
        /// Equipment and building values are separate decimals that the class never adds together,
        /// so the caller has to compute any total.
        /// </summary>
        [DataMember()]
        public decimal? EquipmentVal { get; set; }
        [DataMember()]
        public decimal? BldgVal { get; set; }
        [DataMember()]
        public string HeatingBoilerInd { get; set; }
        [DataMember()]
        public string ProcessingBoilerInd { get; set; }
        [DataMember()]
        public string PDLMCd { get; set; }
        [DataMember()]
        public string PDLimitsGrpCd { get; set; }
        [DataMember()]
        public string PDDeductibleGrpCd { get; set; }
        [DataMember()]
        public string CovModificationCd { get; set; }
        [DataMember()]
        public string DedductibleGrpCd { get; set; }
        [DataMember()]
        public string LimitsGrpCd { get; set; }
    }
}
