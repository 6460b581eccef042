using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a Room Structure Info Xset (see also xsetRating.RoomStructureInfo X_Set enum code)
    /// </summary>
    [DataContract]
    public class RoomStructureInfoRow:XSetRow
    {
        #region PUBLIC PROPERTIES
        /// <summary>
        /// Reference to the another Xset.
        /// </summary>
        [DataMember]
        public int? ParentXSETID { get; set; }
        
        /// <summary>
        /// Reference to the former Xset, needed for conversion only.
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Gets or sets the room/structure type.
        /// </summary>
        [DataMember]
        public string Type { get; set; }

        /// <summary>
        /// Gets or sets the number of rooms/structures.
        /// </summary>
        [DataMember]
        public int? NumRoomsStructures { get; set; }

        /// <summary>
        /// Gets or sets the construction quality code.
        /// </summary>
        [DataMember]
        public string ConstQualityCd { get; set; }

        /// <summary>
        /// Gets or sets the type code.
        /// </summary>
        [DataMember]
        public string TypeCd { get; set; }
        
        /// <summary>
        /// Gets or sets the window/door/wall surface type.
        /// </summary>
        [DataMember]
        public string SurfaceCd { get; set; }
        
        /// <summary>
        /// Gets or sets the window/door/wall surface area or total surface area.
        /// </summary>
        [DataMember]
        public decimal? SurfaceArea { get; set; }
        
        /// <summary>
        /// Gets or sets the length of the handrail.
        /// </summary>
        [DataMember]
        public int? LenHandRail { get; set; }
        
        /// <summary>
        /// Gets or sets the room percent.
        /// </summary>
        [DataMember]
        public decimal? RoomPct { get; set; }
        
        /// <summary>
        /// Gets or sets the base cost.
        /// </summary>
        [DataMember]
        public decimal? BaseCostAmt { get; set; }
        
        /// <summary>
        /// Gets or sets the room/structure description.
        /// </summary>
        [DataMember]
        public string Description { get; set; }
        
        /// <summary>
        /// Gets or sets the room or structure indicator.
        /// </summary>
        [DataMember]
        public string RoomStructureInd { get; set; }
        #endregion
    }
}
