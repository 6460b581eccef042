/*
 * Holds specific rating values for one property item as a data contract row. The rates and
 * multiplier are decimal?, so they keep exact digits, and null means not supplied.
 */
#pragma warning disable
using System;

using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet {
    //DataContract: CommlPropSpecificRatingRow
    [DataContract()]
    public partial class CommlPropSpecificRatingRow : XSetRow 
    {

        [DataMember()]
        public System.Nullable<int> ParentXSETID { get; set; }

        [DataMember()]
        public System.Nullable<int> LinkInd { get; set; }

        [DataMember()]
        public System.Nullable<decimal> BldgRt { get; set; }

        [DataMember()]
        public System.Nullable<decimal> PersonalPropertyRt { get; set; }

        [DataMember()]
        public string Grp2Symbol { get; set; }

        /// <summary>
        /// Grp2Multiplier is only stored, and no member here applies it to BldgRt or
        /// PersonalPropertyRt.
        /// </summary>
        [DataMember()]
        public System.Nullable<decimal> Grp2Multiplier { get; set; }

        [DataMember()]
        public System.Nullable<decimal> PublishedAtCoInsPct { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> RtEffDt { get; set; }
    }

} // end ObmeVo.Insurance.Policy.XSet namespace
#pragma warning restore
