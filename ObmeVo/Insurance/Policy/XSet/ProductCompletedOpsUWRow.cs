#pragma warning disable 1591

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Data contract for one underwriting question and its answer. It carries RefXSETID and
    /// VRefXSETID as separate references, plus a question code, a YesNoCd answer held as a string
    /// rather than a bool, and free text for the explanation. Nothing here requires an explanation
    /// for any particular answer.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class ProductCompletedOpsUWRow : XSetRow
    {
        /// <summary>
        /// Gets or sets the value of the RefXSETID XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? RefXSETID { get; set; }
        /// <summary>
        /// Gets or sets the value of the LinkInd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? LinkInd { get; set; }
        /// <summary>
        /// Gets or sets the value of the VRefXSETID XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int? VRefXSETID { get; set; }
        /// <summary>
        /// Gets or sets the value of the QuestionCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string QuestionCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the YesNoCd XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string YesNoCd { get; set; }
        /// <summary>
        /// Gets or sets the value of the Explanation XML element.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Explanation { get; set; }
    }
}
#pragma warning restore 1591
