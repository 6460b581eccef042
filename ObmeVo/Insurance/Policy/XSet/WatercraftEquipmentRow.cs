/*
 * Holds one equipment row with Type, TypeName, Quantity, Description and Value as a serializable
 * XSetRow subtype with no logic.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class WatercraftEquipmentRow : XSetRow
    {
        #region Public Properties

        [DataMember]
        public Nullable<System.Int32> ParentXSETID { get; set; }

        [DataMember]
        public Nullable<System.Int32> LinkInd { get; set; }

        /// <summary>
        /// Inside this class an unqualified Type resolves to this property, not System.Type, so
        /// code added here that needs System.Type must qualify it.
        /// </summary>
        [DataMember]
        public string Type { get; set; }

        [DataMember]
        public string TypeName { get; set; }

        [DataMember]
        public Nullable<System.Int32> Quantity { get; set; }

        [DataMember]
        public string Description { get; set; }

        [DataMember]
        public Nullable<System.Decimal> Value { get; set; }

        #endregion Public Properties
    }
}
