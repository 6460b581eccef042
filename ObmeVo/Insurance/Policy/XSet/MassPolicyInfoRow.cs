/*
 * Adds two free-text values to XSetRow as strings. As in MassDriverRow, ParentXSetId keeps its own
 * casing in the serialized form.
 */
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class MassPolicyInfoRow : XSetRow
    {
        [DataMember]
        public int? ParentXSetId { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public string CDaysPerMonth { get; set; }

        [DataMember]
        public string DistOWtoWork { get; set; }
    }
}
