namespace ObmeVo.Insurance.Policy.XSet
{
    using System;
    using System.Runtime.Serialization;
    using System.ServiceModel;

    /// <summary>
    /// This class provides many of the specialized members that fully describe an Carrier specific 
    /// coverage details for a care, custody, and control object in an XSet.
    /// </summary>
    [DataContract]
    public class CareCustodyControlInfoRow : XSetRow
    {
        #region Constructors
        /// <summary>
        /// Initializes a new instance of the CareCustodyControlInfoRow class.
        /// </summary>
        public CareCustodyControlInfoRow()
        {
        }
        #endregion

        #region Members
        /// <summary>
        /// Gets or sets the link indicator referenced by other xsets to associate other objects to this siteloction. Nullable int.
        /// A linked XSetRow can either be above or below the XSetRow to which it is linked. When it is below it indicates an 
        /// anonymous relationship. When it is above it indicates a relationship that has an alias. Each of the alias objects
        /// are pointers to the target object that provides the relationship. The LinkInd for a 
        /// sitelocinfo row is not yet used but will provide the ability to anonymously associate objects.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Gets or sets the reference variable to the location row. Nullable int.
        /// A linked XSetRow can either be above or below the XSetRow to which it is linked. When it is below it indicates an 
        /// anonymous relationship. When it is above it indicates a relationship that has an alias. Each of the alias objects
        /// are pointers to the target object that provides the relationship. The RefXSETID for a 
        /// Primary BP row is not yet used but will provide the ability to please associate objects together as may be required by 
        /// the business rules for the insurance product.
        /// </summary>
        [DataMember]
        public int? RefXSETID { get; set; }
        
        /// <summary>
        /// Gets or sets the reference variable to the specific package (such as Homeowner packages) that 
        /// are the most specific. These only apply for very specific coverages that are package level specific such as Plates, Signtypes, 
        /// and PackageRatedInd. Nullable int.
        /// </summary>
        [DataMember]
        public int? PKGRefXSETID { get; set; }

        /// <summary>
        /// Gets or sets the property type code.
        /// </summary>
        [DataMember]
        public string PropertyTcd { get; set; }

        /// <summary>
        /// Gets or sets the property value.
        /// </summary>
        [DataMember]
        public decimal? PropertyVal { get; set; }

        /// <summary>
        /// Gets or sets the indicator to customer held harmless. Y or N.
        /// </summary>
        [DataMember]
        public string HeldHarmlessInd { get; set; }

        /// <summary>
        /// Gets or sets the subrogation waiver indicator.
        /// </summary>
        [DataMember]
        public string SubrogationWaiverInd { get; set; }

        /// <summary>
        /// Gets or sets the indicator that the employer is named insured.
        /// </summary>
        [DataMember]
        public string NamedInsInd { get; set; }

        /// <summary>
        /// Gets or sets the indicator to other contractual liability.
        /// </summary>
        [DataMember]
        public string OtherContractualLiabInd { get; set; }

        /// <summary>
        /// Gets or sets the total area.
        /// </summary>
        [DataMember]
        public int? TotalArea { get; set; }

        /// <summary>
        /// Gets or sets the care, custory, or control.
        /// </summary>
        [DataMember]
        public string CCCDesc { get; set; }
        #endregion
    }
}
