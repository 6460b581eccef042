// Stand-in for the VB6 runtime's (VBA) Collection object as seen through COM interop
// (_Collection, Collection, CollectionClass), kept over Microsoft.VisualBasic.Collection.
// As in the interop assembly, Collection is an interface whose coclass is CollectionClass, so
// "new Collection()" makes a CollectionClass and C# callers may leave out "ref" on its arguments.
using System;
using System.Collections;
using System.Reflection;
using System.Runtime.InteropServices;

namespace VBA
{
    [ComImport, Guid("A4C46780-499F-101B-BB78-00AA00383CBB")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface _Collection : IEnumerable
    {
        [DispId(0)]
        object Item([In] ref object Index);
        [DispId(1)]
        void Add([In] ref object Item, [In, Optional] ref object Key, [In, Optional] ref object Before, [In, Optional] ref object After);
        [DispId(2)]
        int Count();
        [DispId(3)]
        void Remove([In] ref object Index);
        [DispId(-4)]
        new IEnumerator GetEnumerator();
    }

    [ComImport, Guid("A4C46780-499F-101B-BB78-00AA00383CBB"), CoClass(typeof(CollectionClass))]
    public interface Collection : _Collection
    {
    }

    [ClassInterface(ClassInterfaceType.None), DefaultMember("Item")]
    public class CollectionClass : Collection
    {
        // VB error 457 (key already associated with an element), as a VBA HRESULT.
        private const int E_KEY_EXISTS = unchecked((int)0x800A01C9);
        private readonly Microsoft.VisualBasic.Collection mcol = new Microsoft.VisualBasic.Collection();

        private static bool IsMissing(object o)
        {
            return o == null || o is Missing || o is DBNull;
        }

        public virtual object Item(ref object Index)
        {
            if (Index is string)
                return mcol[(string)Index];
            return mcol[Convert.ToInt32(Index)];
        }

        public virtual void Add(ref object Item, [Optional] ref object Key, [Optional] ref object Before, [Optional] ref object After)
        {
            string sKey = IsMissing(Key) ? null : Convert.ToString(Key);
            if (sKey != null && mcol.Contains(sKey))
                throw new COMException("This key is already associated with an element of this collection", E_KEY_EXISTS);
            mcol.Add(Item, sKey, IsMissing(Before) ? null : Before, IsMissing(After) ? null : After);
        }

        public virtual int Count()
        {
            return mcol.Count;
        }

        public virtual void Remove(ref object Index)
        {
            if (Index is string)
                mcol.Remove((string)Index);
            else
                mcol.Remove(Convert.ToInt32(Index));
        }

        public virtual IEnumerator GetEnumerator()
        {
            return mcol.GetEnumerator();
        }
    }
}
