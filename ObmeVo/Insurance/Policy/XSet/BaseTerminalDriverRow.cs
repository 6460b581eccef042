/*
 * Describes one driver tied to a terminal as a data contract on XSetRow. It holds the terminal
 * number, driving and residence state codes, hire date, experience, ClsCd, driver numbers and
 * several indicator flags. The values are only stored and serialized; none of them is checked or
 * derived here.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// represents a row for the BaseTerminalDriver set
    /// </summary>
    [DataContract()]
    public class BaseTerminalDriverRow : XSetRow
    {
        [DataMember()]
        public Int32? ParentXSETID { get; set; }
        [DataMember()]
        public Int32? LinkInd { get; set; }
        [DataMember()]
        public string TerminalNo { get; set; }
        [DataMember()]
        public string MjrDrivingStateCd { get; set; }
        [DataMember()]
        public string ResdStateCd { get; set; }
        [DataMember()]
        public DateTime? HiredDt { get; set; }
        /// <summary>
        /// SurchargeFac is Int32, so a factor such as 1.5 cannot be represented and only whole
        /// numbers round-trip.
        /// </summary>
        [DataMember()]
        public Int32? SurchargeFac { get; set; }
        [DataMember()]
        public Int32? CommlExperience { get; set; }
        [DataMember()]
        public string DriveOtherCarInd { get; set; }
        [DataMember()]
        public string WidenedPIPAppliesInd { get; set; }
        [DataMember()]
        public string ExcludedInd { get; set; }
        [DataMember()]
        public string ClsCd { get; set; }
        /// <summary>
        /// Agency and company driver numbers are separate nullable integers, so either one can be
        /// set without the other.
        /// </summary>
        [DataMember()]
        public Int32? AgencyDrvNo { get; set; }
        [DataMember()]
        public Int32? CompanyDrvNo { get; set; }
        [DataMember()]
        public string FixedId { get; set; }
        [DataMember()]
        public string IntlDrvLic { get; set; }
        [DataMember()]
        public Int32? VehPrincipalDrv { get; set; }
    }
}
