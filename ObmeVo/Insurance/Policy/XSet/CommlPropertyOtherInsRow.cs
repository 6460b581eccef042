/*
 * Records coverage held with another company for a property row, as a data contract of optional
 * members. The serializer reads and writes it by name, and the class adds no logic of its own.
 */
#pragma warning disable
using System;

using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet {
    //DataContract: CommlPropertyOtherInsRow
    [DataContract()]
    public partial class CommlPropertyOtherInsRow : XSetRow 
    {

        [DataMember()]
        public System.Nullable<int> RefXSETID { get; set; }

        [DataMember()]
        public System.Nullable<int> LinkInd { get; set; }

        [DataMember()]
        public string SubjectInsCd { get; set; }

        [DataMember()]
        public string CovCD { get; set; }

        [DataMember()]
        public string NAICCD { get; set; }

        [DataMember()]
        public string CompanyName { get; set; }

        [DataMember()]
        public System.Nullable<System.DateTime> EffDt { get; set; }

        /// <summary>
        /// EffDt and ExpDt are not checked against each other.
        /// </summary>
        [DataMember()]
        public System.Nullable<System.DateTime> ExpDt { get; set; }

        /// <summary>
        /// TotalCovAmt and ParticipationPct are int?, so they hold whole numbers only, up to
        /// 2,147,483,647. A participation of 12.5, for example, cannot be stored.
        /// </summary>
        [DataMember()]
        public System.Nullable<int> TotalCovAmt { get; set; }

        [DataMember()]
        public System.Nullable<int> ParticipationPct { get; set; }

        [DataMember()]
        public string BasisCd { get; set; }

        [DataMember()]
        public string PolicyNo { get; set; }
    }

} // end ObmeVo.Insurance.Policy.XSet namespace
#pragma warning restore
