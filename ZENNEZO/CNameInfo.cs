/*
 * Parses a fixed-width ACORD name field into name parts and a sort key, and rebuilds a display
 * name from those parts. ParseACORDName first clears every field. It then picks a column layout
 * from the field's first character, or a separate layout for one company code, and fills the
 * prefix, first, middle, last and suffix parts with trimmed slices. CalculateSortName supplies the
 * sort key only when a C or A record has a blank sort column. The fields start as empty strings,
 * so FullName works before any parse.
 */
using System;

namespace ZENNEZO
{
    public class CNameInfo
    {
        private string msPrefix;
        private string msFirstName;
        private string msMiddleName;
        private string msLastName;
        private string msSuffix;
        private string msSortName;
        private string msACORDName;
        /// <summary>
        /// Joins prefix, first, middle, last and suffix in that order with single spaces, skipping
        /// empty parts; JOHN and SMITH with no other parts give JOHN SMITH.
        /// </summary>
        public string FullName
        {
            get
            {
                string sRet = "";

                sRet = AppendName(sRet, msPrefix);
                sRet = AppendName(sRet, msFirstName);
                sRet = AppendName(sRet, msMiddleName);
                sRet = AppendName(sRet, msLastName);
                sRet = AppendName(sRet, msSuffix);

                return sRet.Trim();
            }
        }

        public string ACORDName
        {
            get { return msACORDName; }
        }

        public string SortName
        {
            get { return msSortName; }
        }

        /// <summary>
        /// Builds a sort key from a free-form name. It uppercases the name and takes the last word;
        /// when that word is in the suffix list, it takes the word before it instead. Example: JOHN
        /// SMITH JR gives lStart 10, JR matches, lSpace2 is 4, and sSuffix becomes SMITH. A
        /// one-word name keeps the whole trimmed name.
        /// </summary>
        private string CalculateSortName(string sFName)
        {
            int lStart, lSpace2;
            string sSuffix = "";
            string sRet = "";

            sFName = sFName.ToUpper();

            sSuffix = sFName.Trim();
            lStart = sFName.LastIndexOf(" ");
            if (lStart > 0)
            {
                sSuffix = sFName.Substring(lStart + 1).ToUpper().Trim();
                // The list begins and ends with a comma, so only whole entries match, and a match
                // returns an index of 0 or more.
                if (",JR,JR.,SR,SR.,I,II,III,IV,V,2ND,3RD,ESQ,ESQ.,MD,MD.,M.D.,PHD,PHD.,PH.D,PH.D.,RN,RN.,R.N.,JD,J.D.,CPCU,CPCU.,".IndexOf("," + sSuffix + ",") >= 0)
                {
                    lSpace2 = sFName.LastIndexOf(" ", lStart - 1);
                    if (lSpace2 > 0)
                    {
                        sSuffix = sFName.Substring(lSpace2 + 1, lStart - lSpace2 - 1);
                    }
                }
            }

            // The MR & MRS, MRS and MR checks move lStart past a leading title. The key is
            // sSuffix, followed by a space and the first letter of sMRMrsLastName when that is
            // non-empty.
            string sMRMrsLastName;
            
            if (sFName.Length > 9 && sFName.Substring(0, 9).Equals("MR & MRS "))
            {
                lStart = 9;
            }
                
            else if (sFName.Length > 4 && sFName.Substring(0,4).Equals("MRS "))
                
            {
                lStart = 4;
            }
            else if (sFName.Length > 4 && sFName.Substring(0, 3).Equals("MR "))
            {
                lStart = 3;
            }
            else
            {
                lStart = 0;
            }

            int lLast = sFName.IndexOf(sFName, lStart);

            if (lLast > 0)
            {
                sMRMrsLastName = sFName.Substring(lStart, lLast - lStart);
            }
            else
            {
                sMRMrsLastName = "";
            }

            if (sMRMrsLastName != "")
            {

                sRet = sSuffix + " " + sMRMrsLastName.Substring(0, 1);
            }
            else
            {
                sRet = sSuffix;
            }

            return sRet;
        }

        /// <summary>
        /// Overwrites every part, so nothing carries over from an earlier parse. The input must be
        /// long enough for the chosen layout, or Substring throws ArgumentOutOfRangeException; the
        /// P, F and G layouts read through column 60.
        /// </summary>
        public void ParseACORDName(string sACORDName, string sCompanyID)
        {
            msPrefix = "";
            msFirstName = "";
            msMiddleName = "";
            msLastName = "";
            msSuffix = "";
            msSortName = "";
            msACORDName = "";

            msACORDName = sACORDName;

            string sACORDNameType = sACORDName.Substring(0, 1);
            // For this company code, everything after the type character becomes the first name
            // and columns 2 to 9 become the sort key, so the input needs at least 9 characters.
            if (sCompanyID.Equals("STPAU"))
            {
                msFirstName = sACORDName.Substring(1).Trim();
                msSortName = sACORDName.Substring(1, 8).Trim();
            }
            else
            {
                switch (sACORDNameType.ToUpper())
                {
                    // Columns 2 to 52 hold the name and the rest holds the sort key; a blank sort
                    // key is derived from the name.
                    case "C":
                    case "A":
                        msFirstName = sACORDName.Substring(1, 51).Trim();
                        msSortName = sACORDName.Substring(52).Trim();
                        if (msSortName.Equals(""))
                        {
                            msSortName = CalculateSortName(msFirstName);
                        }
                        break;
                    // Person layout starting at column 2: prefix 8, first 16, middle 11, last 20
                    // and suffix 4 characters. The sort key is the uppercased last name, a space
                    // and the first initial, so SMITH with JOHN gives SMITH J.
                    case "P":
                        msPrefix = sACORDName.Substring(1, 8).Trim();
                        msFirstName = sACORDName.Substring(9, 16).Trim();
                        msMiddleName = sACORDName.Substring(25, 11).Trim();
                        msLastName = sACORDName.Substring(36, 20).Trim();
                        msSuffix = sACORDName.Substring(56, 4).Trim();

                        if (msFirstName.Length > 0 && msLastName.Length > 0)
                            msSortName = msLastName.ToUpper() + " " + msFirstName.Substring(0, 1);
                        else if (msLastName.Length > 0)
                            msSortName = msLastName.ToUpper();
                        else
                            msSortName = "";

                        break;
                    // Same columns as P, except that the middle-name columns are folded into a
                    // first name 27 characters wide.
                    case "F":
                        msPrefix = sACORDName.Substring(1, 8).Trim();
                        msFirstName = sACORDName.Substring(9, 27).Trim();
                        msLastName = sACORDName.Substring(36, 20).Trim();
                        msSuffix = sACORDName.Substring(56, 4).Trim();

                        if (msFirstName.Length > 0 && msLastName.Length > 0)
                        {
                            msSortName = msLastName.ToUpper() + " " + msFirstName.Substring(0, 1);
                        } else if (msLastName.Length > 0)
                        {
                            msSortName = msLastName.ToUpper();
                        } else
                        {
                            msSortName = "";
                        }
                        break;
                    // First name in columns 2 to 31 and last name in columns 32 to 60, with the
                    // same sort-key rule.
                    case "G":
                        msFirstName = sACORDName.Substring(1, 30).Trim();
                        msLastName = sACORDName.Substring(31, 29).Trim();

                        if (msFirstName.Length > 0 && msLastName.Length > 0)
                        {
                            msSortName = msLastName.ToUpper() + " " + msFirstName.Substring(0, 1);
                        } else if (msLastName.Length > 0)
                        {
                            msSortName = msLastName.ToUpper();
                        } else { 
                            msSortName = "";
                        }
                        break;
                    // Other type codes keep the whole trimmed field as the first name and use
                    // everything from column 8 on as the sort key.
                    default:
                        msFirstName = sACORDName.Trim();
                        msSortName = sACORDName.Substring(7).Trim();
                        break;
                }
            }
        }

        /// <summary>
        /// Adds a separating space only when both sides are non-empty, so skipped parts never leave
        /// double spaces.
        /// </summary>
        private string AppendName(string sBaseName, string sAdditionalName)
        {
            string sRet;
            if (sAdditionalName.Length == 0)
            {
                sRet = sBaseName;
            }
            else if (sBaseName.Length == 0)
            {
                sRet = sAdditionalName;
            }
            else
            {
                sRet = sBaseName + " " + sAdditionalName;
            }
            return sRet;
        }

        public CNameInfo()
        {
            msPrefix = "";
            msFirstName = "";
            msMiddleName = "";
            msLastName = "";
            msSuffix = "";
            msSortName = "";
            msACORDName = "";
        }

        /// <summary>
        /// The numeric values are explicit, so stored or compared numbers do not change if members
        /// are reordered.
        /// </summary>
        public enum enumNameCategory
        {
            ncUnknown = 0,
            ncCompanyName = 1,
            ncPersonName = 2,
            ncFamilyName = 3,
            ncGeneralName = 4
        }
    }
}
