/*
 * Adds only RefXSETID, LinkInd and PkgRefXSETID to XSetRow, each serialized under its property
 * name.
 */
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class LiabilityInfoRow : XSetRow
    {

        [DataMember]
        public int? RefXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public int? PkgRefXSETID { get; set; }

    }
}
