/*
 * Holds one row of pool attributes, mostly string indicators and codes plus the decimal
 * FenceHeight, for transfer as a data contract. Every member is a plain auto-property, so no rule
 * here ties one indicator to another or to SwimmingPoolCd.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class SwimmingPoolRow : XSetRow
    {
        #region Public Properties

        [DataMember]
        public Nullable<System.Int32> ParentXSETID { get; set; }

        [DataMember]
        public Nullable<System.Int32> LinkInd { get; set; }

        [DataMember]
        public string SwimmingPoolInd { get; set; }

        [DataMember]
        public string AboveGroundInd { get; set; }

        [DataMember]
        public string ApprovedFenceInd { get; set; }

        [DataMember]
        public string DivingBoardInd { get; set; }

        [DataMember]
        public string FenceConstCd { get; set; }

        /// <summary>
        /// FenceHeight is a nullable decimal; null means no value was set or received, which stays
        /// distinct from zero.
        /// </summary>
        [DataMember]
        public Nullable<System.Decimal> FenceHeight { get; set; }

        [DataMember]
        public string LifeGuardInd { get; set; }

        [DataMember]
        public string LimitedAccessInd { get; set; }

        [DataMember]
        public string SlideInd { get; set; }

        [DataMember]
        public string SwimInstructionInd { get; set; }

        [DataMember]
        public string SwimmingPoolCd { get; set; }

        #endregion Public Properties
    }
}
