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
    public class CertSpecialRow : XSetRow
    {
        #region Constructors
        /// <summary>
        /// Initializes a new instance of the certificate special class.
        /// </summary>
        public CertSpecialRow()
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
        /// Gets or sets the link indicator referenced by other xsets to associate other objects to this principal. Nullable int.
        /// A linked XSetRow can either be above or below the XSetRow to which it is linked. When it is below it indicates an 
        /// anonymous relationship. When it is above it indicates a relationship that has an alias. Each of the alias objects
        /// are pointers to the target object that provides the relationship. The LinkInd for a 
        /// principal row is not yet used but will provide the ability to anonymously associate objects. A principal will also
        /// create a linkind to any of the principal specific coverages and exposures. At this time these are anticipated to be 
        /// Draft 2 objects but do not exist in this draft.
        /// </summary>
        [DataMember]
        public int? RefXSETID { get; set; }

        /// <summary>
        /// Gets or sets the general policy limit indicator.
        /// </summary>
        [DataMember]
        public string GLPolicyLimitInd { get; set; }

        /// <summary>
        /// Gets or sets the general project limit indicator.
        /// </summary>
        [DataMember]
        public string GLProjLimitInd { get; set; }

        /// <summary>
        /// Gets or sets the general location limit indicator.
        /// </summary>
        [DataMember]
        public string GLLocLimitInd { get; set; }

        /// <summary>
        /// Gets or sets the any auto additional permission indicator.
        /// </summary>
        [DataMember]
        public string GarageAnyAutoInd { get; set; }

        /// <summary>
        /// Gets or sets the garage auto and other accidents.
        /// </summary>
        [DataMember]
        public int? GarageAutoOtherAcc { get; set; }

        /// <summary>
        /// Gets or sets the garage auto and other aggregates.
        /// </summary>
        [DataMember]
        public int? GarageAutoOtherAggr { get; set; }

        /// <summary>
        /// Gets or sets the workers compensation statutory limits indicator.
        /// </summary>
        [DataMember]
        public string WCStatutoryLimitsInd { get; set; }

        /// <summary>
        /// Gets or sets the other limits indicator.
        /// </summary>
        [DataMember]
        public string OtherInd { get; set; }

        /// <summary>
        /// Gets or sets the excess deductible indicator.
        /// </summary>
        [DataMember]
        public string ExcessDeductibleInd { get; set; }

        /// <summary>
        /// Gets or sets the excess deductible amount.
        /// </summary>
        [DataMember]
        public decimal? ExcessDeductibleAmt { get; set; }

        /// <summary>
        /// Gets or sets the insurance type code.
        /// </summary>
        [DataMember]
        public string InsType { get; set; }

        /// <summary>
        /// Gets or sets the policy number.
        /// </summary>
        [DataMember]
        public string PolicyNo { get; set; }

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
        /// Gets or sets the other limit description.
        /// </summary>
        [DataMember]
        public string OtherLimits { get; set; }
        #endregion
    }
}
