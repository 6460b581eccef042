using System;
using System.Runtime.Serialization;
using System.ServiceModel;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a PropertyLossInfo XSET (Catastrophe Index Xset, see also xsetBasic.PropertyLossInfo X_Set enum code)
    /// </summary>
    [DataContract]
    public class PropertyLossInfoRow : XSetRow
    {
        #region PUBLIC PROPERTIES

        /// <summary>
        /// Reference to former catastrophe customer data, needed for conversion only 
        /// </summary>
        [DataMember]
        public int? RefXSETID { get; set; }

        /// <summary>
        /// Reference to a former catastrophe XSET, needed for conversion only
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Gets or sets LOB code
        /// </summary>
        [DataMember]
        public string LOBCd { get; set; }

        /// <summary>
        /// Gets or sets loss type code
        /// </summary>
        [DataMember]
        public string LossType { get; set; }

        /// <summary>
        /// Gets or sets item number based on type of catastrophe
        /// </summary>
        [DataMember]
        public int? ItemNo { get; set; }

        /// <summary>
        /// Gets or sets description for the item number
        /// </summary>
        [DataMember]
        public string Item { get; set; }

        /// <summary>
        /// Gets or sets mortgage indicator
        /// </summary>
        [DataMember]
        public string MortgageeInd { get; set; }

        /// <summary>
        /// Gets or sets coverage all perils eart quake wind indicator 
        /// </summary>
        [DataMember]
        public string CovAEWInd { get; set; }

        /// <summary>
        /// Gets or sets state of insurance code
        /// </summary>
        [DataMember]
        public string SOICd { get; set; }

        /// <summary>
        /// Gets or sets item value amount for the catastrophe
        /// </summary>
        [DataMember]
        public decimal? ItemValAmt { get; set; }
        
        /// <summary>
        /// Gets or sets co-insurance percent
        /// </summary>
        [DataMember]
        public decimal? CoInsPct { get; set; }

        /// <summary>
        /// Gets or sets additional coverage description
        /// </summary>
        [DataMember]
        public string AddCovDesc { get; set; }

        /// <summary>
        /// Gets or sets description of property
        /// </summary>
        [DataMember]
        public string PropertyDesc { get; set; }

        /// <summary>
        /// Gets or sets territory
        /// </summary>
        [DataMember]
        public string Territory { get; set; }

        /// <summary>
        /// Gets or sets firm territory code
        /// </summary>
        [DataMember]
        public string FirmTcd { get; set; }

        /// <summary>
        /// Gets or sets elevation difference
        /// </summary>
        [DataMember]
        public string ElevationDiff { get; set; }
        #endregion
    }
}
