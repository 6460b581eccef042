/*
 * Holds supplementary dwelling data as a data contract derived from XSetRow, made up only of
 * nullable ints, nullable decimals and strings with no logic. An unset or missing member stays
 * null, and each wire name is the property name, so renaming a member breaks data serialized under
 * the old name.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class DwellStateSupplementRow : XSetRow
	{
       
		/// <summary>
		/// ParentXSETID and LinkInd are plain nullable ints with no validation. Any link between
		/// this row and another is made by code outside this class.
		/// </summary>
		[DataMember]
        public int? ParentXSETID { get; set; }
        [DataMember]
        public int? LinkInd { get; set; }
        [DataMember]
        public decimal? BrushFireRt { get; set; }
        [DataMember]
        public String ChimneyCd { get; set; }
        [DataMember]
        public String ClsDApplicableInd { get; set; }
        [DataMember]
        public String ClsHProtWarrantyInd { get; set; }
        [DataMember]
        public String ContinuousRenewalInd { get; set; }
        /// <summary>
        /// The distance members here are ints, so only whole units survive; for example, 2.5 cannot
        /// be stored.
        /// </summary>
        [DataMember]
        public int? DistToBrush { get; set; }
        [DataMember]
        public int? DistToOceanWater { get; set; }
        [DataMember]
        public decimal? DwellInsurableAmt { get; set; }
        [DataMember]
        public String EarthquakeCountyCd { get; set; }
        [DataMember]
        public int? ExposureWarranty { get; set; }
        [DataMember]
        public int? DistATFPlain { get; set; }
        /// <summary>
        /// FireRecordPct is a decimal with no enforced range, and it is independent of the string
        /// FireRecordCdInd; nothing makes one depend on the other.
        /// </summary>
        [DataMember]
        public decimal? FireRecordPct { get; set; }
        [DataMember]
        public String FringeRtInd { get; set; }
        [DataMember]
        public String HydrantLocCd { get; set; }
        [DataMember]
        public String HydrantMunicipality { get; set; }
        [DataMember]
        public String HydrantTcd { get; set; }
        [DataMember]
        public String InspectionCdtInd { get; set; }
        [DataMember]
        public decimal? KeyRt { get; set; }
        [DataMember]
        public String MineSubsidenceCd { get; set; }
        [DataMember]
        public int? NumEntrances { get; set; }
        [DataMember]
        public String PlaceCd { get; set; }
        [DataMember]
        public String RtgCd { get; set; }
        [DataMember]
        public String RenieSquare { get; set; }
        [DataMember]
        public String RiskNoBrushHazard { get; set; }
        [DataMember]
        public String RuralFireProtDistrictCd { get; set; }
        [DataMember]
        public String RuralProtInd { get; set; }
        [DataMember]
        public String SeacoastWPCd { get; set; }
        [DataMember]
        public String SingleEntryApartmentInd { get; set; }
        [DataMember]
        public decimal? TenantsREAmt { get; set; }
        [DataMember]
        public String WindPlanInd { get; set; }
        [DataMember]
        public decimal? BrushFSAmt { get; set; }
        [DataMember]
        public String FireRecordCdInd { get; set; }
		
	}

}
