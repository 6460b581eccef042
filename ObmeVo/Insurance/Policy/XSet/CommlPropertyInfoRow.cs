/*
 * Describes one commercial property item as a wide data contract row of optional values: text
 * codes, whole-number counts and areas, decimal amounts, rates and percentages, and dates. The
 * class is a passive container in which no member depends on another. The serializer fills each
 * public auto-property by name and writes members in alphabetical order after inherited ones. An
 * unset member stays null, and the serializer writes it as a nil element rather than dropping it.
 */
#pragma warning disable
using System;

using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet {
    //DataContract: CommlPropertyInfoRow
    [DataContract()]
    public partial class CommlPropertyInfoRow : XSetRow 
    {

        [DataMember()]
        public System.Nullable<int> RefXSETID { get; set; }

        [DataMember()]
        public System.Nullable<int> LinkInd { get; set; }

        /// <summary>
        /// PKGRefXSETID sits beside RefXSETID as a second nullable int, and both accept any value
        /// or null with no check.
        /// </summary>
        [DataMember()]
        public System.Nullable<int> PKGRefXSETID { get; set; }

        [DataMember()]
        public string FixedId { get; set; }

        [DataMember()]
        public string BusinessType { get; set; }

        [DataMember()]
        public string SubjectInsCd { get; set; }

        [DataMember()]
        public string ValuationCd { get; set; }

        [DataMember()]
        public string ItemDesc { get; set; }

        [DataMember()]
        public System.Nullable<decimal> ItemValAmt { get; set; }

        [DataMember()]
        public string AgreedValInd { get; set; }

        [DataMember()]
        public string ClsSpecificRtCd { get; set; }

        [DataMember()]
        public string ISOTELIDNo { get; set; }

        [DataMember()]
        public string ClsCd { get; set; }

        /// <summary>
        /// FlrArea, ManufacturingArea and MercantileArea are int?, so areas are whole numbers.
        /// Nothing checks that the two part areas fit inside FlrArea.
        /// </summary>
        [DataMember()]
        public System.Nullable<int> FlrArea { get; set; }

        [DataMember()]
        public System.Nullable<int> ManufacturingArea { get; set; }

        [DataMember()]
        public System.Nullable<int> MercantileArea { get; set; }

        [DataMember()]
        public string BusinessITBCd { get; set; }

        [DataMember()]
        public string InventoryAcctMethodCd { get; set; }

        [DataMember()]
        public System.Nullable<decimal> AnnGrsRcptAmt { get; set; }

        [DataMember()]
        public System.Nullable<decimal> AnnNetRcptAmt { get; set; }

        /// <summary>
        /// The recovery, lost-period and lease dates each form an effective and expiry pair of
        /// independent DateTime? values. No member derives a duration from them, so
        /// RecoveryDurationPeriod and BilLostDurationPeriod are set separately from the dates.
        /// </summary>
        [DataMember()]
        public System.Nullable<System.DateTime> RecoveryEffDt { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> RecoveryExpDt { get; set; }

        /// <summary>
        /// RecoveryStartTime and RecoveryEndTime are strings, not DateTime or TimeSpan, so their
        /// format is whatever the caller stores and nothing parses them.
        /// </summary>
        [DataMember()]
        public string RecoveryStartTime { get; set; }

        [DataMember()]
        public string RecoveryEndTime { get; set; }

        [DataMember()]
        public System.Nullable<int> RecoveryDurationPeriod { get; set; }

        [DataMember()]
        public System.Nullable<decimal> InsToValPct { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> BilLostPeriodEffDt { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> BilLostPeriodExpDt { get; set; }

        [DataMember()]
        public System.Nullable<int> BilLostDurationPeriod { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> LeaseEffDt { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> LeaseExpDt { get; set; }

        [DataMember()]
        public System.Nullable<int> NumUnits { get; set; }

        [DataMember()]
        public System.Nullable<decimal> InterestRtPct { get; set; }

        [DataMember()]
        public System.Nullable<decimal> GrsLHIAmt { get; set; }

        [DataMember()]
        public System.Nullable<int> BlanketNo { get; set; }

        [DataMember()]
        public string ValRptInd { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> EffDt { get; set; }

        [DataMember()]
        public System.Nullable<decimal> Rate { get; set; }

        /// <summary>
        /// PremAmt is an independent decimal? and is not computed from Rate or ItemValAmt here.
        /// </summary>
        [DataMember()]
        public System.Nullable<decimal> PremAmt { get; set; }

        [DataMember()]
        public System.Nullable<decimal> CoInsPct { get; set; }

        [DataMember()]
        public System.Nullable<int> NumDays { get; set; }

        [DataMember()]
        public System.Nullable<decimal> InflationGuardPct { get; set; }

        [DataMember()]
        public string BlanketCovInd { get; set; }

        /// <summary>
        /// SOICd1 to SOICd3 are three fixed slots rather than a list, and each is serialized under
        /// its own element name.
        /// </summary>
        [DataMember()]
        public string SOICd1 { get; set; }

        [DataMember()]
        public string SOICd2 { get; set; }

        [DataMember()]
        public string SOICd3 { get; set; }

        [DataMember()]
        public string NumValFmtCd { get; set; }

        /// <summary>
        /// NumVal is set independently of NumValFmtCd, and the class applies no formatting to it.
        /// </summary>
        [DataMember()]
        public System.Nullable<decimal> NumVal { get; set; }

        [DataMember()]
        public string BOPClsCd { get; set; }

        [DataMember()]
        public string BusinessTCd { get; set; }

        [DataMember()]
        public string BroadFormInd { get; set; }

        [DataMember()]
        public string LimitedFormInd { get; set; }
    }

} // end ObmeVo.Insurance.Policy.XSet namespace
#pragma warning restore
