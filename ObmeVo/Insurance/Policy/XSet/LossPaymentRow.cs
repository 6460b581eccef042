/*
 * Adds a coverage code, a decimal payment amount and an integer deductible to XSetRow, each
 * nullable and serialized as a DataMember.
 */
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class LossPaymentRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public string CovCd { get; set; }

        [DataMember]
        public decimal? LossPymtAmt { get; set; }

        /// <summary>
        /// The deductible is int? while LossPymtAmt is decimal?.
        /// </summary>
        [DataMember]
        public int? LossPymtDeductible { get; set; }
    }
}
