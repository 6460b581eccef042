using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a Safe Vault Construction Xset (see also xsetRating.SafeVaultConstruction X_Set enum code)
    /// </summary>
    [DataContract]
    public class SafeVaultConstructionRow: XSetRow
    {
        #region PUBLIC PROPERTIES
        
        /// <summary>
        /// Reference to the related Xset.
        /// </summary>
        [DataMember]
        public int? ParentXSETID { get; set; }
        
        /// <summary>
        /// Reference to a former Xset, needed for conversion only.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }
        
        /// <summary>
        /// Gets or sets the component type.
        /// </summary>
        [DataMember]
        public string ComponentTcd { get; set; }
        
        /// <summary>
        /// Gets or sets the construction type for the component.
        /// </summary>
        [DataMember]
        public string ConstCd { get; set; }
        
        /// <summary>
        /// Gets or sets the thickness.
        /// </summary>
        [DataMember]
        public int? Thickness { get; set; }
        #endregion
    }
}
