/*
 * Returns a profile summary as HTML text plus icon company names, with DataMember applied directly
 * to public fields.
 */
using System.Runtime.Serialization;
using System.Runtime.InteropServices;

namespace ObmeVo
{
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [DataContract]
    public class GetProfileSummaryResponse
    {
        [DataMember]
        public string SummaryHtml;
        [DataMember]
        public string IconCompanyNames;
    }
}
