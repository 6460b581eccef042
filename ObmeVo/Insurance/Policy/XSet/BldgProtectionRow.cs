/*
 * Holds one building's fire and security protection details as a data contract on XSetRow. It
 * covers fire divisions, FireProtClsCd and ProtClsGradeCd, distances to station and hydrant,
 * device codes for burglar, fire, smoke and sprinkler, door locks and fire district. It stores
 * values only and derives none of them from the others.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Represents the essential bits that we'd look at on the BldgProtection XSet
    /// </summary>
    [DataContract()]
    public class BldgProtectionRow : XSetRow
    {
        [DataMember()]
        public Int32? ParentXSETID { get; set; }
        [DataMember()]
        public Int32? LinkInd { get; set; }
        [DataMember()]
        public Int32? NumFireDivisions { get; set; }
        [DataMember()]
        public Int32? NumUnitsInFireDivisions { get; set; }
        [DataMember()]
        public string FireProtClsCd { get; set; }
        /// <summary>
        /// Distances are decimal, so fractional values such as 0.5 round-trip exactly.
        /// </summary>
        [DataMember()]
        public decimal? DistToFireStation { get; set; }
        [DataMember()]
        public decimal? DistToHydrant { get; set; }
        [DataMember()]
        public string FireExtinguisherInd { get; set; }
        [DataMember()]
        public string ProtDevBurglarCd { get; set; }
        [DataMember()]
        public string ProtDevFireCd { get; set; }
        [DataMember()]
        public string ProtDevSmokeCd { get; set; }
        [DataMember()]
        public string ProtDevSprinklerCd { get; set; }
        [DataMember()]
        public string OtherProtDev { get; set; }
        [DataMember()]
        public string ProtClsGradeCd { get; set; }
        [DataMember()]
        public string ProtClsImprvInd { get; set; }
        [DataMember()]
        public string DoorLockCd { get; set; }
        /// <summary>
        /// SprinkleredPct is a decimal and SprinkleredInd is separate text, and the class keeps no
        /// link between them, so a row may carry 0 here while the flag is set.
        /// </summary>
        [DataMember()]
        public decimal? SprinkleredPct { get; set; }
        [DataMember()]
        public string SoleUnitInFireDivisionInd { get; set; }
        /// <summary>
        /// ProtDevSmokeInd sits beside ProtDevSmokeCd, and the two serialize independently under
        /// their own names.
        /// </summary>
        [DataMember()]
        public string ProtDevSmokeInd { get; set; }
        [DataMember()]
        public string SprinkleredInd { get; set; }
        [DataMember()]
        public string FireDistrictCd { get; set; }
        [DataMember()]
        public string FireDistrict { get; set; }
    }
}
