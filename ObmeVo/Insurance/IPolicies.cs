using System;
using System.ServiceModel;
using System.Runtime.InteropServices;

namespace ObmeVo.Insurance
{
    /// <summary>
    /// Each Action string is what a message is dispatched on, so renaming one breaks existing
    /// clients. Errors reach callers as GarratixServiceFault, not raw exceptions.
    /// </summary>
    [ServiceContract ( Namespace = "http://services.example" )]
    [GuidAttribute ( "4FF3B59C-074E-4bbf-A0DD-A00A829553FA" )]
    public interface IPolicies
    {
        [OperationContract ( Action = "Policies.SimpleSearch" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        PolicySearchResultList SimpleSearch ( int entityID, string searchKey );

        [OperationContract ( Action = "Policies.GetPolicy" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        Policy.Policy GetPolicy ( int policyVersionId );

        /// <summary>
        /// All three parameters are strings, so codes are passed as text with no type checking.
        /// </summary>
        [OperationContract ( Action = "Policies.GetCodeList" ), FaultContract ( typeof ( GarratixServiceFault ), Action = "http://services.example/fault" )]
        CodeDescriptionList GetCodeList ( string lobCd, string stateCd, string codeName );
    }
}
