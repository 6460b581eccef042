/*
 * Holds one treatment row, codes for test, treatment, frequency and administration plus dosage and
 * last treatment date, as a serializable XSetRow subtype.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class TreatmentRow : XSetRow
    {
        #region Public Properties

        [DataMember]
        public Nullable<System.Int32> ParentXSETID { get; set; }

        [DataMember]
        public Nullable<System.Int32> LinkInd { get; set; }

        [DataMember]
        public string TestTcd { get; set; }

        [DataMember]
        public string TreatmentCd { get; set; }

        [DataMember]
        public Nullable<System.DateTime> LastTreatmentDt { get; set; }

        [DataMember]
        public string FreqCd { get; set; }

        [DataMember]
        public string AdminCd { get; set; }

        /// <summary>
        /// Dosage is a string, so no numeric parsing or unit handling happens in this class.
        /// </summary>
        [DataMember]
        public string Dosage { get; set; }

        #endregion Public Properties
    }
}
