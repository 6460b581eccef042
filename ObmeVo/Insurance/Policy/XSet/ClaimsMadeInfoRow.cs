/*
 * Carries claims-made settings for one row as nullable data members on XSetRow. The current and
 * proposed dates sit side by side, and nothing here compares them.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
	[DataContract]
	public class ClaimsMadeInfoRow : XSetRow
	{
		[DataMember]
		public Nullable<int> ParentXSETID { get; set; }

		[DataMember]
		public Nullable<int> LinkInd { get; set; }

		[DataMember]
		public String UnLimitedPACInd { get; set; }

		[DataMember]
		public Nullable<DateTime> CurRetroDt { get; set; }

		[DataMember]
		public Nullable<DateTime> ProposedRetroDt { get; set; }

		[DataMember]
		public Nullable<DateTime> UninterruptedCMCEDt { get; set; }

		/// <summary>
		/// This class fixes neither the unit of the period nor the scale of DiscoveryPct, for
		/// example whether it is 10 or 0.10.
		/// </summary>
		[DataMember]
		public Nullable<int> DiscoveryPeriod { get; set; }

		[DataMember]
		public Nullable<decimal> DiscoveryPct { get; set; }

		[DataMember]
		public Nullable<decimal> DiscoveryPremAmt { get; set; }

		[DataMember]
		public String RetroCovInd { get; set; }

		[DataMember]
		public String ClaimsMadeInd { get; set; }

		[DataMember]
		public String KnownAccExcludedInd { get; set; }
	}
}
