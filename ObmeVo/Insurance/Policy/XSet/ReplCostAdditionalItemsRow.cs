using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a Repl Cost Additional Items Xset (see also xsetBasic.ReplCostAdditionalItems X_Set enum code)
    /// </summary>
    [DataContract]
    public class ReplCostAdditionalItemsRow:XSetRow
    {
        #region PUBLIC PROPERTIES
        
        /// <summary>
        /// Reference to the related Xset.
        /// </summary>
        [DataMember]
        public int? ParentXSETID { get; set; }
        
        /// <summary>
        /// Reference to the another Xset.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }
        
        /// <summary>
        ///  Gets or sets the iteration number.
        /// </summary>
        [DataMember]
        public int? IterationNo { get; set; }
        
        /// <summary>
        ///  Gets or sets the item TCD.
        /// </summary>
        [DataMember]
        public string ItemTcd { get; set; }
        
        /// <summary>
        ///  Gets or sets the COVERAGES, FACTORS, or MODIFICATIONS value based upon the ItemTcd value.
        /// </summary>
        [DataMember]
        public string ItemCd { get; set; }
        
        /// <summary>
        /// Gets or sets the item qualifier code.
        /// </summary>
        [DataMember]
        public string ItemQualifierCd { get; set; }

        /// <summary>
        /// Gets or sets the item value.
        /// </summary>
        [DataMember]
        public int? ItemVal { get; set; }

        /// <summary>
        /// Gets or sets the item replacement cost.
        /// </summary>
        [DataMember]
        public decimal? ItemReplacementAmt { get; set; }

        /// <summary>
        /// Gets or sets the item description.
        /// </summary>
        [DataMember]
        public string Description { get; set; }
        
        /// <summary>
        /// Gets or sets the item numeric value factor code.
        /// </summary>
        [DataMember]
        public string NumericVFCd { get; set; }
        #endregion
    }
}
