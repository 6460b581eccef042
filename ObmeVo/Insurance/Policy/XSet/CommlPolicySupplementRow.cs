/*
 * Carries supplementary commercial policy details as a serializable row. Its plain auto-properties
 * are read and written by the serializer by name and have no behavior of their own. Because the
 * class is partial, other declarations of the same type in the assembly can add members, and those
 * are serialized too if marked DataMember.
 */
#pragma warning disable
using System;

using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet {
    //DataContract: CommlPolicySupplementRow
    [DataContract()]
    public partial class CommlPolicySupplementRow : XSetRow 
    {

        [DataMember()]
        public System.Nullable<int> RefXSETID { get; set; }

        [DataMember()]
        public System.Nullable<int> LinkInd { get; set; }

        /// <summary>
        /// Indicator members such as AuditInd, CatastropheInd and SelfInsInd are free strings, and
        /// nothing here limits them to a fixed set of values.
        /// </summary>
        [DataMember()]
        public string AuditInd { get; set; }

        [DataMember()]
        public string RptPeriodCd { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> BusinessStartDt { get; set; }

        [DataMember()]
        public string CatastropheInd { get; set; }

        [DataMember()]
        public string CounterSignatureInd { get; set; }

        [DataMember()]
        public string OperationsDesc { get; set; }

        [DataMember()]
        public string GeneralLiabCd { get; set; }

        [DataMember()]
        public string NatureBusinessCd { get; set; }

        [DataMember()]
        public string SICCd { get; set; }

        [DataMember()]
        public System.Nullable<int> NumMembers { get; set; }

        /// <summary>
        /// NumMembers, NumEmp and LenInBusiness are int?, so null (not provided) stays distinct
        /// from a count of zero.
        /// </summary>
        [DataMember()]
        public System.Nullable<int> NumEmp { get; set; }

        [DataMember()]
        public string PolicyTcd { get; set; }

        [DataMember()]
        public string SubsidiariesCovNeededInd { get; set; }

        [DataMember()]
        public string FarmRanchTcd { get; set; }

        [DataMember()]
        public System.Nullable<int> LenInBusiness { get; set; }

        [DataMember()]
        public System.Nullable<decimal> AnnSalesAmt { get; set; }

        [DataMember()]
        public System.Nullable<decimal> TotalPayrollAmt { get; set; }

        [DataMember()]
        public string SelfInsInd { get; set; }

        [DataMember()]
        public string AuditFreqCd { get; set; }

        /// <summary>
        /// ProposedRetroDt and BusinessStartDt are DateTime? with no check against each other or
        /// against any other date in the row.
        /// </summary>
        [DataMember()]
        public System.Nullable<System.DateTime> ProposedRetroDt { get; set; }

        [DataMember()]
        public string CounterSignatureState { get; set; }

        [DataMember()]
        public string FstDollarDefenseInd { get; set; }

        [DataMember()]
        public string ControllingStateCd { get; set; }

        /// <summary>
        /// SubsidiaryInd, ParentCompanyInd and SubsidiariesInd are separate strings, and no rule
        /// here ties them to each other or to the ParentCompany text.
        /// </summary>
        [DataMember()]
        public string SubsidiaryInd { get; set; }

        [DataMember()]
        public string ParentCompanyInd { get; set; }

        [DataMember()]
        public string SubsidiariesInd { get; set; }

        [DataMember()]
        public string FSProgramInd { get; set; }

        [DataMember()]
        public string FECTMatlInd { get; set; }

        [DataMember()]
        public string NAICSCd { get; set; }

        [DataMember()]
        public string ParentCompany { get; set; }

        [DataMember()]
        public string SignCoverageTCD { get; set; }
    }

} // end ObmeVo.Insurance.Policy.XSet namespace
#pragma warning restore
