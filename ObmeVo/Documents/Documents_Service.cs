/*
 * Declares the document-service records: file chunks, document metadata, search hits, categories
 * and saved query definitions, three of them with List-derived collection types. Most records are
 * DataContract types exposed to COM through AutoDual class interfaces. Their list types expose
 * IList as the default COM interface, so COM callers index and count them through IList.
 * DocCategory is the exception and carries neither kind of attribute. QueryDef is the only type
 * with a constructor, which pre-creates its employee list.
 */
namespace ObmeVo.Documents {
    
    /// <summary>
    /// Holds one piece of a byte stream identified by FileFetchID. Nothing here checks that
    /// Contents fits within TotalLength or that Sequence values are contiguous.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.Serialization.DataContractAttribute()]
    public class DocumentChunk {
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string FileFetchID {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int Sequence {
            get;
            set;
        }
        
        /// <summary>
        /// TotalLength is a long, so totals above int.MaxValue (2,147,483,647) can be represented,
        /// even though Sequence is only an int.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public long TotalLength {
            get;
            set;
        }
        
        /// <summary>
        /// The DataContractSerializer writes a byte array as base64 text in XML, so the serialized
        /// content is about a third larger than Contents; for example, 3,000 bytes become 4,000
        /// characters.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public byte[] Contents {
            get;
            set;
        }
    }
    
    /// <summary>
    /// ID, TFDocumentID and RefID are independent ints. None is checked against another, and each
    /// defaults to 0 when unset.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.Serialization.DataContractAttribute()]
    public class DocumentInfo {
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int ID
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string IDType
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DocType
        {
            get;
            set;
        }

        [System.Runtime.Serialization.DataMemberAttribute()]
        public int TFDocumentID {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Description
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Filename
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DocLink
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime LastUpdateDt
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string LastUpdateEmployeeName
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int RefID
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string GroupName
        {
            get;
            set;
        }
        
        /// <summary>
        /// LastPrintedDt is non-nullable and reads as DateTime.MinValue when the producer sets no
        /// value.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime LastPrintedDt
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Ext
        {
            get;
            set;
        }
        
        /// <summary>
        /// Hidden and IsCertificate default to false when a producer does not set them.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool Hidden {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool IsCertificate {
            get;
            set;
        }
    }
    
    /// <summary>
    /// With ClassInterfaceType.None and IList as the default interface, COM gets no generated class
    /// interface. COM callers work with the list through IList members such as Count, Item and Add.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.ComDefaultInterfaceAttribute(typeof(System.Collections.IList))]
    public class DocumentInfoList : System.Collections.Generic.List<ObmeVo.Documents.DocumentInfo> {
    }
    
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.Serialization.DataContractAttribute()]
    public class DocumentSearchResult {
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int DocumentId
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
        public string Description
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DocumentType
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string DocumentLink
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Owner
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.DateTime AddedByDt
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string AddedByEmployeeName
        {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string GroupName
        {
            get;
            set;
        }
        
        /// <summary>
        /// VersionRefId is a plain int, so a result with no version reference reads as 0.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int VersionRefId
        {
            get;
            set;
        }
    }
    
    /// <summary>
    /// Exposed to COM the same way as DocumentInfoList, through IList only.
    /// </summary>
    [System.Runtime.InteropServices.ComDefaultInterfaceAttribute(typeof(System.Collections.IList))]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public class DocumentSearchResultList : System.Collections.Generic.List<ObmeVo.Documents.DocumentSearchResult> {
    }
    
    /// <summary>
    /// Unlike its neighbours, DocCategory has no DataContract or COM attributes. ParentID is a
    /// plain int, so an unset parent cannot be told apart from an explicit 0.
    /// </summary>
    public class DocCategory {
        public int TFCategoryID {
            get;
            set;
        }

        public int ParentID {
            get;
            set;
        }

        public string Category {
            get;
            set;
        }
    }
    
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.Serialization.DataContractAttribute()]
    public class QueryDef {
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public int QueryId {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string Name {
            get;
            set;
        }
        
        /// <summary>
        /// QueryXml is an ordinary string, so the serializer writes it as escaped text, not as
        /// nested XML elements. Nothing here parses or validates it.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public string QueryXml {
            get;
            set;
        }
        
        /// <summary>
        /// IsGlobalShared, IsSystemQuery and SharedEmployeeList are independent values, and nothing
        /// here enforces how they combine.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool IsGlobalShared {
            get;
            set;
        }
        
        [System.Runtime.Serialization.DataMemberAttribute()]
        public bool IsSystemQuery {
            get;
            set;
        }
        
        /// <summary>
        /// Employees are held as int IDs. The list allows duplicates and keeps insertion order.
        /// </summary>
        [System.Runtime.Serialization.DataMemberAttribute()]
        public System.Collections.Generic.List<int> SharedEmployeeList {
            get;
            set;
        }

        /// <summary>
        /// Pre-creates the list for instances built in code. A DataContractSerializer skips
        /// constructors on deserialization, so afterwards the list holds only what the payload
        /// carries.
        /// </summary>
        public QueryDef() {
            this.SharedEmployeeList = new System.Collections.Generic.List<int>();
        }
    }
    
    /// <summary>
    /// Exposed to COM through IList, like the other list types in this namespace.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.ComDefaultInterfaceAttribute(typeof(System.Collections.IList))]
    public class QueryDefList : System.Collections.Generic.List<ObmeVo.Documents.QueryDef> {
    }
}
