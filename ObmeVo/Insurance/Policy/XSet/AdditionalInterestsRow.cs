using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Group row of the additional interests of one record; carries only its link.
    /// </summary>
    [DataContract]
    public class AdditionalInterestsRow : XSetRow
    {
        [DataMember]
        public int? RefXSETID { get; set; }
    }
}
