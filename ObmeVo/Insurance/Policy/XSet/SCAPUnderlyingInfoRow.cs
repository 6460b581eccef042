using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a SCAPUnderlyingInfo Xset (see also xsetRating.SCAPUnderlyingInfo X_Set enum code)
    /// </summary>
    [DataContract]
    public class SCAPUnderlyingInfoRow:XSetRow
    {
        #region PUBLIC PROPERTIES
        /// <summary>
        /// Reference to former Xset, needed for conversion only.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }

        
        /// <summary>
        /// Reference to a related Xset.
        /// </summary>
        [DataMember]
        public int? RefXSETID { get; set; }
        
        /// <summary>
        /// Reference to parent PKGRefXSETID.
        /// </summary>
        [DataMember]
        public int? PKGRefXSETID { get; set; }
        
        /// <summary>
        /// Gets or sets the coverage Tcd value.
        /// </summary>
        [DataMember]
        public string CovTcd { get; set; }
        
        /// <summary>
        /// Gets or sets the company name.
        /// </summary>
        [DataMember]
        public string CompanyName { get; set; }
        
        /// <summary>
        /// Gets or sets the policy number.
        /// </summary>
        [DataMember]
        public string PolicyNo { get; set; }
        
        /// <summary>
        /// Gets or sets the policy Tcd value.
        /// </summary>
        [DataMember]
        public string GLPolicyTcd { get; set; }
        
        /// <summary>
        /// Gets or sets the policy effective date.
        /// </summary>
        [DataMember]
        public DateTime? PolicyEffDt { get; set; }
        
        /// <summary>
        /// Gets or sets the policy expiry date.
        /// </summary>
        [DataMember]
        public DateTime? PolicyExpDt { get; set; }
        #endregion
    }
}
