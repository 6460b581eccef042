namespace ObmeVo.Insurance.Policy.XSet
{
    using System;
    using System.Runtime.Serialization;
    using System.ServiceModel;

    /// <summary>
    /// This class provides many of the specialized members that fully describe an Carrier specific Sq Ft coverage 
    /// details for a dwelling object in an XSet.
    /// </summary>
    [DataContract]
    public class BOECKHSquareFootRow : XSetRow
    {
        #region Constructors
        /// <summary>
        /// Initializes a new instance of the BOECKHSquareFootRow class.
        /// </summary>
        public BOECKHSquareFootRow()
        {
        }
        #endregion

        #region Members
        /// <summary>
        /// Gets or sets the ParentXSETID as a nullable int for the BOECKHSquareFootRow.
        /// </summary>
        [DataMember]
        public int? ParentXSETID { get; set; }

        /// <summary>
        /// Gets or sets the LinkInd as a nullable int. The LinkInd links the specific insurance item to higher level
        /// XSet records in the same XSet file.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }
        
        /// <summary>
        /// Gets or sets the iteration number.
        /// </summary>
        [DataMember]
        public int? IterationNo { get; set; }

        /// <summary>
        /// Gets or sets the zip code.
        /// </summary>
        [DataMember]
        public string ZipCD { get; set; }

        /// <summary>
        /// Gets or sets the inspection date.
        /// </summary>
        [DataMember]
        public DateTime? InspectionDt { get; set; }

        /// <summary>
        /// Gets or sets the LocMultiplierDt.
        /// </summary>
        [DataMember]
        public DateTime? LocMultiplierDt { get; set; }

        /// <summary>
        /// Gets or sets the base cost year.
        /// </summary>
        [DataMember]
        public int? BaseCostYr { get; set; }

        /// <summary>
        /// Gets or sets the 10% story area.
        /// </summary>
        [DataMember]
        public int? Story10Pct { get; set; }
        
        /// <summary>
        /// Gets or sets the 15% story area.
        /// </summary>
        [DataMember]
        public int? Story15Pct { get; set; }

        /// <summary>
        /// Gets or sets the 20% story area.
        /// </summary>
        [DataMember]
        public int? Story20Pct { get; set; }

        /// <summary>
        /// Gets or sets the 25% story area.
        /// </summary>
        [DataMember]
        public int? Story25Pct { get; set; }

        /// <summary>
        /// Gets or sets the 30% story area.
        /// </summary>
        [DataMember]
        public int? Story30Pct { get; set; }

        /// <summary>
        /// Gets or sets the tri-level percent.
        /// </summary>
        [DataMember]
        public int? TriLevelPct { get; set; }

        /// <summary>
        /// Gets or sets the bi-level percent.
        /// </summary>
        [DataMember]
        public int? BiLevelPct { get; set; }

        /// <summary>
        /// Gets or sets the exterior wall category 1 percent.
        /// </summary>
        [DataMember]
        public int? ExtWallCat1Pct { get; set; }

        /// <summary>
        /// Gets or sets the exterior wall category 2 percent.
        /// </summary>
        [DataMember]
        public int? ExtWallCat2Pct { get; set; }

        /// <summary>
        /// Gets or sets the exterior wall category 3 percent.
        /// </summary>
        [DataMember]
        public int? ExtWallCat3Pct { get; set; }

        /// <summary>
        /// Gets or sets the substructure type code.
        /// </summary>
        [DataMember]
        public string SubstructureTCD { get; set; }

        /// <summary>
        /// Gets or sets the occupancy type code.
        /// </summary>
        [DataMember]
        public string OccupancyTCD { get; set; }

        /// <summary>
        /// Gets or sets the TownRowCd.
        /// </summary>
        [DataMember]
        public string TownRowCd { get; set; }

        /// <summary>
        /// Gets or sets the ground floor area.
        /// </summary>
        [DataMember]
        public int? GroundFlrArea { get; set; }
        
        /// <summary>
        /// Gets or sets the residence perimeter.
        /// </summary>
        [DataMember]
        public int? Perimeter { get; set; }

        /// <summary>
        /// Gets or sets the base residential cost.
        /// </summary>
        [DataMember]
        public int? BaseResdCostAmt { get; set; }

        /// <summary>
        /// Gets or sets the ABR cost.
        /// </summary>
        [DataMember]
        public int? ABRCostAmt { get; set; }

        /// <summary>
        /// Gets or sets the roof material code.
        /// </summary>
        [DataMember]
        public string RoofMaterialCD { get; set; }

        /// <summary>
        /// Gets or sets the type of wood foundation.
        /// </summary>
        [DataMember]
        public string WoodFoundationInd { get; set; }

        /// <summary>
        /// Gets or sets the unfinished area.
        /// </summary>
        [DataMember]
        public string UnfinishedArea { get; set; }

        /// <summary>
        /// Gets or sets the finished attic area.
        /// </summary>
        [DataMember]
        public int? FinishedAtticArea { get; set; }

        /// <summary>
        /// Gets or sets the total basement area.
        /// </summary>
        [DataMember]
        public int? TotalBasementArea { get; set; }

        /// <summary>
        /// Gets or sets the walk out basement area.
        /// </summary>
        [DataMember]
        public int? WOBasementArea { get; set; }

        /// <summary>
        /// Gets or sets the finished basement area.
        /// </summary>
        [DataMember]
        public int? FBasementArea { get; set; }

        /// <summary>
        /// Gets or sets the open breeze area.
        /// </summary>
        [DataMember]
        public int? OpenBreezeArea { get; set; }

        /// <summary>
        /// Gets or sets the enclosed breeze area.
        /// </summary>
        [DataMember]
        public int? EnclBreezeArea { get; set; }

        /// <summary>
        /// Gets or sets the open porch type code.
        /// </summary>
        [DataMember]
        public int? OpenPorchTCD { get; set; }

        /// <summary>
        /// Gets or sets the open porch total area.
        /// </summary>
        [DataMember]
        public int? OpenPorchArea { get; set; }

        /// <summary>
        /// Gets or sets the enclosed porch type code.
        /// </summary>
        [DataMember]
        public string EnclPorchTCD { get; set; }

        /// <summary>
        /// Gets or sets the enclosed porch total area.
        /// </summary>
        [DataMember]
        public int? EnclPorchArea { get; set; }

        /// <summary>
        /// Gets or sets the covered stoop area.
        /// </summary>
        [DataMember]
        public int? CoveredStoopArea { get; set; }

        /// <summary>
        /// Gets or sets the covered patio area.
        /// </summary>
        [DataMember]
        public int? CoveredPatioArea { get; set; }

        /// <summary>
        /// Gets or sets the screened/alum/enclosed type code.
        /// </summary>
        [DataMember]
        public string ScreenAlumEnclTCd { get; set; }

        /// <summary>
        /// Gets or sets the screened/alum/enclosed area.
        /// </summary>
        [DataMember]
        public int? ScreenAlumEnclArea { get; set; }

        /// <summary>
        /// Gets or sets the screened pool enclosed area.
        /// </summary>
        [DataMember]
        public int? ScreenPoolEnclArea { get; set; }

        /// <summary>
        /// Gets or sets the balcony area.
        /// </summary>
        [DataMember]
        public int? BalconyArea { get; set; }

        /// <summary>
        /// Gets or sets the deck area.
        /// </summary>
        [DataMember]
        public int? DeckArea { get; set; }

        /// <summary>
        /// Gets or sets the number of hearths.
        /// </summary>
        [DataMember]
        public int? NumHearth { get; set; }

        /// <summary>
        /// Gets or sets the total number of chimneys.
        /// </summary>
        [DataMember]
        public int? NumChimneys { get; set; }

        /// <summary>
        /// Gets or sets the prefabricated metal chimney.
        /// </summary>
        [DataMember]
        public int? NumPrefabMetal { get; set; }

        /// <summary>
        /// Gets or sets the number of extra bathrooms.
        /// </summary>
        [DataMember]
        public int? NumExtraBath { get; set; }

        /// <summary>
        /// Gets or sets the number of half bathrooms.
        /// </summary>
        [DataMember]
        public int? NumHalfBaths { get; set; }

        /// <summary>
        /// Gets or sets the garage number of cars.
        /// </summary>
        [DataMember]
        public int? GarageNumCars { get; set; }

        /// <summary>
        /// Gets or sets the garage total area.
        /// </summary>
        [DataMember]
        public int? GarageArea { get; set; }

        /// <summary>
        /// Gets or sets the garage type code.
        /// </summary>
        [DataMember]
        public string GarageTCd { get; set; }

        /// <summary>
        /// Gets or sets the air conditioner code.
        /// </summary>
        [DataMember]
        public string AirCondCD { get; set; }

        /// <summary>
        /// Gets or sets the garage addition.
        /// </summary>
        [DataMember]
        public int? GarageAdditionArea { get; set; }

        /// <summary>
        /// Gets or sets the TWA category code.
        /// </summary>
        [DataMember]
        public string TWACategoryCd { get; set; }

        /// <summary>
        /// Gets or sets the TWA story code.
        /// </summary>
        [DataMember]
        public string TWAStoryCd { get; set; }

        /// <summary>
        /// Gets or sets the TWA basement indicator.
        /// </summary>
        [DataMember]
        public string TWABasementInd { get; set; }

        /// <summary>
        /// Gets or sets the TWA area.
        /// </summary>
        [DataMember]
        public int? TWAArea { get; set; }

        /// <summary>
        /// Gets or sets the built in description.
        /// </summary>
        [DataMember]
        public string BuiltInsDesc { get; set; }

        /// <summary>
        /// Gets or sets the built in amount.
        /// </summary>
        [DataMember]
        public int? BuiltInsAmt { get; set; }

        /// <summary>
        /// Gets or sets the kitchenette package numbers.
        /// </summary>
        [DataMember]
        public int? KitchenettePkgNo { get; set; }

        /// <summary>
        /// Gets or sets the additional feature cost.
        /// </summary>
        [DataMember]
        public int? AddFeatureCostAmt { get; set; }

        /// <summary>
        /// Gets or sets the land improvement description.
        /// </summary>
        [DataMember]
        public string LandImproveDesc { get; set; }

        /// <summary>
        /// Gets or sets the land improvement amount.
        /// </summary>
        [DataMember]
        public int? LandImproveAmt { get; set; }

        /// <summary>
        /// Gets or sets the misc feature total cost.
        /// </summary>
        [DataMember]
        public int? MiscFeatTotalCost { get; set; }

        /// <summary>
        /// Gets or sets the total ABR cost amount.
        /// </summary>
        [DataMember]
        public int? TotalABRCostAmt { get; set; }

        /// <summary>
        /// Gets or sets the construction class code.
        /// </summary>
        [DataMember]
        public string ConstClsCD { get; set; }

        /// <summary>
        /// Gets or sets the location multiplier.
        /// </summary>
        [DataMember]
        public decimal? LocMultiplier { get; set; }

        /// <summary>
        /// Gets or sets the total replacement cost.
        /// </summary>
        [DataMember]
        public int? TotalReplacementCost { get; set; }

        /// <summary>
        /// Gets or sets the agent inspection date.
        /// </summary>
        [DataMember]
        public DateTime? AgentInspectionDt { get; set; }
        #endregion
    }
}
