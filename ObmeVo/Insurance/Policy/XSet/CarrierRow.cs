namespace ObmeVo.Insurance.Policy.XSet
{
    using System.Runtime.Serialization;
    using System.ServiceModel;

    /// <summary>
    /// This class provides many of the specialized members that fully describe an Carrier.
    /// </summary>
    [DataContract]
    public class CarrierRow : XSetRow
    {
        #region Constructors
        /// <summary>
        /// Initializes a new instance of the CarrierRow class.
        /// </summary>
        public CarrierRow()
        {
        }
        #endregion

        #region Members
        /// <summary>
        /// Gets or sets the RefXSETID as a nullable int for the CarrierRow.
        /// </summary>
        [DataMember]
        public int? RefXSETID { get; set; }

        /// <summary>
        /// Gets or sets the LinkInd as a nullable int for the CarrierRow.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Gets or sets the Carrier ID as a string for the CarrierRow.
        /// </summary>
        [DataMember]
        public string CarrierId { get; set; }

        /// <summary>
        /// Gets or sets the NAIC code as a string for the CarrierRow.
        /// </summary>
        [DataMember]
        public string NAICCd { get; set; }
        #endregion
    }
}
