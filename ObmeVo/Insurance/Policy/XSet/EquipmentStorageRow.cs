/*
 * Holds storage details as a data contract. Both maximum-value members are ints, so amounts carry
 * no fractional part.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class EquipmentStorageRow : XSetRow
	{
       
		[DataMember]
        public int? ParentXSETID { get; set; }
        [DataMember]
        public int? LinkInd { get; set; }
        [DataMember]
        public int? NumMonths { get; set; }
        [DataMember]
        public int? MaxValInBldg { get; set; }
        [DataMember]
        public int? MaxValOutsideBldg { get; set; }
        [DataMember]
        public String SecurityType { get; set; }
		
	}

}
