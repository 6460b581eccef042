using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Represents the essential bits that we'd look at on the BldgValue XSet
    /// </summary>
    [DataContract()]
    public class BldgValueRow : XSetRow
    {
        [DataMember()]
        public Int32? ParentXSETID { get; set; }
        [DataMember()]
        public Int32? LinkInd { get; set; }
        [DataMember()]
        public string BldgType { get; set; }
        [DataMember()]
        public string BldgDesc { get; set; }
        /// <summary>
        /// Amt is nullable; null means no value was given, not zero.
        /// </summary>
        [DataMember()]
        public decimal? Amt { get; set; }
    }
}
