using System;
using System.Runtime.Serialization;
using System.ServiceModel;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a PropertyLoss XSET (Loss Index Xset, see also xsetBasic.PropertyLoss X_Set enum code)
    /// </summary>
    [DataContract]
    public class PropertyLossRow : XSetRow
    {
        #region PUBLIC PROPERTIES

        /// <summary>
        /// Reference to former loss customer data, needed for conversion only 
        /// </summary>
        [DataMember]
        public int? RefXSETID { get; set; }

        /// <summary>
        /// Reference to a former loss XSET, needed for conversion only
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Gets or sets description of the loss.
        /// </summary>
        [DataMember]
        public string LossLocDesc { get; set; }

        /// <summary>
        /// Gets or sets to whom the loss was reported.
        /// </summary>
        [DataMember]
        public string ReportedTo { get; set; }

        /// <summary>
        /// Gets or sets the loss description.
        /// </summary>
        [DataMember]
        public string LossDesc { get; set; }

        /// <summary>
        /// Gets or sets the loss cause code.
        /// </summary>
        [DataMember]
        public string LossCauseCd { get; set; }

        /// <summary>
        /// Gets or sets the probable incurred amount.
        /// </summary>
        [DataMember]
        public decimal? ProbableIncurredAmt { get; set; }
 
        /// <summary>
        /// Gets or sets the loss kind code.
        /// </summary>
        [DataMember]
        public string LossKindCd { get; set; }
        #endregion
    }
}
