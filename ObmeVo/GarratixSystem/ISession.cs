/*
 * Declares two one-way-shaped WCF operations returning nothing: one takes no argument, the other a
 * session key string. Both are dispatched on Action strings and report errors as
 * GarratixServiceFault.
 */
using System;
using System.ServiceModel;
using System.Runtime.InteropServices;

namespace ObmeVo.GarratixSystem
{
    [ServiceContract(Namespace = "http://services.example")]
    [GuidAttribute("B5693877-6B11-46ea-B339-576E112EBDA2")]
    public interface ISession
    {
        [OperationContract(Action = "Session.EndMySession"), FaultContract(typeof(GarratixServiceFault), Action = "http://services.example/fault")]
        void EndMySession();

        [OperationContract(Action = "Session.EndSession"), FaultContract(typeof(GarratixServiceFault), Action = "http://services.example/fault")]
        void EndSession(String sessionKey);
    }
}
