using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Base of every XSet row. XSetID is zero until XSetTable.Add gives the row its id.
    /// </summary>
    [DataContract]
    public class XSetRow
    {
        [DataMember]
        public Int32 XSetID { get; set; }
    }
}
