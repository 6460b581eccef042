/*
 * Holds one row of floor data as a data contract: a Floor string and a numeric range under a
 * ParentXSETID.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class FloorInfoRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public String Floor { get; set; }

        /// <summary>
        /// RangeStart, RangeEnd and RangeTotalNo are stored separately; nothing here derives the
        /// total or checks the order, so start 3, end 1, total 10 is accepted.
        /// </summary>
        [DataMember]
        public int? RangeStart { get; set; }

        [DataMember]
        public int? RangeEnd { get; set; }

        [DataMember]
        public int? RangeTotalNo { get; set; }

    }
}
