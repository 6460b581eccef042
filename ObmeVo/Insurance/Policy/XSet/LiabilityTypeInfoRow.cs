/*
 * Carries two nullable integers and five code or description strings on top of XSetRow, as a
 * DataContract type whose DataMember properties are serialized under their own property names, so
 * renaming one changes the serialized name.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class LiabilityTypeInfoRow : XSetRow
    {
        [DataMember]
        public int? RefXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public string Type { get; set; }

        [DataMember]
        public string InsInterestCd { get; set; }

        [DataMember]
        public string LiabType { get; set; }

        [DataMember]
        public string WhereSeenDesc { get; set; }

        [DataMember]
        public string OtherLiabDesc { get; set; }
    }
}
