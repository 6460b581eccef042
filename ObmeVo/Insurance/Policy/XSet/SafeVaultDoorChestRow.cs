using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a Safe Vault Door Chest Xset (see also xsetRating.SafeVaultDoorChest X_Set enum code)
    /// </summary>
    [DataContract]
    public class SafeVaultDoorChestRow: XSetRow
    {
        #region PUBLIC PROPERTIES
        /// <summary>
        /// Gets or sets the related Xset.
        /// </summary>
        [DataMember]
        public int? ParentXSETID { get; set; }
        
        /// <summary>
        /// Reference to a former Xset, needed for conversion only.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }
        
        /// <summary>
        /// Gets or sets combination lock indicator.
        /// </summary>
        [DataMember]
        public string CombinationLockInd { get; set; }
        
        /// <summary>
        /// Gets ors sets the door chest Tcd code.
        /// </summary>
        [DataMember]
        public string DoorChestTcd { get; set; }
        
        /// <summary>
        /// Gets or sets the door rating code.
        /// </summary>
        [DataMember]
        public string DoorRtgCd { get; set; }
        
        /// <summary>
        /// Gets or sets the door Tcd code.
        /// </summary>
        [DataMember]
        public string DoorTcd { get; set; }
        
        /// <summary>
        /// Gets or sets the re-locking device indicator.
        /// </summary>
        [DataMember]
        public string RelockingDevInd { get; set; }
        
        /// <summary>
        /// Gets or sets the time lock indicator.
        /// </summary>
        [DataMember]
        public string TimeLockInd { get; set; }
        
        /// <summary>
        /// Gets or sets the inner chest lock indicator.
        /// </summary>
        [DataMember]
        public string InnerCLInd { get; set; }
        
        /// <summary>
        /// Gets or sets the outer chest lock indicator.
        /// </summary>
        [DataMember]
        public string OuterCLInd { get; set; }
        
        /// <summary>
        /// Gets or sets the chest lock indicator.
        /// </summary>
        [DataMember]
        public string ChestCLInd { get; set; }
        
        /// <summary>
        /// Gets or sets the door thickness.
        /// </summary>
        [DataMember]
        public int? DoorThickness { get; set; }
        #endregion
    }
}
