/*
 * Holds account-level figures for one row as XSetRow data members. It declares LinkInd but neither
 * RefXSETID nor ParentXSETID, and it performs no checks.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
	[DataContract]
	public class CommlAccountsInfoRow : XSetRow
	{
		[DataMember]
		public Nullable<int> LinkInd { get; set; }

		[DataMember]
		public Nullable<decimal> AnnSalesAmt { get; set; }

		[DataMember]
		public Nullable<decimal> TotalPayrollAmt { get; set; }

		[DataMember]
		public String CovToWallCd { get; set; }

		[DataMember]
		public String OffPremisesExposureInd { get; set; }

		[DataMember]
		public String DoorLockTcd { get; set; }

		[DataMember]
		public String BANDMCarrierName { get; set; }

		/// <summary>
		/// Whether 15 percent is stored as 15 or as 0.15 is not decided here.
		/// </summary>
		[DataMember]
		public Nullable<decimal> InstallationPct { get; set; }

		[DataMember]
		public Nullable<DateTime> ExpDt { get; set; }
	}
}
