/*
 * Carries one row of claim occurrence data on top of XSetRow, with no logic of its own.
 * DataContractSerializer writes only the [DataMember] properties. None of them sets Name or Order,
 * so each element takes its property's exact name, and the elements follow the base type's members
 * in alphabetical order rather than declaration order. Numeric and date fields are Nullable, so
 * null means not supplied and stays distinct from zero.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
	[DataContract]
	public class ClaimOccuranceRow : XSetRow
	{
		[DataMember]
		public Nullable<int> RefXSETID { get; set; }

		[DataMember]
		public Nullable<int> LinkInd { get; set; }

		[DataMember]
		public String ClaimTcd { get; set; }

		[DataMember]
		public String AgencyClaimId { get; set; }

		[DataMember]
		public String CompanyClaimId { get; set; }

		[DataMember]
		public String PolicyRenewalInd { get; set; }

		[DataMember]
		public String ClaimStatusCd { get; set; }

		[DataMember]
		public String PrevioslyRptInd { get; set; }

		[DataMember]
		public Nullable<DateTime> RptDt { get; set; }

		[DataMember]
		public String RptNo { get; set; }

		[DataMember]
		public Nullable<DateTime> LossDt { get; set; }

		/// <summary>
		/// The time is held apart from the date: LossTime is free String text, and nothing here
		/// reconciles it with any time part carried inside LossDt.
		/// </summary>
		[DataMember]
		public String LossTime { get; set; }

		[DataMember]
		public String LossSummaryDesc { get; set; }

		[DataMember]
		public String IncidentDesc { get; set; }

		[DataMember]
		public String DamageDesc { get; set; }

		[DataMember]
		public String ResponsibleDept { get; set; }

		[DataMember]
		public String WhereOccuredDesc { get; set; }

		[DataMember]
		public String LocCd { get; set; }

		[DataMember]
		public Nullable<int> LocNo { get; set; }

		[DataMember]
		public String AddClaimsInd { get; set; }

		[DataMember]
		public String CatastropheCd { get; set; }

		[DataMember]
		public String ViolationsCitationsInd { get; set; }

		/// <summary>
		/// Held as decimal, so amounts stay exact in base ten, and a null amount is a separate
		/// state from 0.
		/// </summary>
		[DataMember]
		public Nullable<decimal> ProbableIncurredAmt { get; set; }

		[DataMember]
		public String AdjusterNo { get; set; }

		[DataMember]
		public Nullable<DateTime> AdjusterAssignedDt { get; set; }

		[DataMember]
		public Nullable<DateTime> RetroDt { get; set; }

		[DataMember]
		public Nullable<decimal> ReservedAmt { get; set; }

		[DataMember]
		public String SiteLocCd { get; set; }

		[DataMember]
		public String ReportedBy { get; set; }

		[DataMember]
		public String ReportedTo { get; set; }

		[DataMember]
		public String FICONo { get; set; }

		[DataMember]
		public String LossCauseCd { get; set; }

		[DataMember]
		public String AuthorityContacted { get; set; }
	}
}
