#pragma warning disable 1591

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Data contract for product and completed operations information, linked to another row
    /// through RefXSETID. NumUnits is a decimal, so fractional unit counts keep their value.
    /// ProdInMarket and ExpectedLife are ints, and their unit is not stated here. AnnSalesAmt is a
    /// nullable decimal, so a missing value stays null rather than becoming zero. The Ind and Cd
    /// members are free strings whose allowed values are not enforced in this class. FixedId is a
    /// string identifier separate from the XSet references, and changing its type would break
    /// callers that exchange it as text.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class ProductCompletedOpsInfoRow : XSetRow
    {
        /// <summary>
        /// Gets or sets the value of the RefXSETID XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? RefXSETID { get; set; }
        /// <summary>
        /// Gets or sets the value of the LinkInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? LinkInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the ProdDesc XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ProdDesc { get; set; }
        /// <summary>
        /// Gets or sets the value of the AnnSalesAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? AnnSalesAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the NumUnits XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? NumUnits { get; set; }
        /// <summary>
        /// Gets or sets the value of the ProdInMarket XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? ProdInMarket { get; set; }
        /// <summary>
        /// Gets or sets the value of the ExpectedLife XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? ExpectedLife { get; set; }
        /// <summary>
        /// Gets or sets the value of the IntendedUseDesc XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string IntendedUseDesc { get; set; }
        /// <summary>
        /// Gets or sets the value of the PrincipalComponentsDesc XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PrincipalComponentsDesc { get; set; }
        /// <summary>
        /// Gets or sets the value of the RentedLeasedInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RentedLeasedInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the ProdImportedInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ProdImportedInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the ProdExportedInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ProdExportedInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the NewProdInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NewProdInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the AirSpaceIndustryInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string AirSpaceIndustryInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the RecalledDiscontinuedCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RecalledDiscontinuedCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the ProdOthersCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ProdOthersCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the LabelOthersCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string LabelOthersCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the FixedId XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string FixedId { get; set; }
    }
}
#pragma warning restore 1591
