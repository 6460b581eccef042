/*
 * Holds one row of item values, rates and amounts for data contract serialization. Nothing here
 * computes PremAmt from ItemValAmt and Rate or applies CoInsPct, so each field holds only what a
 * caller assigns.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class StatementValuesRow : XSetRow
    {
        #region Public Properties

        [DataMember]
        public Nullable<System.Int32> RefXSETID { get; set; }

        [DataMember]
        public Nullable<System.Int32> LinkInd { get; set; }

        /// <summary>
        /// The member is spelled PKGRefXSETID here but PkgRefXSETID in StateSupplementInfoRow, and
        /// with no DataMember Name set the serialized element names follow each spelling, so code
        /// matching members by name must use this class's casing.
        /// </summary>
        [DataMember]
        public Nullable<System.Int32> PKGRefXSETID { get; set; }

        [DataMember]
        public Nullable<System.DateTime> EffDt { get; set; }

        [DataMember]
        public string SubjectInsCd { get; set; }

        [DataMember]
        public string ValuationCd { get; set; }

        [DataMember]
        public string ClsCd { get; set; }

        [DataMember]
        public string ItemDesc { get; set; }

        [DataMember]
        public Nullable<System.Decimal> ItemValAmt { get; set; }

        [DataMember]
        public Nullable<System.Decimal> Rate { get; set; }

        [DataMember]
        public Nullable<System.Decimal> PremAmt { get; set; }

        [DataMember]
        public Nullable<System.Decimal> CoInsPct { get; set; }

        [DataMember]
        public Nullable<System.Int32> NumDays { get; set; }

        [DataMember]
        public Nullable<System.Decimal> InflationGuardPct { get; set; }

        [DataMember]
        public string BlanketCovInd { get; set; }

        #endregion Public Properties
    }
}
