using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information for Sales Receipt Appraisal Xset (see also xsetBasic.SalesReceiptAppraisal X_Set enum code)
    /// </summary>
    [DataContract]
    public class SalesReceiptAppraisalRow: XSetRow
    {
        #region PUBLIC PROPERTIES
        /// <summary>
        /// Reference to Object XSET.
        /// </summary>
        [DataMember]
        public int? ParentXSETID { get; set; }
        
        /// <summary>
        /// Reference to former Xset, needed for conversion only.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }
        
        /// <summary>
        /// Gets or sets the ACORD appraisal indicator.
        /// </summary>
        [DataMember]
        public string ACORDAppraisalFrmInd { get; set; }

        /// <summary>
        /// Gets or sets the sales receipt amount.
        /// </summary>
        [DataMember]
        public decimal? Amt { get; set; }
        
        /// <summary>
        /// Gets or sets the sales receipt date.
        /// </summary>
        [DataMember]
        public DateTime? SalesRcptAppraisalDt { get; set; }
        
        /// <summary>
        /// Gets or sets the photo available indicator.
        /// </summary>
        [DataMember]
        public string PhotoAvailableInd { get; set; }
        
        /// <summary>
        /// Gets or sets the sales receipt appraisal type code.
        /// </summary>
        [DataMember]
        public string SalesRcptAppraisalTcd { get; set; }
        
        /// <summary>
        /// Gets or sets a sales receipt number.
        /// </summary>
        [DataMember]
        public string SalesRcptNo { get; set; }
        #endregion
    }
}
