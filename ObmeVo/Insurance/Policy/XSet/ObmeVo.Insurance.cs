/*
 * Defines serializable row types that derive from XSetRow and hold only auto-properties, with no
 * logic of their own. Callers or a DataContractSerializer fill and read them directly through
 * getters and setters. Each class carries DataContract and each property DataMember with no Name,
 * Order or IsRequired, so wire element names match the C# property names exactly, including case.
 * Members are written after any base-class members, in alphabetical order. Every property is a
 * string or a Nullable value type, so any field can be absent and comes back as null.
 */
namespace ObmeVo.Insurance.Policy.XSet {
    /// <summary>
    /// DataContract makes serialization opt-in: only members marked DataMember are written. No Name
    /// or Namespace is given, so the contract name is the class name and the XML namespace comes
    /// from the CLR namespace. Renaming or moving this class therefore changes the serialized shape
    /// that peers expect.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class CommlSubLocationRow : XSetRow {
        
        /// <summary>
        /// Nullable lets "not supplied" round-trip as null instead of collapsing to 0. A stored 0
        /// is a real value, distinct from an absent one.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> RefXSETID { get; set; }
        
        /// <summary>
        /// Unlike the other Ind members of this class, which are strings, this one is a nullable
        /// int. It is written as an integer element, and code comparing it to the text indicators
        /// must convert first.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> LinkInd { get; set; }
        
        /// <summary>
        /// Code values are kept as free text. The class restricts neither the allowed values nor
        /// their case.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string InterestCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string CompanyProdCd { get; set; }
        
        /// <summary>
        /// This expiry field is a nullable int and is written as a plain integer, while
        /// HDContractExpDt below is a real DateTime. Any date meaning of this integer is decided
        /// outside this class.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> ContractExpDt { get; set; }
        
        /// <summary>
        /// A nullable int holds whole percentages only, so 12.5 cannot be stored here. The setter
        /// accepts any int, including negatives or values above 100.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> InstallationSRWRPct { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PlaceCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string TerritoryCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string WindClsCd { get; set; }
        
        /// <summary>
        /// Counts are nullable ints, so null (unknown) and 0 (none) stay distinguishable after a
        /// round trip.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> NumUnitsOwnerOccupied { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string VacantUnoccupiedCd { get; set; }
        
        /// <summary>
        /// OccupiedPct, AreaOccupied and AreaUnoccupied are set independently. None of the setters
        /// derives or checks the others, so they can disagree.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> OccupiedPct { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> AreaOccupied { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> AreaUnoccupied { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string OccupancyDesc { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NatureBusinessCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string OperationsDesc { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> NumEmp { get; set; }
        
        /// <summary>
        /// Times are kept as text and not parsed. Ordinal string order differs from time order:
        /// "10:00" sorts before "9:00", so comparisons need parsing first.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string BusinessHrStartTime { get; set; }
        
        /// <summary>
        /// Nothing ties the close time to the start time. A close time earlier than the start is
        /// accepted as given.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string BusinessHrCloseTime { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> AvgNumEmp { get; set; }
        
        /// <summary>
        /// Indicators here are strings, not bools. Null means absent, and any other text, not only
        /// a yes/no pair, is accepted.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string CheckStampedInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DepositFreqCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NightDepositInd { get; set; }
        
        /// <summary>
        /// This amount is a nullable decimal and keeps cents. Most other amounts in this class are
        /// nullable ints, and an explicit cast such as (int)1234.56m truncates to 1234.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> AnnGrsRcptAmt { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PropertyDesc { get; set; }
        
        /// <summary>
        /// A whole-number amount: a fractional value must be rounded or truncated by the caller
        /// before it can be stored.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> MaxPropertyValAmt { get; set; }
        
        /// <summary>
        /// A coverage type code kept as unvalidated text.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string MoneyAndSecuritiesCovTcd { get; set; }
        
        /// <summary>
        /// The money and securities amounts below are separate nullable ints. No total is computed,
        /// and none is checked against another.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> MoneyAmt { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> SecuritiesOTPAmt { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> CheckAmt { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> PayrollAmt { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> MoneyOvernightAmt { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> SecuritiesInBankAmt { get; set; }
        
        /// <summary>
        /// A nullable int, so an absent limit deserializes to null rather than 0.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> MaxCashMessenger { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string AnyAreaLeasedInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ClsCd { get; set; }
        
        /// <summary>
        /// Kept as a string, so leading zeros survive: "007" and "7" remain distinct values.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RateNo { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RateGrp { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ByLawsAttachedInd { get; set; }
        
        /// <summary>
        /// A whole-number amount, written as an integer element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> AcctPayableAmt { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DoubleCDLInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string OtherDesc { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string HeatSrcPrimaryCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RiskLocCd { get; set; }
        
        /// <summary>
        /// Despite the name, this is free text, not a number or a percentage.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PartOccupied { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PrimaryPremInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RoofTankInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string OpenYardInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string UnderConstInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string BoilerOnPremisesInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string BoilerInsElsewhereInd { get; set; }
        
        /// <summary>
        /// A string. It stays null when the element is missing from the payload, because DataMember
        /// defaults to not required.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string BMCarrier { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> ServiceRetailPct { get; set; }
        
        /// <summary>
        /// A nullable DateTime written in the serializer's DateTime format, which includes the
        /// value's Kind. A Utc and a Local value for the same instant therefore produce different
        /// text.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.DateTime> HDContractExpDt { get; set; }
        
        /// <summary>
        /// The element name is TaxCD, while CommlVehSupplementRow uses TaxCd. Names are
        /// case-sensitive on the wire, so the two do not map to each other automatically.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string TaxCD { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string InsideCityLimInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string BldgDesc { get; set; }
        
        /// <summary>
        /// Unlike ContractExpDt above, this date is a real nullable DateTime.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.DateTime> BMLastInspectDt { get; set; }
    }
    
    /// <summary>
    /// A short row type that carries ParentXSETID and PKGRefXSETID rather than the RefXSETID used
    /// by CommlSubLocationRow.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class CommlUmbrellaWatercraftRow : XSetRow {
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> ParentXSETID { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> LinkInd { get; set; }
        
        /// <summary>
        /// An ID-named nullable int. The class only stores it and checks no link to any other row.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> PKGRefXSETID { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> WatercraftNo { get; set; }
        
        /// <summary>
        /// Length is a whole-number nullable int here, while CommlVehicleRow.Length is a nullable
        /// decimal that can hold fractions.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> WatercraftLen { get; set; }
        
        /// <summary>
        /// HorsePower is a nullable decimal here but a nullable int in CommlVehSupplementRow.
        /// Copying across needs an explicit cast, which truncates (150.7m becomes 150) and throws
        /// OverflowException above int.MaxValue.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> HorsePower { get; set; }
    }
    
    /// <summary>
    /// Declares LinkInd but no ParentXSETID, RefXSETID or PKGRefXSETID of its own.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class CommlVehicleFilingRow : XSetRow {
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> LinkInd { get; set; }
        
        /// <summary>
        /// The cargo and liability authority types are separate string codes, each paired with its
        /// own docket number below.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string AuthorityTypeCargoCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string AuthorityTypeLiabCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string BaseStateCd { get; set; }
        
        /// <summary>
        /// Docket numbers are nullable ints, so leading zeros in a docket text are lost. Input
        /// above 2,147,483,647 cannot be read into this property and makes deserialization fail.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> CargoDocketNo { get; set; }
        
        /// <summary>
        /// An indicator kept as text. The class sets no allowed values.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DOTRtgAppliesInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> LiabDocketNo { get; set; }
    }
    
    /// <summary>
    /// Holds vehicle counts split by ownership, lease type and radius, each stored separately.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class CommlVehicleFleetRow : XSetRow {
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> LinkInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> RefXSETID { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> PKGRefXSETID { get; set; }
        
        /// <summary>
        /// None of the count setters sums the others or compares them with NumVehOwned. For
        /// example, local 3 plus long-distance 4 may sit beside NumVehOwned 5 without complaint.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> NumVehOwned { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> NumVehIntermediateRadius { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> NumVehLocalRadius { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> NumVehLongDistRadius { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> NumVehLongTermLeased { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> NumVehNonOwned { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> NumVehTripLeased { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PropertyHauledDesc { get; set; }
        
        /// <summary>
        /// A whole-number nullable int. The class fixes no unit and no range.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> RadiusUse { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string TerritoryCd { get; set; }
        
        /// <summary>
        /// A vehicle type code kept as text. OtherVehDesc below is a separate free-text field, and
        /// nothing links the two.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string VehTcd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string OtherVehDesc { get; set; }
    }
    
    /// <summary>
    /// The widest row type in this set, mixing strings, nullable ints, nullable decimals and
    /// nullable DateTimes. Each is written under its exact property name.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class CommlVehicleRow : XSetRow {
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> ParentXSETID { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> LinkInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> PKGRefXSETID { get; set; }
        
        /// <summary>
        /// An identifier kept as a string, unlike the nullable int numbers that follow.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string FixedId { get; set; }
        
        /// <summary>
        /// CompanyVehNo and AgencyVehNo are independent nullable ints. Neither is derived from the
        /// other.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> CompanyVehNo { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> AgencyVehNo { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Make { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Model { get; set; }
        
        /// <summary>
        /// A nullable int, so no calendar range is enforced and any int value is accepted.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> ModelYr { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string VehBodyTcd { get; set; }
        
        /// <summary>
        /// The VIN is stored exactly as given, with no length, character-set or check-digit
        /// validation in this class.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string VIN { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RegStateCd { get; set; }
        
        /// <summary>
        /// CostNewAmt, StatedAmt and AlterationAmt are nullable decimals that keep fractions. None
        /// is computed from the others.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> CostNewAmt { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> StatedAmt { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RtgTerritoryCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NewVehInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string AlteredInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> AlterationAmt { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> Length { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string LicensePlateNo { get; set; }
        
        /// <summary>
        /// The effective and expiry dates are not checked against each other, so an effective date
        /// after the expiry date is accepted.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.DateTime> LicensePlateEffDt { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.DateTime> LicensePlateExpDt { get; set; }
        
        /// <summary>
        /// LocRefId and PrevLocRefId are separate nullable ints. Setting one does not update or
        /// move the other.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> LocRefId { get; set; }
        
        /// <summary>
        /// FullTermAmt and NetChangeAmt are both stored, not derived. The class does not compute
        /// either from the other.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> FullTermAmt { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> NetChangeAmt { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RegVehInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> PrevLocRefId { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> NumCylinders { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> Displacement { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.DateTime> PurchaseDt { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RtClsCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string VehSymbolCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PhysicalDamageRtClsCd { get; set; }
        
        /// <summary>
        /// A reference-style nullable int that is only stored. The class resolves it against
        /// nothing.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> DrvRefId { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string GaragingCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string LeasedVehInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NonOwnedVehInd { get; set; }
        
        /// <summary>
        /// The anti-theft details are separate string codes, and none is derived from
        /// AntiTheftDevCd.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string AntiTheftDevCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SeenCarInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string MultiCarDiscCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DamageabilityCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string BumperDiscCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string VehPerformanceCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PricingCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PassiveRestraintCd { get; set; }
        
        /// <summary>
        /// Distance and day counts are nullable ints with no range checks, so values like 8 days
        /// per week are accepted.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> DistOWToWork { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> NumDaysDrvPerWeek { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string VehUseCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string CarpoolInd { get; set; }
        
        /// <summary>
        /// Odometer and annual distance are whole numbers. A reading above int.MaxValue cannot be
        /// held.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> OdometerReading { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> EstmAnnDist { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ExistingUDInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string CommutingDestCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ResidualMFInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string AlarmSystemCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ShakerSwitchCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string IgnitionCutOffCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string FuelCutOffCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string HoodLockCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SteeringLockCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string WindowIDCd { get; set; }
        
        /// <summary>
        /// This percentage is a nullable decimal and can hold 12.5, unlike the whole-number
        /// percentage fields elsewhere in these rows.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> AntiTheftDevCdtPct { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string AntiLockBrakeCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string AirbagTcd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> NumAxles { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> MaxSpeed { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> NumYouthfulOperators { get; set; }
        
        /// <summary>
        /// TractionControlInd is a string, while TractionControlDisc at the end of the class is a
        /// nullable int. The two are set independently.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string TractionControlInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> NumWeeksPerMonth { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PrincipalOperatorInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DayTimeRLInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string VehSalvageTitleNo { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string EngineTcd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string VehInspectionStatusCd { get; set; }
        
        /// <summary>
        /// A nullable DateTime, written with its Kind like the other DateTime members.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.DateTime> LeasedDt { get; set; }
        
        /// <summary>
        /// The two surcharges are separate whole-number nullable ints. The class combines them
        /// nowhere.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> TaxSurcharge1 { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> TaxSurcharge2 { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> TractionControlDisc { get; set; }
    }
    
    /// <summary>
    /// Repeats several member names found on CommlVehicleRow or CommlVehicleFleetRow, such as
    /// NewVehInd, VehUseCd, PurchaseDt, RadiusUse and NumDaysDrvPerWeek. These are separate
    /// storage, and nothing here keeps them in step.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class CommlVehSupplementRow : XSetRow {
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> ParentXSETID { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> LinkInd { get; set; }
        
        /// <summary>
        /// Lease, present-value and financed amounts are nullable decimals that keep cents. They
        /// are stored as given and not computed from one another.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> AnnLeaseRcptAmt { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> PresentValAmt { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.DateTime> PurchaseDt { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string FarmRanchInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string FarZoneCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> FinancedAmt { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string FleetInd { get; set; }
        
        /// <summary>
        /// A weight held as a whole-number nullable int. The class records no unit.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> GrsVOCWeight { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string LeasedToName { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> LeasedAmt { get; set; }
        
        /// <summary>
        /// A nullable int with no range check.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> LenVehLeased { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string MotorCarrierActInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NearZoneCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string NewVehInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string OptionCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PrimaryClsCd { get; set; }
        
        /// <summary>
        /// Rating factors are nullable decimals, so fractional factors such as 1.15 are kept
        /// exactly rather than rounded.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> PrimaryRtgFacLiab { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> PrimaryRFPDamage { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> RadiusUse { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RtgCdtCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> SeatingCapacity { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SndClsCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> SndRtgFac { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SelfPropelledVehInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SpecialClsCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SpecialUseCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string UseLeasedVehDesc { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string VehAlteredInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string VehLeasedCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string VehUseCd { get; set; }
        
        /// <summary>
        /// The zone combination is a nullable int, while NearZoneCd and FarZoneCd are strings. It
        /// is not built from them.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> ZoneCombinationCd { get; set; }
        
        /// <summary>
        /// The replaced VIN is stored independently of any VIN on CommlVehicleRow, with no format
        /// check.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ReplacedVIN { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DMVTransactionCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string VehTcd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string TaxCd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string TaxTcd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> NumDaysDrvPerWeek { get; set; }
        
        /// <summary>
        /// A whole-number nullable int here, whereas CommlUmbrellaWatercraftRow.HorsePower is a
        /// nullable decimal.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> HorsePower { get; set; }
    }
    
    /// <summary>
    /// Holds one communication entry: type and use codes, a URL, a contact time and phone details.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class CommunicationRow : XSetRow {
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> ParentXSETID { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> LinkInd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string CommunicationTcd { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string CommunicationUseCd { get; set; }
        
        /// <summary>
        /// Stored as a plain string, not a Uri, so no parsing or well-formedness check happens on
        /// set or on deserialize.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string URL { get; set; }
        
        /// <summary>
        /// A full nullable DateTime, so it carries a date part even when only a time of day is
        /// meant.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<System.DateTime> TimeToContact { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ContactName { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DataElement { get; set; }
        
        /// <summary>
        /// A numeric extension drops leading zeros: text "0123" would be held as 123.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<decimal> Extension { get; set; }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PhoneTcd { get; set; }
    }
    
    /// <summary>
    /// A loose row carrying a group name and raw text alongside two ID-named nullable ints.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class CompanyUniqueRow : XSetRow {
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> RefXSETID { get; set; }
        
        /// <summary>
        /// Spelled PKGRefXSetID, whereas the other rows use PKGRefXSETID. Wire names are
        /// case-sensitive, so these elements do not match each other.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Nullable<int> PKGRefXSetID { get; set; }
        
        /// <summary>
        /// A free-text grouping key. The class enforces no uniqueness across rows.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string GroupName { get; set; }
        
        /// <summary>
        /// Held as an unparsed string. This class imposes no format, length or encoding of its own
        /// on the content.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string RawData { get; set; }
    }
}
