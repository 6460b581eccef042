using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a SCAPCoverage Xset (see also XSet.X_XSETCodes enum code)
    /// </summary>
    [DataContract]
    public class SCAPCoverageRow: XSetRow
    {
        #region PUBLIC PROPERTIES
        
        /// <summary>
        /// Reference to a another Xset.
        /// </summary>
        [DataMember]
        public int? ParentXSETID { get; set; }
        
        /// <summary>
        /// Reference to a another Xset, needed for conversion only.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }
        
        /// <summary>
        /// Reference to a parent PKGRefXSETID.
        /// </summary>
        [DataMember]
        public int? PKGRefXSETID { get; set; }
        
        /// <summary>
        /// Gets or sets the tag sequence number.
        /// </summary>
        [DataMember]
        public int? Seq { get; set; }
        
        /// <summary>
        /// Gets or sets the limit amount.
        /// </summary>
        [DataMember]
        public decimal? LimitAmt { get; set; }

        /// <summary>
        /// Gets or sets the current term amount.
        /// </summary>
        [DataMember]
        public decimal? CurTermAmt { get; set; }

        /// <summary>
        /// Gets or sets the rating modification.
        /// </summary>
        [DataMember]
        public decimal? RtgMod { get; set; }
        #endregion
    }
}
