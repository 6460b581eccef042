/*
 * Holds supplemental rating figures for one row as a data contract on XSetRow. GrossRcpts, Milage
 * and PwrUnits are each kept as four separate values, for Prev, Last, Curr and Next year, and
 * there are also vehicle counts and flags. The class only stores these values and does not relate
 * the years or the counts to one another.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Represents the necessary field settings for generating AUTOBSupplRatingXSID GarratixBinderTree.XSetData
    /// </summary>
    [DataContract()]
    public class AUTOBSupplRatingRow : XSetRow
    {
        /// <summary>
        /// This member serializes under the exact name ParentXSetID, so XML that uses the
        /// ParentXSETID spelling of other rows will not bind to it.
        /// </summary>
        [DataMember()]
        public Int32? ParentXSetID { get; set; }
        [DataMember()]
        public Int32? LinkInd { get; set; }
        [DataMember()]
        public string WorkCompInd { get; set; }
        [DataMember()]
        public decimal? CurrYrGrossRcpts { get; set; }
        [DataMember()]
        public decimal? NextYrGrossRcpts { get; set; }
        [DataMember()]
        public string GrossRcptsBasisInd { get; set; }
        /// <summary>
        /// The Milage values are decimal, so a figure such as 12500.5 keeps its fraction, while the
        /// PwrUnits counts below are Int32 and hold whole numbers only.
        /// </summary>
        [DataMember()]
        public decimal? PrevYrMilage { get; set; }
        [DataMember()]
        public decimal? LastYrMilage { get; set; }
        [DataMember()]
        public decimal? CurrYrMilage { get; set; }
        [DataMember()]
        public decimal? NextYrMilage { get; set; }
        [DataMember()]
        public Int32? PrevYrPwrUnits { get; set; }
        [DataMember()]
        public Int32? LastYrPwrUnits { get; set; }
        [DataMember()]
        public Int32? CurrYrPwrUnits { get; set; }
        [DataMember()]
        public Int32? NextYrPwrUnits { get; set; }
        [DataMember()]
        public decimal? PrevYrGrossRcpts { get; set; }
        [DataMember()]
        public decimal? LastYrGrossRcpts { get; set; }
        [DataMember()]
        public string RatingStateCD { get; set; }
        [DataMember()]
        public Int32? NumVehCovered { get; set; }
        [DataMember()]
        public Int32? NumVehInFleet { get; set; }
        [DataMember()]
        public Int32? NumVehPDDisc { get; set; }
    }
}
