/*
 * Carries one driver row of dates, factors, a class code, indicators and numbers as nullable
 * XSetRow data members. It holds both RefXSETID and PKGRefXSETID, with no check between them.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
	[DataContract]
	public class CommlDriverInfoRow : XSetRow
	{
		[DataMember]
		public Nullable<int> RefXSETID { get; set; }

		[DataMember]
		public Nullable<int> LinkInd { get; set; }

		[DataMember]
		public Nullable<int> PKGRefXSETID { get; set; }

		[DataMember]
		public Nullable<DateTime> HiredDt { get; set; }

		[DataMember]
		public Nullable<int> SurchargeFac { get; set; }

		[DataMember]
		public Nullable<int> CommlExperience { get; set; }

		[DataMember]
		public String DriveOtherCarInd { get; set; }

		[DataMember]
		public String WidenedPIPAppliesInd { get; set; }

		[DataMember]
		public String ExcludedInd { get; set; }

		[DataMember]
		public String ClsCd { get; set; }

		/// <summary>
		/// Agency and company driver numbers are ints while FixedId is a string, and none of them
		/// is checked for uniqueness here.
		/// </summary>
		[DataMember]
		public Nullable<int> AgencyDrvNo { get; set; }

		[DataMember]
		public Nullable<int> CompanyDrvNo { get; set; }

		[DataMember]
		public String FixedId { get; set; }

		[DataMember]
		public String IntlDrvLic { get; set; }

		[DataMember]
		public Nullable<int> VehPrincipalDrv { get; set; }

		[DataMember]
		public Nullable<int> TerminalNo { get; set; }

		/// <summary>
		/// Whole numbers only, and no 0 to 100 bound is enforced.
		/// </summary>
		[DataMember]
		public Nullable<int> UsePct { get; set; }
	}
}
