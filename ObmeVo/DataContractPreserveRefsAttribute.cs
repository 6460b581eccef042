/*
 * Lets a WCF operation take on a reference-preserving serializer behavior by attribute: putting it
 * on an operation contract makes WCF call these IOperationBehavior methods for that operation.
 * Client and dispatch setup each build a new
 * ReferencePreservingDataContractSerializerOperationBehavior for the same operation description
 * and forward the call to it. Binding parameters and validation are left untouched.
 */
namespace ObmeVo {
    using System;

    public class DataContractPreserveRefsAttribute : System.Attribute, System.ServiceModel.Description.IOperationBehavior {
        public void AddBindingParameters(System.ServiceModel.Description.OperationDescription description, System.ServiceModel.Channels.BindingParameterCollection parameters) {
        }
        public void ApplyClientBehavior(System.ServiceModel.Description.OperationDescription description, System.ServiceModel.Dispatcher.ClientOperation proxy) {
            // The wrapper is created for this call only and is not stored, so the client side and
            // the dispatch side share no state through this attribute.
            System.ServiceModel.Description.IOperationBehavior i = new ReferencePreservingDataContractSerializerOperationBehavior(description);
            i.ApplyClientBehavior(description, proxy);
        }
        public void ApplyDispatchBehavior(System.ServiceModel.Description.OperationDescription description, System.ServiceModel.Dispatcher.DispatchOperation dispatch) {
            System.ServiceModel.Description.IOperationBehavior i = new ReferencePreservingDataContractSerializerOperationBehavior(description);
            i.ApplyDispatchBehavior(description, dispatch);
        }
        public void Validate(System.ServiceModel.Description.OperationDescription description) {
        }
    }
}
