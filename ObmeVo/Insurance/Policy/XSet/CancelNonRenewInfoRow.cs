namespace ObmeVo.Insurance.Policy.XSet
{
    using System;
    using System.Runtime.Serialization;
    using System.ServiceModel;

    /// <summary>
    /// This class provides the member variables that define a Cancellation Non Renewal row within an XSet file used to provide
    /// the details of the reason data required.
    /// </summary>
    [DataContract]
    public class CancelNonRenewInfoRow : XSetRow
    {
        #region Constructors
        /// <summary>
        /// Initializes a new instance of the CancelNonRenewInfoRow class.
        /// </summary>
        public CancelNonRenewInfoRow()
        {
        }
        #endregion

        #region Members
        /// <summary>
        /// Gets or sets the link indicator referenced by other xsets to associate other objects to this Cancellation Non Renewal. 
        /// A linked XSetRow can either be above or below the XSetRow to which it is linked. When it is below it indicates an 
        /// anonymous relationship. When it is above it indicates a relationship that has an alias. Each of the alias objects
        /// are pointers to the target object that provides the relationship. The LinkInd for a 
        /// location row is not yet used but will provide the ability to anonymously associate objects.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Gets or sets the burness purpose code
        /// </summary>
        [DataMember]
        public string BusinessPurposeTcd { get; set; }

        /// <summary>
        /// Gets or sets the reason requestor code
        /// </summary>
        [DataMember]
        public string RequestorCd { get; set; }

        /// <summary>
        /// Gets or sets the cancel reason code
        /// </summary>
        [DataMember]
        public string CancReasonCd { get; set; }

        /// <summary>
        /// Gets or sets the cancel E O code
        /// </summary>
        [DataMember]
        public string CancEOCd { get; set; }

        /// <summary>
        /// Gets or sets the CancTcd
        /// </summary>
        [DataMember]
        public string CancTcd { get; set; }

        /// <summary>
        /// Gets or sets the cancel sent date to employeer
        /// </summary>
        [DataMember]
        public DateTime? CancSentToEmployerDt { get; set; }

        /// <summary>
        /// Gets or sets subject to audit indicator
        /// </summary>
        [DataMember]
        public string SubjectToAuditInd { get; set; }

        /// <summary>
        /// Gets or sets the unearnedFac
        /// </summary>
        [DataMember]
        public int? UnearnedFac { get; set; }

        /// <summary>
        /// Gets or sets the subject to minimum pemium indicator
        /// </summary>
        [DataMember]
        public string SubjectToMinPremInd { get; set; }

        /// <summary>
        /// Gets or sets policy status date.
        /// </summary>
        [DataMember]
        public DateTime? PolicyStatusDt { get; set; }

        /// <summary>
        /// Gets or sets the return prem amount.
        /// </summary>
        [DataMember]
        public decimal? ReturnPremAmt { get; set; }

        /// <summary>
        /// Gets or sets the policy status code
        /// </summary>
        [DataMember]
        public string PolicyStatusCd { get; set; }
        #endregion
    }
}
