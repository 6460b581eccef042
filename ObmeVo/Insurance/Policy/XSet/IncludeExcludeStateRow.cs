/*
 * Holds one row of a LinkInd and two code strings, StateCd and IncludedExcludedCd, as a data
 * contract.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class IncludeExcludeStateRow : XSetRow
    {
        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public String IncludedExcludedCd { get; set; }

        [DataMember]
        public String StateCd { get; set; }

    }
}
