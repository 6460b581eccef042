namespace ObmeVo.Insurance.Policy.XSet
{
    using System;
    using System.Runtime.Serialization;
    using System.ServiceModel;

    /// <summary>
    /// This class provides many of the specialized members that fully describe an Carrier specific 
    /// coverage details for a part object in an XSet.
    /// </summary>
    [DataContract]
    public class CertVehicleInfoRow : XSetRow
    {
        #region Constructors
        /// <summary>
        /// Initializes a new instance of the certificate vehicle info class.
        /// </summary>
        public CertVehicleInfoRow()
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
        /// Gets or sets the company vehicle number.
        /// </summary>
        [DataMember]
        public int? CompanyVehNo { get; set; }

        /// <summary>
        /// Gets or sets the agency vehicle number.
        /// </summary>
        [DataMember]
        public int? AgencyVehNo { get; set; }

        /// <summary>
        /// Gets or sets the make.
        /// </summary>
        [DataMember]
        public string Make { get; set; }

        /// <summary>
        /// Gets or sets the model.
        /// </summary>
        [DataMember]
        public string Model { get; set; }

        /// <summary>
        /// Gets or sets the model year.
        /// </summary>
        [DataMember]
        public int? ModelYr { get; set; }

        /// <summary>
        /// Gets or sets the type code.
        /// </summary>
        [DataMember]
        public string VehBodyTcd { get; set; }

        /// <summary>
        /// Gets or sets the vehicle identification number.
        /// </summary>
        [DataMember]
        public string VIN { get; set; }
        #endregion
    }
}
