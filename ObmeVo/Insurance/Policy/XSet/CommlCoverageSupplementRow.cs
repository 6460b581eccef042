/*
 * Holds supplementary coverage settings for one row as nullable XSetRow data members. Retention,
 * coinsurance, retro dates, rates and blanket limits are kept as independent fields.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
	[DataContract]
	public class CommlCoverageSupplementRow : XSetRow
	{
		[DataMember]
		public Nullable<int> RefXSETID { get; set; }

		[DataMember]
		public Nullable<int> LinkInd { get; set; }

		[DataMember]
		public Nullable<int> BlanketNo { get; set; }

		[DataMember]
		public String CovSubCd { get; set; }

		[DataMember]
		public Nullable<DateTime> CurRetroDt { get; set; }

		[DataMember]
		public String SelfInsRetentionTcd { get; set; }

		/// <summary>
		/// An int paired with SelfInsRetentionTcd; nothing here decides what unit the value uses
		/// under each type code.
		/// </summary>
		[DataMember]
		public Nullable<int> SelfInsRetentionVal { get; set; }

		[DataMember]
		public String FootNoteInd { get; set; }

		[DataMember]
		public Nullable<decimal> CoInsPct { get; set; }

		[DataMember]
		public Nullable<DateTime> ProposedRetroDt { get; set; }

		/// <summary>
		/// RtgFac is an int while PremOpRt and ProdRt are decimal, so only this factor is limited
		/// to whole numbers.
		/// </summary>
		[DataMember]
		public Nullable<int> RtgFac { get; set; }

		[DataMember]
		public String RptPeriodCd { get; set; }

		[DataMember]
		public String SubjectOptionsTitleCd { get; set; }

		[DataMember]
		public Nullable<decimal> PremOpRt { get; set; }

		[DataMember]
		public Nullable<decimal> ProdRt { get; set; }

		[DataMember]
		public String BlanketLimitationInd { get; set; }

		[DataMember]
		public Nullable<decimal> BlanketLimitationPct { get; set; }

	}
}
