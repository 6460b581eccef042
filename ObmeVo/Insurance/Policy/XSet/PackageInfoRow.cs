#pragma warning disable 1591

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Data contract for package information, derived from XSetRow. It has no parent reference
    /// member, only LinkInd, so any link to other rows goes through members of the base class.
    /// Amounts are nullable decimal and RtDt is a nullable DateTime, so an absent element
    /// deserializes as null and a caller must not treat null as zero. Because the contract has no
    /// explicit name, renaming the class or any member changes the element names on the wire and
    /// old messages stop deserializing into those members without an error.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class PackageInfoRow : XSetRow
    {
        /// <summary>
        /// Gets or sets the value of the LinkInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? LinkInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the Description XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Description { get; set; }
        /// <summary>
        /// Gets or sets the value of the LOBCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string LOBCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the LOBSubCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string LOBSubCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the CurTermAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? CurTermAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the PMACd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PMACd { get; set; }
        /// <summary>
        /// Gets or sets the value of the NAICCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NAICCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the EffDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? EffDt { get; set; }
        /// <summary>
        /// Gets or sets the value of the CompanyProdCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string CompanyProdCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the NetChangeAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? NetChangeAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the NominalTermAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? NominalTermAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the WrittenAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? WrittenAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the RtDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? RtDt { get; set; }
        /// <summary>
        /// Gets or sets the value of the GrpId XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string GrpId { get; set; }
    }
}
#pragma warning restore 1591
