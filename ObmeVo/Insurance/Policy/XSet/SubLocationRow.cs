/*
 * Holds one row describing a sub-location as a serializable XSetRow subtype with no behaviour of
 * its own.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class SubLocationRow : XSetRow
    {
        #region Public Properties

        [DataMember]
        public Nullable<System.Int32> ParentXSETID { get; set; }

        [DataMember]
        public Nullable<System.Int32> LinkInd { get; set; }

        /// <summary>
        /// SubLocNo is a decimal rather than an int, so fractional numbers can be stored in it.
        /// </summary>
        [DataMember]
        public Nullable<System.Decimal> SubLocNo { get; set; }

        [DataMember]
        public string Description { get; set; }

        [DataMember]
        public string FixedId { get; set; }

        [DataMember]
        public string InterestCd { get; set; }

        #endregion Public Properties
    }
}
