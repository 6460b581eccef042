/*
 * Holds one row of an addition's category, story, basement flag, area and amount for data contract
 * transfer, with no computation.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class ThreeWallAdditionRow : XSetRow
    {
        #region Public Properties

        [DataMember]
        public Nullable<System.Int32> ParentXSETID { get; set; }

        [DataMember]
        public Nullable<System.Int32> LinkInd { get; set; }

        [DataMember]
        public string CategoryCd { get; set; }

        [DataMember]
        public string StoryCd { get; set; }

        [DataMember]
        public string BasementInd { get; set; }

        /// <summary>
        /// AddArea is an int while AddTypeAmt is a decimal, so area values assigned here cannot
        /// keep fractions.
        /// </summary>
        [DataMember]
        public Nullable<System.Int32> AddArea { get; set; }

        [DataMember]
        public Nullable<System.Decimal> AddTypeAmt { get; set; }

        #endregion Public Properties
    }
}
