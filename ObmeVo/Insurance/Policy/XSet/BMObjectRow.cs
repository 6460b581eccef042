using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Necessary fields for generating an XSetRow for the BMObject set
    /// </summary>
    [DataContract()]
    public class BMObjectRow : XSetRow
    {
        [DataMember()]
        public Int32? RefXSETID { get; set; }
        [DataMember()]
        public Int32? LinkInd { get; set; }
        /// <summary>
        /// PKGRefXSETID is optional and separate from RefXSETID.
        /// </summary>
        [DataMember()]
        public Int32? PKGRefXSETID { get; set; }
        [DataMember()]
        public string ObjectTCd { get; set; }
        [DataMember()]
        public string ObjectExtensionCd { get; set; }
    }
}
