using System;
using System.Runtime.Serialization;
using System.ServiceModel;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a RefusalInfo XSET (see also xsetBasic.RefusalInfo X_Set enum code)
    /// </summary>
    [DataContract]
    public class RefusalInfoRow : XSetRow
    {
        #region PUBLIC PROPERTIES

        /// <summary>
        /// Reference to parent XSET
        /// </summary>
        [DataMember]
        public int? ParentXSETID { get; set; }

        /// <summary>
        /// Reference to another Xset
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Gets or sets the refusal date
        /// </summary>
        [DataMember]
        public DateTime? RefusalDt { get; set; }

        #endregion
    }
}
