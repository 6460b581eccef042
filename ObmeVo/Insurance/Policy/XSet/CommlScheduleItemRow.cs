/*
 * Describes one scheduled item as a data contract row of optional members. The serializer maps
 * each property by name, and a new instance starts with every member null.
 */
#pragma warning disable
using System;

using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet {
    //DataContract: CommlScheduleItemRow
    [DataContract()]
    public partial class CommlScheduleItemRow : XSetRow 
    {

        [DataMember()]
        public System.Nullable<int> ParentXSETID { get; set; }

        [DataMember()]
        public System.Nullable<int> LinkInd { get; set; }

        [DataMember()]
        public string FixedId { get; set; }

        /// <summary>
        /// ItemNo is int?, so null and zero differ, and nothing here keeps item numbers unique
        /// across rows.
        /// </summary>
        [DataMember()]
        public System.Nullable<int> ItemNo { get; set; }

        [DataMember()]
        public string ItemDesc { get; set; }

        [DataMember()]
        public string OtherDesc { get; set; }

        [DataMember()]
        public string SerialNo { get; set; }

        [DataMember()]
        public string Make { get; set; }

        [DataMember()]
        public string Model { get; set; }

        [DataMember()]
        public System.Nullable<int> ModelYr { get; set; }

        /// <summary>
        /// LiabLimit, ItemVal, Capacity and CoIns are int?, whole numbers only up to 2,147,483,647,
        /// so a value such as 1500.50 cannot be held with its fraction.
        /// </summary>
        [DataMember()]
        public System.Nullable<int> LiabLimit { get; set; }

        [DataMember()]
        public System.Nullable<int> ItemVal { get; set; }

        [DataMember()]
        public string ItemValuationTcd { get; set; }

        /// <summary>
        /// ValuationDt and PurchaseDt are DateTime? with no ordering rule between them.
        /// </summary>
        [DataMember()]
        public System.Nullable<System.DateTime> ValuationDt { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> PurchaseDt { get; set; }

        [DataMember()]
        public string OwnedLeasedCd { get; set; }

        [DataMember()]
        public string NewUsedCd { get; set; }

        [DataMember()]
        public System.Nullable<int> Capacity { get; set; }

        [DataMember()]
        public string LocatedCd { get; set; }

        [DataMember()]
        public System.Nullable<int> CoIns { get; set; }
    }

} // end ObmeVo.Insurance.Policy.XSet namespace
#pragma warning restore
