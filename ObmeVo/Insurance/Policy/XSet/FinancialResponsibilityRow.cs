/*
 * Stores one row of filing values as a data contract on top of XSetRow, with a ParentXSETID and
 * LinkInd beside its own codes, a date and a term.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class FinancialResponsibilityRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public String FilingCd { get; set; }

        [DataMember]
        public String FilingTcd { get; set; }

        [DataMember]
        public String FilingStatusCd { get; set; }

        [DataMember]
        public String FilingStateCd { get; set; }

        [DataMember]
        public String FilingReasonCd { get; set; }

        /// <summary>
        /// FilingOriginalDt and FilingTerm are set independently, so a term with no date, or a date
        /// with no term, is accepted as it stands.
        /// </summary>
        [DataMember]
        public DateTime? FilingOriginalDt { get; set; }

        [DataMember]
        public int? FilingTerm { get; set; }

    }
}
