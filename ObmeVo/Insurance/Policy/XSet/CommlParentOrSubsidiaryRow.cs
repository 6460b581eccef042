/*
 * Carries one parent-or-subsidiary record as a data contract. The serializer writes members in
 * alphabetical order rather than declaration order, and writes any inherited data members first.
 * Reordering properties here leaves the output unchanged, but renaming one changes the element
 * name.
 */
#pragma warning disable
using System;

using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet {
    //DataContract: CommlParentOrSubsidiaryRow
    [DataContract()]
    public partial class CommlParentOrSubsidiaryRow : XSetRow 
    {

        /// <summary>
        /// The setter accepts any int or null without checks. Null and zero stay distinct when
        /// serialized, because null is written as a nil element.
        /// </summary>
        [DataMember()]
        public System.Nullable<int> RefXSETID { get; set; }

        [DataMember()]
        public System.Nullable<int> LinkInd { get; set; }

        [DataMember()]
        public string NAICSCd { get; set; }

        [DataMember()]
        public string NatureBusinessCd { get; set; }

        [DataMember()]
        public string SICCd { get; set; }

        [DataMember()]
        public System.Nullable<int> NumYrsInBusiness { get; set; }

        /// <summary>
        /// RevenuePct and OwnedPct are plain decimals with no range check, so the stored scale (for
        /// example 25 versus 0.25) is whatever the caller sets.
        /// </summary>
        [DataMember()]
        public System.Nullable<decimal> RevenuePct { get; set; }

        [DataMember()]
        public string JurisdictionInc { get; set; }

        [DataMember()]
        public string SubsidiarysAddOwnership { get; set; }

        [DataMember()]
        public System.Nullable<decimal> OwnedPct { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> SubsidiaryACDt { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> BusinessStartDt { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> BusinessEndDt { get; set; }

        [DataMember()]
        public System.Nullable<int> NumEmp { get; set; }

        [DataMember()]
        public string OperationDesc { get; set; }

        [DataMember()]
        public System.Nullable<decimal> PayrollAmt { get; set; }

        [DataMember()]
        public System.Nullable<decimal> AnnGrsRcptAmt { get; set; }

        [DataMember()]
        public System.Nullable<decimal> IntlGrsSalesAmt { get; set; }
    }

} // end ObmeVo.Insurance.Policy.XSet namespace
#pragma warning restore
