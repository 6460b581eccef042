/*
 * Holds one state entry as a data contract row with nullable int members, a state code, a date and
 * text codes. Every member is optional and is set without checks.
 */
#pragma warning disable
using System;

using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet {
    //DataContract: CommlRateStateRow
    [DataContract()]
    public partial class CommlRateStateRow : XSetRow 
    {

        [DataMember()]
        public System.Nullable<int> RefXSETID { get; set; }

        [DataMember()]
        public System.Nullable<int> LinkInd { get; set; }

        [DataMember()]
        public System.Nullable<int> PKGRefXSETID { get; set; }

        /// <summary>
        /// WorkCompInd is a string, not bool, so any text is accepted.
        /// </summary>
        [DataMember()]
        public string WorkCompInd { get; set; }

        [DataMember()]
        public string StateCd { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> RtDt { get; set; }

        [DataMember()]
        public string NAICCd { get; set; }
    }

} // end ObmeVo.Insurance.Policy.XSet namespace
#pragma warning restore
