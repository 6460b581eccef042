/*
 * Holds one row of claim party data as an XSetRow data contract with no logic. Every property is a
 * [DataMember], and value types are wrapped in Nullable so that an absent value serializes as nil
 * rather than as 0 or a default date. Indicator fields such as FatalInd are plain strings, so the
 * class accepts any text and leaves interpretation to its readers.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
	[DataContract]
	public class ClaimPartyInfoRow : XSetRow
	{
		[DataMember]
		public Nullable<int> RefXSETID { get; set; }

		[DataMember]
		public Nullable<int> LinkInd { get; set; }

		[DataMember]
		public String ClaimsPartyRoleCd { get; set; }

		[DataMember]
		public String ClaimsPartyLocCd { get; set; }

		[DataMember]
		public String PartyTitle { get; set; }

		[DataMember]
		public String RelationToInsCd { get; set; }

		[DataMember]
		public String UsePurpose { get; set; }

		[DataMember]
		public String PermissionInd { get; set; }

		[DataMember]
		public String OperatorAtFaultInd { get; set; }

		/// <summary>
		/// No range is enforced, so negative or very large ages pass through unchanged.
		/// </summary>
		[DataMember]
		public Nullable<int> Age { get; set; }

		[DataMember]
		public String InjuryDesc { get; set; }

		[DataMember]
		public String FatalInd { get; set; }

		[DataMember]
		public String WhereTakenDesc { get; set; }

		[DataMember]
		public String ActivityDesc { get; set; }

		[DataMember]
		public String ContactLoc { get; set; }

		[DataMember]
		public String ContactPeriod { get; set; }

		[DataMember]
		public String InitialTreatmentCd { get; set; }

		[DataMember]
		public Nullable<DateTime> PreparedDt { get; set; }

		[DataMember]
		public String ContactInsInd { get; set; }

		[DataMember]
		public Nullable<decimal> TotalPaidAmt { get; set; }

		[DataMember]
		public String PedestrianInd { get; set; }

		[DataMember]
		public String InsVehInd { get; set; }

		[DataMember]
		public String OtherVehInd { get; set; }

		[DataMember]
		public String OtherDesc { get; set; }
	}
}
