/*
 * Adds two ownership indicators, two usage values and three first-licence dates to XSetRow.
 * ParentXSetId is cased differently from the ParentXSETID of most rows, and it serializes under
 * that exact spelling.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class MassDriverRow : XSetRow
    {
        [DataMember]
        public int? ParentXSetId { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public string OwnerAuto1Ind { get; set; }

        [DataMember]
        public string OwnerAuto2Ind { get; set; }

        /// <summary>
        /// UsePct1 and UsePct2 are strings, not numbers, so any text passes through unparsed.
        /// </summary>
        [DataMember]
        public string UsePct1 { get; set; }

        [DataMember]
        public string UsePct2 { get; set; }

        [DataMember]
        public DateTime? FirstLicMADt { get; set; }

        [DataMember]
        public DateTime? FirstLicOtherDt { get; set; }

        [DataMember]
        public DateTime? FirstLicCycleDt { get; set; }
    }
}
