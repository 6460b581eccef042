namespace ObmeVo.Insurance.Policy.XSet
{
    using System;
    using System.Runtime.Serialization;
    using System.ServiceModel;

    /// <summary>
    /// This class provides many of the specialized members that fully describe an Carrier specific 
    /// coverage details.
    /// </summary>
    [DataContract]
    public class CertLossRow : XSetRow
    {
        #region Constructors
        /// <summary>
        /// Initializes a new instance of the CertLossRow class.
        /// </summary>
        public CertLossRow()
        {
        }
        #endregion

        #region Members

        /// <summary>
        /// Gets or Sets the ParentXSETID as a nullable int
        /// </summary>
        [DataMember]
        public int? ParentXSETID { get; set; }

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
        public int? LinkInd { get; set; }

        /// <summary>
        /// Gets or sets the loss cause code
        /// </summary>
        [DataMember]
        public string LossCauseCd { get; set; }

        /// <summary>
        /// Gets or sets the loss cause description
        /// </summary>
        [DataMember]
        public string LossCauseDesc { get; set; }

        /// <summary>
        /// Gets or sets the loss description.
        /// </summary>
        [DataMember]
        public string LossDesc { get; set; }

        /// <summary>
        /// Gets or sets the actual cash value deductible amount.
        /// </summary>
        [DataMember]
        public decimal? ACVDeductibleAmt { get; set; }

        /// <summary>
        /// Gets or sets the agreed amount.
        /// </summary>
        [DataMember]
        public decimal? AgreedAmt { get; set; }

        /// <summary>
        /// Gets or sets the agreed deductible amount.
        /// </summary>
        [DataMember]
        public decimal? AgreedDeductibleAmt { get; set; }

        /// <summary>
        /// Gets or sets the replacement cost deductible amount.
        /// </summary>
        [DataMember]
        public decimal? RCDeductibleAmt { get; set; }

        /// <summary>
        /// Gets or sets the stated amount.
        /// </summary>
        [DataMember]
        public decimal? StatedAmt { get; set; }

        /// <summary>
        /// Gets or sets the stated deductible amount.
        /// </summary>
        [DataMember]
        public decimal? StatedDeductibleAmt { get; set; }
        #endregion
    }
}
