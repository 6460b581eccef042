/*
 * Declares the records that carry CRM prospect data and appointment recurrences, all marked for
 * DataContract serialization. ProspectSummaryBase holds a prospect's identity and status, plus two
 * lists it owns of nested Submission and Individual rows. ProspectSummary extends it with contact
 * details, an address and a start date. The constructors pre-create the lists and the address, so
 * objects built in code can be filled with Add or property sets without null checks. Recurrence is
 * a flat record of byte-sized codes and counters, an end date and an appointment ID, and it is
 * also exposed to COM through a generated dual interface.
 */
namespace ObmeVo.Crm {
    
    /// <summary>
    /// Only members marked DataMember are serialized. With no Name given, each element takes its
    /// property's name, so renaming a property changes the wire format.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class ProspectSummaryBase {
        
        /// <summary>
        /// Backing field for Submissions. The setter stores whatever it is given, including null,
        /// and that replaces the list the constructor created.
        /// </summary>
        private SubmissionList SubmissionsField;

        /// <summary>
        /// Backing field for Individuals, with the same null-accepting setter as Submissions.
        /// </summary>
        private IndividualList IndividualsField;

        /// <summary>
        /// ProfileID is an int, so a summary whose ID was never set reads and serializes as 0.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int ProfileID {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Name {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ProspectType {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ProspectStatus {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public SubmissionList Submissions {
            // Returns the stored list itself, not a copy, so every caller shares and can change
            // the same instance.
            get {
                return this.SubmissionsField;
            }
            set {
                this.SubmissionsField = value;
            }
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public IndividualList Individuals {
            get {
                return this.IndividualsField;
            }
            set {
                this.IndividualsField = value;
            }
        }

        /// <summary>
        /// Creates empty lists so code that builds a summary can call Add straight away. A
        /// DataContractSerializer does not run constructors when deserializing, so after a round
        /// trip these lists hold only what the payload supplied.
        /// </summary>
        public ProspectSummaryBase() {
            this.Submissions = new SubmissionList();
            this.Individuals = new IndividualList();
        }
        
        /// <summary>
        /// Submission is nested, so outside code names it as ProspectSummaryBase.Submission. It is
        /// a flat row of values with no behavior.
        /// </summary>
        [System.Runtime.Serialization.DataContractAttribute()]
        public class Submission {

            [System.Runtime.Serialization.DataMemberAttribute()]
            public int PolicyID
            {
                get;
                set;
            }
            
            [System.Runtime.Serialization.DataMemberAttribute()]
            public string PolicyNo
            {
                get;
                set;
            }

            [System.Runtime.Serialization.DataMemberAttribute()]
            public int SubmissionID
            {
                get;
                set;
            }
            
            [System.Runtime.Serialization.DataMemberAttribute()]
            public string Status
            {
                get;
                set;
            }

            /// <summary>
            /// EffDt is a non-nullable DateTime, so a submission with no effective date reads as
            /// DateTime.MinValue rather than null.
            /// </summary>
            [System.Runtime.Serialization.DataMemberAttribute()]
            public System.DateTime EffDt
            {
                get;
                set;
            }
            
            [System.Runtime.Serialization.DataMemberAttribute()]
            public string LOBCd
            {
                get;
                set;
            }
            
            [System.Runtime.Serialization.DataMemberAttribute()]
            public string ProducerName
            {
                get;
                set;
            }
            
            [System.Runtime.Serialization.DataMemberAttribute()]
            public string CSRName
            {
                get;
                set;
            }
            
            [System.Runtime.Serialization.DataMemberAttribute()]
            public string CompanyLogo
            {
                get;
                set;
            }
            
            /// <summary>
            /// HasComment is only a flag; the comment text itself is not part of this record.
            /// </summary>
            [System.Runtime.Serialization.DataMemberAttribute()]
            public bool HasComment
            {
                get;
                set;
            }
        }
        
        /// <summary>
        /// Adds nothing to List&lt;Submission&gt;. The serializer treats it as a collection and
        /// writes its elements in list order.
        /// </summary>
        public class SubmissionList : System.Collections.Generic.List<ObmeVo.Crm.ProspectSummaryBase.Submission> {
        }
        
        /// <summary>
        /// Each Individual carries its own ProfileID and ProspectID. Nothing here checks them
        /// against the enclosing summary's ProfileID.
        /// </summary>
        [System.Runtime.Serialization.DataContractAttribute()]
        public class Individual {

            [System.Runtime.Serialization.DataMemberAttribute()]
            public int ProfileID
            {
                get;
                set;
            }
            
            [System.Runtime.Serialization.DataMemberAttribute()]
            public string Name
            {
                get;
                set;
            }
            
            [System.Runtime.Serialization.DataMemberAttribute()]
            public string Phone
            {
                get;
                set;
            }
            
            [System.Runtime.Serialization.DataMemberAttribute()]
            public string Email
            {
                get;
                set;
            }
            
            [System.Runtime.Serialization.DataMemberAttribute()]
            public bool HasComment
            {
                get;
                set;
            }

            [System.Runtime.Serialization.DataMemberAttribute()]
            public int ProspectID {
                get;
                set;
            }
        }
        
        /// <summary>
        /// Adds nothing to List&lt;Individual&gt;. Like SubmissionList, it is serialized as a
        /// collection in list order.
        /// </summary>
        public class IndividualList : System.Collections.Generic.List<ObmeVo.Crm.ProspectSummaryBase.Individual> {
        }
    }
    
    /// <summary>
    /// Inherits every base data member. The DataContractSerializer writes base-class members before
    /// this class's own, and within each class it orders members alphabetically because none sets
    /// Order.
    /// </summary>
    [System.Runtime.Serialization.DataContractAttribute()]
    public class ProspectSummary : ObmeVo.Crm.ProspectSummaryBase {
        
        /// <summary>
        /// The constructor creates Address, but the setter can replace it with any value, including
        /// null.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public PostalAddress Address
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Phone
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Fax
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Email
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string WebSite
        {
            get;
            set;
        }
        
        /// <summary>
        /// Each Submission also has a ProducerName and a CSRName. These copies are independent
        /// values, and nothing keeps them in step.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ProducerName
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string CSRName
        {
            get;
            set;
        }

        /// <summary>
        /// ProspectSinceDt is non-nullable and reads as DateTime.MinValue when it was never set.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime ProspectSinceDt {
            get;
            set;
        }

        /// <summary>
        /// Only Address is created here. The base constructor runs first and has already created
        /// the two lists.
        /// </summary>
        public ProspectSummary() {
            this.Address = new PostalAddress();
        }
    }
    
    /// <summary>
    /// AutoDual makes COM generate a dual class interface from the public members in declaration
    /// order. Adding, removing or reordering properties therefore changes that interface for
    /// early-bound COM callers.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.Serialization.DataContractAttribute()]
    public class Recurrence {
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int RecurrenceId {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int AppointmentId {
            get;
            set;
        }
        
        /// <summary>
        /// Each byte-typed code and counter holds 0 to 255. Assigning an int needs an explicit
        /// cast, which wraps in unchecked context; for example, (byte)300 becomes 44.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public byte PatternCde {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public byte DayFlags {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public byte IterationCde {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public byte IntervalCde {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public byte DayNo {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public byte MonthNo {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public byte Every {
            get;
            set;
        }
        
        /// <summary>
        /// EndDt is non-nullable, so a recurrence with no end date set reads as DateTime.MinValue.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime EndDt {
            get;
            set;
        }
    }
}
