using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a Safe Vault Characteristics Xset (see also xsetRating.SafeVaultCharacteristics X_Set enum code)
    /// </summary>
    [DataContract]
    public class SafeVaultCharacteristicsRow: XSetRow
    {
        #region PUBLIC PROPERTIES
        
        /// <summary>
        /// Reference to a former Xset.
        /// </summary>
        [DataMember]
        public int? RefXSETID { get; set; }
        
        /// <summary>
        ///  Reference to a former Xset, needed for conversion only.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }
        
        /// <summary>
        /// Gets or sets the safe vault label code.
        /// </summary>
        [DataMember]
        public string LabelCd { get; set; }
        
        /// <summary>
        /// Gets or sets the safe/vault classification code.
        /// </summary>
        [DataMember]
        public string SafeVaultClsCd { get; set; }
        
        /// <summary>
        /// Gets or sets the time lock indicator.
        /// </summary>
        [DataMember]
        public string TimeLockInd { get; set; }
        
        /// <summary>
        /// Gets or sets the re-locking device indicator.
        /// </summary>
        [DataMember]
        public string RelockingDevInd { get; set; }
        
        /// <summary>
        /// Gets or sets the length.
        /// </summary>
        [DataMember]
        public decimal? Length { get; set; }
        
        /// <summary>
        /// Gets or sets the width.
        /// </summary>
        [DataMember]
        public int? Width { get; set; }
        
        /// <summary>
        /// Gets or sets the height.
        /// </summary>
        [DataMember]
        public int? Height { get; set; }
        
        /// <summary>
        /// Gets or sets the number of openings.
        /// </summary>
        [DataMember]
        public int? NumOpenings { get; set; }
        
        /// <summary>
        /// Gets or sets the description.
        /// </summary>
        [DataMember]
        public string Description { get; set; }
        
        /// <summary>
        /// Gets or sets the inventory in safe percent.
        /// </summary>
        [DataMember]
        public decimal? InventoryInSafePct { get; set; }
        
        /// <summary>
        ///  Gets or sets a loop sequence tag.
        /// </summary>
        [DataMember]
        public int? Seq { get; set; }
        
        /// <summary>
        ///  Gets or sets the safe/vault manufacturer name.
        /// </summary>
        [DataMember]
        public string Manufacturer { get; set; }
        
        /// <summary>
        /// Gets or sets the wall thickness.
        /// </summary>
        [DataMember]
        public int? WallThickness { get; set; }
        
        /// <summary>
        /// Gets or sets the receptables description.
        /// </summary>
        [DataMember]
        public string ReceptablesDesc { get; set; }
        
        /// <summary>
        /// Gets or sets the contents description.
        /// </summary>
        [DataMember]
        public string ContentsDesc { get; set; }

        /// <summary>
        /// Gets or sets the door construction.
        /// </summary>
        [DataMember]
        public string DoorConstruction { get; set; }
        #endregion
    }
}
