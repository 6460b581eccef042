/*
 * Holds one serializable row of coverage data as a DataContract subtype of XSetRow, made only of
 * auto-properties with no logic, so each value is read back exactly as it was set. Nullable ints
 * and decimals and string codes let any column be absent, and DataContractSerializer writes such
 * nulls as nil elements by default.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class StateCoverageInfoRow : XSetRow
    {
        #region Public Properties

        [DataMember]
        public Nullable<System.Int32> ParentXSETID { get; set; }

        /// <summary>
        /// LinkInd is an int here, unlike the string indicator columns below, so it cannot take
        /// text values.
        /// </summary>
        [DataMember]
        public Nullable<System.Int32> LinkInd { get; set; }

        [DataMember]
        public string CondCd { get; set; }

        [DataMember]
        public string ECDivision { get; set; }

        [DataMember]
        public string SeaCoastBeachRtInd { get; set; }

        [DataMember]
        public string HabitationalRtInd { get; set; }

        [DataMember]
        public string NearICWInd { get; set; }

        [DataMember]
        public string MineSubsidenceConstType { get; set; }

        [DataMember]
        public string DoctorsOfficeInd { get; set; }

        [DataMember]
        public string SinkHoleCovInd { get; set; }

        [DataMember]
        public Nullable<System.Decimal> KeyRt { get; set; }

        [DataMember]
        public Nullable<System.Decimal> KeyRtPct { get; set; }

        /// <summary>
        /// LossCostMultiplier is kept as a string rather than a decimal, so no numeric parsing or
        /// range check happens in this class.
        /// </summary>
        [DataMember]
        public string LossCostMultiplier { get; set; }

        #endregion Public Properties
    }
}
