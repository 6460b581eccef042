#pragma warning disable 1591

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// CDATA for PersUmbrellaATX.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class PersUmbrellaRow : XSetRow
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
        /// Gets or sets the value of the PKGRefXSETID XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? PKGRefXSETID { get; set; }
        /// <summary>
        /// Gets or sets the value of the TerritoryCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string TerritoryCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the BusinessPursuitsTcd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string BusinessPursuitsTcd { get; set; }
        /// <summary>
        /// Gets or sets the value of the UnderlyingCertInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string UnderlyingCertInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the NumAutomobiles XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? NumAutomobiles { get; set; }
        /// <summary>
        /// Gets or sets the value of the NumInexperiencedOperators XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? NumInexperiencedOperators { get; set; }
        /// <summary>
        /// Gets or sets the value of the NumRecreationalVeh XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? NumRecreationalVeh { get; set; }
        /// <summary>
        /// Gets or sets the value of the NumResd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? NumResd { get; set; }
        /// <summary>
        /// Gets or sets the value of the NumRentedDwellings XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? NumRentedDwellings { get; set; }
        /// <summary>
        /// Gets or sets the value of the NumOfficesStudios XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? NumOfficesStudios { get; set; }
        /// <summary>
        /// Gets or sets the value of the NumOBProperties XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? NumOBProperties { get; set; }
        /// <summary>
        /// Gets or sets the value of the NumWaterCraft XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? NumWaterCraft { get; set; }
        /// <summary>
        /// Gets or sets the value of the NumYouthfulOperators XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? NumYouthfulOperators { get; set; }
        /// <summary>
        /// Gets or sets the value of the NumLicensedRVs XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? NumLicensedRVs { get; set; }
        /// <summary>
        /// Gets or sets the value of the NumFarmsThresh1 XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? NumFarmsThresh1 { get; set; }
        /// <summary>
        /// Gets or sets the value of the NumFarmsThresh2 XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? NumFarmsThresh2 { get; set; }
        /// <summary>
        /// Gets or sets the value of the NumFarmsThresh3 XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? NumFarmsThresh3 { get; set; }
    }
}
#pragma warning restore 1591
