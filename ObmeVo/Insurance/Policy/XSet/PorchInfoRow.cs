#pragma warning disable 1591

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Data contract for porch information. SurfaceArea is a decimal whose unit travels separately
    /// in SurfaceAreaUnitCd, so the number alone cannot be compared or summed across rows without
    /// reading the unit code. StoopArea is an int with no unit member of its own. NumStories is a
    /// decimal, so fractional story counts such as 1.5 are kept intact. The member named Type is a
    /// plain string member and has no link to System.Type.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class PorchInfoRow : XSetRow
    {
        /// <summary>
        /// Gets or sets the value of the ParentXSETID XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? ParentXSETID { get; set; }
        /// <summary>
        /// Gets or sets the value of the LinkInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? LinkInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the BasementInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string BasementInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the SurfaceArea XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? SurfaceArea { get; set; }
        /// <summary>
        /// Gets or sets the value of the SurfaceAreaUnitCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SurfaceAreaUnitCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the StoopArea XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? StoopArea { get; set; }
        /// <summary>
        /// Gets or sets the value of the NumPorches XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? NumPorches { get; set; }
        /// <summary>
        /// Gets or sets the value of the NumStories XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? NumStories { get; set; }
        /// <summary>
        /// Gets or sets the value of the PorchTcd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PorchTcd { get; set; }
        /// <summary>
        /// Gets or sets the value of the BreezewayTcd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string BreezewayTcd { get; set; }
        /// <summary>
        /// Gets or sets the value of the FoundationCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string FoundationCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the BaseCostAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? BaseCostAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the Type XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Type { get; set; }
    }
}
#pragma warning restore 1591
