/*
 * Declares a WCF contract with one Echo operation that takes a string and returns a string,
 * dispatched on its Action and reporting errors as GarratixServiceFault.
 */
using System;
using System.ServiceModel;
using System.Runtime.InteropServices;

namespace ObmeVo.GarratixSystem
{
    [ServiceContract ( Namespace = "http://services.example" )]
    [GuidAttribute ( "5F016112-C56F-48b1-8D8F-8C8F7364A749" )]
    public interface IDiagnostics
    {
        [OperationContract ( Action = "Diagnostics.Echo" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        string Echo ( string echoText );
    }
}
