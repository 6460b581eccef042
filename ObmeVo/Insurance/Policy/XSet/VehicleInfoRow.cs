/*
 * Holds one vehicle row with identification, registration, rating codes, usage, safety features,
 * amounts and dates, all as auto-properties on a DataContract subtype of XSetRow. No member is
 * computed from another, so FullTermAmt and NetChangeAmt, for example, only hold what a caller
 * assigns. Nullable value types and strings let any column be absent; DataContractSerializer
 * writes such nulls as nil elements by default and leaves them null when an element is missing on
 * read.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class VehicleInfoRow : XSetRow
    {
        #region Public Properties

        [DataMember]
        public Nullable<System.Int32> RefXSETID { get; set; }

        [DataMember]
        public Nullable<System.Int32> LinkInd { get; set; }

        [DataMember]
        public Nullable<System.Int32> PKGRefXSETID { get; set; }

        [DataMember]
        public string FixedId { get; set; }

        [DataMember]
        public Nullable<System.Int32> CompanyVehNo { get; set; }

        [DataMember]
        public Nullable<System.Int32> AgencyVehNo { get; set; }

        [DataMember]
        public string Make { get; set; }

        [DataMember]
        public string Model { get; set; }

        /// <summary>
        /// ModelYr is a nullable int with no range check, so any year value, including zero or
        /// negative, is accepted.
        /// </summary>
        [DataMember]
        public Nullable<System.Int32> ModelYr { get; set; }

        [DataMember]
        public string VehBodyTcd { get; set; }

        /// <summary>
        /// VIN is a string with no length or character check in this class.
        /// </summary>
        [DataMember]
        public string VIN { get; set; }

        [DataMember]
        public string RegStateCd { get; set; }

        /// <summary>
        /// CostNewAmt and AlterationAmt are separate decimals, and AlterationAmt is not gated by
        /// AlteredInd here, so both are stored as given.
        /// </summary>
        [DataMember]
        public Nullable<System.Decimal> CostNewAmt { get; set; }

        [DataMember]
        public string RtgTerritoryCd { get; set; }

        [DataMember]
        public string NewVehInd { get; set; }

        [DataMember]
        public string AlteredInd { get; set; }

        [DataMember]
        public Nullable<System.Decimal> AlterationAmt { get; set; }

        [DataMember]
        public Nullable<System.Decimal> Length { get; set; }

        [DataMember]
        public string LicensePlateNo { get; set; }

        /// <summary>
        /// LicensePlateEffDt and LicensePlateExpDt are independent nullable dates; nothing here
        /// checks their order, and either may be null alone.
        /// </summary>
        [DataMember]
        public Nullable<System.DateTime> LicensePlateEffDt { get; set; }

        [DataMember]
        public Nullable<System.DateTime> LicensePlateExpDt { get; set; }

        /// <summary>
        /// LocRefId, PrevLocRefId and DrvRefId are nullable ints, so null means no reference value
        /// was set, which stays distinct from zero.
        /// </summary>
        [DataMember]
        public Nullable<System.Int32> LocRefId { get; set; }

        [DataMember]
        public Nullable<System.Decimal> FullTermAmt { get; set; }

        [DataMember]
        public Nullable<System.Decimal> NetChangeAmt { get; set; }

        [DataMember]
        public string RegVehInd { get; set; }

        [DataMember]
        public Nullable<System.Int32> PrevLocRefId { get; set; }

        [DataMember]
        public Nullable<System.Int32> NumCylinders { get; set; }

        [DataMember]
        public Nullable<System.Int32> Displacement { get; set; }

        [DataMember]
        public Nullable<System.DateTime> PurchaseDt { get; set; }

        [DataMember]
        public string RtClsCd { get; set; }

        [DataMember]
        public string VehSymbolCd { get; set; }

        [DataMember]
        public string PhysicalDamageRtClsCd { get; set; }

        [DataMember]
        public Nullable<System.Int32> DrvRefId { get; set; }

        [DataMember]
        public string GaragingCd { get; set; }

        [DataMember]
        public string LeasedVehInd { get; set; }

        [DataMember]
        public string NonOwnedVehInd { get; set; }

        [DataMember]
        public string AntiTheftDevCd { get; set; }

        /// <summary>
        /// SeenCarInd and the other Ind columns are strings, not bools, so any text is accepted and
        /// no true or false conversion happens here.
        /// </summary>
        [DataMember]
        public string SeenCarInd { get; set; }

        [DataMember]
        public string MultiCarDiscCd { get; set; }

        [DataMember]
        public string DamageabilityCd { get; set; }

        [DataMember]
        public string BumperDiscCd { get; set; }

        [DataMember]
        public string VehPerformanceCd { get; set; }

        [DataMember]
        public string PricingCd { get; set; }

        [DataMember]
        public string PassiveRestraintCd { get; set; }

        [DataMember]
        public Nullable<System.Int32> DistOWToWork { get; set; }

        [DataMember]
        public Nullable<System.Int32> NumDaysDrvPerWeek { get; set; }

        [DataMember]
        public string VehUseCd { get; set; }

        [DataMember]
        public string CarpoolInd { get; set; }

        /// <summary>
        /// OdometerReading and EstmAnnDist are Int32, so values above 2,147,483,647 cannot be
        /// stored and a wider source value must be range-checked before assignment.
        /// </summary>
        [DataMember]
        public Nullable<System.Int32> OdometerReading { get; set; }

        [DataMember]
        public Nullable<System.Int32> EstmAnnDist { get; set; }

        [DataMember]
        public string ExistingUDInd { get; set; }

        [DataMember]
        public string CommutingDestCd { get; set; }

        [DataMember]
        public string ResidualMFInd { get; set; }

        [DataMember]
        public string AlarmSystemCd { get; set; }

        [DataMember]
        public string ShakerSwitchCd { get; set; }

        [DataMember]
        public string IgnitionCutOffCd { get; set; }

        [DataMember]
        public string FuelCutOffCd { get; set; }

        [DataMember]
        public string HoodLockCd { get; set; }

        [DataMember]
        public string SteeringLockCd { get; set; }

        [DataMember]
        public string WindowIdCd { get; set; }

        /// <summary>
        /// AntiTheftDevCdtPct is a decimal held alongside the string AntiTheftDevCd; neither is
        /// computed from the other or from the separate device codes above.
        /// </summary>
        [DataMember]
        public Nullable<System.Decimal> AntiTheftDevCdtPct { get; set; }

        [DataMember]
        public string AntiLockBrakeCd { get; set; }

        [DataMember]
        public string AirbagTcd { get; set; }

        [DataMember]
        public Nullable<System.Int32> NumAxles { get; set; }

        [DataMember]
        public Nullable<System.Int32> MaxSpeed { get; set; }

        [DataMember]
        public Nullable<System.Int32> NumYouthfulOperators { get; set; }

        [DataMember]
        public string TractionControlInd { get; set; }

        [DataMember]
        public Nullable<System.Int32> NumWeeksPerMonth { get; set; }

        [DataMember]
        public string PrincipalOperatorInd { get; set; }

        [DataMember]
        public string DayTimeRLInd { get; set; }

        [DataMember]
        public string VehSalvageTitleNo { get; set; }

        [DataMember]
        public string EngineTcd { get; set; }

        [DataMember]
        public string VehInspectionStatusCd { get; set; }

        [DataMember]
        public Nullable<System.DateTime> LeasedDt { get; set; }

        /// <summary>
        /// TaxSurcharge1 and TaxSurcharge2 are plain decimals with no total property, so any
        /// combined value must be computed by the caller.
        /// </summary>
        [DataMember]
        public Nullable<System.Decimal> TaxSurcharge1 { get; set; }

        [DataMember]
        public Nullable<System.Decimal> TaxSurcharge2 { get; set; }

        /// <summary>
        /// TractionControlDisc is a nullable int, unlike the string TractionControlInd, so it takes
        /// numbers only.
        /// </summary>
        [DataMember]
        public Nullable<System.Int32> TractionControlDisc { get; set; }

        [DataMember]
        public Nullable<System.Decimal> StatedAmt { get; set; }

        /// <summary>
        /// GrossVehWeight is a decimal with no unit or range enforced by this class.
        /// </summary>
        [DataMember]
        public Nullable<System.Decimal> GrossVehWeight { get; set; }

        [DataMember]
        public string VehRecoverySysInd { get; set; }

        [DataMember]
        public Nullable<System.DateTime> FinalPymtDt { get; set; }

        /// <summary>
        /// With no Order on any DataMember, DataContractSerializer writes XSetRow's members first
        /// and then these alphabetically, so their order in this file does not affect the XML.
        /// </summary>
        [DataMember]
        public string PriorCompanyName { get; set; }

        #endregion Public Properties
    }
}
