/*
 * Holds one tax identity row, pairing the TaxIdTcd code with the TaxId value, as a serializable
 * XSetRow subtype.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class TaxIdentityRow : XSetRow
    {
        #region Public Properties

        [DataMember]
        public Nullable<System.Int32> ParentXSETID { get; set; }

        [DataMember]
        public Nullable<System.Int32> LinkInd { get; set; }

        [DataMember]
        public string TaxIdTcd { get; set; }

        /// <summary>
        /// TaxId is kept as a string, so its characters are carried exactly as given with no
        /// numeric conversion.
        /// </summary>
        [DataMember]
        public string TaxId { get; set; }

        #endregion Public Properties
    }
}
