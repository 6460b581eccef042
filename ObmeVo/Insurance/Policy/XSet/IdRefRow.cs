/*
 * Pairs a node name with an XSETID twice, once for the Id side and once for the IdRef side, plus a
 * PKGRefXSETID. All of them are plain serialized data contract members.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class IdRefRow : XSetRow
    {
        [DataMember]
        public int? PKGRefXSETID { get; set; }

        [DataMember]
        public String IdNodeName { get; set; }

        [DataMember]
        public int? IdXSETID { get; set; }

        [DataMember]
        public String IdRefNodeName { get; set; }

        [DataMember]
        public int? IdRefXSETID { get; set; }

    }
}
