/*
 * Adds three code strings and a decimal OptionValue to XSetRow. Every member is nullable, so an
 * unset value stays distinct from zero when serialized.
 */
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class OptionRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public string OptionCd { get; set; }

        [DataMember]
        public string BenefitsCd { get; set; }

        [DataMember]
        public string OptionDescCd { get; set; }

        [DataMember]
        public decimal? OptionValue { get; set; }
    }
}
