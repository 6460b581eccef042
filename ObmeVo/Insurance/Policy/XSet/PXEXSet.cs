/*
 * Defines serializable row types, each deriving from XSetRow and carrying one record's columns as
 * nullable properties, plus a generic XSetTable<T> that holds such rows in a private list behind
 * the IList<T> interface. A table gets an XSetData object and a NodeID through XSetTableBase, and
 * both must be in place before rows are added. Add is the only path that gives a row an id: a row
 * whose XSetID is 0 gets NodeID * 100000 plus the next value from XSetData.GetNewId(). Every
 * member is marked [DataMember], so DataContractSerializer reads and writes the rows and tables by
 * member name.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.ServiceModel;
using System.Runtime.Serialization;
using System.Security;


namespace ObmeVo.Insurance.Policy.XSet
{
#region XSetCommercial
	/// <summary>
	/// Row of watercraft columns. It holds unit, equipment, hull, propulsion, fuel, navigation and
	/// lay-up codes, plus purchase and value amounts and two boat numbers.
	/// </summary>
	[DataContract]
	public class WaterCraftRow : XSetRow
	{
		#region MEMBERS
		/// <summary>
		/// Every member in these row types is either a nullable value or a string, so null marks a
		/// column with no value. With default DataMember settings, a null is still written as an
		/// explicit nil element under the property name.
		/// </summary>
		[DataMember]
		public Int32? RefXSETID { get; set; }
		[DataMember]
		public Int32? LinkInd { get; set; }
		[DataMember]
		public Int32? PKGRefXSETID { get; set; }
		[DataMember]
		public Int32? CompanyBoatNo { get; set; }
		[DataMember]
		public String WaterUnitTcd { get; set; }
		[DataMember]
		public String EquipmentTcd { get; set; }
		[DataMember]
		public Int32? NumUnits { get; set; }
		[DataMember]
		public Decimal? CostNewAmt { get; set; }
		[DataMember]
		public Decimal? PurchasePriceAmt { get; set; }
		[DataMember]
		public DateTime? PurchaseDt { get; set; }
		[DataMember]
		public Decimal? PresentValAmt { get; set; }
		[DataMember]
		public Decimal? Length { get; set; }
		[DataMember]
		public Int32? Speed { get; set; }
		[DataMember]
		public String WatersNavigatedCd { get; set; }
		[DataMember]
		public Decimal? HorsePower { get; set; }
		[DataMember]
		public String HullDesignTcd { get; set; }
		[DataMember]
		public String HullMaterialTcd { get; set; }
		[DataMember]
		public String NameBoat { get; set; }
		[DataMember]
		public Int32? NumOperatorsUnder21Yrs { get; set; }
		[DataMember]
		public String NavigateBegin { get; set; }
		[DataMember]
		public String NavigateEnd { get; set; }
		[DataMember]
		public Int32? LayUpDuration { get; set; }
		[DataMember]
		public String LayUpTcd { get; set; }
		[DataMember]
		public Int32? NumBeds { get; set; }
		[DataMember]
		public String FuelTankCd { get; set; }
		[DataMember]
		public String PropulsionTcd { get; set; }
		[DataMember]
		public String FuelTcd { get; set; }
		[DataMember]
		public Decimal? WeightCapacity { get; set; }
		[DataMember]
		public String WeightCapacityUnitCd { get; set; }
		[DataMember]
		public Int32? NumTrailerAxels { get; set; }
		[DataMember]
		public String OtherPowerType { get; set; }
		[DataMember]
		public String OtherHullType { get; set; }
		[DataMember]
		public Int32? AgencyBoatNo { get; set; }
		[DataMember]
		public String FixedId { get; set; }
		[DataMember]
		public Int32? PrevLocNo { get; set; }
		[DataMember]
		public String TerritoryCd { get; set; }
		[DataMember]
		public String WaterSkiInd { get; set; }
		#endregion
	};

	/// <summary>
	/// Row type with no reference-id column, unlike WaterCraftRow. It holds only the link indicator
	/// and the applicant and coverage fields that follow.
	/// </summary>
	[DataContract]
	public class WorkCompAssignedRiskRow : XSetRow
	{
		#region MEMBERS
		[DataMember]
		public Int32? LinkInd { get; set; }
		[DataMember]
		public String ApplicantStatementDesc { get; set; }
		[DataMember]
		public String MaxPayrollStateCd { get; set; }
		[DataMember]
		public Int32? NumInsurersDeclined { get; set; }
		[DataMember]
		public String PreviousCovCd { get; set; }
		[DataMember]
		public String IncludesNonNCCIStatesInd { get; set; }
		[DataMember]
		public DateTime? SignatureDt { get; set; }
		#endregion
	}
	
	/// <summary>
	/// The reference column here is spelled RefXSetID, not RefXSETID as in WaterCraftRow. Because
	/// DataMember uses the property name, the two serialize under different element names and
	/// cannot be swapped without breaking existing data.
	/// </summary>
	[DataContract]
	public class WorkCompIndividualsRow : XSetRow
	{
		#region MEMBERS
		[DataMember]
		public Int32? RefXSetID { get; set; }
		[DataMember]
		public Int32? LinkInd { get; set; }
		[DataMember]
		public DateTime? BirthDt { get; set; }
		[DataMember]
		public String DutiesDesc { get; set; }
		[DataMember]
		public Decimal? EstmARAmt { get; set; }
		[DataMember]
		public String IncludedExcludedCd { get; set; }
		[DataMember]
		public Decimal? OwnershipPct { get; set; }
		[DataMember]
		public String RtgClsCd { get; set; }
		[DataMember]
		public String StateCd { get; set; }
		[DataMember]
		public String TitleRelationshipCd { get; set; }
		[DataMember]
		public Int32? SeqNo { get; set; }
		[DataMember]
		public String IndividualTCd { get; set; }
		#endregion
	};
	
	/// <summary>
	/// Smallest row type in the file: reference id, link indicator, an NAICS code and an employee
	/// count.
	/// </summary>
	[DataContract]
	public class WorkCompLocInfoRow : XSetRow
	{
		#region MEMBERS
		[DataMember]
		public Int32? RefXSETID { get; set; }
		[DataMember]
		public Int32? LinkInd { get; set; }
		[DataMember]
		public String NAICSCd { get; set; }
		[DataMember]
		public Int32? NumEmp { get; set; }
		#endregion
	};
	
	/// <summary>
	/// Row with no reference-id column. It holds prior policy term dates, claim counts and paid,
	/// reserve and incurred totals as separate nullable amounts. No total is computed from the
	/// others here.
	/// </summary>
	[DataContract]
	public class WorkCompLossOrPriorPolicyRow : XSetRow
	{
		#region MEMBERS
		[DataMember]
		public Int32? LinkInd { get; set; }
		[DataMember]
		public Decimal? AnnAmt { get; set; }
		[DataMember]
		public Decimal? CompanyDFac { get; set; }
		[DataMember]
		public DateTime? EffDt { get; set; }
		[DataMember]
		public DateTime? ExpDt { get; set; }
		[DataMember]
		public String InsurerName { get; set; }
		[DataMember]
		public String MultiStateInd { get; set; }
		[DataMember]
		public String NAICCd { get; set; }
		[DataMember]
		public Int32? NumClaims { get; set; }
		[DataMember]
		public Int32? NumClaimsPaid { get; set; }
		[DataMember]
		public Int32? NumMedicalClaimsPaid { get; set; }
		[DataMember]
		public Decimal? PaidTotalAmt { get; set; }
		[DataMember]
		public String PolicyNo { get; set; }
		[DataMember]
		public String PremTcd { get; set; }
		[DataMember]
		public Decimal? ReserveTotalAmt { get; set; }
		[DataMember]
		public Int32? ScheduledRtFac { get; set; }
		[DataMember]
		public Decimal? TotalIncurredAmt { get; set; }
		[DataMember]
		public Decimal? TotalIndemnityPaidAmt { get; set; }
		[DataMember]
		public Decimal? TotalMedicalPaidAmt { get; set; }
		[DataMember]
		public DateTime? ValuationDt { get; set; }
		[DataMember]
		public String LossRAInd { get; set; }
		[DataMember]
		public Int32? ExperienceModFac { get; set; }
		#endregion
	};
	
	/// <summary>
	/// Row of incident details: dates, free-text descriptions, string indicators and reporter
	/// contact fields. IncidentTime is kept as an Int32? rather than folded into IncidentDt.
	/// </summary>
	[DataContract]
	public class WorkCompLossRow : XSetRow
	{
		#region MEMBERS
		[DataMember]
		public Int32? RefXSETID { get; set; }
		[DataMember]
		public Int32? LinkInd { get; set; }
		[DataMember]
		public DateTime? IncidentDt { get; set; }
		[DataMember]
		public Int32? IncidentTime { get; set; }
		[DataMember]
		public DateTime? LastWokDt { get; set; }
		[DataMember]
		public DateTime? EmployerNotifiedDt { get; set; }
		[DataMember]
		public DateTime? DisabilityStartDt { get; set; }
		[DataMember]
		public String InjuryDesc { get; set; }
		[DataMember]
		public String PartAffected { get; set; }
		[DataMember]
		public String OnPremisesInd { get; set; }
		[DataMember]
		public String MatlHandledDesc { get; set; }
		[DataMember]
		public String ActivityDesc { get; set; }
		[DataMember]
		public String ProcessDesc { get; set; }
		[DataMember]
		public String IncidentDesc { get; set; }
		[DataMember]
		public DateTime? EstmReturnedDt { get; set; }
		[DataMember]
		public DateTime? ReturnedDt { get; set; }
		[DataMember]
		public DateTime? DemiseDt { get; set; }
		[DataMember]
		public String SafetyInd { get; set; }
		[DataMember]
		public String SafetyUseInd { get; set; }
		[DataMember]
		public String CompensableInd { get; set; }
		[DataMember]
		public String InjuryCauseCd { get; set; }
		[DataMember]
		public String InjuredDeathInd { get; set; }
		[DataMember]
		public String ReportedBy { get; set; }
		[DataMember]
		public String WorkTelNo { get; set; }
		[DataMember]
		public String Position { get; set; }
		[DataMember]
		public DateTime? SignedDt { get; set; }
		[DataMember]
		public DateTime? AdminNotifiedDt { get; set; }
		#endregion
	}
	
	/// <summary>
	/// Row of rating-class columns with amounts, employee counts and class codes. Rate and the
	/// remuneration amounts are stored as given; nothing here multiplies them.
	/// </summary>
	[DataContract]
	public class WorkCompRateClassRow : XSetRow
	{
		#region MEMBERS
		[DataMember]
		public Int32? RefXSETID { get; set; }
		[DataMember]
		public Int32? LinkInd { get; set; }
		[DataMember]
		public Decimal? ActualRemunerationAmt { get; set; }
		[DataMember]
		public Decimal? CurTermAmt { get; set; }
		[DataMember]
		public Int32? Exposure { get; set; }
		[DataMember]
		public String IfAnyRtgBasisInd { get; set; }
		[DataMember]
		public Int32? NumEmp { get; set; }
		[DataMember]
		public Int32? NumEmpFullTime { get; set; }
		[DataMember]
		public Int32? NumEmpPartTime { get; set; }
		[DataMember]
		public String PremBasisCd { get; set; }
		[DataMember]
		public Decimal? Rate { get; set; }
		[DataMember]
		public String RtgClsCd { get; set; }
		[DataMember]
		public String RtgClsDesc { get; set; }
		[DataMember]
		public String RtgClsDescCd { get; set; }
		[DataMember]
		public String InsNameNo { get; set; }
		[DataMember]
		public String FixedId { get; set; }
		[DataMember]
		public Decimal? EstRemunerationAmt { get; set; }
		#endregion
	};

	/// <summary>
	/// Its reference column uses the RefXSetID spelling, like WorkCompIndividualsRow, so the
	/// serialized element name differs from the RefXSETID rows.
	/// </summary>
	[DataContract]
	public class WorkCompRateStateRow : XSetRow
	{
		#region MEMBERS
		[DataMember]
		public Int32? RefXSetID { get; set; }
		[DataMember]
		public Int32? LinkInd { get; set; }
		[DataMember]
		public DateTime? AnniversaryRtgDt { get; set; }
		[DataMember]
		public Decimal? DepositAmt { get; set; }
		[DataMember]
		public String GoverningClsCd { get; set; }
		[DataMember]
		public Int32? LenRetroRtgPlan { get; set; }
		[DataMember]
		public String NAICCd { get; set; }
		[DataMember]
		public Decimal? NCCIIDNo { get; set; }
		[DataMember]
		public String ParticipatingPlanDescCd { get; set; }
		[DataMember]
		public String ParticipatingPlanInd { get; set; }
		[DataMember]
		public String RetroRtgPlanCd { get; set; }
		[DataMember]
		public String SafetyGrpInd { get; set; }
		[DataMember]
		public String StateCd { get; set; }
		[DataMember]
		public Decimal? TotalPayrollAmt { get; set; }
		[DataMember]
		public String RatingBureauId { get; set; }
		[DataMember]
		public String EmployerId { get; set; }
		[DataMember]
		public Decimal? EstAnnPremAmt { get; set; }
		[DataMember]
		public Decimal? EstTotalAnnPremAmt { get; set; }
		[DataMember]
		public Int32? CoinsLimit { get; set; }
		#endregion
	};
	
	/// <summary>
	/// Row of mostly string indicator columns plus a few free-text fields, with no reference-id
	/// column. EstmAnnRevenue is an Int32?, unlike the Decimal? amounts in the other rows.
	/// </summary>
	[DataContract]
	public class WorkCompUniqueElementRow : XSetRow
	{
		#region MEMBERS
		[DataMember]
		public Int32? LinkInd { get; set; }
		[DataMember]
		public String TaxLiensBankruptcyInd { get; set; }
		[DataMember]
		public Int32? EstmAnnRevenue { get; set; }
		[DataMember]
		public String WorkFromHomeInd { get; set; }
		[DataMember]
		public String LeaseEmpInd { get; set; }
		[DataMember]
		public String LaborInterchangeInd { get; set; }
		[DataMember]
		public String HazardousMaterialInd { get; set; }
		[DataMember]
		public String EmpHealthPlanInd { get; set; }
		[DataMember]
		public String DeclinedCancInd { get; set; }
		[DataMember]
		public String PreEPInd { get; set; }
		[DataMember]
		public String SponsoredAthleticsInd { get; set; }
		[DataMember]
		public String EmpTravelInd { get; set; }
		[DataMember]
		public String HandicappedEmpInd { get; set; }
		[DataMember]
		public String VolunteerDLInd { get; set; }
		[DataMember]
		public String PartTimeSeasonalInd { get; set; }
		[DataMember]
		public String EmpOver60Ind { get; set; }
		[DataMember]
		public String Under16orOver50Ind { get; set; }
		[DataMember]
		public String GrpTransportationInd { get; set; }
		[DataMember]
		public String SafetyProgramInd { get; set; }
		[DataMember]
		public String WorkDoneWithoutCertInd { get; set; }
		[DataMember]
		public String SubContractorsUsedInd { get; set; }
		[DataMember]
		public String OtherBusinessTypesInd { get; set; }
		[DataMember]
		public String BargeVesselDockInd { get; set; }
		[DataMember]
		public String UndergroundOrAbove15Ind { get; set; }
		[DataMember]
		public String AircraftWCEInd { get; set; }
		[DataMember]
		public String MaxPayrollStateCd { get; set; }
		[DataMember]
		public String PreviousCovCd { get; set; }
		[DataMember]
		public Int32? NumInsCo { get; set; }
		[DataMember]
		public String NonNCCIStatesInd { get; set; }
		[DataMember]
		public String ExpRateRiskInd { get; set; }
		[DataMember]
		public String ParticipatingInd { get; set; }
		[DataMember]
		public String PredecessorCompanies { get; set; }
		[DataMember]
		public String OwnershipInterest { get; set; }
		[DataMember]
		public String OwnOtherBusInd { get; set; }
		[DataMember]
		public String OwnMajorityIntInd { get; set; }
		[DataMember]
		public String RelatedBusinesses { get; set; }
		[DataMember]
		public String RelatedInsurance { get; set; }
		[DataMember]
		public String NoExpModFacReason { get; set; }
		[DataMember]
		public String PEOLeaseCoInd { get; set; }
		#endregion
	};
	
	/// <summary>
	/// Non-generic base that lets code reach a table's XSetData and NodeID without knowing its row
	/// type T.
	/// </summary>
	[DataContract]
	public class XSetTableBase
	{
		#region MEMBERS
		/// <summary>
		/// Public field, not a property, that Add reads when it has to generate an id. If it is
		/// null when a row with XSetID 0 is added, Add throws NullReferenceException before the row
		/// is stored.
		/// </summary>
		[DataMember]
		public XSetData XSetData;
		/// <summary>
		/// High part of every id this table generates. The value is multiplied by 100000 in Add, so
		/// NodeID must stay at or below 21474 for the product to fit in Int32.
		/// </summary>
		[DataMember]
		public Int32 NodeID { get; set; }
		#endregion
	};

	/// <summary>
	/// List of rows of one XSetRow type. Every IList&lt;T&gt; member passes straight through to the
	/// private list; Add is the only one that adds logic.
	/// </summary>
	[DataContract]
	public class XSetTable<T> : XSetTableBase, IList<T> where T : XSetRow
	{
		#region MEMBERS
		/// <summary>
		/// Private, yet still serialized, because DataContractSerializer includes non-public
		/// members marked [DataMember].
		/// </summary>
		[DataMember]
		private List<T> rows = new List<T>();
		#endregion

		#region IList<T> Members

		public int IndexOf(T item)
		{
			return rows.IndexOf(item);
		}

		/// <summary>
		/// Unlike Add, Insert stores the row exactly as given. A row with XSetID 0 keeps 0.
		/// </summary>
		public void Insert(int index, T item)
		{
			rows.Insert(index, item);
		}

		public void RemoveAt(int index)
		{
			rows.RemoveAt(index);
		}

		/// <summary>
		/// The setter replaces a row in place and, like Insert, assigns no XSetID. An index outside
		/// 0..Count-1 throws ArgumentOutOfRangeException from List&lt;T&gt;.
		/// </summary>
		public T this[int index]
		{
			get
			{
				return rows[index];
			}
			set
			{
				rows[index] = value;
			}
		}

		#endregion

		#region ICollection<T> Members

		/// <summary>
		/// A null item throws NullReferenceException when its XSetID is read, so Add accepts only
		/// non-null rows.
		/// </summary>
		public void Add(T item)
		{
			// Only a row with XSetID 0 gets a new id. A row that already has a non-zero id keeps
			// it, so adding the same row twice stores it twice with the same id.
			if (item.XSetID == 0)
			{
				// Example: NodeID 3 and GetNewId() returning 42 give 300042. The result stays
				// inside that node's block of 100000 only while GetNewId() returns values below
				// 100000; the value 100000 itself would give 400000, the first id of node 4's
				// block.
				Int32 id = (NodeID * 100000) + this.XSetData.GetNewId();
				item.XSetID = id;
			}
			// The row is appended even when no new id was generated. Nothing here checks existing
			// rows for a matching XSetID.
			rows.Add(item);
		}

		/// <summary>
		/// Clears only this table's list. Nothing is passed back to XSetData, so the ids of removed
		/// rows are not reused by this code.
		/// </summary>
		public void Clear()
		{
			rows.Clear();
		}

		public bool Contains(T item)
		{
			return rows.Contains(item);
		}

		public void CopyTo(T[] array, int arrayIndex)
		{
			rows.CopyTo(array, arrayIndex);
		}

		public int Count
		{
			get
			{
				return rows.Count;
			}
		}

		/// <summary>
		/// Always false: every member of the list can be changed, including indexed replacement.
		/// </summary>
		public bool IsReadOnly
		{
			get
			{
				return false;
			}
		}

		/// <summary>
		/// Removal goes through List&lt;T&gt;.Remove, which matches by Equals and removes only the
		/// first match. It returns false when the row is absent.
		/// </summary>
		public bool Remove(T item)
		{
			return rows.Remove(item);
		}

		#endregion

		#region IEnumerable<T> Members

		/// <summary>
		/// List&lt;T&gt;.Enumerator is a struct that implements IEnumerator&lt;T&gt;, so this cast
		/// always succeeds and boxes the enumerator. Changing the table while a foreach is running
		/// throws InvalidOperationException from the list.
		/// </summary>
		public IEnumerator<T> GetEnumerator()
		{
			return rows.GetEnumerator() as IEnumerator<T>;
		}

		#endregion

		#region IEnumerable Members

		/// <summary>
		/// Non-generic form for plain IEnumerable callers. It boxes the same list enumerator as the
		/// generic version.
		/// </summary>
		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
		{
			return rows.GetEnumerator() as System.Collections.IEnumerator;
		}

		#endregion

	};

	/// <summary>
	/// Row of vehicle, schooling, driving-distance and history columns, linked through ParentXSETID
	/// rather than a Ref-named column. It holds indicators as strings and distances and day counts
	/// as Int32?.
	/// </summary>
	[DataContract]
	public class YoungDriverRow : XSetRow
	{
		#region MEMBERS
		/// <summary>
		/// Third spelling of the link column in this file, next to RefXSETID and RefXSetID. Each
		/// spelling serializes under its own element name.
		/// </summary>
		[DataMember]
		public Int32? ParentXSETID { get; set; }
		[DataMember]
		public Int32? LinkInd { get; set; }
		[DataMember]
		public String Make { get; set; }
		[DataMember]
		public String Model { get; set; }
		[DataMember]
		public Int32? ModelYr { get; set; }
		[DataMember]
		public Int32? DrivingYrs { get; set; }
		[DataMember]
		public Int32? DrivingMonths { get; set; }
		[DataMember]
		public String OwnOrPurchaseInd { get; set; }
		[DataMember]
		public String ResdWithParentsInd { get; set; }
		[DataMember]
		public String AttendSchoolInd { get; set; }
		[DataMember]
		public String MaxGradeCompleted { get; set; }
		[DataMember]
		public String HighSchoolGradeAvg { get; set; }
		[DataMember]
		public String CollegeGradeAvg { get; set; }
		[DataMember]
		public String ExpelledEtcInd { get; set; }
		[DataMember]
		public String DrvTrainingCd { get; set; }
		[DataMember]
		public String ParentLimitationsInd { get; set; }
		[DataMember]
		public String AllowOthersInd { get; set; }
		[DataMember]
		public Int32? DistOWToSchool { get; set; }
		[DataMember]
		public Int32? DaysDrvPWToSchool { get; set; }
		[DataMember]
		public Int32? DistOWToWork { get; set; }
		[DataMember]
		public Int32? DaysDrvPWToWork { get; set; }
		[DataMember]
		public String ModifiedSEInd { get; set; }
		[DataMember]
		public String DeclinedCNRInd { get; set; }
		[DataMember]
		public String LicenseSRInd { get; set; }
		[DataMember]
		public String TicketReceivedInd { get; set; }
		[DataMember]
		public String InAccInd { get; set; }
		[DataMember]
		public String ArrestedDetainedInd { get; set; }
		[DataMember]
		public String SignatureInd { get; set; }
		[DataMember]
		public DateTime? SignedDt { get; set; }
		#endregion
	};
#endregion
}
