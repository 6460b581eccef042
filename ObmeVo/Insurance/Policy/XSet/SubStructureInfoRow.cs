/*
 * Holds one row of substructure details, mixing string codes and indicators with nullable decimal
 * measures, as a data contract with nothing beyond get and set.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class SubStructureInfoRow : XSetRow
    {
        #region Public Properties

        [DataMember]
        public Nullable<System.Int32> ParentXSETID { get; set; }

        [DataMember]
        public Nullable<System.Int32> LinkInd { get; set; }

        [DataMember]
        public string FoundationCd { get; set; }

        /// <summary>
        /// GroundFlrPct and FinishedBasementPct are unchecked decimals, so nothing in this class
        /// limits their range.
        /// </summary>
        [DataMember]
        public Nullable<System.Decimal> GroundFlrPct { get; set; }

        [DataMember]
        public string SubstructureTcd { get; set; }

        [DataMember]
        public Nullable<System.Decimal> SurfaceArea { get; set; }

        [DataMember]
        public string DaylightInd { get; set; }

        [DataMember]
        public string ConstQualityCd { get; set; }

        [DataMember]
        public Nullable<System.Decimal> FinishedBasementPct { get; set; }

        [DataMember]
        public Nullable<System.Decimal> BaseCostAmt { get; set; }

        [DataMember]
        public string SubstructureInd { get; set; }

        /// <summary>
        /// Since no DataMember sets Order, DataContractSerializer writes the base class members
        /// first and then these alphabetically, so reordering the declarations does not change the
        /// XML.
        /// </summary>
        [DataMember]
        public string BasementCTcd { get; set; }

        #endregion Public Properties
    }
}
