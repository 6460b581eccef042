using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a Property Schedule Modifications Xset (see also xsetRating.PropertyScheduleModifications X_Set enum code)
    /// </summary>
    [DataContract]
    public class PropertyScheduleModificationsRow: XSetRow
    {
        #region PUBLIC PROPERTIES
        
        /// <summary>
        /// Reference to the property schedule Xset.
        /// </summary>
        [DataMember]
        public int? ParentXSETID { get; set; }

        /// <summary>
        /// Reference to the another Xset.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Gets or sets blanket value.
        /// </summary>
        [DataMember]
        public int? BlanketNo { get; set; }

        /// <summary>
        /// Gets or sets blanket indicator.
        /// </summary>
        [DataMember]
        public string BlanketInd { get; set; }

        /// <summary>
        /// Gets or sets exhibited indicator.
        /// </summary>
        [DataMember]
        public string ExhibitedInd { get; set; }

        /// <summary>
        /// Gets or sets in-vault indicator.
        /// </summary>
        [DataMember]
        public string InVaultInd { get; set; }

        /// <summary>
        /// Gets or sets professional indicator.
        /// </summary>
        [DataMember]
        public string ProfCommlUseInd { get; set; }

        /// <summary>
        /// Gets or sets qualifier tcd value.
        /// </summary>
        [DataMember]
        public string QualifierTcd { get; set; }
        #endregion

    }
}
