/*
 * Stores the RefNo and certificate issue date of an auto loss notice as a data contract on
 * XSetRow, tied to other rows through RefXSETID and PKGRefXSETID.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Represents the necessary field settings for the AutoLossNotice XSet
    /// </summary>
    [DataContract()]
    public class AutoLossNoticeRow : XSetRow
    {
        [DataMember()]
        public Int32? RefXSETID { get; set; }
        [DataMember()]
        public Int32? LinkInd { get; set; }
        [DataMember()]
        public Int32? PKGRefXSETID { get; set; }
        [DataMember()]
        public string RefNo { get; set; }
        [DataMember()]
        public DateTime? CertIssueDt { get; set; }
    }
}
