/*
 * Holds only three nullable integers (ParentXSETID, ChildXSETID, LinkInd) on top of XSetRow, with
 * no other data.
 */
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class LocationsRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }

        [DataMember]
        public int? ChildXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }
    }
}
