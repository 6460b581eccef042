/*
 * Declares the data shapes that search and note operations hand to callers: individual search rows
 * in a short form and an address-bearing form, a note with its reminder and recurrence settings,
 * note search rows, a postal address and prospect search rows. Each item class opts into
 * data-contract serialization, so only members marked DataMember are written. Each one also uses
 * AutoDual, so COM clients get a generated class interface for reading its properties. The list
 * classes add no members of their own; they let a generic List reach COM callers through the
 * non-generic IList as the default interface. None of the types holds logic or validation.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Runtime.Serialization;
using System.Runtime.InteropServices;

namespace ObmeVo.Crm
{
    /// <summary>
    /// One row of an individual search. ProfileId and OwnerProfileId are plain ints, so an unset
    /// one reads as 0 rather than null.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [DataContract]
    public class IndividualSearchResult
    {
        [DataMember]
        public int ProfileId { get; set; }
        [DataMember]
        public string ContactType { get; set; }
        [DataMember]
        public string IndividualName { get; set; }
        [DataMember]
        public string SortName { get; set; }
        [DataMember]
        public string IndividualCode { get; set; }
        [DataMember]
        public bool IsActive { get; set; }
        [DataMember]
        public int OwnerProfileId { get; set; }
    }

    /// <summary>
    /// Carries the same seven members as IndividualSearchResult plus four address strings. The two
    /// classes share no base type, so a field added to one has to be added to the other by hand,
    /// and neither can be passed where the other is expected.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [DataContract]
    public class IndividualSearchResult2
    {
        [DataMember]
        public int ProfileId { get; set; }
        [DataMember]
        public string ContactType { get; set; }
        [DataMember]
        public string IndividualName { get; set; }
        [DataMember]
        public string SortName { get; set; }
        [DataMember]
        public string IndividualCode { get; set; }
        [DataMember]
        public bool IsActive { get; set; }
        [DataMember]
        public int OwnerProfileId { get; set; }
        [DataMember]
        public string Address { get; set; }
        [DataMember]
        public string City { get; set; }
        [DataMember]
        public string State { get; set; }
        [DataMember]
        public string ZipCode { get; set; }
    }

    /// <summary>
    /// ClassInterfaceType.None suppresses the generated class interface, and ComDefaultInterface
    /// makes the non-generic IList the interface that COM clients bind to by default.
    /// </summary>
    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class IndividualSearchResultList : List<IndividualSearchResult>
    {
    }

    /// <summary>
    /// Same COM arrangement as IndividualSearchResultList, applied to the address-bearing rows.
    /// </summary>
    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class IndividualSearchResultList2 : List<IndividualSearchResult2>
    {
    }

    /// <summary>
    /// A note with optional reminder and recurrence settings. ReminderStart and ReminderEnd are
    /// value types, so a note built without them carries DateTime.MinValue, and nothing here ties
    /// the Reminder flag to whether those dates are meaningful.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [DataContract]
    public class Note
    {
        [DataMember]
        public string Title { get; set; }
        [DataMember]
        public string Text { get; set; }
        [DataMember]
        public int Assigned { get; set; }
        [DataMember]
        public bool Reminder { get; set; }
        [DataMember]
        public DateTime ReminderStart { get; set; }
        [DataMember]
        public DateTime ReminderEnd { get; set; }
        /// <summary>
        /// Recurrence is spread over daily, weekly, monthly and yearly groups of members. The
        /// interval, day and count values are strings, so no range or format is enforced here.
        /// </summary>
        [DataMember]
        public string RecurrenceType { get; set; }
        [DataMember]
        public string RecurrenceDailyType { get; set; }
        [DataMember]
        public string RecurrenceDailyEvery { get; set; }
        [DataMember]
        public string RecurrenceWeeklyEvery { get; set; }
        /// <summary>
        /// Seven independent flags, Sunday through Saturday; any combination, including none, can
        /// be set alongside any RecurrenceType value.
        /// </summary>
        [DataMember]
        public bool RecurrenceWeeklySunday { get; set; }
        [DataMember]
        public bool RecurrenceWeeklyMonday { get; set; }
        [DataMember]
        public bool RecurrenceWeeklyTuesday { get; set; }
        [DataMember]
        public bool RecurrenceWeeklyWednesday { get; set; }
        [DataMember]
        public bool RecurrenceWeeklyThursday { get; set; }
        [DataMember]
        public bool RecurrenceWeeklyFriday { get; set; }
        [DataMember]
        public bool RecurrenceWeeklySaturday { get; set; }
        [DataMember]
        public string RecurrenceMonthlyInterval { get; set; }
        [DataMember]
        public string RecurrenceMonthlyDays { get; set; }
        [DataMember]
        public string RecurrenceMonthlyEvery { get; set; }
        [DataMember]
        public string RecurrenceYearlyInterval { get; set; }
        [DataMember]
        public string RecurrenceYearlyDays { get; set; }
        [DataMember]
        public string RecurrenceYearlyMonth { get; set; }
    }

    /// <summary>
    /// One row of a note search. AddDt and LastUpdateDt are non-nullable, so a row missing either
    /// date shows DateTime.MinValue rather than an empty value.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [DataContract]
    public class NoteSearchResult
    {
        [DataMember]
        public int NoteID { get; set; }
        [DataMember]
        public string NoteType { get; set; }
        [DataMember]
        public string NoteTitle { get; set; }
        [DataMember]
        public string NoteLinkType { get; set; }
        [DataMember]
        public string NoteLink { get; set; }
        [DataMember]
        public string NoteOwnerName { get; set; }
        [DataMember]
        public DateTime AddDt { get; set; }
        [DataMember]
        public DateTime LastUpdateDt { get; set; }
        [DataMember]
        public string LastUpdateEmployeeName { get; set; }
    }

    /// <summary>
    /// Exposes note search rows to COM through IList, in the same way as the other list wrappers.
    /// </summary>
    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class NoteSearchResultList : List<NoteSearchResult>
    {
    }

    /// <summary>
    /// Holds up to four address lines plus city, state code, postal code and county, all as
    /// unvalidated strings. ClientSummary creates an empty instance of it in its constructor.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [DataContract]
    public class PostalAddress
    {
        [DataMember]
        public string AddressLine1 { get; set; }
        [DataMember]
        public string AddressLine2 { get; set; }
        [DataMember]
        public string AddressLine3 { get; set; }
        [DataMember]
        public string AddressLine4 { get; set; }
        [DataMember]
        public string City { get; set; }
        [DataMember]
        public string StateCd { get; set; }
        [DataMember]
        public string PostalCode { get; set; }
        [DataMember]
        public string County { get; set; }
    }

    /// <summary>
    /// Holds ProfileId and ProspectId as two separate ints, and a bool Active next to a string
    /// Status; each member is set on its own, with no link between them. ProspectSearchResultList
    /// wraps this type for COM.
    /// </summary>
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [DataContract]
    public class ProspectSearchResult
    {
        [DataMember]
        public int ProfileId { get; set; }
        [DataMember]
        public string ProspectName { get; set; }
        [DataMember]
        public string SortName { get; set; }
        [DataMember]
        public string SecondaryName { get; set; }
        [DataMember]
        public int ProspectId { get; set; }
        [DataMember]
        public string ProspectType { get; set; }
        [DataMember]
        public string Producer { get; set; }
        [DataMember]
        public string CSR { get; set; }
        [DataMember]
        public string Status { get; set; }
        [DataMember]
        public bool Active { get; set; }
        [DataMember]
        public string Address { get; set; }
        [DataMember]
        public string City { get; set; }
        [DataMember]
        public string State { get; set; }
        [DataMember]
        public string ZipCode { get; set; }
    }
}
