namespace ObmeVo.Insurance.Policy.XSet
{
    using System.Runtime.Serialization;
    using System.ServiceModel;

    /// <summary>
    /// This class provides many of the specialized members that fully describe an Carrier specific coverage 
    /// details for a dwelling object in an XSet.
    /// </summary>
    [DataContract]
    public class BOECKHSupplementRow : XSetRow
    {
        #region Constructors
        /// <summary>
        /// Initializes a new instance of the BOECKHSupplementRow class.
        /// </summary>
        public BOECKHSupplementRow()
        {
        }
        #endregion

        #region Members
        /// <summary>
        /// Gets or sets the ParentXSETID as a nullable int for the BOECKHSupplementRow.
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
        /// Gets or sets the hill side code.
        /// </summary>
        [DataMember]
        public string HillsideCd { get; set; }
       
        /// <summary>
        /// Gets or sets the base cost amount.
        /// </summary>
        [DataMember]
        public decimal? BaseCostAmt { get; set; }

        /// <summary>
        /// Gets or sets the total base cost amount.
        /// </summary>
        [DataMember]
        public decimal? TotalBaseCostAmt { get; set; }

        /// <summary>
        /// Gets or sets the total amount for additional features.
        /// </summary>
        [DataMember]
        public int? TotalAddFeature { get; set; }

        /// <summary>
        /// Gets or sets the total amount for other additional features.
        /// </summary>
        [DataMember]
        public int? TotalOtherAddFeature { get; set; }

        /// <summary>
        /// Gets or sets the other features description.
        /// </summary>
        [DataMember]
        public string OtherFeaturesDesc { get; set; }
        #endregion
    }
}
