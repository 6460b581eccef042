/*
 * Holds details of one benefit plan as a data contract derived from XSetRow. AssetValAmt is a
 * decimal while the participant, employee and asset counts are ints, and any member may be null.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class EmployeeBenefitPlanInfoRow : XSetRow
	{
       
		[DataMember]
        public int? RefXSETID { get; set; }
        [DataMember]
        public int? LinkInd { get; set; }
        [DataMember]
        public String ERISAInd { get; set; }
        [DataMember]
        public String PlanName { get; set; }
        [DataMember]
        public decimal? AssetValAmt { get; set; }
        [DataMember]
        public int? NumPlanParticipants { get; set; }
        [DataMember]
        public int? NumEmployees { get; set; }
        [DataMember]
        public String StateLSFRInd { get; set; }
        [DataMember]
        public int? NumHPAssets { get; set; }
		
	}

}
