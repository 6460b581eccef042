#pragma warning disable 1591

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Data contract for personal driver information. It names its parent reference ParentXSetId,
    /// and element names are case sensitive, so the same value is not interchangeable with
    /// ParentXSETID or ParentXSetID on other rows. PKGRefXSETID is kept separate from the parent
    /// reference. Many flags end in Ind or Cd and are strings, not booleans, so any value the other
    /// side sends passes through unchecked. Each dated flag has its own start and expiry dates, for
    /// example GoodStudentDt and GoodStudentExpDt. Nothing here keeps an expiry after its start
    /// date or requires a date whenever the matching flag is set, so callers must check those pairs
    /// themselves. Missing elements deserialize as null, never as the default of the type, and
    /// consumers must be ready for any member being null.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class PersDriverInfoRow : XSetRow
    {
        /// <summary>
        /// Gets or sets the value of the ParentXSetId XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? ParentXSetId { get; set; }
        /// <summary>
        /// Gets or sets the value of the LinkInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? LinkInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the PKGRefXSETID XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? PKGRefXSETID { get; set; }
        /// <summary>
        /// Gets or sets the value of the DrvTcd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DrvTcd { get; set; }
        /// <summary>
        /// Gets or sets the value of the RelationshipTACd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RelationshipTACd { get; set; }
        /// <summary>
        /// Gets or sets the value of the ResdCustodyInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ResdCustodyInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the OccupationClsCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string OccupationClsCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the DrvTrainingCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DrvTrainingCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the GoodStudentCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string GoodStudentCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the DistStudentInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DistStudentInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the DefensiveDrvCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DefensiveDrvCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the MatureDrvInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string MatureDrvInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the RestrictedInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RestrictedInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the GoodDrvInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string GoodDrvInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the GoodStudentDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? GoodStudentDt { get; set; }
        /// <summary>
        /// Gets or sets the value of the DrvTCDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? DrvTCDt { get; set; }
        /// <summary>
        /// Gets or sets the value of the DefensiveDrvDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? DefensiveDrvDt { get; set; }
        /// <summary>
        /// Gets or sets the value of the MatureDrvDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? MatureDrvDt { get; set; }
        /// <summary>
        /// Gets or sets the value of the GoodStudentExpDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? GoodStudentExpDt { get; set; }
        /// <summary>
        /// Gets or sets the value of the MatureDrvExpDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? MatureDrvExpDt { get; set; }
        /// <summary>
        /// Gets or sets the value of the DefensiveDrvExpDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? DefensiveDrvExpDt { get; set; }
        /// <summary>
        /// Gets or sets the value of the DrvAssignedRiskInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DrvAssignedRiskInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the AssignedRiskReasonCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string AssignedRiskReasonCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the SuspendedRevokedInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SuspendedRevokedInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the SuspensionReasonCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SuspensionReasonCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the PhysicallyImpairedInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PhysicallyImpairedInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the ReinstatementDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? ReinstatementDt { get; set; }
    }
}
#pragma warning restore 1591
