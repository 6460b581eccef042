/*
 * Data contracts for CRM records: appointments, plus a client's e-mail addresses, certificates,
 * claims, comments, documents, individuals, notes, policies and search results. Each record class
 * is a DataContract whose [DataMember] properties are what gets serialized, and its AutoDual class
 * interface lets COM clients reach its properties. Each list class subclasses List<T> with no
 * added members and exposes IList as its default COM interface, so COM code sees a plain
 * collection. DateTime fields are not nullable, so an unset date holds DateTime.MinValue and an
 * unset number holds zero.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Runtime.InteropServices;

namespace ObmeVo.Crm
{
    /// <summary>
    /// An appointment whose end time is not stored but derived from StartDt and Duration through
    /// EndDt.
    /// </summary>
    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class Appointment
    {
        [DataMember]
        public Int32 AppointmentId { get; set; }
        [DataMember]
        public Int32 OwnerEmployeeId { get; set; }
        [DataMember]
        public DateTime StartDt { get; set; }
        /// <summary>
        /// Read as minutes by EndDt; an all-day appointment still needs a Duration for EndDt to be
        /// meaningful.
        /// </summary>
        [DataMember]
        public Int32 Duration { get; set; }
        [DataMember]
        public Boolean AllDayInd { get; set; }
        [DataMember]
        public Boolean ReocurringInd { get; set; }
        [DataMember]
        public Int16 ReminderCde { get; set; }
        [DataMember]
        public Int32 ReminderValue { get; set; }
        /// <summary>
        /// Like StartDt and DeletedDt, this is a non-nullable DateTime, so it holds
        /// DateTime.MinValue until a value is assigned.
        /// </summary>
        [DataMember]
        public DateTime LastRemindedDt { get; set; }
        [DataMember]
        public String Title { get; set; }
        [DataMember]
        public String Description { get; set; }
        [DataMember]
        public Boolean NotifiedOthersInd { get; set; }
        [DataMember]
        public Int32 DisplayAsCde { get; set; }
        [DataMember]
        public Boolean PrivateInd { get; set; }
        [DataMember]
        public Int32 GUIOptionCde { get; set; }
        [DataMember]
        public Int32 GUIFlags { get; set; }
        [DataMember]
        public Int32 CreatedByEmployeeId { get; set; }
        [DataMember]
        public Int32 DeletedByEmployeeId { get; set; }
        [DataMember]
        public DateTime DeletedDt { get; set; }
        /// <summary>
        /// Typed as byte, unlike the Boolean indicators around it, so it carries a number rather
        /// than true or false over the wire and through COM.
        /// </summary>
        [DataMember]
        public byte MeetingInd { get; set; }
        [DataMember]
        public String Location { get; set; }
        /// <summary>
        /// Serialized as part of the appointment, so its type must itself be serializable by the
        /// data contract serializer.
        /// </summary>
        [DataMember]
        public Recurrence Recurrence { get; set; }
        [DataMember]
        public bool Deleted { get; set; }

        /// <summary>
        /// Has no [DataMember] and no setter, so it is never sent; each side computes it from
        /// StartDt and Duration. Example: a StartDt of 09:00 with a Duration of 90 gives 10:30, and
        /// a Duration of 0 gives StartDt itself.
        /// </summary>
        public DateTime EndDt
        {
            get
            {
                // new TimeSpan(0, Duration, 0) reads Duration as minutes. A negative Duration
                // yields an end before the start, and a sum outside DateTime's range throws
                // ArgumentOutOfRangeException, for example a default StartDt of DateTime.MinValue
                // with any negative Duration.
                return StartDt + new TimeSpan(0, Duration, 0);
            }
        }

    }

    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class AppointmentList : List<Appointment>
    {
    }



    /// <summary>
    /// One e-mail address linked to a client. All three fields are free strings, so nothing here
    /// limits AddressType to a fixed set of values.
    /// </summary>
    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ClientAssociatedEmail
    {
        [DataMember]
        public String AddressType { get; set; }
        [DataMember]
        public String Name { get; set; }
        [DataMember]
        public String Email { get; set; }
    }

    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class ClientAssociatedEmailList : List<ClientAssociatedEmail>
    {
    }



    /// <summary>
    /// A certificate record for a client. IssueDt and AddDt default to DateTime.MinValue, and
    /// HasAdditionalInsured to false, when not set.
    /// </summary>
    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ClientCertificate
    {
        [DataMember]
        public Int32 CertificateID { get; set; }
        [DataMember]
        public String FormName { get; set; }
        [DataMember]
        public String CertHolderName { get; set; }
        [DataMember]
        public String CertHolderAddress { get; set; }
        [DataMember]
        public String PolicyNoList { get; set; }
        [DataMember]
        public String OperationsDescription { get; set; }
        [DataMember]
        public DateTime IssueDt { get; set; }
        [DataMember]
        public Int32 CancellationDays { get; set; }
        [DataMember]
        public Boolean HasAdditionalInsured { get; set; }
        [DataMember]
        public String Description { get; set; }
        [DataMember]
        public DateTime AddDt { get; set; }
        [DataMember]
        public String AddEmployeeName { get; set; }
    }

    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class ClientCertificateList : List<ClientCertificate>
    {
    }



    /// <summary>
    /// A claim record. The three amount fields are Decimal, which keeps money amounts exact instead
    /// of rounding them the way double would.
    /// </summary>
    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ClientClaim
    {
        [DataMember]
        public Int32 ClaimID { get; set; }
        [DataMember]
        public String AgencyClaimCode { get; set; }
        [DataMember]
        public String CompanyClaimCode { get; set; }
        [DataMember]
        public String Status { get; set; }
        /// <summary>
        /// LossDt, ReportedDt, PolicyEffDt and LastUpdateDt are non-nullable, so a missing date
        /// shows up as DateTime.MinValue rather than null.
        /// </summary>
        [DataMember]
        public DateTime LossDt { get; set; }
        [DataMember]
        public DateTime ReportedDt { get; set; }
        [DataMember]
        public String PolicyNo { get; set; }
        [DataMember]
        public DateTime PolicyEffDt { get; set; }
        [DataMember]
        public String NAICCode { get; set; }
        [DataMember]
        public String CauseOfLoss { get; set; }
        [DataMember]
        public String Catastrophe { get; set; }
        [DataMember]
        public String LossDescription { get; set; }
        [DataMember]
        public Decimal ProbableLossAmt { get; set; }
        [DataMember]
        public Decimal CompanyReserveAmt { get; set; }
        [DataMember]
        public Decimal TotalPaymentAmt { get; set; }
        [DataMember]
        public String LOBCd { get; set; }
        [DataMember]
        public String ProducerName { get; set; }
        [DataMember]
        public DateTime LastUpdateDt { get; set; }
        [DataMember]
        public String LastUpdateEmployeeName { get; set; }
        [DataMember]
        public String ClientName { get; set; }
    }

    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class ClientClaimList : List<ClientClaim>
    {
    }



    /// <summary>
    /// A comment record whose key and other fields are all strings, so none of them carries a
    /// numeric id.
    /// </summary>
    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ClientComment
    {
        [DataMember]
        public String CommentKey { get; set; }
        [DataMember]
        public String Item { get; set; }
        [DataMember]
        public String Level { get; set; }
        [DataMember]
        public String Comments { get; set; }
    }

    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class ClientCommentList : List<ClientComment>
    {
    }



    /// <summary>
    /// DocumentLink is a String, not a Uri, so its format is not checked when it is set or
    /// deserialized.
    /// </summary>
    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ClientDocument
    {
        [DataMember]
        public Int32 DocumentID { get; set; }
        [DataMember]
        public String Description { get; set; }
        [DataMember]
        public String FileName { get; set; }
        [DataMember]
        public String DocumentLink { get; set; }
        [DataMember]
        public DateTime LastUpdateDt { get; set; }
    }

    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class ClientDocumentList : List<ClientDocument>
    {
    }



    /// <summary>
    /// Pairs a client profile id and name with an e-mail address, the profile's class type and
    /// name, and an AllowAutoAdd flag.
    /// </summary>
    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ClientEmailSearchResult
    {
        [DataMember]
        public Int32 ProfileId { get; set; }
        [DataMember]
        public String ClientName { get; set; }
        [DataMember]
        public String EmailAddress { get; set; }
        [DataMember]
        public String ProfileClassType { get; set; }
        [DataMember]
        public String ProfileClassName { get; set; }
        [DataMember]
        public Boolean AllowAutoAdd { get; set; }
    }

    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class ClientEmailSearchResultList : List<ClientEmailSearchResult>
    {
    }



    /// <summary>
    /// A person tied to a client profile through ProfileID; BirthDt holds DateTime.MinValue when no
    /// date was given.
    /// </summary>
    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ClientIndividual
    {
        [DataMember]
        public Int32 ProfileID { get; set; }
        [DataMember]
        public String Salutation { get; set; }
        [DataMember]
        public String Name { get; set; }
        [DataMember]
        public String Title { get; set; }
        [DataMember]
        public String Relation { get; set; }
        [DataMember]
        public DateTime BirthDt { get; set; }
        [DataMember]
        public String TaxID { get; set; }
        [DataMember]
        public String LicenseNo { get; set; }
        [DataMember]
        public Boolean IsActive { get; set; }
    }

    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class ClientIndividualList : List<ClientIndividual>
    {
    }



    /// <summary>
    /// A note record with both an add date and a last-update date, each defaulting to
    /// DateTime.MinValue.
    /// </summary>
    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ClientNote
    {
        [DataMember]
        public Int32 NoteID { get; set; }
        [DataMember]
        public String NoteTitle { get; set; }
        [DataMember]
        public String RefType { get; set; }
        [DataMember]
        public String NoteLink { get; set; }
        [DataMember]
        public DateTime AddDt { get; set; }
        [DataMember]
        public DateTime LastUpdateDt { get; set; }
        [DataMember]
        public String LastUpdateEmployeeName { get; set; }
    }

    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class ClientNoteList : List<ClientNote>
    {
    }



    /// <summary>
    /// A policy record. PolicyID and PolTrackingID are separate Int32 ids, and FullTermPremium is
    /// Decimal for exact amounts.
    /// </summary>
    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ClientPolicy
    {
        [DataMember]
        public Int32 PolicyID { get; set; }
        [DataMember]
        public Int32 PolTrackingID { get; set; }
        [DataMember]
        public String PolicyNo { get; set; }
        [DataMember]
        public String Status { get; set; }
        [DataMember]
        public String LOBCd { get; set; }
        [DataMember]
        public DateTime EffDt { get; set; }
        [DataMember]
        public DateTime ExpDt { get; set; }
        [DataMember]
        public String ProducerName { get; set; }
        [DataMember]
        public String CSRName { get; set; }
        [DataMember]
        public Decimal FullTermPremium { get; set; }
        [DataMember]
        public String InsuredName { get; set; }
        [DataMember]
        public String CompanyName { get; set; }
        [DataMember]
        public String ActivityStatus { get; set; }
        [DataMember]
        public DateTime LastUpdateDt { get; set; }
    }

    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class ClientPolicyList : List<ClientPolicy>
    {
    }



    /// <summary>
    /// One row of a client search: ids, names, producer, CSR, a Status string and a separate Active
    /// flag.
    /// </summary>
    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ClientSearchResult
    {
        [DataMember]
        public Int32 ProfileId { get; set; }
        [DataMember]
        public String ClientName { get; set; }
        [DataMember]
        public String SortName { get; set; }
        [DataMember]
        public String SecondaryName { get; set; }
        [DataMember]
        public String ClientId { get; set; }
        [DataMember]
        public String ClientType { get; set; }
        [DataMember]
        public String Producer { get; set; }
        [DataMember]
        public String CSR { get; set; }
        [DataMember]
        public String Status { get; set; }
        [DataMember]
        public Boolean Active { get; set; }
    }


    /// <summary>
    /// Carries every field of ClientSearchResult plus Address, City, State and ZipCode. It does not
    /// derive from ClientSearchResult, so the two are separate contracts, and code written for one
    /// does not accept the other.
    /// </summary>
    [DataContract]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ClientSearchResult2
    {
        [DataMember]
        public Int32 ProfileId { get; set; }
        [DataMember]
        public String ClientName { get; set; }
        [DataMember]
        public String SortName { get; set; }
        [DataMember]
        public String SecondaryName { get; set; }
        [DataMember]
        public String ClientId { get; set; }
        [DataMember]
        public String ClientType { get; set; }
        [DataMember]
        public String Producer { get; set; }
        [DataMember]
        public String CSR { get; set; }
        [DataMember]
        public String Status { get; set; }
        [DataMember]
        public Boolean Active { get; set; }
        [DataMember]
        public String Address { get; set; }
        [DataMember]
        public String City { get; set; }
        [DataMember]
        public String State { get; set; }
        [DataMember]
        public String ZipCode { get; set; }
    }

    /// <summary>
    /// Holds ClientSearchResult items only; a ClientSearchResult2 cannot be added, since the two
    /// types are unrelated.
    /// </summary>
    [ComDefaultInterface(typeof(System.Collections.IList))]
    [ClassInterface(ClassInterfaceType.None)]
    public class ClientSearchResultList : List<ClientSearchResult>
    {
    }
}
