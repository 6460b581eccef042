/*
 * Holds additional exposure details as a data contract derived from XSetRow, mixing decimal
 * amounts, int counts and free-text descriptions with no logic. Every member can be null, and each
 * wire name is the property name.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class ExcessAdditionalExposureRow : XSetRow
	{
       
		[DataMember]
        public int? LinkInd { get; set; }
        [DataMember]
        public int? RefXSETID { get; set; }
        [DataMember]
        public int? PKGRefXSETID { get; set; }
        [DataMember]
        public String AdvtMediaUsedCd { get; set; }
        [DataMember]
        public decimal? AdvertisingCostAmt { get; set; }
        [DataMember]
        public String EmpLiabSubjectToCd { get; set; }
        [DataMember]
        public int? NumDoctors { get; set; }
        [DataMember]
        public int? NumNurses { get; set; }
        [DataMember]
        public int? NumHospitalBeds { get; set; }
        [DataMember]
        public String EPANo { get; set; }
        [DataMember]
        public String PollutionCovCd { get; set; }
        /// <summary>
        /// The three gross-sales members are stored independently; none is a running total of the
        /// others, and nothing checks their order.
        /// </summary>
        [DataMember]
        public decimal? GrsSaleLastYr { get; set; }
        [DataMember]
        public decimal? GrsSaleLast2Yrs { get; set; }
        [DataMember]
        public decimal? GrsSaleLast3Yrs { get; set; }
        /// <summary>
        /// NumStories is a decimal, so a value such as 2.5 is kept, while NumUnits and the pool and
        /// board counts are ints.
        /// </summary>
        [DataMember]
        public decimal? NumStories { get; set; }
        [DataMember]
        public int? NumUnits { get; set; }
        [DataMember]
        public int? NumSwimmingPools { get; set; }
        [DataMember]
        public int? NumDivingBoards { get; set; }
        [DataMember]
        public String ContractorJobsPerformed { get; set; }
        [DataMember]
        public String ContractorAgreement { get; set; }
        [DataMember]
        public String ProtectiveLiabDesc { get; set; }
		
	}

}
