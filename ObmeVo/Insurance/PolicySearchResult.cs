/*
 * Declares the search hit type, a DataContract with an AutoDual COM interface, and a list of hits.
 */
namespace ObmeVo.Insurance {

    /// <summary>
    /// One hit of IPolicies.SimpleSearch.
    /// </summary>
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.Serialization.DataContractAttribute()]
    public class PolicySearchResult {
    }

    /// <summary>
    /// The list derives from List&lt;T&gt;; because ClassInterfaceType is None, COM callers see it
    /// only as IList.
    /// </summary>
    [System.Runtime.InteropServices.ComDefaultInterfaceAttribute(typeof(System.Collections.IList))]
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public class PolicySearchResultList : System.Collections.Generic.List<ObmeVo.Insurance.PolicySearchResult> {
    }
}
