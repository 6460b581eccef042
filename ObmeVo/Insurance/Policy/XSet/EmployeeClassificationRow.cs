/*
 * Holds employee and location totals as a data contract. Unlike most sibling rows, it declares no
 * ParentXSETID or RefXSETID, only LinkInd and four nullable counts.
 */
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class EmployeeClassificationRow : XSetRow
	{
       
		[DataMember]
        public int? LinkInd { get; set; }
        [DataMember]
        public int? TotalOfficers { get; set; }
        [DataMember]
        public int? TotalNonOfficerEmp { get; set; }
        [DataMember]
        public int? TotalRetailLoc { get; set; }
        [DataMember]
        public int? OtherClsLoc { get; set; }
		
	}

}
