/*
 * Describes how a building is occupied, with occupied percentage and areas, a vacancy code,
 * business and operations text and an employee count, as a data contract on XSetRow.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Represents the essential bits that we'd look at on the BldgOccupancy XSet
    /// </summary>
    [DataContract()]
    public class BldgOccupancyRow : XSetRow
    {
        [DataMember()]
        public Int32? ParentXSETID { get; set; }
        [DataMember()]
        public Int32? LinkInd { get; set; }
        /// <summary>
        /// NumUnitsOwnerOccupied is a string and not a number, so any arithmetic on it needs
        /// parsing first.
        /// </summary>
        [DataMember()]
        public string NumUnitsOwnerOccupied { get; set; }
        [DataMember()]
        public string VacantUnoccupiedCd { get; set; }
        /// <summary>
        /// OccupiedPct is a whole-number Int32, so 62.5 cannot be stored, and the two area fields
        /// are never checked against it.
        /// </summary>
        [DataMember()]
        public Int32? OccupiedPct { get; set; }
        [DataMember()]
        public Int32? AreaOccupied { get; set; }
        [DataMember()]
        public Int32? AreaUnoccupied { get; set; }
        [DataMember()]
        public string OccupancyDesc { get; set; }
        [DataMember()]
        public string NatureBusinessCd { get; set; }
        [DataMember()]
        public string OperationsDesc { get; set; }
        [DataMember()]
        public Int32? NumEmp { get; set; }
    }
}
