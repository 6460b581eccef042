/*
 * Lists mobile home attributes on an XSetRow subclass: park details, dimensions, construction
 * codes, permit connection indicators and dates. Every member is a nullable DataMember property.
 * The Ind members are strings, so they accept any text rather than only a yes or no value.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class MobileHomeRow : XSetRow
    {
        [DataMember]
        public int? RefXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// PKGRefXSETID is a second nullable int alongside RefXSETID. Its all-caps PKG prefix
        /// differs from PkgRefXSETID in NameInfoRow, so the two serialize under different names.
        /// </summary>
        [DataMember]
        public int? PKGRefXSETID { get; set; }

        [DataMember]
        public string CookingLocCd { get; set; }

        [DataMember]
        public decimal? CostNewAmt { get; set; }

        [DataMember]
        public string DoublewideTrailerInd { get; set; }

        /// <summary>
        /// Length is decimal? while Width is int?, so only the length can hold a fraction.
        /// </summary>
        [DataMember]
        public decimal? Length { get; set; }

        [DataMember]
        public string MobileHomeInParkInd { get; set; }

        [DataMember]
        public DateTime? ParkEstablishedDt { get; set; }

        [DataMember]
        public string TrailerHomeSkirtedInd { get; set; }

        /// <summary>
        /// NumPrmtSpaces is an unchecked nullable int, so zero or a negative is stored as given.
        /// </summary>
        [DataMember]
        public int? NumPrmtSpaces { get; set; }

        [DataMember]
        public string PrmtConnToElectricInd { get; set; }

        [DataMember]
        public string PrmtConnToPhoneInd { get; set; }

        [DataMember]
        public string PrmtConnToSewerInd { get; set; }

        [DataMember]
        public string PrmtConnToWaterInd { get; set; }

        [DataMember]
        public string PurchasedNewInd { get; set; }

        [DataMember]
        public string TieDownCd { get; set; }

        [DataMember]
        public int? Width { get; set; }

        [DataMember]
        public string ConstCd { get; set; }

        [DataMember]
        public string FoundationCd { get; set; }

        [DataMember]
        public int? LenCOccupied { get; set; }

        /// <summary>
        /// PurchaseDt and ParkEstablishedDt are independent nullable dates with no ordering
        /// enforced.
        /// </summary>
        [DataMember]
        public DateTime? PurchaseDt { get; set; }

        [DataMember]
        public string ParkName { get; set; }
    }
}
