/*
 * Holds one costed item as a data contract of nullable numbers and strings. TotalCostAmt is stored
 * as given rather than computed from the equipment, labor and material amounts, so nothing keeps
 * it equal to their sum.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class DwellValuationItemRow : XSetRow
	{
       
		[DataMember]
        public int? ParentXSETID { get; set; }
        [DataMember]
        public int? LinkInd { get; set; }
        [DataMember]
        public String Description { get; set; }
        [DataMember]
        public int? NumUnits { get; set; }
        [DataMember]
        public String BldgSystemCd { get; set; }
        [DataMember]
        public decimal? EquipmentCostAmt { get; set; }
        [DataMember]
        public decimal? LaborCostAmt { get; set; }
        [DataMember]
        public decimal? MaterialCostAmt { get; set; }
        [DataMember]
        public decimal? TotalCostAmt { get; set; }
		
	}

}
