/*
 * Holds one coverage entry as a data contract. Seq is just a nullable int here; nothing assigns it
 * or checks that it is unique.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class ExcessAddExposureCoverageRow : XSetRow
	{
       
		[DataMember]
        public int? LinkInd { get; set; }
        [DataMember]
        public int? ParentXSETID { get; set; }
        [DataMember]
        public int? PKGRefXSETID { get; set; }
        [DataMember]
        public int? Seq { get; set; }
        [DataMember]
        public String EmpLiabSubjectToCd { get; set; }
        [DataMember]
        public String PollutionCovCd { get; set; }
		
	}

}
