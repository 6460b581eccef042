/*
 * Declares the policy node classes. Each is a DataContract subclass of PolicyNode whose
 * constructor only forwards an XSetData and an XSetID to the base. Policy's constructor is public,
 * so callers can build the root. The child constructors are protected internal, so only this
 * assembly or a derived class can create those nodes.
 */
using System;
using System.Runtime.Serialization;
using ObmeVo.Insurance.Policy.XSet;

namespace ObmeVo.Insurance.Policy
{
    /// <summary>
    /// The policy record, the root node that IPolicies.GetPolicy returns.
    /// </summary>
    [DataContract]
    public class Policy : PolicyNode
    {
        /// <summary>
        /// xsetId picks the row inside xsetData that this node stands for; the base constructor
        /// does all the work.
        /// </summary>
        public Policy(XSetData xsetData, Int32 xsetId) : base(xsetData, xsetId) { }
    }

    /// <summary>
    /// The nodes below wrap one child row each (by XSetID) over the shared XSetData.
    /// </summary>
    [DataContract]
    public class AdditionalInterest : PolicyNode
    {
        protected internal AdditionalInterest(XSetData xsetData, Int32 xsetId) : base(xsetData, xsetId) { }
    }

    [DataContract]
    public class Attachment : PolicyNode
    {
        protected internal Attachment(XSetData xsetData, Int32 xsetId) : base(xsetData, xsetId) { }
    }

    [DataContract]
    public class Communication : PolicyNode
    {
        protected internal Communication(XSetData xsetData, Int32 xsetId) : base(xsetData, xsetId) { }
    }

    [DataContract]
    public class Coverage : PolicyNode
    {
        protected internal Coverage(XSetData xsetData, Int32 xsetId) : base(xsetData, xsetId) { }
    }

    [DataContract]
    public class Form : PolicyNode
    {
        protected internal Form(XSetData xsetData, Int32 xsetId) : base(xsetData, xsetId) { }
    }

    [DataContract]
    public class Remark : PolicyNode
    {
        protected internal Remark(XSetData xsetData, Int32 xsetId) : base(xsetData, xsetId) { }
    }

    [DataContract]
    public class UnderwritingQuestion : PolicyNode
    {
        protected internal UnderwritingQuestion(XSetData xsetData, Int32 xsetId) : base(xsetData, xsetId) { }
    }
}
