/*
 * Holds one package-level row as a plain serializable record. DataContractSerializer writes and
 * reads each public auto-property marked DataMember under its own name. The class has no logic of
 * its own beyond what it inherits from XSetRow.
 */
#pragma warning disable
using System;

using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet {
    //DataContract: CommlPackageInfoRow
    [DataContract()]
    public partial class CommlPackageInfoRow : XSetRow 
    {

        [DataMember()]
        public System.Nullable<int> LinkInd { get; set; }

        [DataMember()]
        public string Description { get; set; }

        [DataMember()]
        public string LOBCd { get; set; }

        [DataMember()]
        public string LOBSubCd { get; set; }

        /// <summary>
        /// CurTermAmt is a decimal, as are NetChangeAmt, NominalTermAmt and WrittenAmt, so amounts
        /// keep exact base-10 digits. Null means the value was not given and stays distinct from
        /// zero.
        /// </summary>
        [DataMember()]
        public System.Nullable<decimal> CurTermAmt { get; set; }

        [DataMember()]
        public string PMACd { get; set; }

        [DataMember()]
        public string NAICCd { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> EffDt { get; set; }

        [DataMember()]
        public string CompanyProdCd { get; set; }

        [DataMember()]
        public System.Nullable<decimal> NetChangeAmt { get; set; }

        [DataMember()]
        public System.Nullable<decimal> NominalTermAmt { get; set; }

        [DataMember()]
        public System.Nullable<decimal> WrittenAmt { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> RtDt { get; set; }

        [DataMember()]
        public string GrpId { get; set; }

        /// <summary>
        /// NumLosses is int?, so it holds whole counts only, and null stays separate from a count
        /// of zero.
        /// </summary>
        [DataMember()]
        public System.Nullable<int> NumLosses { get; set; }
    }

} // end ObmeVo.Insurance.Policy.XSet namespace
#pragma warning restore
