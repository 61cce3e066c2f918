/*
 * Lets a service operation serialize object graphs with shared or cyclic references. When the
 * attribute is built with true, both the client and dispatch hooks create a reference-preserving
 * subclass of DataContractSerializerOperationBehavior for the operation and let it apply itself.
 * The subclass first takes the settings of the operation's existing serializer behavior. Built
 * with false, the attribute does nothing.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using System.ServiceModel.Dispatcher;
using System.Xml;

namespace WCFCommon
{
    /// <summary>
    /// Operation behavior that has the operation's DataContractSerializer keep object references
    /// (preserveObjectReferences), so that cyclic entity graphs serialize.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method)]
    public class CyclicReferencesAwareAttribute : Attribute, IOperationBehavior
    {
        /// <summary>
        /// Set once by the constructor. When false, both Apply methods skip all work, so the
        /// operation keeps its default serializer.
        /// </summary>
        private readonly bool on;

        public CyclicReferencesAwareAttribute(bool on)
        {
            this.on = on;
        }

        public void AddBindingParameters(OperationDescription operationDescription, BindingParameterCollection bindingParameters)
        {
        }

        public void ApplyClientBehavior(OperationDescription operationDescription, ClientOperation clientOperation)
        {
            if (on)
            {
                IOperationBehavior innerBehavior = CreateInnerBehavior(operationDescription);
                innerBehavior.ApplyClientBehavior(operationDescription, clientOperation);
            }
        }

        public void ApplyDispatchBehavior(OperationDescription operationDescription, DispatchOperation dispatchOperation)
        {
            if (on)
            {
                // A new inner behavior is built on each call from the current operation
                // description, so it picks up the settings present at that moment.
                IOperationBehavior innerBehavior = CreateInnerBehavior(operationDescription);
                innerBehavior.ApplyDispatchBehavior(operationDescription, dispatchOperation);
            }
        }

        public void Validate(OperationDescription operationDescription)
        {
        }

        /// <summary>
        /// Copies MaxItemsInObjectGraph, IgnoreExtensionDataObject and DataContractSurrogate from
        /// the operation's existing serializer behavior, so limits set there still hold. If none is
        /// found, the base class defaults stay.
        /// </summary>
        private static ReferencePreservingSerializerBehavior CreateInnerBehavior(OperationDescription operationDescription)
        {
            ReferencePreservingSerializerBehavior innerBehavior = new ReferencePreservingSerializerBehavior(operationDescription);
            DataContractSerializerOperationBehavior existing = operationDescription.Behaviors.Find<DataContractSerializerOperationBehavior>();
            if (existing != null)
            {
                innerBehavior.MaxItemsInObjectGraph = existing.MaxItemsInObjectGraph;
                innerBehavior.IgnoreExtensionDataObject = existing.IgnoreExtensionDataObject;
                innerBehavior.DataContractSurrogate = existing.DataContractSurrogate;
            }
            return innerBehavior;
        }

        private class ReferencePreservingSerializerBehavior : DataContractSerializerOperationBehavior
        {
            public ReferencePreservingSerializerBehavior(OperationDescription operationDescription)
                : base(operationDescription)
            {
            }

            /// <summary>
            /// The true argument is preserveObjectReferences. Each object is written once and later
            /// occurrences point back to it, so two entities that refer to each other do not
            /// recurse forever.
            /// </summary>
            public override XmlObjectSerializer CreateSerializer(Type type, string name, string ns, IList<Type> knownTypes)
            {
                return new DataContractSerializer(type, name, ns, knownTypes, MaxItemsInObjectGraph, IgnoreExtensionDataObject, true, DataContractSurrogate);
            }

            /// <summary>
            /// Same as the string overload. Both are overridden so that references are kept
            /// whichever overload is called.
            /// </summary>
            public override XmlObjectSerializer CreateSerializer(Type type, XmlDictionaryString name, XmlDictionaryString ns, IList<Type> knownTypes)
            {
                return new DataContractSerializer(type, name, ns, knownTypes, MaxItemsInObjectGraph, IgnoreExtensionDataObject, true, DataContractSurrogate);
            }
        }
    }
}
