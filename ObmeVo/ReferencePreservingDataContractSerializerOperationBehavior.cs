/*
 * Provides a WCF operation behavior whose serializer keeps object references. The two
 * CreateSerializer overrides differ only in whether the root name and namespace arrive as strings
 * or as XmlDictionaryStrings.
 */
namespace ObmeVo {
    using System;
    using System.Collections.Generic;
    using System.Runtime.Serialization;
    using System.ServiceModel.Description;
    using System.Xml;

    /// <summary>
    /// DataContractSerializerOperationBehavior whose serializer preserves object references, so a
    /// shared object is written once and cycles are allowed.
    /// </summary>
    public class ReferencePreservingDataContractSerializerOperationBehavior : DataContractSerializerOperationBehavior {
        public ReferencePreservingDataContractSerializerOperationBehavior(OperationDescription operation) : base(operation) {
        }
        public override XmlObjectSerializer CreateSerializer(Type type, string name, string ns, IList<Type> knownTypes) {
            // The true argument is preserveObjectReferences. The item limit, the extension-data
            // setting and the surrogate still come from the base behavior's properties, so changes
            // made to those keep their effect.
            return new DataContractSerializer(type, name, ns, knownTypes, MaxItemsInObjectGraph, IgnoreExtensionDataObject, true, DataContractSurrogate);
        }
        public override XmlObjectSerializer CreateSerializer(Type type, XmlDictionaryString name, XmlDictionaryString ns, IList<Type> knownTypes) {
            return new DataContractSerializer(type, name, ns, knownTypes, MaxItemsInObjectGraph, IgnoreExtensionDataObject, true, DataContractSurrogate);
        }
    }
}
