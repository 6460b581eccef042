/*
 * Captures the binder number, purpose, form number, effective and expiration dates and times, and
 * selection flags for one binder as a data contract on XSetRow. It stores these values without
 * checking that the expiration comes after the effective date.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Represents the essential bits that we'd look at on the Binder XSet
    /// </summary>
    [DataContract()]
    public class BinderRow : XSetRow
    {
        [DataMember()]
        public Int32? ParentXSETID { get; set; }
        [DataMember()]
        public Int32? LinkInd { get; set; }
        [DataMember()]
        public string AgencyBinderNo { get; set; }
        [DataMember()]
        public string NewBinderInd { get; set; }
        [DataMember()]
        public string BinderPurposeCd { get; set; }
        [DataMember()]
        public string FrmNo { get; set; }
        [DataMember()]
        public string NonSCInd { get; set; }
        [DataMember()]
        public DateTime? EffDt { get; set; }
        /// <summary>
        /// The time of day is kept as text beside the DateTime date, so combining them, for example
        /// a date with a time of 12:01, is left to the caller.
        /// </summary>
        [DataMember()]
        public string EffectiveTime { get; set; }
        [DataMember()]
        public DateTime? ExpDt { get; set; }
        [DataMember()]
        public string ExpirationTime { get; set; }
        [DataMember()]
        public string InsSelUMInd { get; set; }
        [DataMember()]
        public string InsSelUNDUMInd { get; set; }
    }
}
