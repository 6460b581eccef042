/*
 * Adds a sequence number and three identifier or format strings to XSetRow, all nullable
 * DataMember properties.
 */
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class MarshallSwiftRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// SequenceNo is stored as given; this class neither assigns nor checks it.
        /// </summary>
        [DataMember]
        public int? SequenceNo { get; set; }

        [DataMember]
        public string Series80Id { get; set; }

        [DataMember]
        public string ElementId { get; set; }

        [DataMember]
        public string FormatCd { get; set; }
    }
}
