/*
 * Describes one marine unit at risk through codes, counts and percentages on an XSetRow subclass.
 * LinkInd is declared before RefXSETID here, unlike the other rows, but that does not change the
 * serialized order. DataContractSerializer sorts members without an explicit Order alphabetically.
 */
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class MarineUnitAtRiskRow : XSetRow
    {
        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public int? RefXSETID { get; set; }

        [DataMember]
        public string FixedId { get; set; }

        [DataMember]
        public int? SequenceNo { get; set; }

        [DataMember]
        public string InlandMarineCd { get; set; }

        [DataMember]
        public string InlandMarineSubCd { get; set; }

        [DataMember]
        public string StatisticalPlanCd { get; set; }

        [DataMember]
        public int? BlanketNo { get; set; }

        [DataMember]
        public string ScheduledCd { get; set; }

        [DataMember]
        public string DupRecordsInd { get; set; }

        /// <summary>
        /// DupRecordsPct is decimal?, while the four share percentages below are int?, so only this
        /// one keeps fractions.
        /// </summary>
        [DataMember]
        public decimal? DupRecordsPct { get; set; }

        [DataMember]
        public string BldgSection { get; set; }

        [DataMember]
        public int? RecordsKeptPeriod { get; set; }

        [DataMember]
        public int? NumItems { get; set; }

        /// <summary>
        /// RetailPct, WholesalePct, ManufacturingPct and InsurancePct are separate nullable ints.
        /// Nothing requires them to sum to 100 or to stay within 0 to 100.
        /// </summary>
        [DataMember]
        public int? RetailPct { get; set; }

        [DataMember]
        public int? WholesalePct { get; set; }

        [DataMember]
        public int? ManufacturingPct { get; set; }

        [DataMember]
        public int? InsurancePct { get; set; }
    }
}
