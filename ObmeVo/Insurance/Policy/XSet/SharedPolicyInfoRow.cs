using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a SharedPolicyInfo Xset (see also xsetRating.SharedPolicyInfo X_Set enum code)
    /// </summary>
    [DataContract]
    public class SharedPolicyInfoRow: XSetRow
    {
        #region PUBLIC PROPERTIES
        
        /// <summary>
        /// Reference to former Xset, needed for conversion only.
        /// </summary>
        [DataMember]
        public int? RefXSETID { get; set; }
        
        /// <summary>
        /// Reference to related Xset.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Reference to parent PKGRefXSETID.
        /// </summary>
        [DataMember]
        public int? PKGRefXSETID { get; set; }
        
        /// <summary>
        /// Gets or sets the annual gross receipt amount.
        /// </summary>
        [DataMember]
        public int? AnnGrsRcptAmt { get; set; }
        
        /// <summary>
        /// Gets or sets the payroll amount.
        /// </summary>
        [DataMember]
        public int? PayrollAmt { get; set; }
        
        /// <summary>
        /// Gets or sets the coverage to walls code.
        /// </summary>
        [DataMember]
        public string CovToWallsCd { get; set; }
        
        /// <summary>
        /// Gets or sets the HD contract expiration date.
        /// </summary>
        [DataMember]
        public DateTime? HDContractExpDt { get; set; }

        /// <summary>
        /// Gets or sets the door lock code.
        /// </summary>
        [DataMember]
        public string DoorLockCd { get; set; }
        
        /// <summary>
        /// Gets or sets the protective device smoke code.
        /// </summary>
        [DataMember]
        public string ProtDevSmokeCd { get; set; }
        
        /// <summary>
        /// Gets or sets the burglary and/or holdup carrier name.
        /// </summary>
        [DataMember]
        public string BMCarrier { get; set; }
        
        /// <summary>
        /// Gets or sets the service retail percentage.
        /// </summary>
        [DataMember]
        public int? ServiceRetailPct { get; set; }
        #endregion
    }
}
