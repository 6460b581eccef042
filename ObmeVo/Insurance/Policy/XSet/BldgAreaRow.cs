using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Represents the essential bits that we'd look at on the BldgArea XSet
    /// </summary>
    [DataContract()]
    public class BldgAreaRow : XSetRow
    {
        /// <summary>
        /// This is the only ParentXSETID in these sets that is not nullable, so it always
        /// serializes, with 0 when unset.
        /// </summary>
        [DataMember()]
        public Int32 ParentXSETID { get; set; }
        [DataMember()]
        public Int32? LinkInd { get; set; }
        [DataMember()]
        public string BldgType { get; set; }
        /// <summary>
        /// Area is a whole number, while Cost is decimal.
        /// </summary>
        [DataMember()]
        public Int32? Area { get; set; }
        [DataMember()]
        public decimal? Cost { get; set; }
    }
}
