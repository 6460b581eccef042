using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a PropertySchedule Xset (see also xsetRating.PropertySchedule X_Set enum code)
    /// </summary>
    [DataContract]
    public class PropertyScheduleRow: XSetRow
    {
        #region PUBLIC PROPERTIES
        
        /// <summary>
        /// Reference to the another Xset data, needed for conversion only.
        /// </summary>
        [DataMember]
        public int? RefXSETID { get; set; }
        
        /// <summary>
        /// Reference to a former Xset, needed for conversion only.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }
        
        /// <summary>
        /// Reference to the parent PKGRefXSETID.
        /// </summary>
        [DataMember]
        public int? PKGRefXSETID { get; set; }
        
        /// <summary>
        /// Gets or sets  fixed id.
        /// </summary>
        [DataMember]
        public string FixedId { get; set; }
        
        /// <summary>
        /// Gets or sets  is summary indicator.
        /// </summary>
        [DataMember]
        public string IsSummaryInd { get; set; }
        
        /// <summary>
        /// Gets or sets item valuation tcd.
        /// </summary>
        [DataMember]
        public string ItemValuationTcd { get; set; }
        
        /// <summary>
        /// Gets or sets appraised amt.
        /// </summary>
        [DataMember]
        public decimal? Amt { get; set; }
        
        /// <summary>
        /// Gets or sets property class code.
        /// </summary>
        [DataMember]
        public string PropertyClsCd { get; set; }
        
        /// <summary>
        /// Gets or sets territory code.
        /// </summary>
        [DataMember]
        public string TerritoryCd { get; set; }
        
        /// <summary>
        /// Gets or sets valuation tcd.
        /// </summary>
        [DataMember]
        public string ValuationTcd { get; set; }
        
        /// <summary>
        /// Gets or sets summary number.
        /// </summary>
        [DataMember]
        public int? SummaryNo { get; set; }
        
        /// <summary>
        /// Gets or sets number of items in the schedule.
        /// </summary>
        [DataMember]
        public int? NumItems { get; set; }
        
        /// <summary>
        /// Gets or sets previous location number.
        /// </summary>
        [DataMember]
        public int? PrevLocNo { get; set; }
        
        /// <summary>
        /// Gets or sets ACORD appraisal indicator.
        /// </summary>
        [DataMember]
        public string ACORDAppraisalInd { get; set; }
        
        /// <summary>
        /// Gets or sets appraisal indicator.
        /// </summary>
        [DataMember]
        public string AppraisalInd { get; set; }
        #endregion
    }
}
