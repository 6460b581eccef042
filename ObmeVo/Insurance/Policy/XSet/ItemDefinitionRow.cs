/*
 * Holds one row describing an item as a data contract: identifying strings, years and registration
 * dates under a ParentXSETID. Every field is nullable or a string, so a row may carry only the
 * values a caller has. The class does no validation or derivation, so codes and their matching
 * text can disagree. It relies on serialization by property name, like its sibling rows.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class ItemDefinitionRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }
        [DataMember]
        public int? LinkInd { get; set; }
        [DataMember]
        public int? PKGRefXSETID { get; set; }
        /// <summary>
        /// ItemTcd and the other descriptive members are free strings with no length or format
        /// limits set here.
        /// </summary>
        [DataMember]
        public String ItemTcd { get; set; }
        [DataMember]
        public String Manufacturer { get; set; }
        [DataMember]
        public String Model { get; set; }
        [DataMember]
        public String SerialIDNo { get; set; }
        /// <summary>
        /// ModelYr and LastRegYr are int? years with no range check, so 0 or a negative value is
        /// kept as given.
        /// </summary>
        [DataMember]
        public int? ModelYr { get; set; }
        [DataMember]
        public String ItemDesc { get; set; }
        [DataMember]
        public String ManufacturerCd { get; set; }
        [DataMember]
        public String ModelCd { get; set; }
        [DataMember]
        public String BodyTcd { get; set; }
        [DataMember]
        public String ChassisSerialNo { get; set; }
        [DataMember]
        public String EngineSerialNo { get; set; }
        [DataMember]
        public String TransmissionSerialNo { get; set; }
        [DataMember]
        public String LeasedInd { get; set; }
        [DataMember]
        public String RegTcd { get; set; }
        [DataMember]
        public String RegId { get; set; }
        /// <summary>
        /// RegEffDt and RegExpDt are not ordered against each other, so an expiry before the
        /// effective date is accepted.
        /// </summary>
        [DataMember]
        public DateTime? RegEffDt { get; set; }
        [DataMember]
        public DateTime? RegExpDt { get; set; }
        [DataMember]
        public String StateCd { get; set; }
        [DataMember]
        public String Country { get; set; }
        [DataMember]
        public int? LastRegYr { get; set; }
    }
}
