/*
 * Adds a name number and a pair of financial-info code and number strings to XSetRow. ParentXSetID
 * is cased differently from ParentXSETID and from ParentXSetId elsewhere, and it serializes under
 * that spelling.
 */
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class NameIDRow : XSetRow
    {
        [DataMember]
        public int? ParentXSetID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public string InsNameNo { get; set; }

        [DataMember]
        public string FinancialInfoNoCd { get; set; }

        [DataMember]
        public string FinancialInfoNo { get; set; }
    }
}
