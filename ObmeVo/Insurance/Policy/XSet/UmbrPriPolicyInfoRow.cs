/*
 * Holds one row of policy details, company, dates, line codes, limit and retention amounts and
 * string indicators, as a data contract. Each member is an auto-property, so nothing checks that
 * EffDt precedes ExpDt or that the amounts are positive.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class UmbrPriPolicyInfoRow : XSetRow
    {
        #region Public Properties

        [DataMember]
        public Nullable<System.Int32> ParentXSETID { get; set; }

        [DataMember]
        public Nullable<System.Int32> LinkInd { get; set; }

        [DataMember]
        public Nullable<System.Decimal> AggregateLimitAmt { get; set; }

        [DataMember]
        public string CompanyCd { get; set; }

        [DataMember]
        public string CompanyName { get; set; }

        /// <summary>
        /// EffDt and ExpDt are independent nullable dates, so a row can carry one without the
        /// other.
        /// </summary>
        [DataMember]
        public Nullable<System.DateTime> EffDt { get; set; }

        [DataMember]
        public string ExclModInd { get; set; }

        [DataMember]
        public Nullable<System.DateTime> ExpDt { get; set; }

        [DataMember]
        public string LOBCd { get; set; }

        [DataMember]
        public string LOBSubCd { get; set; }

        [DataMember]
        public Nullable<System.Int32> NumUnits { get; set; }

        [DataMember]
        public string PolicyNo { get; set; }

        [DataMember]
        public Nullable<System.Decimal> RetentionAmt { get; set; }

        /// <summary>
        /// UMCovInd and UPolCancelInd are strings, not bools, so any text value is accepted.
        /// </summary>
        [DataMember]
        public string UMCovInd { get; set; }

        [DataMember]
        public string UPolCancelInd { get; set; }

        #endregion Public Properties
    }
}
