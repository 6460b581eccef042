#pragma warning disable 1591

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// CDATA for PaymentOptionX.
    /// </summary>
    /// <remarks>
    /// Use for PersPkg/PersAuto/PaymentOption/PaymentOptionX.
    /// </remarks>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class PaymentOptionRow : XSetRow
    {
        /// <summary>
        /// Gets or sets the value of the ParentXSETID XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? ParentXSETID { get; set; }
        /// <summary>
        /// Gets or sets the value of the LinkInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? LinkInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the PymtPlanCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PymtPlanCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the DayMonthDue XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? DayMonthDue { get; set; }
        /// <summary>
        /// Gets or sets the value of the DepositAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? DepositAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the DownPymtPct XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? DownPymtPct { get; set; }
        /// <summary>
        /// Gets or sets the value of the NumPymt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? NumPymt { get; set; }
        /// <summary>
        /// Gets or sets the value of the InstallmentFeeAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? InstallmentFeeAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the InstallmentPct XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? InstallmentPct { get; set; }
        /// <summary>
        /// Gets or sets the value of the CollectedByAgentAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? CollectedByAgentAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the MethodPymtCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string MethodPymtCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the NextTermPymtPlanCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NextTermPymtPlanCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the MonthsBetweenPymt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? MonthsBetweenPymt { get; set; }
        /// <summary>
        /// Gets or sets the value of the PymtCurrCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PymtCurrCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the AcctNo XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string AcctNo { get; set; }
        /// <summary>
        /// Gets or sets the value of the LocNo XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string LocNo { get; set; }
        /// <summary>
        /// Gets or sets the value of the RoutingNo XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RoutingNo { get; set; }
        /// <summary>
        /// Gets or sets the value of the BankName XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string BankName { get; set; }
        /// <summary>
        /// Gets or sets the value of the PayrollFreqCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PayrollFreqCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the CheckNo XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string CheckNo { get; set; }
        /// <summary>
        /// Gets or sets the value of the PhysicalRecordReq XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PhysicalRecordReq { get; set; }
        /// <summary>
        /// Gets or sets the value of the ExpDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? ExpDt { get; set; }
        /// <summary>
        /// Gets or sets the value of the ChargeDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? ChargeDt { get; set; }
    }
}
#pragma warning restore 1591
