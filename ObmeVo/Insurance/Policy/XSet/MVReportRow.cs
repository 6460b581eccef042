/*
 * Holds one motor-vehicle report request or result: the driver's identity fields, report codes, a
 * provider key, a report date and turnaround. These are nullable DataMember properties added to
 * XSetRow. Because each member serializes under its property name, the names form part of the data
 * contract.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class MVReportRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public string GrpUseCd { get; set; }

        [DataMember]
        public string VendorStatusCd { get; set; }

        [DataMember]
        public string DrvName { get; set; }

        [DataMember]
        public string DrvLicenseNo { get; set; }

        [DataMember]
        public string StateCd { get; set; }

        /// <summary>
        /// DrvSSN is typed decimal?, so it serializes as a number rather than as text.
        /// </summary>
        [DataMember]
        public decimal? DrvSSN { get; set; }

        [DataMember]
        public string DrvSexCd { get; set; }

        [DataMember]
        public DateTime? BirthDt { get; set; }

        [DataMember]
        public string MVRTcd { get; set; }

        [DataMember]
        public string MVRPurposeCd { get; set; }

        [DataMember]
        public string MVRProviderKey { get; set; }

        /// <summary>
        /// RptDt and BirthDt are nullable DateTime values, with no time zone recorded alongside
        /// them.
        /// </summary>
        [DataMember]
        public DateTime? RptDt { get; set; }

        [DataMember]
        public string Turnaround { get; set; }
    }
}
