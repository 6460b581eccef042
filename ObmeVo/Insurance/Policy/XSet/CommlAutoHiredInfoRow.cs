/*
 * Carries hired-auto figures for one row as nullable XSetRow data members, with each Liab field
 * mirrored by a matching PD field.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
	[DataContract]
	public class CommlAutoHiredInfoRow : XSetRow
	{
		[DataMember]
		public Nullable<int> ParentXSETID { get; set; }

		[DataMember]
		public Nullable<int> LinkInd { get; set; }

		/// <summary>
		/// Cost, rate and minimum indicator are stored separately. The class never computes a cost
		/// from HiredLiabRt or checks one value against another.
		/// </summary>
		[DataMember]
		public Nullable<decimal> HiredLiabCostAmt { get; set; }

		[DataMember]
		public Nullable<decimal> HiredPDCostAmt { get; set; }

		[DataMember]
		public String HiredLiabClsCd { get; set; }

		[DataMember]
		public String HiredPDClsCd { get; set; }

		[DataMember]
		public String HiredLiabMinInd { get; set; }

		[DataMember]
		public String HiredPDMinInd { get; set; }

		[DataMember]
		public Nullable<decimal> HiredLiabRt { get; set; }

		[DataMember]
		public Nullable<decimal> HiredPDRt { get; set; }

		[DataMember]
		public Nullable<int> NumDays { get; set; }

		[DataMember]
		public Nullable<int> NumVeh { get; set; }

		[DataMember]
		public String IfAnyRtgBasisInd { get; set; }

		[DataMember]
		public String CovIsCd { get; set; }
	}
}
