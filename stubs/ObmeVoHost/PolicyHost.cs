// Stands in for the remote web-service host that ObmeVo's service contracts are called against:
// it serves IPolicies.GetPolicy from the policies put in its store, over the binding it is given.
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using ObmeVo;
using ObmeVo.Insurance;
using ObmeVo.Insurance.Policy;

namespace ObmeVoHost
{
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single)]
    public class PolicyHost : IPolicies
    {
        public Dictionary<int, Policy> Policies = new Dictionary<int, Policy>();

        public Policy GetPolicy(int policyVersionId)
        {
            return Policies[policyVersionId];
        }

        public PolicySearchResultList SimpleSearch(int entityID, string searchKey)
        {
            throw new NotSupportedException();
        }

        public CodeDescriptionList GetCodeList(string lobCd, string stateCd, string codeName)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Opens the host at the address; policy graphs are written with their references kept.
        /// </summary>
        public ServiceHost Open(Uri address, Binding binding)
        {
            ServiceHost host = new ServiceHost(this);
            ServiceEndpoint endpoint = host.AddServiceEndpoint(typeof(IPolicies), binding, address);
            foreach (OperationDescription operation in endpoint.Contract.Operations)
            {
                operation.Behaviors.Remove<DataContractSerializerOperationBehavior>();
                operation.Behaviors.Add(new ReferencePreservingDataContractSerializerOperationBehavior(operation));
            }
            host.Open();
            return host;
        }
    }
}
