/*
 * Holds one name record on an XSetRow subclass: name parts, an index name, entity and role codes,
 * birth and gender data, tax and non-tax identifiers, an iteration number and four spare text
 * members. Beside ParentXSETID there are two more nullable ints, VRefXSETID and PkgRefXSETID.
 * Nothing builds IndexName from FName, MName and LName, so a caller that changes the parts must
 * set IndexName itself. Every member is nullable, and the names are part of the serialized
 * contract.
 */
using System;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    [DataContract]
    public class NameInfoRow : XSetRow
    {
        [DataMember]
        public int? ParentXSETID { get; set; }

        [DataMember]
        public int? LinkInd { get; set; }

        /// <summary>
        /// VRefXSETID and PkgRefXSETID are independent nullable ints; either can be set without the
        /// other.
        /// </summary>
        [DataMember]
        public int? VRefXSETID { get; set; }

        [DataMember]
        public int? PkgRefXSETID { get; set; }

        [DataMember]
        public string NameGrpCd { get; set; }

        [DataMember]
        public string NameTcd { get; set; }

        [DataMember]
        public string SupplementaryNameCd { get; set; }

        [DataMember]
        public string NamePrefix { get; set; }

        [DataMember]
        public string FName { get; set; }

        [DataMember]
        public string MName { get; set; }

        [DataMember]
        public string LName { get; set; }

        [DataMember]
        public string NameSuffix { get; set; }

        [DataMember]
        public string IndexName { get; set; }

        [DataMember]
        public string LegalEntityCd { get; set; }

        [DataMember]
        public DateTime? BirthDt { get; set; }

        [DataMember]
        public string GenderCd { get; set; }

        [DataMember]
        public string MaritalStatusCd { get; set; }

        [DataMember]
        public string TaxIdTcd { get; set; }

        /// <summary>
        /// TaxId and NonTaxId are strings, so leading zeros and punctuation pass through unchanged.
        /// </summary>
        [DataMember]
        public string TaxId { get; set; }

        [DataMember]
        public string NonTaxIdTcd { get; set; }

        [DataMember]
        public string NonTaxId { get; set; }

        [DataMember]
        public string TitleRelationshipCd { get; set; }

        [DataMember]
        public string RoleCd { get; set; }

        [DataMember]
        public string FixedId { get; set; }

        /// <summary>
        /// IterationNo is a nullable int that is neither assigned nor checked here.
        /// </summary>
        [DataMember]
        public int? IterationNo { get; set; }

        [DataMember]
        public string NameAddrCd { get; set; }

        [DataMember]
        public string DataElement { get; set; }

        /// <summary>
        /// GNAOther1 through GNAOther4 are four separate string members, not a collection, so
        /// adding a fifth means adding a new property and changing the contract.
        /// </summary>
        [DataMember]
        public string GNAOther1 { get; set; }

        [DataMember]
        public string GNAOther2 { get; set; }

        [DataMember]
        public string GNAOther3 { get; set; }

        [DataMember]
        public string GNAOther4 { get; set; }
    }
}
