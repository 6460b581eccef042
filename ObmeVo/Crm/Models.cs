/*
 * Defines a client summary that travels as one serialized graph. A shared base holds the client's
 * identity, claims, policies and individuals, and two variants build on it: one adds contact,
 * account and open-item detail, and the other adds a document list. Each row type is nested inside
 * the class that owns its list, and each list is a List subclass with no members of its own. The
 * constructors create every list and the address object, so code that builds a summary in memory
 * can add to them right away. Unlike the search types in the same namespace, these classes carry
 * no COM interface attributes.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace ObmeVo.Crm
{
    /// <summary>
    /// Both derived summaries also carry DataContract, which the data-contract serializer requires
    /// along an inheritance chain. Base members are written before derived ones, and within each
    /// class members go in alphabetical order because no Order is given. Element names follow
    /// property names, so renaming a property changes the wire format.
    /// </summary>
    [DataContract]
    public class ClientSummaryBase
    {
        /// <summary>
        /// LossDt is a non-nullable DateTime, so a claim without a loss date serializes as
        /// DateTime.MinValue. HasComment is only a flag; the comment text is not part of the row.
        /// </summary>
        [DataContract]
        public class Claim
        {
            [DataMember] public int ClaimID { get; set; }
            [DataMember] public string ClaimNo { get; set; }
            [DataMember] public string Status { get; set; }
            [DataMember] public DateTime LossDt { get; set; }
            [DataMember] public string PolicyNo { get; set; }
            [DataMember] public bool HasComment { get; set; }
        }
        /// <summary>
        /// The list subclasses carry no DataContract attribute. The serializer handles them as
        /// collections because they derive from List.
        /// </summary>
        public class ClaimList : List<Claim> { }

        /// <summary>
        /// EffDt defaults to DateTime.MinValue when unset. LOBCd, ProducerName, CSRName and
        /// CompanyLogo are plain strings with no lookup or validation here.
        /// </summary>
        [DataContract]
        public class Policy
        {
            [DataMember] public int PolicyID { get; set; }
            [DataMember] public string PolicyNo { get; set; }
            [DataMember] public string Status { get; set; }
            [DataMember] public DateTime EffDt { get; set; }
            [DataMember] public string LOBCd { get; set; }
            [DataMember] public string ProducerName { get; set; }
            [DataMember] public string CSRName { get; set; }
            [DataMember] public string CompanyLogo { get; set; }
            [DataMember] public bool HasComment { get; set; }
        }
        public class PolicyList : List<Policy> { }

        /// <summary>
        /// A person linked to the client, with phone and email each held in a single string. Its
        /// HasComment flag works the same way as the one on Claim and Policy.
        /// </summary>
        [DataContract]
        public class Individual
        {
            [DataMember] public int ProfileID { get; set; }
            [DataMember] public string Name { get; set; }
            [DataMember] public string Phone { get; set; }
            [DataMember] public string Email { get; set; }
            [DataMember] public bool HasComment { get; set; }
        }

        public class IndividualList : List<Individual> { }

        /// <summary>
        /// The ID in ProfileID is uppercase, while the search result types in this namespace use
        /// ProfileId. Because element names follow property names, the two do not match on the
        /// wire.
        /// </summary>
        [DataMember]
        public int ProfileID { get; set; }
        [DataMember]
        public string Name { get; set; }
        [DataMember]
        public string ClientType { get; set; }
        [DataMember]
        public string ClientStatus { get; set; }
        [DataMember]
        public ClaimList Claims { get; set; }
        [DataMember]
        public PolicyList Policies { get; set; }
        [DataMember]
        public IndividualList Individuals { get; set; }

        /// <summary>
        /// Creates the three lists so that in-memory callers never see them as null. The
        /// data-contract serializer does not run this constructor when it reads a summary back, so
        /// after deserialization a list whose element was missing from the payload stays null.
        /// </summary>
        public ClientSummaryBase()
        {
            Claims = new ClaimList();
            Policies = new PolicyList();
            Individuals = new IndividualList();
        }
    }

    /// <summary>
    /// The full client view. On top of the base's claims, policies and individuals, it adds contact
    /// channels, staff names, receivables settings, sales totals and open items that carry reminder
    /// dates.
    /// </summary>
    [DataContract]
    public class ClientSummary : ClientSummaryBase
    {
        [DataMember]
        public PostalAddress Address { get; set; }
        [DataMember]
        public string Phone { get; set; }
        [DataMember]
        public string Fax { get; set; }
        [DataMember]
        public string Email { get; set; }
        [DataMember]
        public string WebSite { get; set; }
        [DataMember]
        public ContactInfoList AdditionalContactInfos { get; set; }
        [DataMember]
        public string ProducerName { get; set; }
        [DataMember]
        public string CSRName { get; set; }
        [DataMember]
        public string AccountingContactName { get; set; }
        [DataMember]
        public DateTime ClientSinceDt { get; set; }
        /// <summary>
        /// A list of labelled balances. IsOverdue is stored for each period; it is not derived from
        /// Balance here.
        /// </summary>
        [DataMember]
        public BalancePeriodList BalancePeriods { get; set; }
        [DataMember]
        public string ReceivableTerms { get; set; }
        /// <summary>
        /// GenerateFinanceCharges and PrintMonthlyStatements are strings rather than bools, so
        /// their allowed values are decided by the code that fills them.
        /// </summary>
        [DataMember]
        public string GenerateFinanceCharges { get; set; }
        [DataMember]
        public string PrintMonthlyStatements { get; set; }
        /// <summary>
        /// The four sales totals are decimals, so amounts keep exact cents, and an unset total
        /// reads as 0.
        /// </summary>
        [DataMember]
        public decimal SalesAgencyBillYTD { get; set; }
        [DataMember]
        public decimal SalesAgencyBillFuture { get; set; }
        [DataMember]
        public decimal SalesDirectBillYTD { get; set; }
        [DataMember]
        public decimal SalesDirectBillFuture { get; set; }
        [DataMember]
        public OpenItemList OpenItems { get; set; }

        /// <summary>
        /// Runs after the base constructor, so a new ClientSummary starts with the three base lists
        /// plus the address, contact, balance and open-item objects already created. As with the
        /// base, deserialization does not run this constructor.
        /// </summary>
        public ClientSummary()
        {
            Address = new PostalAddress();
            AdditionalContactInfos = new ContactInfoList();
            BalancePeriods = new BalancePeriodList();
            OpenItems = new OpenItemList();
        }
        [DataContract]
        public class ContactInfo
        {
            [DataMember]
            public string Type { get; set; }
            [DataMember]
            public string Contact { get; set; }
            [DataMember]
            public string Description { get; set; }
        }
        public class ContactInfoList : List<ContactInfo> { }
        [DataContract]
        public class BalancePeriod
        {
            [DataMember]
            public string Label { get; set; }
            [DataMember]
            public decimal Balance { get; set; }
            [DataMember]
            public bool IsOverdue { get; set; }
        }
        public class BalancePeriodList : List<BalancePeriod> { }
        [DataContract]
        public class OpenItem
        {
            [DataMember]
            public int NoteID { get; set; }
            [DataMember]
            public DateTime ReminderDt { get; set; }
            [DataMember]
            public string NoteTitle { get; set; }
            [DataMember]
            public DateTime LastUpdateDt { get; set; }
        }
        public class OpenItemList : List<OpenItem> { }
    }


    /// <summary>
    /// The lighter variant: the base identity and lists plus a flat list of document entries,
    /// without the contact and account detail.
    /// </summary>
    [DataContract]
    public class ClientSummaryWithDocTree : ClientSummaryBase
    {
        [DataMember]
        public DocTreeItemList DocTree { get; set; }

        public ClientSummaryWithDocTree()
        {
            DocTree = new DocTreeItemList();
        }

        /// <summary>
        /// The list is flat: any hierarchy lives in the folder and group IDs that each entry
        /// carries, not in nesting. DocTypeID is a single char, while the other IDs are ints.
        /// </summary>
        [DataContract]
        public class DocTreeItem
        {
            [DataMember] public int TFDocumentID { get; set; }
            [DataMember] public int OwnerID { get; set; }
            [DataMember] public char DocTypeID { get; set; }
            [DataMember] public int RefID { get; set; }
            [DataMember] public int TFFolderID { get; set; }
            [DataMember] public int TFGroupID { get; set; }
            [DataMember] public string TFGroupName { get; set; }
            [DataMember] public int TFileIndex { get; set; }
            [DataMember] public string Filename { get; set; }
            [DataMember] public string Description { get; set; }
        }

        public class DocTreeItemList : List<DocTreeItem> { }
    }
}
