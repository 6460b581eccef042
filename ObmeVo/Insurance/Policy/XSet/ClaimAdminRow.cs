namespace ObmeVo.Insurance.Policy.XSet
{
    using System;
    using System.Runtime.Serialization;
    using System.ServiceModel;

    /// <summary>
    /// This class provides many of the specialized members that fully describe an XSet
    /// claim admin row.
    /// </summary>
    [DataContract]
    public class ClaimAdminRow : XSetRow
    {
        #region Constructors
        /// <summary>
        /// Initializes a new instance of the ClaimAdminRow class.
        /// </summary>
        public ClaimAdminRow()
        {
        }
        #endregion

        #region Members
        /// <summary>
        /// Gets or sets the link indicator referenced by other xsets to associate other objects to this siteloction. Nullable int.
        /// A linked XSetRow can either be above or below the XSetRow to which it is linked. When it is below it indicates an 
        /// anonymous relationship. When it is above it indicates a relationship that has an alias. Each of the alias objects
        /// are pointers to the target object that provides the relationship. The LinkInd for a 
        /// claim admin row is not yet used but will provide the ability to anonymously associate objects.
        /// </summary>
        [DataMember]
        public int? RefXSETID { get; set; }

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
        /// Gets or sets the insurance report number.
        /// </summary>
        [DataMember]
        public string InsRptNo { get; set; }

        /// <summary>
        /// Gets or sets the OSHA case number.
        /// </summary>
        [DataMember]
        public string OSHACaseNo { get; set; }
        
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
        /// Gets or sets the self insured indicator.
        /// </summary>
        [DataMember]
        public string SelfInsInd { get; set; }
        
        /// <summary>
        /// Gets or sets the self insured number.
        /// </summary>
        [DataMember]
        public string SelfInsNo { get; set; }
        
        /// <summary>
        /// Gets or sets the agent code number.
        /// </summary>
        [DataMember]
        public string AgentCdNo { get; set; }
        
        /// <summary>
        /// Gets or sets the SIC code.
        /// </summary>
        [DataMember]
        public string SICCd { get; set; }
        #endregion
    }
}
