/*
 * Declares claim search results and code–description pairs. Each is a DataContract record exposed
 * to COM through an AutoDual class interface, and each has a List-derived collection whose default
 * COM interface is IList. The records are plain property bags with no logic. Value-typed fields
 * such as dates, amounts and sequence numbers take their CLR defaults when a producer leaves them
 * unset.
 */
namespace ObmeVo.Insurance {

    /// <summary>
    /// Puts claim, policy and party details into one row. Several claims on the same policy each
    /// carry their own copy of the policy fields, and nothing keeps those copies consistent.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.Serialization.DataContractAttribute()]
    public class ClaimSearchResult {
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int ClaimID
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string AgencyClaimCode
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
        /// LossDt, PolicyEffDt and PolicyExpDt are non-nullable, so missing dates appear as
        /// DateTime.MinValue. Nothing checks that PolicyEffDt comes before PolicyExpDt.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime LossDt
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
        public System.DateTime PolicyEffDt
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime PolicyExpDt
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string PolicyStatus
        {
            get;
            set;
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string LossDescription
        {
            get;
            set;
        }
        
        /// <summary>
        /// A decimal keeps the amount exact in base ten, so 0.1 plus 0.2 equals exactly 0.3, which
        /// a double would not give. An unset amount reads as 0.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public decimal ProbableLossAmt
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
        
        /// <summary>
        /// SortName and ClientName are separate strings; nothing here derives one from the other.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string SortName
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ClientName
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ContactName
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string ContactType
        {
            get;
            set;
        }
    }
    
    /// <summary>
    /// ClassInterfaceType.None with IList as the default interface means COM callers reach the list
    /// only through IList members.
    /// </summary>
    [System.Runtime.InteropServices.ComDefaultInterfaceAttribute(typeof(System.Collections.IList))]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public class ClaimSearchResultList : System.Collections.Generic.List<ObmeVo.Insurance.ClaimSearchResult> {
    }
    
    /// <summary>
    /// AutoDual builds the COM interface from member order, so reordering these three properties
    /// changes what early-bound COM callers see.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.Serialization.DataContractAttribute()]
    public class CodeDescription {
        
        /// <summary>
        /// Sequence is separate from Code, so sorting by Sequence need not match sorting by Code.
        /// The list itself keeps whatever order the producer added items in.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int Sequence
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Code
        {
            get;
            set;
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Description {
            get;
            set;
        }
    }
    
    /// <summary>
    /// Adds nothing to List&lt;CodeDescription&gt; beyond exposing IList to COM as the default
    /// interface.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.ComDefaultInterfaceAttribute(typeof(System.Collections.IList))]
    public class CodeDescriptionList : System.Collections.Generic.List<ObmeVo.Insurance.CodeDescription> {
    }
}
