using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a Property Schedule Rating Xset (see also xsetRating.PropertyScheduleRating X_Set enum code)
    /// </summary>
    [DataContract]
    public class PropertyScheduleRatingRow: XSetRow
    {
        #region PUBLIC PROPERTIES
        
        /// <summary>
        /// Reference to the property schedule Xset.
        /// </summary>
        [DataMember]
        public int? RefXSETID { get; set; }
        
        /// <summary>
        /// Reference to the another Xset.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }
        
        /// <summary>
        /// Gets or sets In-vault indicator.
        /// </summary>
        [DataMember]
        public string InVaultInd { get; set; }
        
        /// <summary>
        /// Gets or sets mailing county.
        /// </summary>
        [DataMember]
        public string MailingCounty { get; set; }
        
        /// <summary>
        /// Gets or sets territory code.
        /// </summary>
        [DataMember]
        public string TerritoryCd { get; set; }
        #endregion
    }
}
