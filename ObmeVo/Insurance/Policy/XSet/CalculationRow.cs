namespace ObmeVo.Insurance.Policy.XSet
{
    using System;
    using System.Runtime.Serialization;
    using System.ServiceModel;

    /// <summary>
    /// This class provides many of the specialized members that fully describe an Carrier specific 
    /// coverage details for a person or resident object in an XSet.
    /// </summary>
    [DataContract]
    public class CalculationRow : XSetRow
    {
        #region Constructors
        /// <summary>
        /// Initializes a new instance of the calculation class.
        /// </summary>
        public CalculationRow()
        {
        }
        #endregion

        #region Members
        /// <summary>
        /// Gets or sets ParentXSETID as a nullable int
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
        /// Gets or sets the calculation text
        /// </summary>
        [DataMember]
        public string CalculationText { get; set; }
        #endregion
    }
}
