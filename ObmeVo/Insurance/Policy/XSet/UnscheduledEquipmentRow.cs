/*
 * Holds one unscheduled equipment row, EquipmentDesc with MaxItems, InsAmt and CoIns, as a plain
 * data contract.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class UnscheduledEquipmentRow : XSetRow
    {
        #region Public Properties

        [DataMember]
        public Nullable<System.Int32> ParentXSETID { get; set; }

        [DataMember]
        public Nullable<System.Int32> LinkInd { get; set; }

        [DataMember]
        public string EquipmentDesc { get; set; }

        [DataMember]
        public Nullable<System.Int32> MaxItems { get; set; }

        [DataMember]
        public Nullable<System.Decimal> InsAmt { get; set; }

        /// <summary>
        /// CoIns is an int, unlike the decimal CoInsPct in StatementValuesRow, so it cannot hold
        /// fractional values.
        /// </summary>
        [DataMember]
        public Nullable<System.Int32> CoIns { get; set; }

        #endregion Public Properties
    }
}
