using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a Roofing Material Xset (see also xsetRating.RoofingMaterial X_Set enum code)
    /// </summary>
    [DataContract]
    public class RoofingMaterialRow: XSetRow
    {
        #region PUBLIC PROPERTIES
        
        /// <summary>
        /// Reference to the building info Xset.
        /// </summary>
        [DataMember]
        public int? ParentXSETID { get; set; }
        
        /// <summary>
        /// Reference to a former Xset, needed for conversion only.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }
        
        /// <summary>
        /// Gets or sets roofing material code.
        /// </summary>
        [DataMember]
        public string RoofMaterialCd { get; set; }
        
        /// <summary>
        /// Gets or sets roofing material percentage.
        /// </summary>
        [DataMember]
        public decimal? RoofMaterialPct { get; set; }
        #endregion
    }
}
