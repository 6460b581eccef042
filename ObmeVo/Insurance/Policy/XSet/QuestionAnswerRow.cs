using System.Runtime.Serialization;
using System.ServiceModel;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information for a QuestionAnswer XSET (see also xsetBasic.xsetQuestionAnswers X_Set enum code)
    /// </summary>
    [DataContract]
    public class QuestionAnswerRow : XSetRow
    {
        #region PUBLIC PROPERTIES

        /// <summary>
        /// Reference to a parent XSET
        /// </summary>
        [DataMember]
        public int? ParentXSETID { get; set; }

        /// <summary>
        /// Reference to another XSET
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// Gets a reference to a supercedent Verify request, in case this Verify was plowed over.
        /// </summary>
        [DataMember]
        public int? VRefXSETID { get; set; }

        /// <summary>
        /// Gets the package reference ID
        /// </summary>
        [DataMember]
        public int? PKGRefXSETID { get; set; }

        /// <summary>
        /// Gets or sets the question code
        /// </summary>
        [DataMember]
        public string QuestionCd { get; set; }

        /// <summary>
        /// Gets or sets the Yes/No Code
        /// </summary>
        [DataMember]
        public string YesNoCd { get; set; }

        /// <summary>
        /// Gets or sets the explanation
        /// </summary>
        [DataMember]
        public string Explanation { get; set; }

        #endregion
    }
}
