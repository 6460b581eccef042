/*
 * Records building improvements as pairs of a code and a year, for exterior paint, heating,
 * plumbing, roofing, wiring and other work, as a data contract on XSetRow. Each code and its year
 * are independent nullable values, so a code can be set without a year or a year without a code.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Represents the essential bits that we'd look at on the BldgImprovements XSet
    /// </summary>
    [DataContract()]
    public class BldgImprovementsRow : XSetRow
    {
        [DataMember()]
        public Int32? ParentXSETID { get; set; }
        [DataMember()]
        public Int32? LinkInd { get; set; }
        [DataMember()]
        public string ExteriorPaintTcd { get; set; }
        [DataMember()]
        public Int32? ExteriorPaintYr { get; set; }
        [DataMember()]
        public string HeatingImprvCd { get; set; }
        [DataMember()]
        public Int32? HeatingImprvYr { get; set; }
        /// <summary>
        /// HeatingLSDt is the only full date in the row; every other improvement entry carries just
        /// an Int32 year such as 2015.
        /// </summary>
        [DataMember()]
        public DateTime? HeatingLSDt { get; set; }
        [DataMember()]
        public string PlumbingImprvCd { get; set; }
        [DataMember()]
        public Int32? PlumbingImprvYr { get; set; }
        [DataMember()]
        public string RoofingImprvCd { get; set; }
        [DataMember()]
        public Int32? RoofingImprvYr { get; set; }
        [DataMember()]
        public string WiringImprvCd { get; set; }
        [DataMember()]
        public Int32? WiringImprvYr { get; set; }
        [DataMember()]
        public string OtherImprvCd { get; set; }
        [DataMember()]
        public Int32? OtherImprvYr { get; set; }
    }
}
