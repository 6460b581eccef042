using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace ObmeVo.Insurance.Policy.XSet
{
    /// <summary>
    /// Holds the XSet tables of one node, one table per row type, and the counter that numbers
    /// their new rows. Each table points back at this object, so the graph holds cycles and is
    /// serialized with object references preserved.
    /// </summary>
    [DataContract]
    [KnownType("GetKnownTypes")]
    public class XSetData
    {
        [DataMember]
        public Int32 NodeID { get; set; }

        [DataMember]
        private Int32 lastId;

        [DataMember]
        private List<XSetTableBase> tables = new List<XSetTableBase>();

        /// <summary>
        /// Returns the table of rows of type T, creating and registering it on first use.
        /// </summary>
        public XSetTable<T> GetTable<T>() where T : XSetRow
        {
            XSetTable<T> table = tables.OfType<XSetTable<T>>().FirstOrDefault();
            if (table == null)
            {
                table = new XSetTable<T>() { XSetData = this, NodeID = this.NodeID };
                tables.Add(table);
            }
            return table;
        }

        public Int32 GetNewId()
        {
            return ++lastId;
        }

        /// <summary>
        /// Every XSetTable&lt;T&gt; over a row class of this assembly may stand in the table list.
        /// </summary>
        private static IEnumerable<Type> GetKnownTypes()
        {
            return typeof(XSetRow).Assembly.GetTypes().Where(t => t.IsSubclassOf(typeof(XSetRow))).Select(t => typeof(XSetTable<>).MakeGenericType(t));
        }
    }
}
