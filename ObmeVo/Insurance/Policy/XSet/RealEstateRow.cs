using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a Real Estate Xset (see also xsetRating.RealEstate X_Set enum code)
    /// </summary>
    [DataContract]
    public class RealEstateRow: XSetRow
    {
        #region PUBLIC PROPERTIES
        /// <summary>
        /// Reference to a the related Xset.
        /// </summary>
        [DataMember]
        public int? ParentXSETID { get; set; }
        
        /// <summary>
        /// Reference to a another Xset.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Reference to parent PKGRefXSETID.
        /// </summary>
        [DataMember]
        public int? PKGRefXSETID { get; set; }
        
        /// <summary>
        /// Gets or sets interest Cd.
        /// </summary>
        [DataMember]
        public string InterestCd { get; set; }
        
        /// <summary>
        /// Gets or sets land area.
        /// </summary>
        [DataMember]
        public int? LandArea { get; set; }
        
        /// <summary>
        /// Gets or sets number of diving boards.
        /// </summary>
        [DataMember]
        public int? NumDivingBoards { get; set; }

        /// <summary>
        /// Gets or sets number of swimming pools.
        /// </summary>
        [DataMember]
        public int? NumSwimmingPools { get; set; }
        
        /// <summary>
        /// Gets or sets number of apartments.
        /// </summary>
        [DataMember]
        public int? NumApartments { get; set; }

        /// <summary>
        /// Gets or sets occupancy Cd.
        /// </summary>
        [DataMember]
        public string OccupancyCd { get; set; }

        /// <summary>
        /// Gets or sets real estate Tcd.
        /// </summary>
        [DataMember]
        public string RealEstateTcd { get; set; }

        /// <summary>
        /// Gets or sets the year built.
        /// </summary>
        [DataMember]
        public int? YrBuilt { get; set; }

        /// <summary>
        /// Gets or sets number of stories.
        /// </summary>
        [DataMember]
        public decimal? NumStories { get; set; }
        #endregion
    }
}
