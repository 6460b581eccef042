/*
 * Holds one dwelling record as a serializable data contract derived from XSetRow. It has only
 * auto-properties and no logic, so values are kept exactly as assigned and nothing checks ranges,
 * codes or how fields relate to each other. Every property is a nullable value type or a string,
 * so any field can be null. With DataContractSerializer defaults (IsRequired false), a missing
 * element deserializes to null, and a null property is written as a nil element. No DataMember
 * sets Name or Order, so each wire name is the C# property name and members are written in
 * alphabetical order; renaming a property therefore changes the contract.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// With no Name or Namespace argument, the contract name is the class name and the contract
    /// namespace comes from the CLR namespace, so renaming or moving the class changes which
    /// serialized data it matches.
    /// </summary>
    [DataContract]
    public class DwellRow : XSetRow
	{
       
		/// <summary>
		/// RefXSETID, LinkInd and PKGRefXSETID are plain nullable ints, and nothing here checks
		/// them against any other row or against each other.
		/// </summary>
		[DataMember]
        public int? RefXSETID { get; set; }
        [DataMember]
        public int? LinkInd { get; set; }
        [DataMember]
        public int? PKGRefXSETID { get; set; }
        [DataMember]
        public String PrincipalUnitAtRiskInd { get; set; }
        [DataMember]
        public String PolicyTcd { get; set; }
        [DataMember]
        public DateTime? PurchaseDt { get; set; }
        [DataMember]
        public decimal? PurchasePriceAmt { get; set; }
        [DataMember]
        public String OilStorageTankLocCd { get; set; }
        [DataMember]
        public String WiringTcd { get; set; }
        [DataMember]
        public DateTime? WiringInspectedDt { get; set; }
        [DataMember]
        public String HousekeepingCondCd { get; set; }
        [DataMember]
        public String StormShuttersCd { get; set; }
        [DataMember]
        public int? FlrUnitLoc { get; set; }
        [DataMember]
        public int? NumOtherStructures { get; set; }
        [DataMember]
        public decimal? OtherStructureAmt { get; set; }
        [DataMember]
        public String AddResdInd { get; set; }
        [DataMember]
        public int? FullTimeResd { get; set; }
        [DataMember]
        public int? PartTimeResd { get; set; }
        [DataMember]
        public int? LandArea { get; set; }
        [DataMember]
        public String ThermoCCHInd { get; set; }
        [DataMember]
        public String DogTcd { get; set; }
        /// <summary>
        /// HillsidePct is a decimal, so 12.5 round-trips unchanged, while HillsideIncline is an int
        /// and holds whole numbers only; neither has a range such as 0 to 100 enforced.
        /// </summary>
        [DataMember]
        public decimal? HillsidePct { get; set; }
        [DataMember]
        public int? HillsideIncline { get; set; }
        [DataMember]
        public String PublicOfficeInd { get; set; }
        [DataMember]
        public String AreaTypeSurroundingCd { get; set; }
        [DataMember]
        public String RentedToOthersInd { get; set; }
        [DataMember]
        public String BusinessConductedInd { get; set; }
        [DataMember]
        public String AddResdCarrierCd { get; set; }
        [DataMember]
        public String AddResdPolicyNo { get; set; }
        [DataMember]
        public String RetrofitBoltInd { get; set; }
        [DataMember]
        public int? PrevLocNo { get; set; }
        [DataMember]
        public String CommlExposureInd { get; set; }
        [DataMember]
        public int? YrOccupancy { get; set; }
        /// <summary>
        /// NumRooms is a decimal rather than an int, so a fractional count such as 5.5 is stored
        /// and serialized as given.
        /// </summary>
        [DataMember]
        public decimal? NumRooms { get; set; }
        [DataMember]
        public int? NumApartments { get; set; }
        [DataMember]
        public String ResdTcd { get; set; }
        [DataMember]
        public String DwellUseCd { get; set; }
        [DataMember]
        public String OccupancyTcd { get; set; }
        [DataMember]
        public String VisibilityInd { get; set; }
        [DataMember]
        public String DayTimeOccupancyInd { get; set; }
        [DataMember]
        public int? LenRentedToOthers { get; set; }
        [DataMember]
        public int? LenCOccupied { get; set; }
        [DataMember]
        public String TerritoryCd { get; set; }
        [DataMember]
        public String PersonalLTCd { get; set; }
        [DataMember]
        public String OLAndTCd { get; set; }
        [DataMember]
        public String ClsSpecificRtCd { get; set; }
        [DataMember]
        public String HomeRtgCdtCd { get; set; }
        [DataMember]
        public int? PremGrp { get; set; }
        [DataMember]
        public int? ECPremGrp { get; set; }
        [DataMember]
        public decimal? FireECRt { get; set; }
        [DataMember]
        public String WindClsCd { get; set; }
        [DataMember]
        public int? NumResd { get; set; }
        [DataMember]
        public int? NumFamilies { get; set; }
        [DataMember]
        public String PlumbingCondCd { get; set; }
        [DataMember]
        public String PlumbingLeaksInd { get; set; }
        [DataMember]
        public String WindSLMFeature { get; set; }
        [DataMember]
        public String UnderConstInd { get; set; }
        [DataMember]
        public String HillSideInd { get; set; }
        [DataMember]
        public String OtherStructureInd { get; set; }
        [DataMember]
        public String DwellLocCd { get; set; }
        /// <summary>
        /// FireDistrict is free text while FireDistrictCd is a decimal; they are separate members
        /// and nothing keeps them consistent.
        /// </summary>
        [DataMember]
        public String FireDistrict { get; set; }
        [DataMember]
        public decimal? FireDistrictCd { get; set; }
        [DataMember]
        public String ResidenceCondCd { get; set; }
        [DataMember]
        public String ULApprovalCls { get; set; }
        [DataMember]
        public String RoofCondCd { get; set; }
        [DataMember]
        public int? NumPartTimeEmp { get; set; }
        [DataMember]
        public String DistMeasureCd { get; set; }
        [DataMember]
        public decimal? DistTidalWater { get; set; }
        [DataMember]
        public decimal? GrossRcptsFarming { get; set; }
		
	}

}
