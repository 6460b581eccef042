/*
 * Static helpers for strings, string arrays and VBA collections, each working only on its
 * arguments with no shared state.
 */
using System;
using VBA;
using ADODB;
using Ionic.Zip;

namespace ZENNEZO
{
    public class MUtility
    {
        /// <summary>
        /// Blanks a value whose first character is "?", e.g. "?12" gives "" while "1?2" comes back
        /// unchanged; an empty string gives "" and null throws NullReferenceException.
        /// </summary>
        public static string ReplaceQuestionMarks(string sInput)
        {
            if (sInput.Length > 0)
            {
                if (sInput.Substring(0, 1).Equals("?"))
                {
                    return "";
                }
                else
                {
                    return sInput;
                }
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// Linear scan using ==, so the match is ordinal and case-sensitive, and a null target
        /// matches a null element.
        /// </summary>
        public static bool StrArrayContainsVal(string[] saArray, string sTarget)
        {
            int lLBound = saArray.GetLowerBound(0);
            int lUBound = saArray.GetUpperBound(0); 

            bool bContains = false;
            for (int i = lLBound; i <= lUBound; i++)
            {
                if (saArray[i] == sTarget)
                {
                    bContains = true;
                    break;
                }
            }

           return bContains;
        }

        /// <summary>
        /// Any exception from the lookup, or from ToString on a null item, counts as the key being
        /// absent.
        /// </summary>
        public static Boolean CollectionContainsKey(VBA.Collection colList,string sTarget)
        {
            Boolean bContains = false;
            try
            {
                string s;
                object sKey = sTarget;
                s = colList.Item(ref sKey).ToString();
                bContains = true;
            }
            catch
            {
                bContains = false;
            }
            return bContains;
        }


    }
}
