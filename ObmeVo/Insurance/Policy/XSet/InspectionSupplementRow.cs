/*
 * Holds one row of location and cost values as a data contract under a ParentXSETID, storing them
 * with no calculation.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class InspectionSupplementRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public int? IterationNo { get; set; }

        [DataMember]
        public String ZIPCd { get; set; }

        [DataMember]
        public int? LocMultiplier { get; set; }

        /// <summary>
        /// LocMultiplierDt is an int?, not a DateTime?, so callers must convert it themselves and
        /// no date formatting is applied when it is serialized.
        /// </summary>
        [DataMember]
        public int? LocMultiplierDt { get; set; }

        [DataMember]
        public int? BaseCostYr { get; set; }

        [DataMember]
        public String ConstClsCd { get; set; }

        /// <summary>
        /// BaseResdCostAmt and TotalABRCostAmt are stored separately; the total is not summed here
        /// from any other field.
        /// </summary>
        [DataMember]
        public decimal? BaseResdCostAmt { get; set; }

        [DataMember]
        public decimal? TotalABRCostAmt { get; set; }

    }
}
