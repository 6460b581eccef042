/*
 * Describes one vehicle involved in a loss as a data contract on XSetRow, linked back to its
 * vehicle entry through RefXSETID. It carries the identifying fields (Make, Model, VIN, plate),
 * text saying where and when the vehicle was seen, flags for other insurance and permission,
 * damage text and an estimate. Every member is nullable or a reference type, so any of them can be
 * left unset without a default value being written.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// The followup to a Vehicle specified on the BusinessAuto XSet.
    /// </summary>
    [DataContract()]
    public class AutoLossInfoRow : XSetRow
    {
        /// <summary>
        /// This is the VehicleSetID from the GarratixBinderTree
        /// </summary>
        [DataMember()]
        public Int32? RefXSETID { get; set; }
        [DataMember()]
        public Int32? LinkInd { get; set; }
        [DataMember()]
        public string FixedId { get; set; }
        [DataMember()]
        public Int32? CompanyVehNo { get; set; }
        [DataMember()]
        public Int32? AgencyVehNo { get; set; }
        [DataMember()]
        public string Make { get; set; }
        [DataMember()]
        public string Model { get; set; }
        /// <summary>
        /// ModelYr is a plain nullable Int32 with no range check, so a value such as 0 or 99
        /// serializes unchanged.
        /// </summary>
        [DataMember()]
        public Int32? ModelYr { get; set; }
        [DataMember()]
        public string VehBodyTcd { get; set; }
        [DataMember()]
        public string VIN { get; set; }
        [DataMember()]
        public string LicensePlateNo { get; set; }
        [DataMember()]
        public string RegStateCd { get; set; }
        [DataMember()]
        public Int32? Length { get; set; }
        [DataMember()]
        public string WhereSeenDesc { get; set; }
        [DataMember()]
        public string WhenSeenDesc { get; set; }
        [DataMember()]
        public string OtherInsInd { get; set; }
        [DataMember()]
        public string OtherInsDesc { get; set; }
        [DataMember()]
        public string UsePermissionInd { get; set; }
        [DataMember()]
        public string DriverOwnerInd { get; set; }
        [DataMember()]
        public string DamageDesc { get; set; }
        /// <summary>
        /// The estimate is decimal and keeps cents exactly, for example 1250.75, and null means
        /// that no estimate was given rather than an estimate of zero.
        /// </summary>
        [DataMember()]
        public decimal? EstmAmt { get; set; }
    }
}
