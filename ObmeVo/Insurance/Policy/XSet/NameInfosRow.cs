/*
 * Holds RefXSETID, LinkInd and PkgRefXSETId; the last is cased differently from PkgRefXSETID in
 * NameInfoRow and serializes that way.
 */
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class NameInfosRow : XSetRow
    {
        [DataMember]
        public int? RefXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public int? PkgRefXSETId { get; set; }
    }
}
