/*
 * Represents one commercial policy header as a flat data contract of optional members, each a
 * public auto-property with no validation. A newly constructed instance has every member null.
 * When DataContractSerializer reads XML, an absent element leaves its member null, because no
 * member is marked required. When writing, null members are still emitted as nil elements, because
 * EmitDefaultValue is left at its default.
 */
#pragma warning disable
using System;

using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet {
    //DataContract: CommlPolicyInfoRow
    [DataContract()]
    public partial class CommlPolicyInfoRow : XSetRow 
    {

        [DataMember()]
        public System.Nullable<int> LinkInd { get; set; }

        /// <summary>
        /// PolicyNo and PolicyVersion are strings, so values such as leading zeros are kept as
        /// given and no numeric format is imposed.
        /// </summary>
        [DataMember()]
        public string PolicyNo { get; set; }

        [DataMember()]
        public string PolicyVersion { get; set; }

        [DataMember()]
        public string GrpId { get; set; }

        [DataMember()]
        public string NAICCd { get; set; }

        [DataMember()]
        public string LOBCd { get; set; }

        [DataMember()]
        public string LOBSubCd { get; set; }

        [DataMember()]
        public string ControllingStateCd { get; set; }

        [DataMember()]
        public string PolicyStatusCd { get; set; }

        /// <summary>
        /// Dates are DateTime?. The serializer records the DateTime Kind, so a Local value and a
        /// Utc value with the same clock time serialize differently.
        /// </summary>
        [DataMember()]
        public System.Nullable<System.DateTime> PolicyStatusDt { get; set; }

        [DataMember()]
        public string ProducerSubCd { get; set; }

        [DataMember()]
        public string StateLicNo { get; set; }

        [DataMember()]
        public string CarrierOfficeCd { get; set; }

        [DataMember()]
        public string ProdCd { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> InceptionDt { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> EffDt { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> ExpDt { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> AssignmentDt { get; set; }

        /// <summary>
        /// Indicator members such as MinPremInd and NewAcctInd are strings rather than bool. The
        /// class accepts any text and leaves the meaning of each value to callers.
        /// </summary>
        [DataMember()]
        public string MinPremInd { get; set; }

        [DataMember()]
        public string NewAcctInd { get; set; }

        [DataMember()]
        public string RiskNewToAgency { get; set; }

        [DataMember()]
        public string OtherInsWithCompanyCd { get; set; }

        [DataMember()]
        public string BilAcctNo { get; set; }

        [DataMember()]
        public string STPremMethodCd { get; set; }

        [DataMember()]
        public string BilMethodCd { get; set; }

        [DataMember()]
        public string PayorCd { get; set; }

        [DataMember()]
        public string LanguageCd { get; set; }

        [DataMember()]
        public string SignatureFrmTcd { get; set; }

        [DataMember()]
        public string SignedByCd { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> FrmSignedDt { get; set; }

        [DataMember()]
        public string MailingResponsibiltyCd { get; set; }

        [DataMember()]
        public string CustomerServicingCd { get; set; }

        /// <summary>
        /// AccConvictionYrs, RenewalTerm and NumLosses are int?, holding whole numbers only, so a
        /// fractional count cannot be stored.
        /// </summary>
        [DataMember()]
        public System.Nullable<int> AccConvictionYrs { get; set; }

        /// <summary>
        /// BranchRPCD1 and BranchRPCD2 are two separate members rather than a collection, so each
        /// is serialized under its own element name.
        /// </summary>
        [DataMember()]
        public string BranchRPCD1 { get; set; }

        [DataMember()]
        public string BranchRPCD2 { get; set; }

        [DataMember()]
        public string PrintedDocsRequestInd { get; set; }

        /// <summary>
        /// QuotedPremAmt through WrittenAmt, together with TotalLossAmt, CommPremAmt and EstTermAmt
        /// further down, are independent decimal? fields. The class computes none of them from the
        /// others, so keeping them consistent is left to whoever sets them.
        /// </summary>
        [DataMember()]
        public System.Nullable<decimal> QuotedPremAmt { get; set; }

        [DataMember()]
        public System.Nullable<decimal> NominalTermAmt { get; set; }

        [DataMember()]
        public System.Nullable<decimal> FullTermAmt { get; set; }

        [DataMember()]
        public System.Nullable<decimal> CurTermAmt { get; set; }

        [DataMember()]
        public System.Nullable<decimal> NetChangeAmt { get; set; }

        [DataMember()]
        public System.Nullable<decimal> WrittenAmt { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> RtEffDt { get; set; }

        [DataMember()]
        public System.Nullable<int> RenewalTerm { get; set; }

        [DataMember()]
        public string RenewalBilMethodCd { get; set; }

        [DataMember()]
        public string RenewalPayorCd { get; set; }

        [DataMember()]
        public System.Nullable<int> NumLosses { get; set; }

        [DataMember()]
        public System.Nullable<decimal> TotalLossAmt { get; set; }

        [DataMember()]
        public string WrapUpInd { get; set; }

        [DataMember()]
        public System.Nullable<decimal> CommPremAmt { get; set; }

        [DataMember()]
        public System.Nullable<decimal> EstTermAmt { get; set; }

        [DataMember()]
        public string NotForProfitInd { get; set; }
    }

} // end ObmeVo.Insurance.Policy.XSet namespace
#pragma warning restore
