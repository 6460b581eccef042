/*
 * Pairs a nullable SectionNo with a nullable integer SectionVal on an XSetRow subclass, plus
 * ParentXSETID and LinkInd.
 */
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class MarshallSwiftSectionRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public int? SectionNo { get; set; }

        [DataMember]
        public int? SectionVal { get; set; }
    }
}
