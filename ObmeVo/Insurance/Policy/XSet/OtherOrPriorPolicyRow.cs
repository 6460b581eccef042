#pragma warning disable 1591

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Data contract for one other or prior policy row, derived from XSetRow. The DataContract
    /// attribute has no Name or Namespace, so the contract name is the class name and the namespace
    /// comes from the CLR namespace; renaming the class or moving it to another namespace breaks
    /// clients built against the current contract. Every member is nullable, so a missing element
    /// stays null instead of reading as zero or a default date. Members carry no Order, so the
    /// serializer writes them in alphabetical order after the base class members, not in the order
    /// they appear here. The parent reference is spelled ParentXSETID here and ParentXSetId or
    /// ParentXSetID in sibling rows; member names are case sensitive on the wire, so align them
    /// only if every consumer changes at the same time. Dates are nullable DateTime with no time
    /// zone handling in this class, and amounts are nullable decimal so they keep their scale
    /// across serialization.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class OtherOrPriorPolicyRow : XSetRow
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
        /// Gets or sets the value of the PolicyType XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PolicyType { get; set; }
        /// <summary>
        /// Gets or sets the value of the PolicyTcd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PolicyTcd { get; set; }
        /// <summary>
        /// Gets or sets the value of the PolicyNo XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PolicyNo { get; set; }
        /// <summary>
        /// Gets or sets the value of the NAICCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NAICCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the CompanyName XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string CompanyName { get; set; }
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
        /// Gets or sets the value of the CompanyProdCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string CompanyProdCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the DiscCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DiscCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the OriginalInceptionDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? OriginalInceptionDt { get; set; }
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
        /// Gets or sets the value of the CurRetroDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? CurRetroDt { get; set; }
        /// <summary>
        /// Gets or sets the value of the PolicyTerminatedCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PolicyTerminatedCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the PolicyTransferInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PolicyTransferInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the YrsWPInsurer XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? YrsWPInsurer { get; set; }
        /// <summary>
        /// Gets or sets the value of the TotalCovAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? TotalCovAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the ModFactor XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? ModFactor { get; set; }
        /// <summary>
        /// Gets or sets the value of the LimitAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? LimitAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the AssignedRiskInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string AssignedRiskInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the CurTermAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? CurTermAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the PolicyYr XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? PolicyYr { get; set; }
    }
}
#pragma warning restore 1591
