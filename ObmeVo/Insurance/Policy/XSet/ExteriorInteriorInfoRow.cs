/*
 * Holds one row of values as a data contract, with a ParentXSETID alongside its own fields, and
 * only stores values without computing anything.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class ExteriorInteriorInfoRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        [DataMember]
        public String Type { get; set; }

        [DataMember]
        public String ConstQualityCd { get; set; }

        [DataMember]
        public String TypeCd { get; set; }

        [DataMember]
        public String MaterialCd { get; set; }

        /// <summary>
        /// MaterialPct and BaseCostAmt are decimal?, so there is no binary floating-point rounding,
        /// and no range such as 0 to 100 is enforced on the percentage.
        /// </summary>
        [DataMember]
        public decimal? MaterialPct { get; set; }

        [DataMember]
        public decimal? BaseCostAmt { get; set; }

    }
}
