/*
 * Holds two free-text operation fields plus link ints as a data contract, with no validation.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class EquipmentGroupCoverageRow : XSetRow
	{
       
		[DataMember]
        public int? ParentXSETID { get; set; }
        [DataMember]
        public int? LinkInd { get; set; }
        [DataMember]
        public String OperationType { get; set; }
        [DataMember]
        public String OperationTerritory { get; set; }
		
	}

}
