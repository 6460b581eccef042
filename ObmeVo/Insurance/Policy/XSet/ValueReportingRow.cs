/*
 * Holds one value reporting row of Avg amounts keyed by a subject code for data contract transfer,
 * with no arithmetic done here.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class ValueReportingRow : XSetRow
    {
        #region Public Properties

        [DataMember]
        public Nullable<System.Int32> RefXSETID { get; set; }

        [DataMember]
        public Nullable<System.Int32> LinkInd { get; set; }

        [DataMember]
        public string SubjectInsCd { get; set; }

        [DataMember]
        public Nullable<System.Decimal> AvgPremisesVal { get; set; }

        [DataMember]
        public Nullable<System.Decimal> AvgOtherLocVal { get; set; }

        [DataMember]
        public Nullable<System.Decimal> AvgAAIVal { get; set; }

        [DataMember]
        public Nullable<System.Decimal> AvgNOALimit { get; set; }

        /// <summary>
        /// AvgPremisesVal2, AvgPremisesVal3 and AvgNOAAggAmt are ints while AvgPremisesVal is a
        /// decimal, so copying a decimal into them needs an explicit cast, which truncates
        /// fractions and throws OverflowException outside the int range.
        /// </summary>
        [DataMember]
        public Nullable<System.Int32> AvgPremisesVal2 { get; set; }

        [DataMember]
        public Nullable<System.Int32> AvgPremisesVal3 { get; set; }

        [DataMember]
        public Nullable<System.Int32> AvgNOAAggAmt { get; set; }

        #endregion Public Properties
    }
}
