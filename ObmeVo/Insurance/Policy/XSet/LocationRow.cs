/*
 * Groups location attributes (codes, numbers, year, staff count and revenue) as nullable
 * DataMember properties on an XSetRow subclass. For members with no explicit Order,
 * DataContractSerializer writes them alphabetically after the base class members, not in the order
 * they are declared here. Reordering these properties therefore leaves the serialized form
 * unchanged.
 */
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class LocationRow : XSetRow
    {
        [DataMember]
        public int? RefXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public string LocTcd { get; set; }

        /// <summary>
        /// LocNo is a nullable int, while FixedId beside it is a free string; the two are
        /// independent.
        /// </summary>
        [DataMember]
        public int? LocNo { get; set; }

        [DataMember]
        public string FixedId { get; set; }

        [DataMember]
        public string TaxTcd { get; set; }

        [DataMember]
        public string TaxCd { get; set; }

        [DataMember]
        public string CountyTownCd { get; set; }

        [DataMember]
        public string RiskLocCd { get; set; }

        [DataMember]
        public string FireDistrict { get; set; }

        [DataMember]
        public string FireDistrictCd { get; set; }

        [DataMember]
        public string LegalDesc { get; set; }

        [DataMember]
        public string PlaceCd { get; set; }

        [DataMember]
        public string SubLocInd { get; set; }

        [DataMember]
        public string CityLimitInd { get; set; }

        [DataMember]
        public string InterestCd { get; set; }

        /// <summary>
        /// YrBuilt is a bare nullable int with no range check, so any integer, including zero or a
        /// negative, is kept.
        /// </summary>
        [DataMember]
        public int? YrBuilt { get; set; }

        [DataMember]
        public string AreaOccupied { get; set; }

        [DataMember]
        public int? NumEmployees { get; set; }

        /// <summary>
        /// AnnRevenues uses decimal? so fractional amounts keep exact decimal precision.
        /// </summary>
        [DataMember]
        public decimal? AnnRevenues { get; set; }

        [DataMember]
        public string BusNature { get; set; }
    }
}
