namespace ObmeVo.Insurance.Policy.XSet
{
    using System;
    using System.Runtime.Serialization;
    using System.ServiceModel;

    /// <summary>
    /// This class provides the member variables that define a location row within an XSet file used to customize
    /// the member services by Customer.
    /// </summary>
    [DataContract]
    public class BOPLocationInfoRow : XSetRow
    {
        #region Constructors
        /// <summary>
        /// Initializes a new instance of the BOPLocationInfoRow class.
        /// </summary>
        public BOPLocationInfoRow()
        {
        }
        #endregion

        #region Members
        /// <summary>
        /// Gets or sets the link indicator referenced by other xsets to associate other objects to this siteloction. Nullable int.
        /// A linked XSetRow can either be above or below the XSetRow to which it is linked. When it is below it indicates an 
        /// anonymous relationship. When it is above it indicates a relationship that has an alias. The LinkInd for a 
        /// sitelocinfo row is not yet used but will provide the ability to anonymously associate objects.
        /// </summary>
        [DataMember]
        public int? RefXSETID { get; set; }

        /// <summary>
        /// Gets or sets the link indicator. Nullable int.
        /// A linked XSetRow can either be above or below the XSetRow to which it is linked. When it is below it indicates an 
        /// anonymous relationship. When it is above it indicates a relationship that has an alias. Each of the alias objects
        /// are pointers to the target object that provides the relationship. The LinkInd references the dwellingprotinfo child
        /// row in the XSetRow provides the required pointer to identify which dwelling a coverage elects to be associated with 
        /// in the business rules. At this time the LinkInd for a dwellingprotinfo row is not yet used.
        /// It will be used in the future at which point the Reference Section (Section Zero) will be extend to map the properage 
        /// business rules for the insurance product.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Gets or sets the reference variable to the specific package row levels (such as Homeowner packages) that 
        /// are the most specific. These only apply for very specific coverages that are package level specific such as Plates, Signtypes, 
        /// and PackageRatedInd. Nullable int.
        /// </summary>
        [DataMember]
        public int? PKGRefXSETID { get; set; }

        /// <summary>
        /// Gets or sets the class code.
        /// </summary>
        [DataMember]
        public string ClsCd { get; set; }

        /// <summary>
        /// Gets or sets the rate number.
        /// </summary>
        [DataMember]
        public string RateNo { get; set; }

        /// <summary>
        /// Gets or sets the rate group.
        /// </summary>
        [DataMember]
        public int? RateGrp { get; set; }
        #endregion
    }
}
