using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a Property Schedule Qualifier Xset (see also xsetRating.PropertyScheduleQualifier X_Set enum code)
    /// </summary>
    [DataContract]
    public class PropertyScheduleQualifierRow: XSetRow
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
        /// Gets or sets qualifier tcd.
        /// </summary>
        [DataMember]
        public string QualifierTcd { get; set; }

        /// <summary>
        /// Gets or sets qualifier indicator.
        /// </summary>
        [DataMember]
        public string QualifierInd { get; set; }

        /// <summary>
        ///  Qualifier Value, which could hold bid value, the item's replacement cost, etc. depending upon the value of Qualifier Tcd attribute.
        /// </summary>
        [DataMember]
        public int? QualifierValue { get; set; }
        #endregion
    }
}
