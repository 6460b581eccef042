/*
 * Adds a class code, a group code, a nullable count and a decimal percentage to XSetRow.
 * NumNonOwned and NonOwnedPct are set separately, and neither is computed from the other.
 */
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class NonOwnedInfoRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public string NonOwnedClsCd { get; set; }

        [DataMember]
        public string NonOwnedGrpTcd { get; set; }

        [DataMember]
        public int? NumNonOwned { get; set; }

        [DataMember]
        public decimal? NonOwnedPct { get; set; }
    }
}
