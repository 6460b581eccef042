/*
 * Declares flat row types for serialization, one per record kind, each deriving from XSetRow and
 * adding only auto-properties with no logic of their own. Every added property carries DataMember
 * inside a DataContract class, so DataContractSerializer reads and writes exactly those members.
 * Each element is named after its property, and the derived members are ordered alphabetically
 * after any base-class members. Rows point at each other only through plain integer id properties
 * such as ParentXSETID, RefXSETID, PkgRefXSETID, DrvRefXSETID and VehRefXSETID. Nothing here
 * resolves or checks those ids, so keeping them consistent is up to the code that fills the rows.
 */
namespace ObmeVo.Insurance.Policy.XSet
{
    //=======================================================================================
    // class ConstructionRow
    //
    // Description: Row
    //              Database: Insurance
    //              Schema: Policy
    //              Object: XSet
    //              Class: Construction
    //
    //=======================================================================================

    [System.Runtime.Serialization.DataContract]
    public class ConstructionRow : XSetRow
    {
        #region Class Properties
        /// <summary>
        /// A bare int? id with no navigation property, so a parent is found only by matching
        /// numbers; null means the value was never set, or that the element was absent or nil when
        /// read.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? ParentXSETID { get; set; }

        /// <summary>
        /// LinkInd is int? on every row in this file, while the other members ending in Ind are
        /// strings, so the two kinds cannot be assumed to share a format.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Strings are written as they are; null and an empty string stay distinct, and with
        /// default DataMember settings null goes out as a nil element.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string ConstCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string InsurerConstClsCd { get; set; }

        /// <summary>
        /// Held as int?, so only whole values round-trip, while MasonryVeneerPct below is decimal?;
        /// assigning a decimal here needs an explicit cast that drops the fraction, e.g. 12.5
        /// becomes 12.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? ClsInterpolationPct { get; set; }

        /// <summary>
        /// DataContractSerializer writes a DateTime together with its Kind, so a Utc value gets a Z
        /// suffix and a Local value a local offset; the same instant can serialize differently
        /// depending on Kind.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public System.DateTime? ConstBeganDt { get; set; }

        /// <summary>
        /// No ordering against ConstBeganDt is enforced; either may be null, or earlier or later
        /// than the other.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public System.DateTime? ConstEstEndDt { get; set; }

        /// <summary>
        /// decimal? keeps base-ten amounts exact, so 0.1 plus 0.2 gives exactly 0.3, which double
        /// would not.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal? ConstCostAmt { get; set; }

        /// <summary>
        /// int? with no range check; zero, negative or future values are all accepted and
        /// serialized unchanged.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? YrBuilt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string FoundationCd { get; set; }

        /// <summary>
        /// Like the other string members ending in Ind, any text is accepted; no set of allowed
        /// values is enforced by this type.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string BldgCEGIInd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string BldgCdEffGradeCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string BldgEffGradeTcd { get; set; }

        /// <summary>
        /// decimal?, while BasementArea below is int?, so arithmetic between them promotes the int
        /// to decimal.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal? BldgArea { get; set; }

        /// <summary>
        /// decimal?, so a fractional count such as 1.5 can be held, unlike NumUnits and
        /// NumBasements, which are int?.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal? NumStories { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? NumUnits { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string BasementInd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string FinishedBasementInd { get; set; }

        /// <summary>
        /// Assigning from BldgArea needs an explicit cast that truncates, e.g. 850.7 becomes 850.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? BasementArea { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? NumBasements { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string CovToWallsCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string EarthquakeBGCd { get; set; }

        /// <summary>
        /// decimal?, unlike the int? ClsInterpolationPct above, so two values in the same row can
        /// carry different precision.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal? MasonryVeneerPct { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string StormShuttersCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string HurricaneRGInd { get; set; }

        /// <summary>
        /// int? with no unit or range enforced here.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? ElectricalStrength { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string FusesInd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string CircuitBInd { get; set; }

        /// <summary>
        /// The serializer sorts members by name, not by source order, so a member added at the end
        /// of this class does not come last on the wire.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string RoofingMIRInd { get; set; }
        #endregion
    }

    //=======================================================================================
    // class ContractorsUWQuestionsRow
    //
    // Description: Row
    //              Database: Insurance
    //              Schema: Policy
    //              Object: XSet
    //              Class: ContractorsUWQuestions
    //
    //=======================================================================================

    [System.Runtime.Serialization.DataContract]
    public class ContractorsUWQuestionsRow : XSetRow
    {
        #region Class Properties
        /// <summary>
        /// The element name comes from the property name, so renaming this property changes the
        /// contract and existing payloads no longer fill it.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? ParentXSETID { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// With lifted operators, NumEmpFullTime + NumEmpPartTime is null when either one is null,
        /// e.g. 5 + null gives null, not 5.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? NumEmpFullTime { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? NumEmpPartTime { get; set; }

        /// <summary>
        /// decimal? with no 0 to 100 bound or any other range check.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal? SubcontractedWorkPct { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string WorkContractedShortDesc { get; set; }

        /// <summary>
        /// Stored independently of SubcontractedWorkPct; no member derives one from the other.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal? PaidToSubcontractorsAmt { get; set; }
        #endregion
    }

    //=======================================================================================
    // class CoverageRow
    //
    // Description: Row
    //              Database: Insurance
    //              Schema: Policy
    //              Object: XSet
    //              Class: Coverage
    //
    //=======================================================================================

    [System.Runtime.Serialization.DataContract]
    public class CoverageRow : XSetRow
    {
        #region Class Properties
        /// <summary>
        /// Same int? parent id shape as the other rows; any value, including one matching no row,
        /// is accepted.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? ParentXSETID { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// VRefXSETID and PkgRefXSETID below are reference ids separate from ParentXSETID; each is
        /// its own int? and any of them may be null.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? VRefXSETID { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? PkgRefXSETID { get; set; }

        /// <summary>
        /// int? only; uniqueness per parent is not enforced here, so duplicates are possible.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? IterationNo { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string CovCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string CovDesc { get; set; }

        /// <summary>
        /// CurTermAmt, CurTermPremAmt and NetChangeAmt are stored separately; no member computes
        /// one from another, so updating one leaves the others unchanged.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal? CurTermAmt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal? CurTermPremAmt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal? NetChangeAmt { get; set; }

        /// <summary>
        /// decimal?, so a rate keeps its exact base-ten digits through serialization.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal? Rate { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal? CoInsPct { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal? DeductibleDiscPct { get; set; }

        /// <summary>
        /// Nothing here sorts by ProcessingOrder, and null or repeated values are not rejected, so
        /// code relying on it must deal with ties and nulls itself.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? ProcessingOrder { get; set; }

        /// <summary>
        /// EffDt and ExpDt below are independent DateTime? values with no ordering check, and each
        /// keeps its own Kind when serialized.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public System.DateTime? EffDt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public System.DateTime? ExpDt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal? DiscSurchargePrem { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string TerritoryCd { get; set; }

        /// <summary>
        /// NumOf1, NumOf2 and NumOf3 are three fixed int? slots rather than a collection; a fourth
        /// count would need a new member.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? NumOf1 { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? NumOf2 { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? NumOf3 { get; set; }

        /// <summary>
        /// A string, not a bool, so any text is accepted, including values other than two fixed
        /// choices.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string YesNoInd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string RatingBasisCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string FrmNo { get; set; }

        /// <summary>
        /// Date stored apart from FrmNo; nothing here ties one to the other.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public System.DateTime? FrmEditionDt { get; set; }

        /// <summary>
        /// The serialized element uses this exact spelling, so correcting the spelling of the
        /// property changes the contract.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string StatuatoryLimitsInd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string TypeOfCovCd { get; set; }
        #endregion
    }

    //=======================================================================================
    // class CoveragesRow
    //
    // Description: Row
    //              Database: Insurance
    //              Schema: Policy
    //              Object: XSet
    //              Class: Coverages
    //
    //=======================================================================================

    [System.Runtime.Serialization.DataContract]
    public class CoveragesRow : XSetRow
    {
        #region Class Properties
        /// <summary>
        /// This row has RefXSETID and no ParentXSETID, so code walking rows by parent id will not
        /// find it through that member.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? RefXSETID { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Spelled PkgRefXSETId, while CoverageRow uses PkgRefXSETID; XML element names are
        /// case-sensitive, so these are different elements on the wire.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? PkgRefXSETId { get; set; }
        #endregion
    }

    //=======================================================================================
    // class CoveredAutoRow
    //
    // Description: Row
    //              Database: Insurance
    //              Schema: Policy
    //              Object: XSet
    //              Class: CoveredAuto
    //
    //=======================================================================================

    [System.Runtime.Serialization.DataContract]
    public class CoveredAutoRow : XSetRow
    {
        #region Class Properties
        /// <summary>
        /// Spelled ParentXSetID rather than ParentXSETID as on most rows, so a generic reader keyed
        /// on the element name must match this casing.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? ParentXSetID { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// The only dated member here; it keeps its DateTime Kind when serialized.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public System.DateTime? EffDt { get; set; }
        #endregion
    }

    //=======================================================================================
    // class CoveredAutoSymbolRow
    //
    // Description: Row
    //              Database: Insurance
    //              Schema: Policy
    //              Object: XSet
    //              Class: CoveredAutoSymbol
    //
    //=======================================================================================

    [System.Runtime.Serialization.DataContract]
    public class CoveredAutoSymbolRow : XSetRow
    {
        #region Class Properties
        /// <summary>
        /// Same ParentXSetID casing as CoveredAutoRow, which differs from the ParentXSETID element
        /// on other rows.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? ParentXSetID { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// CovCd and SymbolCd are separate strings; nothing here checks that a pair is valid.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string CovCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public System.DateTime? EffDt { get; set; }

        /// <summary>
        /// Any text is accepted; this type enforces no length or format.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string SymbolCd { get; set; }
        #endregion
    }

    //=======================================================================================
    // class CreditOrSurchargeRow
    //
    // Description: Row
    //              Database: Insurance
    //              Schema: Policy
    //              Object: XSet
    //              Class: CreditOrSurcharge
    //
    //=======================================================================================

    [System.Runtime.Serialization.DataContract]
    public class CreditOrSurchargeRow : XSetRow
    {
        #region Class Properties
        /// <summary>
        /// Standard nullable parent id; no check that it matches a row.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? ParentXSETID { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Spelled PKGRefXSETID, a third casing next to PkgRefXSETID and PkgRefXSETId, each
        /// serialized under its own exact name.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? PKGRefXSETID { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string CdtSurchargeCd { get; set; }

        /// <summary>
        /// DateTime? with Kind kept on the wire, as for the other dates.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public System.DateTime? CdtSurchargeDt { get; set; }

        /// <summary>
        /// decimal? with no sign restriction, so credits and surcharges can be carried with either
        /// sign.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal? CdtSurchargeAmt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string SndCd { get; set; }

        /// <summary>
        /// CdtSurchargeAmt stays a plain decimal? whatever this code holds; nothing here reads
        /// ValueFormatCd to interpret the amount.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string ValueFormatCd { get; set; }
        #endregion
    }

    //=======================================================================================
    // class CreditScoreReasonRow
    //
    // Description: Row
    //              Database: Insurance
    //              Schema: Policy
    //              Object: XSet
    //              Class: CreditScoreReason
    //
    //=======================================================================================

    [System.Runtime.Serialization.DataContract]
    public class CreditScoreReasonRow : XSetRow
    {
        #region Class Properties
        /// <summary>
        /// Unlike the sibling rows, this ParentXSETID is a plain int, so a new instance holds 0,
        /// and reading a payload that lacks the element also leaves 0 instead of null.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int ParentXSETID { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// ReasonCd and ReasonDesc also appear on CreditScoreRow; the members are independent, and
        /// nothing copies values between the two types.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string ReasonCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string ReasonDesc { get; set; }
        #endregion
    }

    //=======================================================================================
    // class CreditScoreRow
    //
    // Description: Row
    //              Database: Insurance
    //              Schema: Policy
    //              Object: XSet
    //              Class: CreditScore
    //
    //=======================================================================================

    [System.Runtime.Serialization.DataContract]
    public class CreditScoreRow : XSetRow
    {
        #region Class Properties
        /// <summary>
        /// Nullable parent id, as on most rows, and unlike the plain int on CreditScoreReasonRow.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? ParentXSETID { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? LinkInd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string CdtScoreRefNo { get; set; }

        /// <summary>
        /// Held as a string, so comparing scores as text is lexicographic, e.g. "700" sorts before
        /// "80"; numeric comparison needs parsing first.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string CdtScore { get; set; }

        /// <summary>
        /// DateTime? serialized with its Kind.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public System.DateTime? CdtScoreDt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string CdtScorePolicyTcd { get; set; }

        /// <summary>
        /// A single ReasonCd and ReasonDesc pair on this row, stored apart from any
        /// CreditScoreReasonRow values.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string ReasonCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string ReasonDesc { get; set; }

        /// <summary>
        /// CompanyCdtTier and CompanyCdtTierDesc are separate strings; nothing keeps the
        /// description in step with the tier.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string CompanyCdtTier { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string CompanyCdtTierDesc { get; set; }

        /// <summary>
        /// CdtScorePerson and CdtScoreCompany are free strings, stored apart from CdtScore.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string CdtScorePerson { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string CdtScoreCompany { get; set; }
        #endregion
    }

	//=======================================================================================
    // class CrimeControlInfoRow
    //
    // Description: Row
    //              Database: Insurance
    //              Schema: Policy
    //              Object: XSet
    //              Class: CrimeControlInfo
    //
    //=======================================================================================

    [System.Runtime.Serialization.DataContract]
    public class CrimeControlInfoRow : XSetRow
    {
        #region Class Properties
        /// <summary>
        /// This row declares no ParentXSETID or RefXSETID of its own, only LinkInd.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Inside this class the simple name Type binds to this property, so System.Type must be
        /// written out in full there.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string Type { get; set; }

        /// <summary>
        /// Like the other string members here, any value is accepted without validation.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string AuditPerformedByCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string AuditFreqCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string InventoryIncludedInd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string AuditRenderedToCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string AuditAllLocInd { get; set; }

        /// <summary>
        /// CashAcctAuditDt and InventoryAuditDt below are independent DateTime? values; neither is
        /// derived from or checked against the other.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public System.DateTime? CashAcctAuditDt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public System.DateTime? InventoryAuditDt { get; set; }
        #endregion
    }

    //=======================================================================================
    // class CrimeInfoRow
    //
    // Description: Row
    //              Database: Insurance
    //              Schema: Policy
    //              Object: XSet
    //              Class: CrimeInfo
    //
    //=======================================================================================

    [System.Runtime.Serialization.DataContract]
    public class CrimeInfoRow : XSetRow
    {
        #region Class Properties
        /// <summary>
        /// Carries RefXSETID and PKGRefXSETID, but no ParentXSETID.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? RefXSETID { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? LinkInd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? PKGRefXSETID { get; set; }

        /// <summary>
        /// Typed as DateTime?, so a full date travels with the time of day, and the Kind suffix is
        /// written too; readers comparing the start and close values must ignore or align the date
        /// part.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public System.DateTime? BusinessHrStartTime { get; set; }

        [System.Runtime.Serialization.DataMember]
        public System.DateTime? BusinessHrCloseTime { get; set; }

        /// <summary>
        /// int? with no range check.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? AvgNumEmp { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string CheckStampedInd { get; set; }

        /// <summary>
        /// Spelled DepositFreqCD, so the element name ends in uppercase CD, unlike the Cd used
        /// elsewhere.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string DepositFreqCD { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string NightDepositInd { get; set; }

        /// <summary>
        /// decimal? amount, kept exact in base ten.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal? AnnGrsRcptAmt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string PropertyDesc { get; set; }

        /// <summary>
        /// Stored apart from PropertyDesc; no link between the two is enforced.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal? MaxPropertyValAmt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string DoorLockCd { get; set; }
        #endregion
    }

	//=======================================================================================
    // class CrimeMessengerRow
    //
    // Description: Row
    //              Database: Insurance
    //              Schema: Policy
    //              Object: XSet
    //              Class: CrimeMessenger
    //
    //=======================================================================================

    [System.Runtime.Serialization.DataContract]
    public class CrimeMessengerRow : XSetRow
    {
        #region Class Properties
        /// <summary>
        /// Like CrimeControlInfoRow, this row declares no parent or reference id of its own.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// NumMessenger and NumGuardsPerMessenger are separate int? values; a total such as 3 times
        /// 2 must be computed by the caller, and it is null if either value is null.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? NumMessenger { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? NumGuardsPerMessenger { get; set; }

        /// <summary>
        /// String flags accept any text.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string PrivateConveyanceInd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string SafetySatchelInd { get; set; }
        #endregion
    }

	//=======================================================================================
    // class CrimeMoneySecuritiesRow
    //
    // Description: Row
    //              Database: Insurance
    //              Schema: Policy
    //              Object: XSet
    //              Class: CrimeMoneySecurities
    //
    //=======================================================================================

    [System.Runtime.Serialization.DataContract]
    public class CrimeMoneySecuritiesRow : XSetRow
    {
        #region Class Properties
        /// <summary>
        /// RefXSETID and PKGRefXSETID use the same casing as on CrimeInfoRow.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? RefXSETID { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? LinkInd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? PKGRefXSETID { get; set; }

        /// <summary>
        /// Ends in TCD, a casing unlike Tcd on other rows; each is serialized under its exact name.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string MoneyAndSecuritiesCovTCD { get; set; }

        /// <summary>
        /// The amounts from MoneyAmt to MaxCashMessenger are independent decimal? values; no member
        /// sums or compares them.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal? MoneyAmt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal? SecuritiesOTPAmt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal? CheckAmt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal? PayrollAmt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal? MoneyOvernightAmt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal? SecuritiesInBankAmt { get; set; }

        /// <summary>
        /// No bound against MoneyAmt or the other amounts is enforced.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal? MaxCashMessenger { get; set; }
        #endregion
    }

    //=======================================================================================
    // class CrimeUnitAtRiskRow
    //
    // Description: Row
    //              Database: Insurance
    //              Schema: Policy
    //              Object: XSet
    //              Class: CrimeUnitAtRisk
    //
    //=======================================================================================

    [System.Runtime.Serialization.DataContract]
    public class CrimeUnitAtRiskRow : XSetRow
    {
        #region Class Properties
        /// <summary>
        /// Has RefXSETID but no PKGRefXSETID, unlike most rows that carry RefXSETID.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? RefXSETID { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// FixedId is a string here and on DriverInfoRow, so comparing ids is a string comparison,
        /// sensitive to case and spacing.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string FixedId { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string PlanCd { get; set; }

        /// <summary>
        /// Any text is accepted.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string CrimeClsCd { get; set; }
        #endregion
    }

	//=======================================================================================
    // class DeductibleRow
    //
    // Description: Row
    //              Database: Insurance
    //              Schema: Policy
    //              Object: XSet
    //              Class: Deductible
    //
    //=======================================================================================

    [System.Runtime.Serialization.DataContract]
    public class DeductibleRow : XSetRow
    {
        #region Class Properties
        /// <summary>
        /// Nullable parent id; several deductibles may share it.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? ParentXSETID { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// DeductibleTcd and DeductibleTcd2 below are separate strings; nothing here requires
        /// either one or relates them.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string DeductibleTcd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string DeductibleAppliesToCd { get; set; }

        /// <summary>
        /// int? sequence with no uniqueness or ordering enforced; rows are not sorted by it here.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? Seq { get; set; }

        /// <summary>
        /// decimal? amount, kept exact in base ten, with no sign check.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal? DeductibleAmt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string BasisCd { get; set; }

        /// <summary>
        /// A second string slot on the same row rather than a collection of values.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string DeductibleTcd2 { get; set; }
        #endregion
    }

	//=======================================================================================
    // class DriverInfoRow
    //
    // Description: Row
    //              Database: Insurance
    //              Schema: Policy
    //              Object: XSet
    //              Class: DriverInfo
    //
    //=======================================================================================

    [System.Runtime.Serialization.DataContract]
    public class DriverInfoRow : XSetRow
    {
        #region Class Properties
        /// <summary>
        /// Carries RefXSETID and PKGRefXSETID but no ParentXSETID.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? RefXSETID { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? LinkInd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? PKGRefXSETID { get; set; }

        /// <summary>
        /// AgencyDrvNo and CompanyDrvNo below are separate int? numbers; nothing here maps one to
        /// the other.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? AgencyDrvNo { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? CompanyDrvNo { get; set; }

        /// <summary>
        /// String id, compared as text by any code that matches on it.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string FixedId { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string IntlDrvLic { get; set; }

        /// <summary>
        /// Held as int?; nothing here checks it against any VehRefXSETID or other vehicle row.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? VehPrincipalDrv { get; set; }

        /// <summary>
        /// DateTime? serialized with its Kind.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public System.DateTime? HiredDt { get; set; }

        /// <summary>
        /// A string, so any text is stored; no numeric form or range is implied by the type.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string Experience { get; set; }
        #endregion
    }

	//=======================================================================================
    // class DriverRestrictionRow
    //
    // Description: Row
    //              Database: Insurance
    //              Schema: Policy
    //              Object: XSet
    //              Class: DriverRestriction
    //
    //=======================================================================================

    [System.Runtime.Serialization.DataContract]
    public class DriverRestrictionRow : XSetRow
    {
        #region Class Properties
        /// <summary>
        /// Nullable parent id with no existence check.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? ParentXSETID { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? LinkInd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string DrvAlias { get; set; }

        /// <summary>
        /// LicenseRestriction1, LicenseRestriction2 and LicenseRestriction3 are fixed slots, so a
        /// fourth restriction needs a new member, and slots may be filled in any order or left
        /// null.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string LicenseRestriction1 { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string LicenseRestriction2 { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string LicenseRestriction3 { get; set; }

        /// <summary>
        /// Stored apart from DrvAlias; nothing checks that the two are set together.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string DrvAliasType { get; set; }
        #endregion
    }

	//=======================================================================================
    // class DriverVehicleRow
    //
    // Description: Row
    //              Database: Insurance
    //              Schema: Policy
    //              Object: XSet
    //              Class: DriverVehicle
    //
    //=======================================================================================

    [System.Runtime.Serialization.DataContract]
    public class DriverVehicleRow : XSetRow
    {
        #region Class Properties
        /// <summary>
        /// This row pairs two other rows through DrvRefXSETID and VehRefXSETID below, alongside its
        /// own ParentXSETID.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? ParentXSETID { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// DrvRefXSETID and VehRefXSETID are plain int? ids; neither is checked against an existing
        /// row.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? DrvRefXSETID { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? VehRefXSETID { get; set; }

        /// <summary>
        /// decimal? with no 0 to 100 bound, and no check that the values for one driver or vehicle
        /// add up to any total.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal? UsePct { get; set; }
        #endregion
    }

	//=======================================================================================
    // class DwellInspectionValuationRow
    //
    // Description: Row
    //              Database: Insurance
    //              Schema: Policy
    //              Object: XSet
    //              Class: DwellInspectionValuation
    //
    //=======================================================================================

    [System.Runtime.Serialization.DataContract]
    public class DwellInspectionValuationRow : XSetRow
    {
        #region Class Properties
        /// <summary>
        /// Carries RefXSETID and PkgRefXSETID but no ParentXSETID.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? RefXSETID { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Spelled PkgRefXSETID, matching CoverageRow but not the PKGRefXSETID or PkgRefXSETId
        /// spellings on other rows.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? PkgRefXSETID { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string AirCondCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string DwellStyleCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string ConstStyleCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public System.DateTime? DwellValuationDt { get; set; }

        /// <summary>
        /// Stored as given; it is not computed from BaseCostAmt or the other cost members below.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal? EstmReplCostAmt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string EvaluationMethodCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string GeneralShapeCd { get; set; }

        /// <summary>
        /// GroundFlrArea and TotalArea are both int?, but no relation between them is checked, so
        /// TotalArea may be smaller.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? GroundFlrArea { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string HeatSrcPrimaryCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string HeatSrcSupplementalCd { get; set; }

        /// <summary>
        /// int? counts with no range check; zero and negative values are accepted.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? NumCorners { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? NumFamilies { get; set; }

        /// <summary>
        /// A string here, while ConstructionRow.NumStories is decimal?; moving a value between them
        /// needs parsing or formatting.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string NumStoriesInDwellingCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? TotalArea { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string ValuationProviderCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public System.DateTime? InspectionDt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string InspectionRptSrcCd { get; set; }

        /// <summary>
        /// MarketValAmt and MarketValDt are stored independently, so either can be set without the
        /// other.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal? MarketValAmt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public System.DateTime? MarketValDt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string PhotographObtainedInd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public int? Perimeter { get; set; }

        /// <summary>
        /// BaseCostAmt through TotalLIAmt are separate stored values; nothing here combines them,
        /// applies ClsLocMultiplier, or checks the result against EstmReplCostAmt.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal? BaseCostAmt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal? AddFeaturesAmt { get; set; }

        /// <summary>
        /// decimal?, so a multiplier such as 1.07 is kept exactly.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public decimal? ClsLocMultiplier { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal? DepreciationAmt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal? TotalBuiltInsAmt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal? TotalLIAmt { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string PatioFoundationInd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string BasementRecInd { get; set; }

        /// <summary>
        /// Like the other string members here, accepts any text.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string ResidenceCondCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string InspectedBy { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string ConstructionClsCd { get; set; }

        [System.Runtime.Serialization.DataMember]
        public decimal? AirCondCostAmt { get; set; }

        /// <summary>
        /// AgentInspectionDt and InspectionDt are independent DateTime? values, each written with
        /// its own Kind; no order between them is enforced.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public System.DateTime? AgentInspectionDt { get; set; }
        #endregion
    }
}
