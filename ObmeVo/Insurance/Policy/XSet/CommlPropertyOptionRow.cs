/*
 * Holds one option entry as a data contract row. The option codes are strings and NumVal is a
 * decimal?, all optional and unchecked.
 */
#pragma warning disable
using System;

using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet {
    //DataContract: CommlPropertyOptionRow
    [DataContract()]
    public partial class CommlPropertyOptionRow : XSetRow 
    {

        [DataMember()]
        public System.Nullable<int> ParentXSETID { get; set; }

        [DataMember()]
        public System.Nullable<int> LinkInd { get; set; }

        [DataMember()]
        public string OptionTitleCD { get; set; }

        [DataMember()]
        public string OptionInfoCD1 { get; set; }

        [DataMember()]
        public string OptionInfoCD2 { get; set; }

        [DataMember()]
        public string NumValFmtCd { get; set; }

        [DataMember()]
        public System.Nullable<decimal> NumVal { get; set; }

        /// <summary>
        /// OptionInfoCD3 is declared after NumVal, but the serializer orders members
        /// alphabetically, so its position here does not change the output.
        /// </summary>
        [DataMember()]
        public string OptionInfoCD3 { get; set; }
    }

} // end ObmeVo.Insurance.Policy.XSet namespace
#pragma warning restore
