/*
 * Holds one schedule line as a data contract: keys, counts, plate dimensions, descriptive text and
 * decimal amounts under a RefXSETID. It stores values only, so sizes, areas and money amounts are
 * neither derived nor cross-checked here. Every field is nullable or a string.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class GlassSignScheduleRow : XSetRow
    {
        [DataMember]
        public int? RefXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public int? PkgRefXSETID { get; set; }

        /// <summary>
        /// CompanyKey is a String while AgencyKey here is int?; InsuredRow declares AgencyKey as a
        /// String, so values cannot be assigned between the two rows without conversion.
        /// </summary>
        [DataMember]
        public String CompanyKey { get; set; }

        [DataMember]
        public int? AgencyKey { get; set; }

        [DataMember]
        public String ScheduleTcd { get; set; }

        [DataMember]
        public int? NumMotelRooms { get; set; }

        [DataMember]
        public int? NumPlates { get; set; }

        /// <summary>
        /// PlateSizeArea is set on its own and is not computed from PlateSizeLen and
        /// PlateSizeWidth, so length 4 and width 5 leave the area null unless a caller sets 20.
        /// </summary>
        [DataMember]
        public int? PlateSizeLen { get; set; }

        [DataMember]
        public int? PlateSizeWidth { get; set; }

        [DataMember]
        public int? PlateSizeArea { get; set; }

        [DataMember]
        public String SafetyGlassInd { get; set; }

        [DataMember]
        public String KindGlassClsCd { get; set; }

        [DataMember]
        public String GlassPUBldgCd { get; set; }

        [DataMember]
        public String ItemDesc { get; set; }

        [DataMember]
        public String UseAndPositionInBldgDesc { get; set; }

        [DataMember]
        public int? NumPLPLPymt { get; set; }

        [DataMember]
        public String InsideOutsideSignCd { get; set; }

        [DataMember]
        public String GlassBldgInteriorInd { get; set; }

        [DataMember]
        public String GlassTEInd { get; set; }

        [DataMember]
        public decimal? Length { get; set; }

        [DataMember]
        public decimal? ItemValAmt { get; set; }

        /// <summary>
        /// ItemValAmt, LimitAmt and DeductibleAmt are independent decimals; nothing enforces that
        /// the deductible is below the limit.
        /// </summary>
        [DataMember]
        public decimal? LimitAmt { get; set; }

        [DataMember]
        public decimal? DeductibleAmt { get; set; }

    }
}
