namespace ObmeVo.Insurance.Policy.XSet
{
    using System;
    using System.Runtime.Serialization;
    using System.ServiceModel;

    /// <summary>
    /// This class provides many of the specialized members that fully describe an Carrier specific Sq Ft coverage 
    /// details for a dwelling object in an XSet.
    /// </summary>
    [DataContract]
    public class BOECKHSqFootSupplementRow : XSetRow
    {
        #region Constructors
        /// <summary>
        /// Initializes a new instance of the BOECKHSqFootSupplementRow class.
        /// </summary>
        public BOECKHSqFootSupplementRow()
        {
        }
        #endregion

        #region Members
        /// <summary>
        /// Gets or sets the ParentXSETID as a nullable int for the BOECKHSqFootSupplementRow.
        /// </summary>
        [DataMember]
        public int? ParentXSETID { get; set; }

        /// <summary>
        /// Gets or sets the LinkInd as a nullable int. The LinkInd links the specific insurance item to higher level
        /// XSet records in the same XSet file.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        // Prefabricated metal chimney.
        /// </summary>
        [DataMember]
        public int? PrefabMetalNo { get; set; }

        /// <summary>
        // Number of Extra Bathrooms, minimum of a third full bath - above the first and second bath.
        /// </summary>
        [DataMember]
        public int? NumExtraBath { get; set; }
        
        /// <summary>
        // No. Of Half Bath.
        /// </summary>
        [DataMember]
        public int? NumHalfBaths { get; set; }

        /// <summary>
        // Gets or sets the kitchenette Package Nos.
        /// </summary>
        [DataMember]
        public int? KitchenettePkgNo { get; set; }

        /// <summary>
        // Gets or sets the residence perimeter.
        /// </summary>
        [DataMember]
        public int? ResdPerimeter { get; set; }
        
        /// <summary>
        // Gets or sets the adjusted base residential cost.
        /// </summary>
        [DataMember]
        public decimal? AdjBaseResdCostAmt { get; set; }
        
        /// <summary>
        // Total amount of Rating unit added.
        /// </summary>
        [DataMember]
        public int? TotalRtgUnits { get; set; }

        /// <summary>
        // Total amount of Hoists added.
        /// </summary>
        [DataMember]
        public int? TotalHoists { get; set; } 

        /// <summary>
        // Type of Wood Foundation.
        /// </summary>
        [DataMember]
        public string WoodFoundationInd { get; set; }
        
        /// <summary>
        // Gets or sets the additional feature cost.
        /// </summary>
        [DataMember]
        public decimal? AddFeatureCostAmt { get; set; }

        /// <summary>
        // Gets or set Total amount of MFC.
        /// </summary>
        [DataMember]
        public decimal? TotalMFCAmt { get; set; }

        /// <summary>
        // Gets or sets Total Replacement Cost.
        /// </summary>
        [DataMember]
        public decimal? TotalReplCostAmt { get; set; }
        #endregion
    }
}
