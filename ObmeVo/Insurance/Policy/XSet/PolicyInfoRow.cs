#pragma warning disable 1591

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// CDATA for PolicyInfoX.
    /// </summary>
    /// <remarks>
    /// Use with PersPkg/Policy/PolicyInfoX.
    /// </remarks>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class PolicyInfoRow : XSetRow
    {
        /// <summary>
        /// Gets or sets the value of the LinkInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? LinkInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the PolicyNo XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PolicyNo { get; set; }
        /// <summary>
        /// Gets or sets the value of the PolicyVersion XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PolicyVersion { get; set; }
        /// <summary>
        /// Gets or sets the value of the GrpId XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string GrpId { get; set; }
        /// <summary>
        /// Gets or sets the value of the NAICCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NAICCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the LOBCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string LOBCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the LOBSubCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string LOBSubCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the ControllingStateCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ControllingStateCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the PolicyStatusCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PolicyStatusCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the PolicyStatusDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? PolicyStatusDt { get; set; }
        /// <summary>
        /// Gets or sets the value of the ProducerSubCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ProducerSubCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the StateLicNo XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string StateLicNo { get; set; }
        /// <summary>
        /// Gets or sets the value of the CarrierOfficeCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string CarrierOfficeCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the ProdCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ProdCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the InceptionDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? InceptionDt { get; set; }
        /// <summary>
        /// Gets or sets the value of the EffDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? EffDt { get; set; }
        /// <summary>
        /// Gets or sets the value of the ExpDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? ExpDt { get; set; }
        /// <summary>
        /// Gets or sets the value of the AssignmentDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? AssignmentDt { get; set; }
        /// <summary>
        /// Gets or sets the value of the MinPremInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string MinPremInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the NewAcctInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NewAcctInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the RiskNewToAgency XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RiskNewToAgency { get; set; }
        /// <summary>
        /// Gets or sets the value of the OtherInsWithCompanyCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string OtherInsWithCompanyCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the BilAcctNo XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string BilAcctNo { get; set; }
        /// <summary>
        /// Gets or sets the value of the STPremMethodCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string STPremMethodCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the BilMethodCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string BilMethodCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the PayorCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PayorCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the LanguageCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string LanguageCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the SignatureFrmTcd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SignatureFrmTcd { get; set; }
        /// <summary>
        /// Gets or sets the value of the SignedByCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SignedByCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the FrmSignedDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? FrmSignedDt { get; set; }
        /// <summary>
        /// Gets or sets the value of the MailingResponsibiltyCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string MailingResponsibiltyCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the CustomerServicingCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string CustomerServicingCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the AccConvictionYrs XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? AccConvictionYrs { get; set; }
        /// <summary>
        /// Gets or sets the value of the BranchRPCD1 XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string BranchRPCD1 { get; set; }
        /// <summary>
        /// Gets or sets the value of the BranchRPCD2 XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string BranchRPCD2 { get; set; }
        /// <summary>
        /// Gets or sets the value of the PrintedDocsRequestInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PrintedDocsRequestInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the QuotedPremAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? QuotedPremAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the NominalTermAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? NominalTermAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the CurTermAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? CurTermAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the NetChangeAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? NetChangeAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the WrittenAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? WrittenAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the RtEffDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? RtEffDt { get; set; }
        /// <summary>
        /// Gets or sets the value of the RenewalTerm XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? RenewalTerm { get; set; }
        /// <summary>
        /// Gets or sets the value of the RenewalBilMethodCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RenewalBilMethodCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the RenewalPayorCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RenewalPayorCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the NumLosses XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? NumLosses { get; set; }
        /// <summary>
        /// Gets or sets the value of the TotalLossAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? TotalLossAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the AccConvictionInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string AccConvictionInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the CommPremAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? CommPremAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the EstTermAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? EstTermAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the AgentLastInspectDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? AgentLastInspectDt { get; set; }
        /// <summary>
        /// Gets or sets the value of the NumLossYears XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? NumLossYears { get; set; }
    }
}
#pragma warning restore 1591
