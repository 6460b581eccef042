/*
 * Gathers policy-wide commercial auto answers for one row as XSetRow data members with no
 * behavior. Like CommlAccountsInfoRow, it has LinkInd but neither RefXSETID nor ParentXSETID. Most
 * answers are indicator strings, so any text passes unchecked. Counts, percentages and exposure
 * amounts are independent nullable fields.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
	[DataContract]
	public class CommlAutoPolicyInfoRow : XSetRow
	{
		[DataMember]
		public Nullable<int> LinkInd { get; set; }

		[DataMember]
		public String CompensationPTInd { get; set; }

		[DataMember]
		public String ContingentCovFOBInd { get; set; }

		[DataMember]
		public String DrvPhysicalsInd { get; set; }

		[DataMember]
		public String DrvRecruitingMethodInd { get; set; }

		[DataMember]
		public String DrvTestingInd { get; set; }

		[DataMember]
		public String DrvTrainingCd { get; set; }

		[DataMember]
		public String HaulForOthersInd { get; set; }

		[DataMember]
		public String HireEquipmentInd { get; set; }

		[DataMember]
		public String InsuringAgreementInd { get; set; }

		[DataMember]
		public String LeasedWithOperatorInd { get; set; }

		[DataMember]
		public String LeaseVehToOthersInd { get; set; }

		/// <summary>
		/// The percentage scale, such as 25 versus 0.25, is left to producers and readers, and
		/// nothing bounds it to 0 to 100.
		/// </summary>
		[DataMember]
		public Nullable<decimal> LeasedPct { get; set; }

		/// <summary>
		/// These are three separate maximum exposure amounts. The class does not require the
		/// all-vehicle figure to cover the per-vehicle or per-location ones.
		/// </summary>
		[DataMember]
		public Nullable<decimal> MaxExposureAllVehAmt { get; set; }

		[DataMember]
		public Nullable<decimal> MaxExposureLocAmt { get; set; }

		[DataMember]
		public Nullable<decimal> MaxExposureVehAmt { get; set; }

		[DataMember]
		public String MVRVerificationInd { get; set; }

		/// <summary>
		/// The four vehicle counts are independent; nothing enforces, for instance, that
		/// NumVehCovered is at most NumVehInFleet.
		/// </summary>
		[DataMember]
		public Nullable<int> NumVehOwned { get; set; }

		[DataMember]
		public Nullable<int> NumVehInFleet { get; set; }

		[DataMember]
		public Nullable<int> NumVehPDDisc { get; set; }

		[DataMember]
		public Nullable<int> NumVehCovered { get; set; }

		[DataMember]
		public String OthersUnderPermitInd { get; set; }

		[DataMember]
		public Nullable<decimal> BelongToOthersPct { get; set; }

		[DataMember]
		public Nullable<decimal> AnnGrsSalesFOBPct { get; set; }

		[DataMember]
		public String PrimaryRtgJurisdiction { get; set; }

		[DataMember]
		public String RadiusExceededInd { get; set; }

		[DataMember]
		public String TargetCommoditiesInd { get; set; }

		[DataMember]
		public String CarrierTcd { get; set; }

		[DataMember]
		public String ShipperTcd { get; set; }

		[DataMember]
		public String VehMaintInd { get; set; }

		[DataMember]
		public String PrimaryRJCd { get; set; }

		[DataMember]
		public String CovForCAInd { get; set; }

		/// <summary>
		/// Each country indicator is its own string, so any combination of the three may be set or
		/// left null.
		/// </summary>
		[DataMember]
		public String CovForMXInd { get; set; }

		[DataMember]
		public String CovForUSInd { get; set; }

		[DataMember]
		public String DestinationPoint { get; set; }

		[DataMember]
		public String DeparturePoint { get; set; }

		[DataMember]
		public String GarageDesc { get; set; }
	}
}
