#pragma warning disable 1591

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Data contract for property damage information, linked through RefXSETID. LocNo and BldgNo
    /// are strings rather than numbers, so leading zeros and non-numeric identifiers are kept as
    /// sent. EstmAmt is a nullable decimal, and null means no estimate was sent, which is not the
    /// same as an estimate of zero. PolicyNo here is independent of the policy number on
    /// PolicyInfoRow, and nothing in this class keeps the two consistent. VehInd and OtherInsInd
    /// are free strings whose accepted values are not checked in this class.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class PropertyDamageInfoRow : XSetRow
    {
        /// <summary>
        /// Gets or sets the value of the RefXSETID XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? RefXSETID { get; set; }
        /// <summary>
        /// Gets or sets the value of the LinkInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? LinkInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the LocNo XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string LocNo { get; set; }
        /// <summary>
        /// Gets or sets the value of the BldgNo XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string BldgNo { get; set; }
        /// <summary>
        /// Gets or sets the value of the PropertyCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PropertyCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the PropertyDesc XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PropertyDesc { get; set; }
        /// <summary>
        /// Gets or sets the value of the OtherInsInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string OtherInsInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the PolicyNo XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PolicyNo { get; set; }
        /// <summary>
        /// Gets or sets the value of the DamageDesc XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DamageDesc { get; set; }
        /// <summary>
        /// Gets or sets the value of the EstmAmt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal? EstmAmt { get; set; }
        /// <summary>
        /// Gets or sets the value of the WhereSeenDesc XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string WhereSeenDesc { get; set; }
        /// <summary>
        /// Gets or sets the value of the VehInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string VehInd { get; set; }
    }
}
#pragma warning restore 1591
