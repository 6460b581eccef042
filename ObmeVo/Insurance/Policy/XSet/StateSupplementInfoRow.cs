/*
 * Holds one row of supplementary values as a DataContract subtype of XSetRow with no behaviour of
 * its own; members without [DataMember] would be left out of serialization, so any new column
 * needs the attribute.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class StateSupplementInfoRow : XSetRow
    {
        #region Public Properties

        [DataMember]
        public Nullable<System.Int32> RefXSETID { get; set; }

        [DataMember]
        public Nullable<System.Int32> LinkInd { get; set; }

        [DataMember]
        public Nullable<System.Int32> PkgRefXSETID { get; set; }

        [DataMember]
        public string StateCd { get; set; }

        /// <summary>
        /// WorkPerformedPct is a decimal with no range check, so any value a caller assigns passes
        /// through unchanged.
        /// </summary>
        [DataMember]
        public Nullable<System.Decimal> WorkPerformedPct { get; set; }

        [DataMember]
        public Nullable<System.Int32> NumEmp { get; set; }

        [DataMember]
        public Nullable<System.Int32> NumLoc { get; set; }

        [DataMember]
        public string CompanyCd { get; set; }

        [DataMember]
        public Nullable<System.DateTime> RtDt { get; set; }

        #endregion Public Properties
    }
}
