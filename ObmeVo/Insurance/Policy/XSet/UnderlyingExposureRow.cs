/*
 * Holds one exposure row, a text value with its code and a Seq number, as a serializable XSetRow
 * subtype.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class UnderlyingExposureRow : XSetRow
    {
        #region Public Properties

        [DataMember]
        public Nullable<System.Int32> ParentXSETID { get; set; }

        [DataMember]
        public Nullable<System.Int32> LinkInd { get; set; }

        [DataMember]
        public string CovExposure { get; set; }

        [DataMember]
        public string CovExposureCd { get; set; }

        /// <summary>
        /// Seq is only stored; this class does not sort rows by it or enforce that it is unique.
        /// </summary>
        [DataMember]
        public Nullable<System.Int32> Seq { get; set; }

        #endregion Public Properties
    }
}
