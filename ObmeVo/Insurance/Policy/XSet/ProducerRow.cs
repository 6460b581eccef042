#pragma warning disable 1591

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Data contract for producer information. It has only LinkInd and no parent reference of its
    /// own. SignatureInd is a string, and SignatureDt may be null even when the indicator is
    /// present, because nothing in this class ties the two together. Producer numbers are strings,
    /// so leading zeros survive serialization.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class ProducerRow : XSetRow
    {
        /// <summary>
        /// Gets or sets the value of the LinkInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? LinkInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the ContractNo XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ContractNo { get; set; }
        /// <summary>
        /// Gets or sets the value of the ProducerRoleCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ProducerRoleCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the ProducerSubCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ProducerSubCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the PlacingOffice XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PlacingOffice { get; set; }
        /// <summary>
        /// Gets or sets the value of the FieldOfficeCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string FieldOfficeCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the NationalProducerNo XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NationalProducerNo { get; set; }
        /// <summary>
        /// Gets or sets the value of the SignatureInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SignatureInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the SignatureDt XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime? SignatureDt { get; set; }
    }
}
#pragma warning restore 1591
