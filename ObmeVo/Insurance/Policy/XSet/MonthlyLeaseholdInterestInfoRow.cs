/*
 * Holds three decimal amounts and a payment date on an XSetRow subclass. Each is nullable, and no
 * amount here is derived from the others.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class MonthlyLeaseholdInterestInfoRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public decimal? BonusAmt { get; set; }

        [DataMember]
        public decimal? ImprvAmt { get; set; }

        [DataMember]
        public decimal? PrepaidRentAmt { get; set; }

        [DataMember]
        public DateTime? PymtDt { get; set; }
    }
}
