/*
 * Holds one category code with an employee count as a nullable-only data contract; a count of zero
 * and an absent count (null) stay distinguishable.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class EmployeeCategoryRow : XSetRow
	{
       
		[DataMember]
        public int? ParentXSETID { get; set; }
        [DataMember]
        public int? LinkInd { get; set; }
        [DataMember]
        public String CategoryCd { get; set; }
        [DataMember]
        public int? EmpCount { get; set; }
		
	}

}
