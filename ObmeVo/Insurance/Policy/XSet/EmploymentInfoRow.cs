/*
 * Holds one occupation entry with year counts as a data contract. The year members are ints, so
 * only whole years are stored, and each may be null.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class EmploymentInfoRow : XSetRow
	{
       
		[DataMember]
        public int? ParentXSETID { get; set; }
        [DataMember]
        public int? LinkInd { get; set; }
        [DataMember]
        public String OccupationClsCd { get; set; }
        [DataMember]
        public String OccupationDesc { get; set; }
        [DataMember]
        public int? EmployedYrs { get; set; }
        [DataMember]
        public int? CurEmpYrs { get; set; }
        [DataMember]
        public int? PrevOccupationYrs { get; set; }
		
	}

}
