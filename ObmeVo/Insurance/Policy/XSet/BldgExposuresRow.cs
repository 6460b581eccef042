using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Represents the essential bits that we'd look at on the BldgExposures XSet
    /// </summary>
    [DataContract()]
    public class BldgExposuresRow : XSetRow
    {
        [DataMember()]
        public Int32? ParentXSETID { get; set; }
        [DataMember()]
        public Int32? LinkInd { get; set; }
        [DataMember()]
        public string DirectionTcd { get; set; }
        /// <summary>
        /// Distance is an integer; the direction comes as a code in DirectionTcd.
        /// </summary>
        [DataMember()]
        public Int32? Distance { get; set; }
        [DataMember()]
        public string Description { get; set; }
    }
}
