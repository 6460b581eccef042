using System.Runtime.Serialization;

namespace ObmeVo
{
    /// <summary>
    /// Detail of the faults the service contracts declare (FaultContract).
    /// </summary>
    [DataContract]
    public class GarratixServiceFault
    {
    }
}
