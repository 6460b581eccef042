/*
 * Provides one general-purpose row as a data contract, with three nullable int slots and five
 * string slots plus RefXSETID and LinkInd.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class Generic_XSETRow : XSetRow
    {
        [DataMember]
        public int? RefXSETID { get; set; }
        
        [DataMember]
        public int? LinkInd { get; set; }
        
        /// <summary>
        /// This class gives ID1 to ID3 and Val1 to Val5 no fixed meaning, so the slot that each
        /// writer and reader uses for a value must stay the same on both sides.
        /// </summary>
        [DataMember]
        public int? ID1 { get; set; }
        
        [DataMember]
        public int? ID2 { get; set; }
        
        [DataMember]
        public int? ID3 { get; set; }
        
        [DataMember]
        public String Val1 { get; set; }
        
        [DataMember]
        public String Val2 { get; set; }
        
        [DataMember]
        public String Val3 { get; set; }
        
        [DataMember]
        public String Val4 { get; set; }
        
        [DataMember]
        public String Val5 { get; set; }
        
    }
}
