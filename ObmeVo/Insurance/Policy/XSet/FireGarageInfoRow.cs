/*
 * Holds one row of counts, codes and amounts as a data contract under a ParentXSETID, with no
 * logic of its own; every member is nullable or a string, so any field may be absent.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class FireGarageInfoRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public String Type { get; set; }

        /// <summary>
        /// The count fields are int? with no check on sign, so a negative number or null passes
        /// straight through to serialization.
        /// </summary>
        [DataMember]
        public int? NumFirePlaceGarage { get; set; }

        [DataMember]
        public String TypeCd { get; set; }

        [DataMember]
        public decimal? SurfaceArea { get; set; }

        [DataMember]
        public int? NumHearthVeh { get; set; }

        [DataMember]
        public int? NumChimneys { get; set; }

        /// <summary>
        /// AttachedInd, BasementUGInd and FireplaceGarageInd are strings, while WoodInsert is an
        /// int?, so they cannot be treated as one kind of flag.
        /// </summary>
        [DataMember]
        public String AttachedInd { get; set; }

        [DataMember]
        public String BasementUGInd { get; set; }

        [DataMember]
        public int? WoodInsert { get; set; }

        [DataMember]
        public decimal? BaseCostAmt { get; set; }

        [DataMember]
        public String FireplaceGarageInd { get; set; }

    }
}
