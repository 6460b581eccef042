/*
 * Declares one WCF operation that exchanges a raw byte-array request for a byte-array reply, so
 * the message layout is defined outside this contract; errors arrive as GarratixServiceFault.
 */
using System;
using System.ServiceModel;
using System.Runtime.InteropServices;

namespace ObmeVo.GarratixSystem
{
    [ServiceContract ( Namespace = "http://services.example" )]
    [GuidAttribute ( "087D131C-0BAF-456c-B638-77C63DB15839" )]
    public interface ILegacy
    {
        [OperationContract ( Action = "Legacy.CallLegacyProc" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        byte[] CallLegacyProc ( byte[] bytaLegacyRequest );
    }
}
