/*
 * Wraps a VBA.Collection, created through SISXVBA.MainClass in the constructor, that holds
 * CException objects. Add stores a given exception, AddNew builds one from a severity and a
 * description, Item casts the stored object back, and Count reports the size. Missing.Value leaves
 * out the optional key and position arguments of the collection's Add.
 */
using System.Reflection;

namespace ZENNEZO
{
    public class CExceptionCollection
    {
        private VBA.Collection mcolExceptions;

        public long Count
        {
            get { return mcolExceptions.Count(); }
        }

        public CException Item(int lIndex)
        {
            return (CException)mcolExceptions.Item(lIndex);
        }

        public void Add(CException clsException)
        {
            mcolExceptions.Add(clsException, Missing.Value, Missing.Value, Missing.Value);
        }

       public void AddNew(CException.enumExceptionSeverity eSeverity, string sDescription)
       
        {
            CException clsException;
            clsException = new CException();
            clsException.Severity = eSeverity;
            clsException.Description = sDescription;
            mcolExceptions.Add(clsException, Missing.Value, Missing.Value, Missing.Value);
        }


        public CExceptionCollection()
        {
            SISXVBA.Main sisxBase = new SISXVBA.MainClass();
            mcolExceptions = sisxBase.CreateVBACollection();
        }
    }
}
