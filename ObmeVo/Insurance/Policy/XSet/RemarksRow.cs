using System.Runtime.Serialization;
using System.ServiceModel;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a Remarks XSET (see also xsetBasic.Remarks X_Set enum code)
    /// </summary>
    [DataContract]
    public class RemarksRow : XSetRow
    {
        #region PUBLIC PROPERTIES

        /// <summary>
        /// Reference to former Remarks customer data, needed for conversion only
        /// </summary>
        [DataMember]
        public int? RefXSETID { get; set; }

        /// <summary>
        /// Reference to former Remarks XSET, needed for conversion only
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Gets the package reference ID
        /// </summary>
        [DataMember]
        public int? PkgRefXSETID { get; set; }

        /// <summary>
        /// Gets or sets the remark's node name
        /// </summary>
        [DataMember]
        public string NodeName { get; set; }

        /// <summary>
        /// Gets or sets the remark's number
        /// </summary>
        [DataMember]
        public string RemarkNo { get; set; }
        
        /// <summary>
        /// Gets or sets the remark's impact indicator
        /// </summary>
        [DataMember]
        public string RemarkImpactInd { get; set; }
        
        /// <summary>
        /// Gets or sets the remark's data eleement
        /// </summary>
        [DataMember]
        public string DataElement { get; set; }
        
        /// <summary>
        /// Gets or sets the remark text
        /// </summary>
        [DataMember]
        public string RemarkText { get; set; }

        #endregion
    }
}
