/*
 * Holds one row of values as a data contract under a RefXSETID: type and key strings, counts and
 * dates, with no logic of its own.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class InsuredRow : XSetRow
    {

        [DataMember]
        public int? RefXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public String InsTcd { get; set; }

        [DataMember]
        public String CompanyKey { get; set; }

        /// <summary>
        /// AgencyKey is a String here but int? on GlassSignScheduleRow, so moving a value between
        /// the two needs a parse that can fail.
        /// </summary>
        [DataMember]
        public String AgencyKey { get; set; }

        [DataMember]
        public int? YrsKnownByAgent { get; set; }

        /// <summary>
        /// YrsKnownByAgent and AgentKnownSinceDt are stored independently, so neither is derived
        /// from the other and they can disagree.
        /// </summary>
        [DataMember]
        public DateTime? AgentKnownSinceDt { get; set; }

        [DataMember]
        public int? NumMembers { get; set; }

        [DataMember]
        public String SignatureInd { get; set; }

        [DataMember]
        public DateTime? SignatureDt { get; set; }

        [DataMember]
        public String RaceOrigin { get; set; }

    }
}
