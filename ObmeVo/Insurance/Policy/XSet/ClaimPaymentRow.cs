/*
 * Describes one claim payment row as serializable XSetRow data: dates, identifiers and a decimal
 * amount, each nullable, with no validation or computation.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
	[DataContract]
	public class ClaimPaymentRow : XSetRow
	{
		[DataMember]
		public Nullable<int> RefXSETID { get; set; }

		[DataMember]
		public Nullable<int> LinkInd { get; set; }

		[DataMember]
		public Nullable<DateTime> IssuedDt { get; set; }

		[DataMember]
		public String DraftNo { get; set; }

		[DataMember]
		public String AcctNo { get; set; }

		/// <summary>
		/// Kept as decimal so amounts stay exact; null and 0 are distinct states.
		/// </summary>
		[DataMember]
		public Nullable<decimal> Amt { get; set; }

		[DataMember]
		public String PaidBy { get; set; }

		[DataMember]
		public String PaidTo { get; set; }

		[DataMember]
		public String MethodPymtCd { get; set; }

		[DataMember]
		public String LOBCd { get; set; }
	}
}
