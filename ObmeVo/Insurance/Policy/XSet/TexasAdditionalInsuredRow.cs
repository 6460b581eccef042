/*
 * Holds one additional-insured row of string indicators and an interest code, using RefXSETID
 * rather than ParentXSETID as its int reference column, as a plain data contract.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class TexasAdditionalInsuredRow : XSetRow
    {
        #region Public Properties

        [DataMember]
        public Nullable<System.Int32> RefXSETID { get; set; }

        /// <summary>
        /// A null here is written as a nil element by default, and a missing element on read leaves
        /// the property null.
        /// </summary>
        [DataMember]
        public Nullable<System.Int32> LinkInd { get; set; }

        [DataMember]
        public string RelationShipInd { get; set; }

        [DataMember]
        public string PropertyCovInd { get; set; }

        [DataMember]
        public string LiabCovInd { get; set; }

        [DataMember]
        public string OccupancyInd { get; set; }

        [DataMember]
        public string InterestCd { get; set; }

        #endregion Public Properties
    }
}
