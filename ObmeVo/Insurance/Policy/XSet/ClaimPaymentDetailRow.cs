/*
 * A minimal XSetRow data contract that pairs a CovCd string with a nullable decimal Amt, under a
 * ParentXSETID and a LinkInd.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
	[DataContract]
	public class ClaimPaymentDetailRow : XSetRow
	{
		[DataMember]
		public Nullable<int> ParentXSETID { get; set; }

		[DataMember]
		public Nullable<int> LinkInd { get; set; }

		[DataMember]
		public String CovCd { get; set; }

		[DataMember]
		public Nullable<decimal> Amt { get; set; }
	}
}
