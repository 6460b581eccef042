/*
 * Holds one row of state and plan codes as a data contract under a RefXSETID and LinkInd.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class LiabilityStateRatingRow : XSetRow
    {

        [DataMember]
        public int? RefXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public String StateCd { get; set; }

        [DataMember]
        public String ParticipatingPlanDescCd { get; set; }

        [DataMember]
        public String RetroRtgPlanCd { get; set; }

        /// <summary>
        /// RetroRtgPlanYrs is a String, not a number, so any arithmetic on it needs a parse that
        /// can fail.
        /// </summary>
        [DataMember]
        public String RetroRtgPlanYrs { get; set; }

    }
}
