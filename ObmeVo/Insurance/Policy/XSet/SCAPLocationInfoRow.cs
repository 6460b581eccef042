using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a SCAP Location Info Xset (see also xsetRating.SCAPLocationInfo X_Set enum code)
    /// </summary>
    [DataContract]
    public class SCAPLocationInfoRow: XSetRow
    {
        #region PUBLIC PROPERTIES
        
        /// <summary>
        ///  Reference to a former Xset, needed for conversion only.
        /// </summary>
        [DataMember]
        public int? RefXSETID { get; set; }
        
        /// <summary>
        /// Reference to a related Xset.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Reference to parent PKGRefXSETID.
        /// </summary>
        [DataMember]
        public int? PKGRefXSETID { get; set; }

        /// <summary>
        /// Gets or sets the predominant location indicator.
        /// </summary>
        [DataMember]
        public string PredominantLocInd { get; set; }
        
        /// <summary>
        /// Gets or sets the interest code.
        /// </summary>
        [DataMember]
        public string InterestCd { get; set; }
        
        /// <summary>
        /// Gets or sets the year built.
        /// </summary>
        [DataMember]
        public int? YrBuilt { get; set; }
        
        /// <summary>
        /// Gets or sets the surrounding exposure.
        /// </summary>
        [DataMember]
        public string SurroundExposures { get; set; }
        
        /// <summary>
        /// Gets or sets the operating occupancy.
        /// </summary>
        [DataMember]
        public string OperOccupancy { get; set; }
        
        /// <summary>
        /// Gets or sets the nature business code.
        /// </summary>
        [DataMember]
        public string NatureBusinessCD { get; set; }
        #endregion
    }
}
