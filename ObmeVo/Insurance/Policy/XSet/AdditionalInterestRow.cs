using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Additional interest row, linked to its AdditionalInterests group row by ParentXSETID and to
    /// its record by VRefXSETID.
    /// </summary>
    [DataContract]
    public class AdditionalInterestRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }

        [DataMember]
        public int? VRefXSETID { get; set; }
    }
}
