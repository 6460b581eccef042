using System.Runtime.Serialization;
using System.ServiceModel;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds specific information on a QuestionAnswers XSET (see also xsetBasic.xsetQuestionAnswers X_Set enum code)
    /// </summary>
    [DataContract]
    public class QuestionAnswersRow : XSetRow
    {
        #region PUBLIC PROPERTIES

        /// <summary>
        /// Reference to former wesbiteanswer XSETID, needed for conversion only
        /// </summary>
        [DataMember]
        public int? RefXSETID { get; set; }

        /// <summary>
        /// Reference to a former XSET, needed for conversion only
        /// </summary>
        [DataMember]
        public int? LinkInd { get; set; }
        /// <summary>
        /// Reference to the XSetPackage Xset
        /// </summary>
        [DataMember]
        public int? PkgRefXSETId { get; set; }
        #endregion
    }
}
