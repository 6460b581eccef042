#pragma warning disable 1591

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Data contract for an owned vehicle row. It uses the spelling ParentXSetID, which differs in
    /// case from other rows; the element name must match exactly for the value to deserialize.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class OwnedVehicleRow : XSetRow
    {
        /// <summary>
        /// Gets or sets the value of the ParentXSetID XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? ParentXSetID { get; set; }
        /// <summary>
        /// Gets or sets the value of the LinkInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? LinkInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the CompanyVehNo XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? CompanyVehNo { get; set; }
        /// <summary>
        /// Gets or sets the value of the OwnedVehInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string OwnedVehInd { get; set; }
    }
}
#pragma warning restore 1591
