/*
 * Holds one employee's hiring, pay and work-schedule details as a data contract derived from
 * XSetRow, with no logic. Every member is nullable or a string, so an unset value serializes as
 * nil. Amount and rate members are decimals, while hours, days, counts and last-year earnings are
 * ints and hold whole numbers only.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class EmployeeInfoRow : XSetRow
	{
       
		[DataMember]
        public int? RefXSETID { get; set; }
        [DataMember]
        public int? LinkInd { get; set; }
        [DataMember]
        public DateTime? HiredDt { get; set; }
        [DataMember]
        public String HiredStateCd { get; set; }
        [DataMember]
        public String EmpStatusCd { get; set; }
        [DataMember]
        public String OccupationDesc { get; set; }
        [DataMember]
        public int? NumDependents { get; set; }
        /// <summary>
        /// Rate is a decimal paired with the free-text RateFreq. Nothing here converts Rate into
        /// AvgWeeklyAmt or checks that the two agree.
        /// </summary>
        [DataMember]
        public decimal? Rate { get; set; }
        [DataMember]
        public String RateFreq { get; set; }
        [DataMember]
        public decimal? AvgWeeklyAmt { get; set; }
        [DataMember]
        public String FullPayInd { get; set; }
        [DataMember]
        public String SalaryContinuedInd { get; set; }
        [DataMember]
        public String OverTimeInd { get; set; }
        [DataMember]
        public int? NonOTHPWeek { get; set; }
        [DataMember]
        public String MealsInd { get; set; }
        [DataMember]
        public int? NumMeals { get; set; }
        [DataMember]
        public String RoomInd { get; set; }
        [DataMember]
        public int? NumDays { get; set; }
        [DataMember]
        public String TipsInd { get; set; }
        [DataMember]
        public decimal? AvgTipAmt { get; set; }
        /// <summary>
        /// StartTime and StdStartTime are plain nullable ints with no format attached, so how a
        /// time of day is encoded is left to the code that fills them.
        /// </summary>
        [DataMember]
        public int? StartTime { get; set; }
        [DataMember]
        public int? HrPerDay { get; set; }
        [DataMember]
        public int? HrPerWeek { get; set; }
        [DataMember]
        public int? DaysPerWeek { get; set; }
        /// <summary>
        /// The Std schedule members are stored separately from StartTime, HrPerDay, HrPerWeek and
        /// DaysPerWeek above, and no member is derived from another; for example, HrPerWeek is not
        /// computed as HrPerDay times DaysPerWeek.
        /// </summary>
        [DataMember]
        public int? StdStartTime { get; set; }
        [DataMember]
        public int? StdHrPerDay { get; set; }
        [DataMember]
        public int? StdHrPerWeek { get; set; }
        [DataMember]
        public int? StdDaysPerWeek { get; set; }
        [DataMember]
        public int? NumWeeksLastYr { get; set; }
        /// <summary>
        /// GrsEarningLastYr is an int, unlike the decimal pay amounts, so a figure such as 41250.50
        /// cannot be held without losing its cents.
        /// </summary>
        [DataMember]
        public int? GrsEarningLastYr { get; set; }
        [DataMember]
        public int? NumHrLastYr { get; set; }
        [DataMember]
        public int? HrPTWeek { get; set; }
        [DataMember]
        public String PartTimeWorkersInd { get; set; }
        [DataMember]
        public int? NumPTWorkers { get; set; }
        [DataMember]
        public int? NumFTWorkers { get; set; }
		
	}

}
