/*
 * Declares more COM-visible data-contract shapes for the CRM layer: per-client unique data fields,
 * contact import records with a separate address type, contact search rows in a short form and an
 * address-bearing form, and employee reminder rows. The item classes follow the same pattern as
 * the search types: DataMember marks what is serialized, and AutoDual gives COM clients a class
 * interface. Each list class is an empty List subclass whose default COM interface is IList. This
 * includes the wrappers for client search rows and prospect search rows.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Runtime.InteropServices;

namespace ObmeVo.Crm
{
    /// <summary>
    /// One named value inside a group of client fields. GroupName and FieldName identify the value,
    /// and Value is a string, so any typing of the value happens outside this class.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [DataContract]
    public class ClientUniqueDatum
    {
        [DataMember]
        public int UniqueDataID { get; set; }
        [DataMember]
        public string GroupName { get; set; }
        [DataMember]
        public string FieldName { get; set; }
        [DataMember]
        public string Value { get; set; }
    }

    /// <summary>
    /// Lets COM clients walk through a client's unique data via IList.
    /// </summary>
    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class ClientUniqueDatumList : List<ClientUniqueDatum>
    {
    }

    /// <summary>
    /// A contact record for import, keyed by ProfileId, with three email slots and four phone and
    /// fax strings. Addresses are carried by ContactImportAddress, which this class does not
    /// reference.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [DataContract]
    public class ContactImport
    {
        [DataMember]
        public int ProfileId { get; set; }
        [DataMember]
        public string FullName { get; set; }
        [DataMember]
        public string Email1 { get; set; }
        [DataMember]
        public string Email2 { get; set; }
        [DataMember]
        public string Email3 { get; set; }
        [DataMember]
        public string BuisnessPhone { get; set; }
        [DataMember]
        public string PrimaryPhone { get; set; }
        [DataMember]
        public string Fax { get; set; }
        [DataMember]
        public string MobilePhone { get; set; }
    }

    /// <summary>
    /// Type is an int with no enum here, so its meaning is fixed by the code that writes and reads
    /// it. This class has no list wrapper.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [DataContract]
    public class ContactImportAddress
    {
        [DataMember]
        public int Type { get; set; }
        [DataMember]
        public string AddressLine1 { get; set; }
        [DataMember]
        public string AddressLine2 { get; set; }
        [DataMember]
        public string City { get; set; }
        [DataMember]
        public string State { get; set; }
        [DataMember]
        public string Zip { get; set; }
    }

    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class ContactImportList : List<ContactImport>
    {
    }

    /// <summary>
    /// ContactId is a string, while ProfileId and OwnerProfileId are ints.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [DataContract]
    public class ContactSearchResult
    {
        [DataMember]
        public int ProfileId { get; set; }
        [DataMember]
        public string ContactType { get; set; }
        [DataMember]
        public string ContactName { get; set; }
        [DataMember]
        public string SortName { get; set; }
        [DataMember]
        public string ContactCategory { get; set; }
        [DataMember]
        public string ContactId { get; set; }
        [DataMember]
        public bool IsActive { get; set; }
        [DataMember]
        public int OwnerProfileId { get; set; }
    }

    /// <summary>
    /// Copies the eight members of ContactSearchResult and adds four address strings. The two
    /// classes share no base, so they must be kept in step by hand.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [DataContract]
    public class ContactSearchResult2
    {
        [DataMember]
        public int ProfileId {get; set;}
        [DataMember]
        public string ContactType {get; set;}
        [DataMember]
        public string ContactName {get; set;}
        [DataMember]
        public string SortName {get; set;}
        [DataMember]
        public string ContactCategory {get; set;}
        [DataMember]
        public string ContactId {get; set;}
        [DataMember]
        public bool IsActive {get; set;}
        [DataMember]
        public int OwnerProfileId {get; set;}
        [DataMember]
        public string Address {get; set;}
        [DataMember]
        public string City {get; set;}
        [DataMember]
        public string State {get; set;}
        [DataMember]
        public string ZipCode {get; set;}
    }

    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class ContactSearchResultList : List<ContactSearchResult>
    {
    }

    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class ClientSearchResultList2 : List<ClientSearchResult2>
    {
    }

    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class ProspectSearchResultList : List<ProspectSearchResult>
    {
    }

    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class ContactSearchResultList2 : List<ContactSearchResult2>
    {
    }

    /// <summary>
    /// Declared before its item type, which C# permits. COM clients see the reminders through
    /// IList.
    /// </summary>
    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class EmployeeReminderList : List<EmployeeReminderListItem>
    {
    }

    /// <summary>
    /// PriorityInd is a byte, so it holds values from 0 to 255. StartDt and LastUpdated default to
    /// DateTime.MinValue when unset. IdType and IdTypeOrder are strings that sit alongside NoteId
    /// and EntityId.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [DataContract]
    public class EmployeeReminderListItem
    {
        [DataMember]
        public string IdType { get; set; }
        [DataMember]
        public int NoteId { get; set; }
        [DataMember]
        public DateTime StartDt { get; set; }
        [DataMember]
        public string Type { get; set; }
        [DataMember]
        public string Title { get; set; }
        [DataMember]
        public DateTime LastUpdated { get; set; }
        [DataMember]
        public string ClientName { get; set; }
        [DataMember]
        public byte PriorityInd { get; set; }
        [DataMember]
        public int EntityId { get; set; }
        [DataMember]
        public string IdTypeOrder { get; set; }
    }
}
