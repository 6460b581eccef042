namespace ObmeVo.Insurance.Policy.XSet
{
    using System;
    using System.Runtime.Serialization;
    using System.ServiceModel;

    /// <summary>
    /// This class provides many of the specialized members that fully describe an Carrier specific 
    /// coverage details for a dwelling object in an XSet.
    /// </summary>
    [DataContract]
    public class CertificateRow : XSetRow
    {
        #region Constructors
        /// <summary>
        /// Initializes a new instance of the certificate infomation class.
        /// </summary>
        public CertificateRow()
        {
        }
        #endregion

        #region Members
        /// <summary>
        /// Gets or sets the link indicator. Nullable int.
        /// A linked XSetRow can either be above or below the XSetRow to which it is linked. When it is below it indicates an 
        /// anonymous relationship. When it is above it indicates a relationship that has an alias. The LinkInd references the coverage row in 
        /// the XSetRow provides the required pointer to identify which coverage a exposure elects to be associated with in the business rules. At 
        /// this time all coverages will be performed for all exposures.  It will be used in the future at which point the 
        /// Reference Section (Section Zero) will be extend to map the coverage business rules for the insurance product.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Gets or sets the link indicator referenced by other xsets to associate other objects to this Certificate Info.  
        /// A linked XSetRow can either be above or below the XSetRow to which it is linked. When it is below it indicates an 
        /// anonymous relationship. When it is above it indicates a relationship that has an alias. Each of the alias objects
        /// are pointers to the target object that provides the relationship. The LinkInd for a certificate info
        /// row is used within the limits customization.
        /// </summary>
        [DataMember]
        public int? RefXSETID { get; set; }

        /// <summary>
        /// Gets or sets the certificate issue date.
        /// </summary>
        [DataMember]
        public DateTime? CertIssueDt { get; set; }

        /// <summary>
        /// Gets or sets the policy number.
        /// </summary>
        [DataMember]
        public string PolicyNo { get; set; }

        /// <summary>
        /// Gets or sets the document number.
        /// </summary>
        [DataMember]
        public string DocumentNo { get; set; }

        /// <summary>
        /// Gets or sets the client identification.
        /// </summary>
        [DataMember]
        public string ClientId { get; set; }

        /// <summary>
        /// Gets or sets the additional insurance indicator.
        /// </summary>
        [DataMember]
        public string AddInsInd { get; set; }

        /// <summary>
        /// Gets or sets the continue indicator.
        /// </summary>
        [DataMember]
        public string ContinueInd { get; set; }
        
        /// <summary>
        /// Gets or sets the loss payee indicator.
        /// </summary>
        [DataMember]
        public string LossPayeeInd { get; set; }

        /// <summary>
        /// Gets or sets number of days to cancelation.
        /// </summary>
        [DataMember]
        public int? CancDays { get; set; }

        /// <summary>
        /// Gets or sets the effective date.
        /// </summary>
        [DataMember]
        public DateTime? EffDt { get; set; }

        /// <summary>
        /// Gets or sets the expiration date.
        /// </summary>
        [DataMember]
        public DateTime? ExpDt { get; set; }

        /// <summary>
        /// Gets or sets the lease number.
        /// </summary>
        [DataMember]
        public string LeaseNo { get; set; }

        /// <summary>
        /// Gets or sets the loan number.
        /// </summary>
        [DataMember]
        public string LoanNo { get; set; }

        /// <summary>
        /// Gets or sets the location number.
        /// </summary>
        [DataMember]
        public int? LocNo { get; set; }

        /// <summary>
        /// Gets or sets the location description.
        /// </summary>
        [DataMember]
        public string LocDesc { get; set; }

        /// <summary>
        /// Gets or sets the prior evidence date.
        /// </summary>
        [DataMember]
        public DateTime? PriorEvidenceDt { get; set; }

        /// <summary>
        /// Gets or sets the special condition.
        /// </summary>
        [DataMember]
        public string SpecialCondition { get; set; }

        /// <summary>
        /// Gets or sets the operation description.
        /// </summary>
        [DataMember]
        public string OperationDesc { get; set; }
        #endregion
    }
}
