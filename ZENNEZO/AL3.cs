/*
 * Loads fixed-width AL3 text, from a file through OpenAL3File or from DataBuffer followed by
 * ParseAL3String, into an in-memory ADODB recordset. The recordset has one row per group, and each
 * row keeps a Key, SortKey, Parent link, AL3Key and the group's raw Data text. Field positions,
 * lengths and types come from CGroupDef, so a definition must be loaded before parsing or field
 * access: through AL3Definition, SetAL3DefinitionBytes, or the .xst file that OpenAL3File picks
 * under DefinitionPath. ValueGet and ValueSet find a row by Key and convert between the
 * fixed-width text and .NET values through FormatValue and FormatAcord; the typed properties and
 * Get* helpers wrap them. These lookups share the recordset cursor with msLastNodeKey, which
 * caches the key of the row the cursor is taken to be on. Save and SaveString walk the rows in
 * recordset order and write them back as text.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using ADODB;
using System.IO;
using System.Globalization;
using VBA;
using SISXVBA;

namespace ZENNEZO
{
    /// <summary>
    /// One instance holds one parsed buffer: the recordset, its cursor, the key cache and the level
    /// stack are all instance fields, so two buffers need two instances.
    /// </summary>
    public class AL3
    {
        private const string CLASS_NAME = "ZENNEZO.AL3";
        /// <summary>
        /// Each NK_ constant is a value looked up in mrsData's Key column, and each FN_ constant is
        /// a field name resolved by CGroupDef.GetField. The properties below read only the first
        /// field of a pair; their setters also write the _2 field of the same row.
        /// </summary>
        private const string NK_EFFECTIVE_DATE = "F15BPI0001";
        private const string FN_EFFECTIVE_DATE = "5BPI37";
        private const string NK_EFFECTIVE_DATE_2 = "F15BPI0001";
        private const string FN_EFFECTIVE_DATE_2 = "5BPI06";

        private const string NK_EXPIRATION_DATE = "F15BPI0001";
        private const string FN_EXPIRATION_DATE = "5BPI38";
        private const string NK_EXPIRATION_DATE_2 = "F15BPI0001";
        private const string FN_EXPIRATION_DATE_2 = "5BPI07";

        private const string NK_INSURED_NAME = "B15BIS0001";
        private const string FN_INSURED_NAME = "5BIS01";

        private const string NK_NAIC_CODE = "F15BPI0001";
        private const string FN_NAIC_CODE = "5BPI03";

        private const string NK_POLICY_NO = "F15BPI0001";
        private const string FN_POLICY_NO = "5BPI01";

        /// <summary>
        /// The two leading spaces match how ParseAL3String keys header groups: two spaces plus the
        /// group name, with no sequence number.
        /// </summary>
        private const string NK_TRANSACTION_FUNCTION = "  2TRG";
        private const string FN_TRANSACTION_FUNCTION = "2TRG25";
        private const string NK_TRANSACTION_FUNCTION_2 = "  2TRG"; 
        private const string FN_TRANSACTION_FUNCTION_2 = "2TRG08";

        //A few other constants that aren't really within the XST  spec, but that are strategic if the XSTs are typed correctly

        private const string FN_MESSAGE_SHORT = "5PTS02"; //MAY NEED FURTHER REFINING PER FILE DEFINITIONS
        private const string FN_MESSAGE_LONG = "5PTL02";
        private const string FN_MESSAGE_EXT = "5ELG02";

        /// <summary>
        /// In FormatValue, two-digit years above this value are placed in the previous century and
        /// all others in the current one.
        /// </summary>
        private const int PIVOT_YEAR = 50;

        /// <summary>
        /// Index into marrAL3Key and marrXSetID. AddLevel and RemoveLevel keep it within 0 to 19,
        /// but the Level setter stores any value without checking it.
        /// </summary>
        private int miLevel;
        private string msFileName;
        private string msDefinitionPath = "";
        private string msLOB;
        private bool mbSilentMode;
        /// <summary>
        /// ValueGet, ValueSet, Row, Parent and AL3Parent skip their Find when the requested key
        /// equals this value, so code that moves the cursor to another row has to set this field or
        /// clear it to empty.
        /// </summary>
        private string msLastNodeKey;
        /// <summary>
        /// OpenAL3File sets this when the file is missing, and ParseAL3String sets it when the
        /// buffer is empty; while it is true, ParseAL3String builds an empty recordset and parses
        /// nothing.
        /// </summary>
        private bool mbNewFile;
        /// <summary>
        /// One row per group, with columns Key (10 characters), SortKey, Parent, Data (the raw
        /// group text, up to 1000 characters) and AL3Key; ParseAL3String builds it and AddNew
        /// extends it.
        /// </summary>
        private Recordset mrsData;
        /// <summary>
        /// A clone of mrsData with its own cursor, sorted by SortKey when an LOB is known;
        /// GetNextGroupKey walks it without disturbing mrsData's position.
        /// </summary>
        private Recordset mrsGroupKeyIterator;
        /// <summary>
        /// Keyed store behind SetRefernceValue and GetReferenceValue; ParseAL3String and
        /// ClearReference replace it with an empty collection.
        /// </summary>
        private VBA.Collection mcolReference;
        private CError mclsLastError;
        private string msControllingState;
        /// <summary>
        /// Created on the first date warning from FormatAcord or FormatValue and returned by
        /// GetErrorMessages; null until then.
        /// </summary>
        private CExceptionCollection m_clsExceptions;
        /// <summary>
        /// Distinct group names seen while parsing, in first-seen order; it is created only in the
        /// constructor, so repeated parses add to the same collection.
        /// </summary>
        private VBA.Collection mcolPolicyGroups;
        /// <summary>
        /// Per-level slots (indexes 0 to 19). AL3Key and XSetID use them at miLevel, and
        /// ParentAL3Key and ParentXSetID at miLevel - 1. AddNew takes its default parent from the
        /// AL3Key slot one level below the current one.
        /// </summary>
        private string[] marrAL3Key = new string[20];
        private string[] marrXSetID = new string[20];
        /// <summary>
        /// Supplies, per field name, a 1-based position, length, type and decimal count; per group,
        /// a record length; and whether a group exists at all.
        /// </summary>
        private CGroupDef mclsGroupDef = new CGroupDef();
        private string msAL3String = "";
        /// <summary>
        /// Used here only to create the VBA collections.
        /// </summary>
        private SISXVBA.Main initializer = new SISXVBA.MainClass();

        public AL3()
        {
            // ControllingState starts empty, so its getter throws until DataBuffer or OpenAL3File
            // finds a state.
            mclsGroupDef = new CGroupDef();
            mclsLastError = new CError();
            mcolPolicyGroups = initializer.CreateVBACollection();
            msControllingState = "";
        }

        /// <summary>
        /// Write-only. The stream goes straight to CGroupDef, which supplies the layouts used by
        /// ValueGet, ValueSet, AddNew and ParseAL3String, so set it (or DefinitionPath for
        /// OpenAL3File) before parsing.
        /// </summary>
        public ADODB.Stream AL3Definition
        {
            set
            {
                mclsGroupDef.AL3Definition = value;
            }
        }

        public void SetAL3DefinitionBytes(byte[] bytaDefinition)
        {
            ADODB.Stream objStream = new ADODB.Stream();
            objStream.Type = ADODB.StreamTypeEnum.adTypeBinary;
            // Opening with no source gives an empty in-memory binary stream to write the bytes
            // into.
            objStream.Open(System.Reflection.Missing.Value, ADODB.ConnectModeEnum.adModeUnknown, ADODB.StreamOpenOptionsEnum.adOpenStreamUnspecified, "", "");
            objStream.Write(bytaDefinition);
            // Rewound so that CGroupDef reads the definition from its first byte.
            objStream.Position = 0;
            this.AL3Definition = objStream;
        }

        /// <summary>
        /// Reads or writes the slot at the current level; a Level outside 0 to 19 makes the array
        /// access throw.
        /// </summary>
        public string AL3Key
        {
            get
            {
                return marrAL3Key[miLevel];
            }
            set
            {
                marrAL3Key[miLevel] = value;
            }
        }

        /// <summary>
        /// Exposes the live recordset; moving its cursor directly leaves msLastNodeKey as it was.
        /// </summary>
        public Recordset Al3Records
        {
            get { return mrsData; }
        }

        /// <summary>
        /// Filled by DataBuffer or OpenAL3File; a value that is empty or only spaces makes the
        /// getter throw instead of returning.
        /// </summary>
        public string ControllingState
        {
            get
            {

                if (!msControllingState.Trim().Equals(""))
                {
                    return msControllingState;
                }
                else
                {
                    throw new Exception("ZENNEZO.ControllingState, No controlling state present.");
                }
            }
        }


        /// <summary>
        /// Setting this stores the text and derives msLOB and msControllingState from it, but does
        /// not parse it; call ParseAL3String afterwards, with a definition already loaded, to build
        /// the recordset. A null value throws at the Length test.
        /// </summary>
        public string DataBuffer
        {
            get
            {
                return msAL3String;
            }
            set
            {
                if (value.Length == 0)
                {
                    throw new Exception("ZENNEZO.AL3.DataBuffer, Blank AL3 String.");
                }
                else
                {
                    int iPolPos2, iRecLen, iRecPos, iPosBIS, iPosLAG;
                    string sBuffer = value;
                    // Stored as given; ParseAL3String later strips the CR LF pairs from this same
                    // field.
                    msAL3String = sBuffer;
                    string sPartnerAgency = "";
                    iPolPos2 = sBuffer.IndexOf("2TRG");
                    // The partner flag is the single character 24 positions after the first 2TRG;
                    // it matters only when the LOB read below is FLOOD.
                    sPartnerAgency = sBuffer.Substring(iPolPos2 + 24, 1).Trim();

                    // A 5BPI is accepted only when the three characters after it parse as a
                    // number, as a group's length field does; other occurrences of the text are
                    // skipped. Because the tests use > 0, a match at index 0 counts as no match.
                    iRecPos = sBuffer.IndexOf("5BPI");
                    while (iRecPos > 0)
                    {
                        if (int.TryParse(sBuffer.Substring(iRecPos + 4, 3), out iRecLen))
                            break;
                        else
                            iRecPos = sBuffer.IndexOf("5BPI", iRecPos + 4);
                    }
                    if (iRecPos > 0)
                    {

                        // The line-of-business code is read from the BPI record at a fixed offset
                        // of 71 characters from the group name.
                        msLOB = sBuffer.Substring(iRecPos + 71, 5).Trim();
                        // FLOOD becomes FLDP when the partner flag is P (in either case) and FLDC
                        // otherwise; any other code is kept as read, trimmed.
                        if (msLOB.ToUpper().Equals("FLOOD"))
                        {
                            if (sPartnerAgency.ToUpper().Equals("P"))
                            {
                                msLOB = "FLDP";
                            }

                            else
                            {
                                msLOB = "FLDC";
                            }
                        }

                        // Only an all-blank code at that offset reaches this throw.
                        if (msLOB == "")
                        {
                            throw new Exception("ZENNEZO.AL3.DataBuffer, LOB Code not present in  AL3 File.");
                        }
                    }
                    //** WCP state, this is starting the generic requirements for WCD states.
                    else
                    {
                        // With no accepted 5BPI, the LOB is WCP when SA02 appears after index 0
                        // and empty otherwise; an empty LOB later keeps ParseAL3String from
                        // sorting the group-key iterator.
                        int m_iSA02 = sBuffer.IndexOf("SA02");
                        if (m_iSA02 > 0)
                        {
                            msLOB = "WCP";
                        }
                        else
                        { msLOB = ""; }
                    }

                    //*** Let the Controlling State always come from the 5LAG05 - Policy State
                    //* IF LAG makes us 2 chars we are done.
                    //* If Not?  Try. BIS04 - Insured State
                    //* If Nothing then ERROR

                    iPosLAG = sBuffer.IndexOf("5LAG", 0);
                    // LAG is searched with the "5LAG" group name and BIS with "9BIS".
                    iPosBIS = sBuffer.IndexOf("9BIS", 0);
                    // When 5LAG is found but its value is blank or starts with ?, 9BIS is tried;
                    // if 9BIS is absent, the LAG value is kept as it is and nothing is thrown.
                    // When neither group is found, msControllingState keeps whatever it held
                    // before.
                    if (iPosLAG > 0)
                    {
                        msControllingState = sBuffer.Substring(iPosLAG + 113, 2).Trim();
                        if (msControllingState == "" || msControllingState.Substring(0, 1) == "?")
                        {
                            if (iPosBIS > 0)
                            {
                                msControllingState = sBuffer.Substring(iPosBIS + 109, 2).Trim();
                                if (msControllingState == "" || msControllingState.Substring(0, 1) == "?")
                                { msControllingState = ""; throw new Exception("ZENNEZO.AL3.DataBuffer, Controlling State (5LAG05) & (9BIS04) not present in AL3 File."); }
                            }

                        }

                    }
                    else if (iPosBIS > 0)
                    {
                        msControllingState = sBuffer.Substring(iPosBIS + 109, 2).Trim();
                        if (msControllingState == "" || msControllingState.Substring(0, 1) == "?")
                        { throw new Exception("ZENNEZO.AL3.DataBuffer, Controlling State (5LAG05) & (9BIS04) not present in AL3 File."); }
                    }

                }


            }

        }


        /// <summary>
        /// OpenAL3File joins this directly to the LOB and ".xst", so it needs its own trailing
        /// separator.
        /// </summary>
        public string DefinitionPath
        {
            get { return msDefinitionPath; }
            set { msDefinitionPath = value; }
        }

        /// <summary>
        /// Reads only the first field of the pair. A null from ValueGet (blank field, or a date
        /// below the lower bound) becomes DateTime.MinValue through Convert.ToDateTime; any
        /// non-null value that is neither a DateTime nor date text, such as "" or "?", makes
        /// Convert.ToDateTime throw.
        /// </summary>
        public DateTime EffectiveDate
        {
            get
            {
                object objValue = ValueGet(NK_EFFECTIVE_DATE, FN_EFFECTIVE_DATE);
                if (objValue == null)
                {
                    return System.Convert.ToDateTime(null);
                }
                else
                {
                    return System.Convert.ToDateTime(objValue);
                }
            }
            set
            {
                // Both date fields live in the same row, so the second ValueSet finds the key
                // already cached and skips its Find.
                this.ValueSet(NK_EFFECTIVE_DATE, FN_EFFECTIVE_DATE, value);
                this.ValueSet(NK_EFFECTIVE_DATE_2, FN_EFFECTIVE_DATE_2, value);
            }
        }

        /// <summary>
        /// Same pattern as EffectiveDate, using the expiration field pairs.
        /// </summary>
        public System.DateTime ExpiriationDate
        {
            get
            {
                object objValue = ValueGet(NK_EXPIRATION_DATE, FN_EXPIRATION_DATE);
                if (objValue == null)
                {
                    return System.Convert.ToDateTime(null);
                }
                else
                {
                    return System.Convert.ToDateTime(objValue);
                }
            }
            set
            {
                this.ValueSet(NK_EXPIRATION_DATE, FN_EXPIRATION_DATE, value);
                this.ValueSet(NK_EXPIRATION_DATE_2, FN_EXPIRATION_DATE_2, value);
            }
        }

        /// <summary>
        /// Returns CGroupDef.FieldCount for the group, so the result depends only on the loaded
        /// definition and not on the parsed data.
        /// </summary>
        public int FileCount(String GroupName)
        {
            return (this.mclsGroupDef.FieldCount(GroupName));
        }

        //** Allow us to reset or update the FileName and by extension return the FileName;
        public string FileName
        {
            get
            {
                return msFileName;
            }
            set
            {
                msFileName = value;
            }
        }

        /// <summary>
        /// Each get builds a new CNameInfo from the stored text, so changing the returned object
        /// does not change the data; assigning it back writes its ACORDName through ValueSet.
        /// </summary>
        public CNameInfo InsuredName
        {
            get
            {
                CNameInfo objName = new CNameInfo();
                object objValue = ValueGet(NK_INSURED_NAME, FN_INSURED_NAME);
                if (objValue == null)
                {
                    objName.ParseACORDName("", "");
                }
                else
                {
                    objName.ParseACORDName(objValue.ToString(), "");
                }
                return objName;
            }
            set
            {
                ValueSet(NK_INSURED_NAME, FN_INSURED_NAME, value.ACORDName);
            }
        }



        /// <summary>
        /// Exposes the cache key; it is empty after ParseAL3String, Query, Save and SaveString.
        /// </summary>
        public string LastNodeKey
        {
            get
            {
                return msLastNodeKey;
            }

        }


        /// <summary>
        /// No range check: values outside 0 to 19 make AL3Key, XSetID and AddNew's default-parent
        /// lookup throw.
        /// </summary>
        public short Level
        {
            set
            {
                miLevel = value;
            }
        }


        /// <summary>
        /// OpenAL3File and DataBuffer overwrite this with the LOB found in the buffer, so a value
        /// set here before them does not survive; ParseAL3String reads it only to decide whether to
        /// sort the iterator.
        /// </summary>
        public string LOB
        {
            get
            {
                return msLOB;
            }
            set
            {
                msLOB = value;
            }
        }

        /// <summary>
        /// A blank field gives an empty string; otherwise the result is the text of whatever
        /// FormatValue produced for the field's type.
        /// </summary>
        public string NAICCode
        {
            get
            {
                object objValue = ValueGet(NK_NAIC_CODE, FN_NAIC_CODE);
                if (objValue == null)
                {
                    return "";
                }
                else
                {
                    return objValue.ToString();
                }
            }
            set
            {
                ValueSet(NK_NAIC_CODE, FN_NAIC_CODE, value);
            }
        }

        /// <summary>
        /// Returns the first ten characters of the row's Parent column, which holds the parent's
        /// key followed by the row's own key for rows parsed from groups starting with 5 or higher.
        /// Example: a Parent of 'ABCDEFGHIJ' plus the row's own key gives 'ABCDEFGHIJ'. The key
        /// must exist, because a failed Find leaves the recordset at EOF and reading Fields there
        /// throws.
        /// </summary>
        public string Parent(String NodeKey)
        {
            if (NodeKey != msLastNodeKey)
            {
                // A start of 1 is adBookmarkFirst, so the search runs from the first row and lands
                // on the first row with that key.
                mrsData.Find("Key='" + NodeKey + "'", 0, SearchDirectionEnum.adSearchForward, 1);
                msLastNodeKey = NodeKey;
            }

            // Capping the length at 10 returns shorter Parent values, such as '  2TRG', whole
            // instead of making Substring throw.
            int maxLength = mrsData.Fields["Parent"].Value.ToString().Length;
            if (maxLength > 10)
            {
                maxLength = 10;
            }

            return mrsData.Fields["Parent"].Value.ToString().Substring(0, maxLength);
        }

        /// <summary>
        /// Like Parent, but the row is located by the AL3Key column and the AL3Key is cached in
        /// msLastNodeKey. AL3Key and Key are equal for rows kept under their own group name, but
        /// differ for rows renamed to ZZ7UNQ.
        /// </summary>
        public string AL3Parent(String AL3Key)
        {
            if (AL3Key != msLastNodeKey)
            {
                mrsData.Find("AL3Key='" + AL3Key + "'", 0, SearchDirectionEnum.adSearchForward, 1);
                msLastNodeKey = AL3Key;
            }

            int maxLength = mrsData.Fields["Parent"].Value.ToString().Length;
            if (maxLength > 10)
            {
                maxLength = 10;
            }

            return mrsData.Fields["Parent"].Value.ToString().Substring(0, maxLength);
        }

        //Get the Child Node(s)
        public bool HasChild(String sGroupKey)
        {
            // Looks for any row, starting from the first, whose Parent begins with sGroupKey, then
            // puts the cursor back at its bookmark so msLastNodeKey stays valid. The parser stores
            // a row's own key as Parent for header groups and for 6DBD, 6DBC, 5PTS, 5ELG and 5PTL,
            // so for those keys the row matches itself. If the Find throws, the catch restores the
            // position and returns false.
            object varBookmark;
            bool blnHasChild = false;
            varBookmark = mrsData.Bookmark;
            try
            {

                mrsData.Find("Parent LIKE '" + sGroupKey + "%'", 0, SearchDirectionEnum.adSearchForward, 1);

                if (!mrsData.EOF)
                {
                    blnHasChild = true;
                }
                mrsData.Bookmark = varBookmark;
                return blnHasChild;
            }
            catch
            {
                mrsData.Bookmark = varBookmark;
                return blnHasChild;
            }
        }


        /// <summary>
        /// Needs a level of at least 1; at level 0 the index is -1 and the array access throws.
        /// </summary>
        public string ParentAL3Key
        {
            get
            {
                return marrAL3Key[miLevel - 1];
            }
        }

        /// <summary>
        /// Same rule as ParentAL3Key, applied to the XSetID slots.
        /// </summary>
        public string ParentXSetID
        {
            get
            {
                return marrXSetID[miLevel - 1];
            }
        }


        /// <summary>
        /// A blank field gives an empty string; otherwise the ValueGet result is returned as text.
        /// </summary>
        public string PolicyNo
        {
            get
            {
                object objValue = ValueGet(NK_POLICY_NO, FN_POLICY_NO);
                if (objValue == null)
                {
                    return "";
                }
                else
                {
                    return objValue.ToString();
                }
            }
            set
            {
                ValueSet(NK_POLICY_NO, FN_POLICY_NO, value);
            }
        }

        /// <summary>
        /// Returns the row's whole Data text, using the same cached-key lookup as ValueGet.
        /// </summary>
        public string Row(String NodeKey)
        {
            if (NodeKey != msLastNodeKey)
            {
                mrsData.Find("Key='" + NodeKey + "'", 0, SearchDirectionEnum.adSearchForward, 1);
                msLastNodeKey = NodeKey;
            }

            return mrsData.Fields["Data"].Value.ToString() ?? "";
        }



        /// <summary>
        /// With this on, OpenAL3File returns false, and ParseAL3String and Query swallow their
        /// errors instead of throwing; AddNew still throws, only without a message.
        /// </summary>
        public bool SilentMode
        {
            get
            {
                return mbSilentMode;
            }
            set
            {
                mbSilentMode = value;
            }
        }

        /// <summary>
        /// The setter writes both transaction-function fields into the same '  2TRG' header row.
        /// </summary>
        public string TransactionFunction
        {
            get
            {
                object objValue = this.ValueGet(NK_TRANSACTION_FUNCTION, FN_TRANSACTION_FUNCTION);
                if (objValue == null)
                {
                    return "";
                }
                else
                {
                    return objValue.ToString();
                }
            }
            set
            {
                this.ValueSet(NK_TRANSACTION_FUNCTION, FN_TRANSACTION_FUNCTION, value);
                this.ValueSet(NK_TRANSACTION_FUNCTION, FN_TRANSACTION_FUNCTION_2, value);
            }
        }

        /// <summary>
        /// Returns the field converted by FormatValue: null for blank text or an out-of-range date,
        /// "?" when the text starts with ?, and otherwise a double, DateTime or string according to
        /// the field type. It returns an empty string when the definition lacks the field or the
        /// row ends before the field starts. The row is found with Find only when NodeKey differs
        /// from msLastNodeKey.
        /// </summary>
        public Object ValueGet(String NodeKey, String FieldName)
        {
            int iFieldPos = 0;
            int iFieldLength = 0;
            int iFieldType = 0;
            int iDecimal = 0;
            object objValue = new object();
            // Starts as an empty string, which is what an unknown field name returns.
            objValue = "";

            //*Find the Node EXCEPT on the 7UNQ. 
            if (NodeKey != msLastNodeKey)
            {
                mrsData.Find("Key='" + NodeKey + "'", 0, SearchDirectionEnum.adSearchForward, 1);
                msLastNodeKey = NodeKey;
            }

            // 7UNQ01 returns the whole row text; ParseAL3String files groups missing from the
            // definition under the 7UNQ name, so their content is reachable only this way.
            if (FieldName.Equals("7UNQ01"))
            {
                objValue = mrsData.Fields["Data"].Value.ToString();
            }
            else
            {
                // GetField gives a 1-based iFieldPos, hence the -1 in each Substring below.
                if (mclsGroupDef.GetField(FieldName, ref iFieldPos, ref iFieldLength, ref iFieldType, ref iDecimal))
                {
                    // Message fields are returned as raw text trimmed at the end, without
                    // FormatValue, and only when the whole field fits. With iFieldPos 31 and
                    // iFieldLength 10 the row needs at least 40 characters; otherwise the result
                    // is an empty string.
                    if (IsMessageGroup(FieldName))
                    {
                        //** TERMINATES STRING or TRUNCATES, if not Blank
                        if (!(mrsData.Fields["Data"].Value.ToString().Length < iFieldPos + iFieldLength - 1))
                            objValue = mrsData.Fields["Data"].Value.ToString().Substring(iFieldPos - 1, iFieldLength).TrimEnd();
                        else
                            objValue = "";
                    }
                    else
                    {
                        // Other fields are formatted. When a row reaches the field's start but
                        // ends inside the field, the text from the field's start to the end of the
                        // row is formatted. Example: iFieldPos 31, iFieldLength 10 and a
                        // 35-character row give FormatValue the last 5 characters.
                        if (!(mrsData.Fields["Data"].Value.ToString().Length < iFieldPos + iFieldLength - 1))
                            objValue = FormatValue(mrsData.Fields["Data"].Value.ToString().Substring(iFieldPos - 1, iFieldLength), iFieldType, iDecimal);
                        else
                            if (!(mrsData.Fields["Data"].Value.ToString().Length < iFieldPos))
                            //** Attempt to handle the Smaller units.
                            objValue = FormatValue(mrsData.Fields["Data"].Value.ToString().Substring(iFieldPos - 1), iFieldType, iDecimal);
                        else
                            objValue = "";
                    }
                }
            }

            return objValue;
        }

        /// <summary>
        /// MoveNext, MoveFirst and the other cursor methods below pass straight to mrsData and
        /// leave msLastNodeKey unchanged, so a following ValueGet with the last-used key reads
        /// whatever row the cursor now sits on.
        /// </summary>
        public void MoveNext()
        {
            mrsData.MoveNext();
        }

        /// <summary>
        /// Restricts mrsData to rows with this key and caches that key, so ValueGet and ValueSet on
        /// it read the current filtered row without a Find; repeated keys can be walked with
        /// MoveNext and IsEOF.
        /// </summary>
        public void SetFilter(string nodekey)
        {
            mrsData.Filter = "Key='" + nodekey + "'";
            msLastNodeKey = nodekey;
        }

        /// <summary>
        /// Setting Filter moves the cursor to the first row of the result, while msLastNodeKey
        /// keeps the key that was filtered on.
        /// </summary>
        public void ClearFilter()
        {
            mrsData.Filter = FilterGroupEnum.adFilterNone;
        }

        public void MoveFirst()
        {
            mrsData.MoveFirst();
        }

        public bool IsEOF()
        {
            return mrsData.EOF;
        }

        /// <summary>
        /// Counts only the rows that pass the current filter; AddNew relies on this to number new
        /// keys.
        /// </summary>
        public int RecordCount()
        {
            return mrsData.RecordCount;
        }

        /// <summary>
        /// Writes one field in place in the Data text of the row with NodeKey; if no row has that
        /// key, nothing is written and no error is raised. 7UNQ01 replaces the row text after its
        /// first 30 characters, message fields are padded or cut to the field length, and other
        /// fields are formatted by FormatAcord from the value's text and runtime type.
        /// </summary>
        public void ValueSet(String NodeKey, String FieldName, Object value)
        {

            int iFieldPos = 0;
            int iFieldLength = 0;
            int iFieldType = 0;
            int iDecimal = 0;

            //Find the Node EXCEPT on SG7. 
            if (NodeKey != msLastNodeKey)
            {
                mrsData.Find("Key='" + NodeKey + "'", 0, SearchDirectionEnum.adSearchForward, 1);
                msLastNodeKey = NodeKey;
            }

            //* If Parent node exists.
            if (!mrsData.EOF)
            {
                string sValue;
                if (FieldName.Equals("7UNQ01"))
                {
                    sValue = mrsData.Fields["Data"].Value.ToString();
                    // Keeps the current row's first 30 characters and takes the rest from the
                    // value, so the value must be at least 30 characters long; otherwise
                    // Substring(30) throws, and no catch here handles it.
                    sValue = sValue.Substring(0, 30) + value.ToString().Substring(30);
                    // Then rewrites the four characters from index 4 with the new total length as
                    // three digits plus a space; replacing four characters with four keeps the
                    // length just measured. Example: a 150-character value gives a 150-character
                    // row with '150 ' at index 4.
                    sValue = sValue.Remove(4, 4).Insert(4, string.Format("{0:000}", sValue.Length) + " ");
                    mrsData.Fields["Data"].Value = sValue;
                }
                else
                {
                    if (IsMessageGroup(FieldName))
                    {
                        // An unknown field leaves iFieldPos at 0, so Remove(-1, ...) throws. That
                        // case, like a field running past the row's end, lands in the empty catch
                        // and leaves Data unchanged.
                        mclsGroupDef.GetField(FieldName, ref iFieldPos, ref iFieldLength, ref iFieldType, ref iDecimal);
                        sValue = mrsData.Fields["Data"].Value.ToString();
                        try
                        {
                            //Modified to Correct Error due to PAD - 20160428
                            string sBlnkVal = new string(' ', iFieldLength);
                            // A field-length run of spaces is appended before cutting, so short
                            // values are padded and long ones cut. Example: a length of 6 and the
                            // value 'AB' give 'AB    '.
                            sValue = sValue.Remove(iFieldPos - 1, iFieldLength).Insert(iFieldPos - 1, (value.ToString() + sBlnkVal).Substring(0, iFieldLength));
                            mrsData.Fields["Data"].Value = sValue;
                        }
                        catch { }
                    }
                    else
                    {
                        mclsGroupDef.GetField(FieldName, ref iFieldPos, ref iFieldLength, ref iFieldType, ref iDecimal);
                        sValue = mrsData.Fields["Data"].Value.ToString();
                        try
                        {
                            // FormatAcord's result replaces exactly iFieldLength characters at the
                            // field's position, so a result of another length shifts the rest of
                            // the row; errors end in the empty catch, as above.
                            sValue = sValue.Remove(iFieldPos - 1, iFieldLength).Insert(iFieldPos - 1, this.FormatAcord(value.ToString(), iFieldLength, iFieldType, iDecimal, value.GetType()));
                            mrsData.Fields["Data"].Value = sValue;
                        }
                        catch { }
                        //This FormatACORD might need to handle More than flot & date'

                    }
                }
            }

        }

        /// <summary>
        /// Fields named by these three constants skip type conversion: ValueGet returns their text
        /// trimmed at the end, and ValueSet pads or cuts it to the field length.
        /// </summary>
        private bool IsMessageGroup(string sFieldName)
        {
            //*** This list will need to change to relate to something that is not 'fixed' like this is.
            return (sFieldName == FN_MESSAGE_SHORT || sFieldName == FN_MESSAGE_LONG || sFieldName == FN_MESSAGE_EXT);
        }


        /// <summary>
        /// Reads or writes the XSetID slot at the current level, under the same 0 to 19 range as
        /// AL3Key.
        /// </summary>
        public String XSetID
        {
            get
            {
                return marrXSetID[miLevel];
            }
            set
            {
                marrXSetID[miLevel] = value;
            }

        }

        /// <summary>
        /// The distinct group names gathered by ParseAL3String, one entry per name, keyed by the
        /// name.
        /// </summary>
        public Collection PolicyGroups
        {
            get
            {
                return mcolPolicyGroups;
            }

        }

        /// <summary>
        /// Stops at 19, the top index of marrAL3Key; a call at that level leaves it unchanged
        /// instead of throwing.
        /// </summary>
        public void AddLevel()
        {
            if (miLevel < marrAL3Key.GetUpperBound(0))
            {
                miLevel = (short)(miLevel + 1);
            }
        }


        /// <summary>
        /// Appends a blank row for group Node (a two-character prefix, then the group name) under
        /// sParent, and returns its new key, which also becomes the cached key. The key is Node
        /// followed by a four-digit count of the rows whose key starts with Node, plus one: with
        /// two existing 'XY5ABC' rows the new key is 'XY5ABC0003'. Only Key, Parent and Data are
        /// filled.
        /// </summary>
        public string AddNew(String Node, String sParent)
        {
            try
            {
                //* Match Node to Node name.
                mrsData.Filter = "key LIKE '" + Node + "%'";
                string sSegName, sSeg, strKey, sNode, strData;
                // The filter must still be on when RecordCount is read; lifting it just after also
                // moves the cursor to the first row.
                string sKeyLen = String.Format("{0:0000}", mrsData.RecordCount + 1);
                //Remove the Filter;
                mrsData.Filter = FilterGroupEnum.adFilterNone;

                // Node needs at least two characters; the first two become the prefix written at
                // index 10 and the rest is the group name.
                sSegName = Node.Substring(0, 2);
                sSeg = Node.Substring(2);

                string sNodeKey = Node + sKeyLen;
                // An empty sParent above level 0 defaults to the AL3Key slot one level below the
                // current one; at level 0 it stays empty.
                if (sParent.Equals(""))
                {
                    if (miLevel > 0)
                    {
                        sParent = marrAL3Key[miLevel - 1];
                    }
                }

                //set strData only for defaults.
                int iSegLen = mclsGroupDef.RecordLength(sSeg);
                // A group unknown to the definition (RecordLength returns -1) gets a 30-space
                // body; any other group gets its record length in spaces.
                if (iSegLen == -1)
                {
                    strData = new string(' ', 30);
                }
                else
                {
                    strData = new string(' ', iSegLen);
                }

                //** set a blank Parent 'shifted' to be the spec.
                if (sParent.Length > 0)
                {
                    // The parent key is stored in the row text reordered as group name, prefix,
                    // then sequence. Example: parent 'ABCDEFGHIJ' (prefix AB, group CDEF, sequence
                    // GHIJ) becomes 'CDEFABGHIJ'; ParseAL3String reverses this when it rebuilds
                    // Parent from indexes 20, 16 and 22. A blank parent gives ten spaces.
                    sNode = sParent;
                    sNode = sNode.Remove(0, 4).Insert(0, sParent.Substring(2, 4));
                    sNode = sNode.Remove(4, 2).Insert(4, sParent.Substring(0, 2));
                }
                else
                {
                    sNode = new string(' ', 10);
                }

                // The row starts with the group name and its three-digit record length, where the
                // parser reads them at indexes 0 and 4.
                strData = strData.Remove(0, 4).Insert(0, sSeg);
                strData = strData.Remove(4, 3).Insert(4, String.Format("{0:000}", iSegLen));

                // For every group except 2ACI, the prefix, sequence and reordered parent go to
                // indexes 10, 12 and 16; a 2ACI row keeps those positions blank.
                if (sSeg != "2ACI")
                {
                    strData = strData.Remove(10, 2).Insert(10, sSegName);
                    strData = strData.Remove(12, 4).Insert(12, sKeyLen);
                    strData = strData.Remove(16, 10).Insert(16, sNode);
                }

                object[] strLabel = { "Key", "Parent", "Data" };
                object[] varData = { sNodeKey, sParent, strData };

                // AddNew with field and value arrays adds the row in one call and leaves the
                // cursor on it, which matches the cached key set below.
                mrsData.AddNew(strLabel, varData);
                strKey = sNodeKey;
                msLastNodeKey = sNodeKey;
                return strKey;
            }
            catch
            {
                // Any failure in the body ends here, including a Node shorter than two characters;
                // silent mode only drops the message, and both paths throw.
                if (mbSilentMode)
                {
                    throw new Exception();
                }
                else
                {
                    throw new Exception("ZenneZo.AddNew, Error in Path.  Node does not exist.");
                }
            }
        }

        /// <summary>
        /// Drops every stored reference value by replacing the collection with an empty one.
        /// </summary>
        public void ClearReference()
        {
            mcolReference = initializer.CreateVBACollection();
        }

        /// <summary>
        /// null, or a value starting with ?, gives false. Anything else goes through
        /// Convert.ToBoolean, which accepts a bool, a number (nonzero is true) or the text
        /// True/False in any case, and throws on other text.
        /// </summary>
        public bool GetBoolean(string sNodeKey, string sFieldName)
        {
            object vValue = ValueGet(sNodeKey, sFieldName);
            if (vValue == null)
            {
                return false;
            }
            else
            {
                // An empty string from ValueGet has no first character, so Substring(0, 1) throws
                // ArgumentOutOfRangeException; the same holds in GetDate, GetDouble, GetLong and
                // GetString.
                if (vValue.ToString().Substring(0, 1).Equals("?"))
                {
                    return false;
                }
                else
                {
                    return Convert.ToBoolean(vValue);
                }
            }
        }

        /// <summary>
        /// Blank or ? fields give new DateTime(), which is DateTime.MinValue. A DateTime from
        /// FormatValue passes through, and text such as a type 7 value is parsed by
        /// Convert.ToDateTime.
        /// </summary>
        public System.DateTime GetDate(string sNodeKey, string sFieldName)
        {
            object vValue = ValueGet(sNodeKey, sFieldName);
            if (vValue == null)
            {
                return new System.DateTime();
            }
            else
            {
                if (vValue.ToString().Substring(0, 1).Equals("?"))
                {
                    return new System.DateTime();
                }
                else
                {
                    return Convert.ToDateTime(vValue);
                }
            }
        }

        /// <summary>
        /// Numeric types come back from FormatValue already scaled by their decimals, so '0001250'
        /// with two decimals reads as 12.5.
        /// </summary>
        public double GetDouble(string sNodeKey, string sFieldName)
        {
            object vValue = ValueGet(sNodeKey, sFieldName);
            if (vValue == null)
            {
                return 0;
            }
            else
            {
                if (vValue.ToString().Substring(0, 1).Equals("?"))
                {
                    return 0;
                }
                else
                {
                    return Convert.ToDouble(vValue);
                }
            }
        }

        /// <summary>
        /// Convert.ToInt32 rounds a double to the nearest integer, with halves going to the even
        /// neighbour: 12.5 gives 12 and 13.5 gives 14.
        /// </summary>
        public int GetLong(string sNodeKey, string sFieldName)
        {
            object vValue = ValueGet(sNodeKey, sFieldName);
            if (vValue == null)
            {
                return 0;
            }
            else
            {
                if (vValue.ToString().Substring(0, 1).Equals("?"))
                {
                    return 0;
                }
                else
                {
                    return Convert.ToInt32(vValue);
                }
            }
        }

        /// <summary>
        /// Walks the clone made by ParseAL3String, in SortKey order when an LOB was known, and
        /// returns an empty string once exhausted. Before a parse that built the clone (an empty
        /// buffer builds none), the iterator is null and this throws.
        /// </summary>
        public string GetNextGroupKey()
        {
            string sKey;

            if (mrsGroupKeyIterator.EOF)
            {
                sKey = "";
            }
            else
            {
                sKey = mrsGroupKeyIterator.Fields["Key"].Value.ToString();
                mrsGroupKeyIterator.MoveNext();

            }
            return sKey;
        }

        /// <summary>
        /// Both branches return the item stored under Key; a key that was never added makes the VBA
        /// collection raise an error.
        /// </summary>
        public object GetReferenceValue(string Key)
        {
            object sKey = Key;
            if (((mcolReference.Item(ref sKey)).GetType() != null)) //IsObject
            {
                return mcolReference.Item(ref sKey);
            }
            else
            {
                return (mcolReference.Item(ref sKey));
            }
        }

        /// <summary>
        /// Returns the value's text; for numeric and date fields that is the ToString of the
        /// converted double or DateTime, not the stored digits.
        /// </summary>
        public string GetString(string sNodeKey, string sFieldName)
        {
            object vValue = ValueGet(sNodeKey, sFieldName);
            if (vValue == null)
            {
                return "";
            }
            else
            {
                if (vValue.ToString().Substring(0, 1).Equals("?"))
                {
                    return "";
                }
                else
                {
                    return (vValue.ToString());
                }
            }
        }

        /// <summary>
        /// True when the row's text is all whitespace from the group's 01 field (the group is named
        /// at index 2 of the key) to the end of the row. Example: key 'XY5ABC0001' looks up 5ABC01
        /// and, with that field at position 31, tests Data from index 30. The cursor is put back
        /// afterwards. Any failure, including a group with no 01 field (iFieldPos stays 0 and
        /// Substring(-1) throws), is rethrown as a plain Exception.
        /// </summary>
        public bool IsBlank(string sNodeKey)
        {
            object varBookmark;
            string sTemp;
            int iFieldPos = 0;
            varBookmark = mrsData.Bookmark;
            try
            {
                // The bookmark is put back below, so msLastNodeKey keeps naming the row it returns to.
                if (sNodeKey != msLastNodeKey)
                {
                    mrsData.Find("Key='" + sNodeKey + "'", 0, SearchDirectionEnum.adSearchForward, 1);
                }
                sTemp = mrsData.Fields["Data"].Value.ToString(); //debug
                bool IsBlank;
                int iFieldLength = 0;
                int iFieldType = 0;
                int iDecimal = 0;
                mclsGroupDef.GetField(sNodeKey.Substring(2, 4) + "01", ref iFieldPos, ref iFieldLength, ref iFieldType, ref iDecimal);
                IsBlank = (mrsData.Fields["Data"].Value.ToString().Substring(iFieldPos - 1).Trim() == "");
                mrsData.Bookmark = varBookmark;
                return IsBlank;

            }
            catch
            {
                mrsData.Bookmark = varBookmark;
                throw new Exception();
            }

        }

        /// <summary>
        /// Same test as IsBlank after every ? is removed, so a body made only of spaces and
        /// question marks, such as '?? ?', counts, as does a fully blank one.
        /// </summary>
        public bool IsQuestionMarkRow(string sNodeKey)
        {
            object varBookmark;
            string sTemp;
            int iFieldPos = 0;
            varBookmark = mrsData.Bookmark;
            try
            {
                if (sNodeKey != msLastNodeKey)
                {
                    mrsData.Find("Key='" + sNodeKey + "'", 0, SearchDirectionEnum.adSearchForward, 1);
                }
                sTemp = mrsData.Fields["Data"].Value.ToString(); //debug
                bool IsBlank;
                int iFieldLength = 0;
                int iFieldType = 0;
                int iDecimal = 0;
                mclsGroupDef.GetField(sNodeKey.Substring(2, 4) + "01", ref iFieldPos, ref iFieldLength, ref iFieldType, ref iDecimal);
                IsBlank = (mrsData.Fields["Data"].Value.ToString().Substring(iFieldPos - 1).Replace("?", "").Trim() == "");
                mrsData.Bookmark = varBookmark;
                return IsBlank;

            }
            catch
            {
                mrsData.Bookmark = varBookmark;
                throw new Exception();
            }

        }


        /// <summary>
        /// Reads the file into msAL3String, derives msLOB and msControllingState much as DataBuffer
        /// does, loads the LOB's definition file and then calls ParseAL3String. Empty arguments
        /// keep the values already stored in msFileName, msLOB and msDefinitionPath. Returns true
        /// on success; on any failure it returns false in silent mode and throws otherwise.
        /// </summary>
        public bool OpenAL3File(String FileName, String LOB,
            String DefinitionPath)
        {
            string sFileName;
            string sTempFileName, sFile;
            string sDataBuffer = "";

            System.IO.FileStream AL3filestream;

            try
            {
                //** Set the File Name if present..

                if (FileName.Length > 0)
                {
                    msFileName = FileName;
                }


                if (LOB.Length > 0)
                {
                    msLOB = LOB;
                }

                //  *** Changed to Reset the DefinitionPath if needed
                if (DefinitionPath.Length > 0)
                {
                    msDefinitionPath = DefinitionPath;
                }


                //Make sure we can find the file
                if (File.Exists(msFileName) && msFileName.Length > 0)
                {
                    sFileName = msFileName;
                    mbNewFile = false;
                }
                else
                {
                    mbNewFile = true;
                }


                //attempt to Read the sFileName into the FileBuffer if it was passed...
                if (!mbNewFile)
                {
                    sTempFileName = msFileName;

                    AL3filestream = new System.IO.FileStream(sTempFileName, FileMode.Open, FileAccess.ReadWrite);
                    System.IO.FileInfo AL3fileinfo = new System.IO.FileInfo(sTempFileName);
                    // The byte array is sized by encoding a string of spaces as long as the file.
                    // Code page 1252 uses one byte per character, so the array matches the file's
                    // length and the decoded text keeps byte offsets as character offsets.
                    sDataBuffer = new string(' ', (int)AL3fileinfo.Length);
                    System.Text.Encoding enc = System.Text.Encoding.GetEncoding(1252);
                    byte[] AL3bytes = enc.GetBytes(sDataBuffer);
                    AL3filestream.Read(AL3bytes, 0, AL3bytes.Length);
                    sDataBuffer = enc.GetString(AL3bytes);

                    AL3filestream.Close();

                    sTempFileName = "";
                    msAL3String = sDataBuffer;
                }


                //try to get the LOB from the DataBuffer.
                int iPolPos2, iRecLen, iRecPos, iPosLAG, iPosBIS;
                // The detection below works on the text just read; when no file was read,
                // sDataBuffer is still empty here rather than holding the stored msAL3String.
                string sBuffer = sDataBuffer;
                string sPartnerAgency = "";
                iPolPos2 = sBuffer.IndexOf("2TRG");
                sPartnerAgency = sBuffer.Substring(iPolPos2 + 24, 1).Trim();
                // Same header search as in DataBuffer: only a 5BPI followed by a three-character
                // number is accepted.
                iRecPos = sBuffer.IndexOf("5BPI", 0);
                while (iRecPos > 0)
                {
                    if (int.TryParse(sBuffer.Substring(iRecPos + 4, 3), out iRecLen))
                    { break; }
                    else
                    { iRecPos = sBuffer.IndexOf("5BPI", iRecPos + 4); }
                }

                if (iRecPos > 0)
                {
                    // The LOB passed in is replaced here by the one found in the buffer; only the
                    // definition file name below still uses the argument.
                    msLOB = sBuffer.Substring(iRecPos + 71, 5).Trim();
                    if (msLOB.ToUpper().Equals("FLOOD"))
                    {
                        if (sPartnerAgency.ToUpper().Equals("P"))
                        {
                            msLOB = "FLDP";
                        }

                        else
                        {
                            msLOB = "FLDC";
                        }
                    }

                    if (msLOB.Length == 0)
                    {
                        throw new Exception("ZENNEZO.AL3.DataBuffer, LOB Code not present in  AL3 File.");
                    }
                }
                //** WCP state, this is starting the generic requirements for WCD states.
                else
                {
                    int m_iSA02 = sDataBuffer.IndexOf("SA02", 0);
                    if (m_iSA02 > 0)
                    {
                        msLOB = "WCP";
                    }
                    else
                    { msLOB = ""; }
                }

                //*** Load the definition for the LOB given, or else for the LOB found in the file.
                if (msDefinitionPath.Length > 0)
                {
                    // The argument takes precedence over the detected LOB for the file name.
                    // Example: path 'defs/', an empty LOB argument and a detected FLDP give
                    // 'defs/FLDP.xst'. A missing file is ignored, which leaves any definition
                    // loaded earlier in place.
                    sFile = msDefinitionPath + (LOB.Length > 0 ? LOB : msLOB) + ".xst";
                    if (File.Exists(sFile))
                    {
                        mclsGroupDef.DefinitionFile = sFile;
                    }
                }

                //*** Get the State from the Data Buffer;
                iPosLAG = sBuffer.IndexOf("5LAG", 0);
                iPosBIS = sBuffer.IndexOf("9BIS", 0);
                // Unlike DataBuffer, only an empty value triggers the 9BIS fallback or the error
                // here; a value starting with ? is kept.
                if (iPosLAG > 0)
                {
                    msControllingState = sBuffer.Substring(iPosLAG + 113, 2).Trim();
                    if (msControllingState.Length == 0)
                    {
                        if (iPosBIS > 0)
                        {
                            msControllingState = sBuffer.Substring(iPosBIS + 109, 2).Trim();
                            if (msControllingState.Equals(""))
                            {
                                throw new Exception("ZENNEZO.AL3.DataBuffer, Controlling State (5LAG05) & (9BIS04) not present in AL3 File.");
                            }
                        }
                    }
                }
                else if (iPosBIS > 0)
                {
                    msControllingState = sBuffer.Substring(iPosBIS + 109, 2).Trim();
                    if (msControllingState.Equals(""))
                    {
                        throw new Exception("ZENNEZO.AL3.DataBuffer  Controlling State (5LAG05) & (9BIS04) not present in AL3 File.");
                    }
                }

                //*** Call Method to Parse Read-In AL3 String
                ParseAL3String();
                return true;
            }
            catch
            {
                // Probes whether FileName is held elsewhere by opening it with FileShare.None; an
                // IOException marks it locked. The FileName argument is used here, not msFileName.
                bool bLocked = false;
                System.IO.FileStream lockStream = null;
                System.IO.FileInfo AL3fileinfo = new System.IO.FileInfo(FileName);

                try
                {
                    lockStream = AL3fileinfo.Open(FileMode.Open, FileAccess.ReadWrite, FileShare.None);
                    lockStream.Close();
                }
                catch (IOException)
                {
                    bLocked = true; //'* File in use Let file stay open
                }

                if (!(bLocked))
                {
                    // When the file is not locked, it is opened and closed once more before the
                    // result is reported.
                    AL3filestream = new FileStream(FileName, FileMode.Open, FileAccess.ReadWrite);
                    AL3filestream.Close();
                }

                if (mbSilentMode)
                {
                    AL3fileinfo = null;
                    return false;
                }
                else { throw new Exception("ZenneZo.AddNew, Error.  Cannot open AL3 file."); }
            }
        }

        /// <summary>
        /// Rebuilds mrsData from msAL3String, reading the groups back to back: each group's length
        /// is the three digits at its offset 4, and the next group starts right after it. Rows are
        /// added in buffer order; SortKey matters only to the clone used by GetNextGroupKey. The
        /// definition must be loaded first, because CGroupDef.Exists decides which groups keep
        /// their own name.
        /// </summary>
        public void ParseAL3String()
        {
            int i = 0;
            int iGroupLen = 0;
            string sGroupName;
            string sGroupKey = "";
            string sNodeKey;
            string sKeyLen = "";
            string sNodeParent;
            string strKey;
            string strSortKey;
            int iKey = 0;
            int iGroupX = 0;

            try
            {
                //*** Initialize the Reference collection
                mcolReference = initializer.CreateVBACollection();
                // A fresh disconnected recordset replaces any earlier one, so earlier rows and
                // edits are dropped.
                mrsData = new Recordset();

                //Append Fields
                mrsData.Fields.Append("Key", DataTypeEnum.adVarChar, 10, FieldAttributeEnum.adFldUnspecified,
                    Type.Missing);
                mrsData.Fields.Append("SortKey", DataTypeEnum.adVarChar, 20, FieldAttributeEnum.adFldUnspecified,
                    Type.Missing);
                mrsData.Fields.Append("Parent", DataTypeEnum.adVarChar, 20, FieldAttributeEnum.adFldUnspecified,
                    Type.Missing);
                mrsData.Fields.Append("Data", DataTypeEnum.adVarChar, 1000, FieldAttributeEnum.adFldUnspecified,
                    Type.Missing);
                mrsData.Fields.Append("AL3Key", DataTypeEnum.adVarChar, 10, FieldAttributeEnum.adFldUnspecified,
                    Type.Missing);

                mrsData.Open(Type.Missing, Type.Missing, CursorTypeEnum.adOpenForwardOnly,
                    LockTypeEnum.adLockUnspecified, -1);

                // An empty buffer marks a new file: the empty recordset is kept and no iterator is
                // built.
                if (msAL3String.Equals(""))
                {
                    mbNewFile = true;
                }

                if (!mbNewFile)
                {
                    //*** Actually might have to support  '(line-returns vertical ('\r') not '\n')
                    //Whic we'll have to check
                    msAL3String = msAL3String.Replace("\r\n", "");

                    // CR LF pairs are removed from the stored buffer itself, so the offsets below
                    // and the DataBuffer getter both see the stripped text. The first group's
                    // length is read at index 4, so the buffer must start with a group.
                    iGroupLen = Convert.ToInt32(msAL3String.Substring(4, 3));

                    // The loop ends on a zero length, or when fewer than eight characters remain
                    // after a group.
                    while (iGroupLen > 0)
                    {
                        //Find the group Name
                        sGroupName = msAL3String.Substring(i, 4);

                        // Each name is offered to the distinct-name collection before the group is
                        // classified, so names that get no row below are still listed.
                        AddcolPolicyGroups(sGroupName);

                        //*** non-cross-walking FIELDS.
                        //*** 5PTS is a non-cross-walking FIELD
                        if (sGroupName == "6DBD" || sGroupName == "6DBC" || sGroupName == "5PTS" || sGroupName == "5ELG" || sGroupName == "5PTL")
                        {
                            // These five group names share one counter and use two spaces as
                            // prefix. Example: a 5PTS followed by a 6DBD gives '  5PTS0001' and '
                            // 6DBD0002'. Parent and AL3Key equal the key, and the first row's
                            // SortKey is '  5PTS  5PTS0001'.
                            iKey++;
                            //*** SGynp and KeyLen
                            sNodeKey = "  ";
                            sKeyLen = string.Format("{0:0000}", iKey);

                            strKey = sNodeKey + sGroupName + sKeyLen;
                            strSortKey = sNodeKey + sGroupName + sNodeKey + sGroupName + sKeyLen;
                            sNodeParent = sNodeKey + sGroupName + sKeyLen;

                            string[] strLabel = { "Key", "SortKey", "Parent", "Data", "AL3Key" };
                            string[] varData = { strKey, strSortKey, sNodeParent, msAL3String.Substring(i, iGroupLen), strKey };
                            // This branch fills the row field by field after AddNew and commits it
                            // with Update; the other branches use the array form.
                            mrsData.AddNew(Type.Missing, Type.Missing);
                            for (int j = 0; j < strLabel.Length; j++)
                            {
                                mrsData.Fields[strLabel[j]].Value = varData[j];
                            }

                            mrsData.Update(Type.Missing, Type.Missing);
                        }
                        else
                        {
                            //*** Handle the Header Properly, take out most elements, insert everything.
                            // **** Temporarily should be 1 insert into the rs;
                            if (Convert.ToChar(sGroupName.Substring(0, 1)) >= '1' && Convert.ToChar(sGroupName.Substring(0, 1)) <= '3')
                            {
                                // Groups starting with 1 or 2 get the SortKey prefix 00, and
                                // groups starting with 3 get ZZ, so the former sort low and the
                                // latter high. All of them use two spaces plus the group name as
                                // Key, Parent and AL3Key, with no sequence, so repeated header
                                // names share one key and Find returns the first.
                                if (int.Parse(sGroupName.Substring(0, 1)) < 3)
                                {
                                    object[] strLabel = { "Key", "SortKey", "Parent", "Data", "AL3Key" };
                                    object[] varData = { "  " + sGroupName, "00" + sGroupName + "00" + sGroupName, "  " + sGroupName, msAL3String.Substring(i, iGroupLen), "  " + sGroupName };
                                    mrsData.AddNew(strLabel, varData);
                                }
                                else
                                {
                                    object[] strLabel = { "Key", "SortKey", "Parent", "Data", "AL3Key" };
                                    object[] varData = { "  " + sGroupName, "ZZ" + sGroupName + "ZZ" + sGroupName, "  " + sGroupName, msAL3String.Substring(i, iGroupLen), "  " + sGroupName };
                                    mrsData.AddNew(strLabel, varData);
                                }
                            }
                            else if (!(Convert.ToChar(sGroupName.Substring(0, 1)) < '5'))
                            {
                                //Position within the Ver reposition to preserve order.
                                sNodeKey = msAL3String.Substring(i + 10, 2);
                                // Groups starting with 5 or any higher character have their prefix
                                // read at offset 10, their sequence at 12, and their parent in the
                                // reordered form AddNew writes at 16, from which the parent key is
                                // rebuilt as prefix, group, sequence. Groups starting with 4, or
                                // with any character below 5 other than 1 to 3, get no row.
                                sKeyLen = msAL3String.Substring(i + 12, 4);
                                sNodeParent = msAL3String.Substring(i + 20, 2) + msAL3String.Substring(i + 16, 4) + msAL3String.Substring(i + 22, 4);

                                // The key as written in the buffer is kept as AL3Key, even when
                                // the row is renamed below.
                                string strCustKey = sNodeKey + sGroupName + sKeyLen;

                                // Groups the definition lacks are filed as ZZ7UNQ with their own
                                // counter, so the first two become 'ZZ7UNQ0001' and 'ZZ7UNQ0002';
                                // ValueGet and ValueSet handle these through field 7UNQ01.
                                if (!mclsGroupDef.Exists(sGroupName))
                                {
                                    iGroupX = iGroupX + 1;


                                    sNodeKey = "ZZ";
                                    sGroupName = "7UNQ";
                                    sKeyLen = string.Format("{0:0000}", iGroupX);
                                }

                                sGroupKey = sNodeKey + sGroupName + sKeyLen;

                                // SortKey is the parent's prefix and group name followed by the
                                // row's own key, so the sorted clone orders children by their
                                // parent's group and then by their own key; the parent's sequence
                                // is not part of it.
                                strSortKey = msAL3String.Substring(i + 20, 2) + msAL3String.Substring(i + 16, 4) + sNodeKey + sGroupName + sKeyLen;

                                object[] strLabel = { "Key", "SortKey", "Parent", "Data", "AL3Key" };
                                // Parent is the 10-character parent key followed by the row's own
                                // key, 20 characters in all, which is why Parent() takes the first
                                // 10.
                                object[] varData = { sGroupKey, strSortKey, sNodeParent + sGroupKey, msAL3String.Substring(i, iGroupLen), strCustKey };
                                mrsData.AddNew(strLabel, varData);
                            }//"for" statement for grabbing <4 and >4 records
                        }//"if-else" statement
                        i = i + iGroupLen;
                        // Reading the next length reaches index i + 6, so at least eight
                        // characters must remain. The leading "0" makes an all-space length parse
                        // as 0, which ends the loop.
                        if (i + 7 < msAL3String.Length)
                        {
                            iGroupLen = System.Convert.ToInt32("0" + msAL3String.Substring(i + 4, 3));
                        }
                        else
                        {
                            break;
                        }
                    }//while statement

                    // The dynamic OPTIMIZE property builds an index on Key, which speeds up the
                    // Find and Filter calls by Key used throughout.
                    mrsData.Fields["Key"].Properties["OPTIMIZE"].Value = true;
                    mrsData.MoveFirst();
                    // The cursor has just moved to the first row, so the cached key is cleared.
                    msLastNodeKey = "";

                    // The clone shares the rows but keeps its own cursor and sort.
                    mrsGroupKeyIterator = mrsData.Clone(LockTypeEnum.adLockUnspecified);
                    //** Sort only if you have a LOB
                    if (msLOB.Length > 0)
                    {
                        mrsGroupKeyIterator.Sort = "SortKey ASC";
                    }

                }
            }
            catch
            {
                // In silent mode the error is dropped, and any rows already added stay in mrsData.
                if (!mbSilentMode)
                {
                    throw new Exception("ZenneZo.AddNewString");
                }
            }
        }

        //Adds Keys to cross walking XST values as they are added 
        private void AddcolPolicyGroups(String sAL3Group)
        {
            // The name serves as both key and item. The VBA collection refuses a duplicate key,
            // and the inner catch turns that refusal into a silent return, so each name is kept
            // once.
            try
            {
                object key = sAL3Group;
                object Item = sAL3Group;
                object varMissing = System.Reflection.Missing.Value;

                // Add takes its arguments by ref, hence the temporary copies.
                object tempRef_key = key;
                object tempRef_Item = Item;
                object tempRef_c = varMissing;
                object tempRef_d = varMissing;
                try
                {
                    mcolPolicyGroups.Add(ref tempRef_key, ref tempRef_Item, ref tempRef_c, ref tempRef_d);
                    key = tempRef_key;
                    Item = tempRef_Item;
                    varMissing = tempRef_c;
                    varMissing = tempRef_d;
                }
                catch
                {
                    return;
                }
            }
            catch (SqlException ex)
            {
                throw new Exception("ZENNEZO.AddcolPolicyGroups" + ex.Message);
            }
        }


        //Query the AL3 key for Parent and Child nodes at this levels.
        //uses ADODB recordset
        object Query(String Parent, String Node)
        {
            // Returns, as a string array in recordset order, the Keys of rows whose Parent starts
            // with Parent + Node. With no match the joined text is empty and Substring(1) throws;
            // the catch then throws, except in silent mode, where it returns an empty string
            // instead of an array. On success the filter is removed and the cached key cleared.
            string Groups = "";
            try
            {
                mrsData.Filter = "Parent LIKE '" + Parent + Node + "%'";

                while (!mrsData.EOF)
                {
                    Groups = Groups + "|" + mrsData.Fields["Key"].Value.ToString();
                    mrsData.MoveNext();
                }
                //Remove the Filter;
                mrsData.Filter = FilterGroupEnum.adFilterNone;
                msLastNodeKey = "";
                return Groups.Substring(1).Split('|');

            }
            catch
            {
                if (!mbSilentMode)
                {
                    throw new Exception("ZenneZo.RecordCount, Error in Path.  Node does not exist.");
                }
                return "";
            }
        }


        /// <summary>
        /// Stops at 0, so extra calls leave the level at the bottom instead of going negative.
        /// </summary>
        public void RemoveLevel()
        {
            if (miLevel > 0)
            {
                miLevel = (short)(miLevel - 1);
            }
        }

        //Saves the records to a File in the original AL3 format.
        public void Save(String sHeader, String sFooter, String sFileName)
        {
            // Writes a header, every row in recordset order (not the clone's SortKey order) and a
            // footer to msFileName, replacing any existing file; nothing is written when no file
            // name is known. Rows are appended with no separator between them, like the buffer
            // after ParseAL3String stripped its CR LF pairs. Any failure is rethrown as a plain
            // Exception.
            string sLine;
            string sCheck;
            int iFieldPos = 0;
            int i = 31;
            int iFieldLength;
            int iFieldType;
            int iDecimal;
            try
            {
                if (sFileName.Length > 0)
                {
                    // A non-empty argument also becomes the stored file name.
                    msFileName = sFileName;
                }

                if (msFileName.Length > 0)
                {
                    if (File.Exists(msFileName))
                    {
                        File.Delete(msFileName);
                    }

                    // An empty file is created and closed first, so the later AppendAllText calls
                    // add to it in turn.
                    File.CreateText(msFileName).Close();
                    //*** This may introduce the MAC OS, but we'll see if that works.

                    if ((sHeader.Trim().Length > 0))
                    {
                        File.AppendAllText(msFileName, sHeader);
                    }
                    // Lifting the filter puts the cursor on the first row, so the loop covers
                    // every row.
                    mrsData.Filter = FilterGroupEnum.adFilterNone;
                    while (!mrsData.EOF)
                    {
                        sLine = mrsData.Fields["Data"].Value.ToString();
                        sCheck = sLine.Substring(0, 4);

                        //This checks to see if a record has a child or not. If it has one,
                        //it gets written to the file.
                        object varBookmark;
                        bool blnHasChild = false;
                        varBookmark = mrsData.Bookmark;
                        // A start of 0 is adBookmarkCurrent, so the search covers this row and the
                        // rows after it, and a child stored before its parent is not counted. The
                        // key is trimmed first, so a key starting with spaces is matched without
                        // them.
                        mrsData.Find("Parent LIKE '" + mrsData.Fields["Key"].Value.ToString().Trim() + "%'", 0, SearchDirectionEnum.adSearchForward, 0);

                        if (!mrsData.EOF)
                        {
                            blnHasChild = true;
                        }
                        // Restoring the bookmark brings the loop back to the row being written.
                        mrsData.Bookmark = varBookmark;

                        switch (sCheck.Substring(0, 1))
                        {
                            // Groups starting with 1 or 3 are always written.
                            case "1":
                            case "3":
                                File.AppendAllText(msFileName, sLine);
                                break;
                            default:

                                //Re-expanded from Lines < 5

                                iFieldLength = 0;
                                iFieldType = 0;
                                iDecimal = 0;
                                // The test below always starts at index 30, because i is 31
                                // whenever it is reached. A row whose text after its first 30
                                // characters is all spaces is written only when blnHasChild is
                                // true.
                                iFieldPos = i - 1;
                                if (!mclsGroupDef.GetField(sCheck + "01", ref iFieldPos, ref iFieldLength, ref iFieldType, ref iDecimal))
                                {
                                    i = 31;
                                }

                                // Check if the field is not blank OR there is a child row present
                                // then add the string to the file else dont add that line.
                                if (sLine.Substring(i - 1).Trim().Length > 0 || blnHasChild)
                                {
                                    File.AppendAllText(msFileName, sLine);
                                }
                                break;
                        }

                        mrsData.MoveNext();
                    }//while statement
                    // The walk moved the cursor, so the cached key is cleared.
                    msLastNodeKey = "";

                    if ((sFooter.Trim().Length > 0))
                    {
                        File.AppendAllText(msFileName, sFooter);
                    }
                }
            }
            catch
            {
                throw new Exception();
            }
        }

        //Saves the records to a string in the original AL3 format.
        public string SaveString(String sHeader, String sFooter)
        {
            // Builds the same kind of output as a string. CR LF follows the header, each written
            // row and the footer, and each line feed inside a row becomes two spaces. Only
            // SqlException is caught, returning the text built so far with an error note; other
            // exceptions reach the caller.
            string strSaveString = ""; //Used to form string
            string sLine;
            string sCheck = "";
            int iGroupNo = 0;
            int iFieldPos = 0;
            int iFieldLength = 0;
            int iFieldType = 0;
            int iDecimal = 0;

            try
            {
                strSaveString = "";
                if (sHeader.Trim().Length > 0)
                {
                    strSaveString = strSaveString + sHeader + "\r\n";
                }
                mrsData.Filter = FilterGroupEnum.adFilterNone;

                while (!mrsData.EOF)
                {
                    sLine = mrsData.Fields["Data"].Value.ToString().Replace("\n", "  ");
                    sCheck = sLine.Substring(0, 4);

                    object varBookmark;
                    bool blnHasData = false;
                    varBookmark = mrsData.Bookmark;
                    string strParent;
                    int varRecordcount = 1;

                    strParent = mrsData.Fields["Key"].Value.ToString().Trim();
                    
                    // blnHasData becomes true when a row from this one onward has a Parent
                    // starting with this row's key and text longer than 30 characters, whether or
                    // not those characters are blank; a matching row of exactly 30 characters is
                    // stepped over and the search goes on.
                    while (!mrsData.EOF)
                    {
                        // Searches from the current row: the row itself first, then, after a match
                        // without data, from the row after it (MoveNext below).
                        mrsData.Find("Parent LIKE '" + strParent + "%'", 0, SearchDirectionEnum.adSearchForward, BookmarkEnum.adBookmarkCurrent);
                        if (!mrsData.EOF)
                        {
                            if (mrsData.Fields["Data"].Value.ToString().Replace("\n", "  ").Substring(30).Length > 0)
                            {
                                blnHasData = true;
                                break;
                            }
                            varRecordcount = (int)mrsData.Bookmark + 1;
                            mrsData.MoveNext();
                        }
                        else
                        {
                            break;
                        }
                    }
                    // Back on the row under consideration before the switch.
                    mrsData.Bookmark = varBookmark;

                    switch (sCheck.Substring(0, 1))
                    {
                        // Rows whose group starts with 1 or 3 are not added to the string; they
                        // only set iGroupNo to 31, which shapes the test for the rows that follow.
                        case "1":
                        case "3":
                            iGroupNo = 31;
                            break;
                        default:
                            iFieldLength = 0;
                            iFieldType = 0;
                            iDecimal = 0;
                            // iGroupNo carries over between rows. It starts at 0, becomes 31 after
                            // a 1 or 3 row or a field GetField cannot find, and 31 turns into 30
                            // before the test, where it then stays. Example: rows before any such
                            // case are tested from index 0 and, since the group name is never
                            // blank, always written; later rows are tested from index 30.
                            iFieldPos = iGroupNo;

                            if (!mclsGroupDef.GetField(sCheck + "01", ref iFieldPos, ref iFieldLength, ref iFieldType, ref iDecimal))
                            {
                                iGroupNo = 31;
                            }
                            if (iGroupNo == 31)
                            {
                                iGroupNo = iGroupNo - 1;
                            }
                            //Re-expanded from Lines < 5

                            if (sLine.Substring(iGroupNo).Trim().Length > 0 || blnHasData)
                            {
                                strSaveString = strSaveString + sLine + "\r\n";
                            }
                            break;
                    }

                    mrsData.MoveNext();
                }//while statement
                // The walk left the cursor at the end, so the cached key is cleared.
                msLastNodeKey = "";
                if (sFooter.Trim().Length > 0)
                {
                    strSaveString = strSaveString + sFooter + "\r\n";
                }

                return strSaveString;
            }
            catch (SqlException ex)
            {
                return strSaveString + "\nError Saving AL3 group : " + sCheck + ex.Message + "\n";
            }
        }


        /// <summary>
        /// Stores Value under Key in the collection that ParseAL3String and ClearReference reset;
        /// adding a key that is already present makes the VBA collection raise an error.
        /// </summary>
        public void SetRefernceValue(string Key, object Value)
        {
            object tItem = Value;
            object tKey = Key;
            object varMissing = System.Reflection.Missing.Value;

            object tempRef_tItem = tItem;
            object tempRef_tKey = tKey;
            object tempRef_varMissing = varMissing;
            object tempRef_varMissing2 = varMissing;
            // Add takes Item first and Key second, each by ref, hence the temporary copies.
            mcolReference.Add(ref tempRef_tItem, ref tempRef_tKey, ref tempRef_varMissing, ref tempRef_varMissing2);
            tItem = tempRef_tItem;
            tKey = tempRef_tKey;
            varMissing = tempRef_varMissing;
            varMissing = tempRef_varMissing2;

        }



        /// <summary>
        /// Turns a value's text into the fixed-width form that ValueSet inserts, by field type: 1
        /// zero-padded number, 2 date, 3 number with a trailing sign, 4 padded text, 5 Y/N flag, 6
        /// time, 7 year. An empty or all-blank value becomes iLen spaces for every type, and an
        /// unlisted type returns the trimmed text unchanged.
        /// </summary>
        private string FormatAcord(String sValue, int iLen, int iType, int iDecimal,
                System.Type sValueType)
        {
            string sFormat;
            string sBlank;
            string sSign;
            int iVal;
            double lVal;
            DateTime sDate;
            double dVal;
            DateTime strTime;
            DateTime strDate;

            sValue = sValue.TrimEnd();
            //SISXMaint06 breaks because there's no method to pass in a NULL value. 
            //These were strings as the values were set to "", but they'll error if empty.
            // not part of ACORD spec.
            if (sValue.Length > 0)
            {
                switch (iType)
                {
                    case 1:

                        // Example: '12.5' with iLen 7 and iDecimal 2 becomes 1250 and then
                        // '0001250'. The format rounds to a whole number, and a result longer than
                        // iLen keeps its leftmost iLen characters, so 123456 in four places gives
                        // '1234'. Text that is not a number becomes spaces.
                        if ((int.TryParse(sValue, out iVal) || (double.TryParse(sValue, out lVal))))
                        {
                            sFormat = new string('0', iLen);
                            sValue = string.Format("{0:" + sFormat + "}", Convert.ToDouble(sValue) * System.Math.Pow(10, iDecimal));
                            if (sValue.Length > iLen)
                            {
                                sValue = sValue.Substring(0, iLen);
                            }
                        }
                        else
                        {
                            sValue = new string(' ', iLen);
                        }
                        break;
                    case 2:
                        if (DateTime.TryParse(sValue, out sDate))
                        {
                            // A date after the lower bound in the code is written as MMyy for
                            // length 4, and otherwise as yyyyMMdd cut to its last iLen characters,
                            // so length 6 gives yyMMdd and length 8 the full form. An earlier date
                            // adds a warning and becomes spaces.
                            if (DateTime.Compare(Convert.ToDateTime(sValue), Convert.ToDateTime("01/01/1753")) > 0)
                            {
                                if (iLen == 4)
                                {
                                    sValue = sDate.ToString("MMyy");
                                }
                                else
                                {
                                    sValue = sDate.ToString("yyyyMMdd");
                                    sValue = (sValue.Substring(sValue.Length - iLen));
                                }

                            }
                            else
                            {
                                if (m_clsExceptions == null)
                                    m_clsExceptions = new CExceptionCollection();

                                m_clsExceptions.AddNew(CException.enumExceptionSeverity.esWarning,
                                "A date value id out of the required date range:" + sValue + ".");

                                sValue = new string(' ', iLen);


                            }
                        }
                        else
                        {
                            // Text that is not a date is kept only when four characters go into a
                            // two-character field, as its last two characters.
                            if (sValue.Length == 4 && iLen == 2)
                            {
                                sValue = sValue.Substring(2, 2);
                            }
                            else
                            {
                                sValue = new string(' ', iLen);
                            }
                        }
                        break;
                    case 3:
                        if (double.TryParse(sValue, out dVal))
                        {
                            // Example: '-12.5' with iLen 6 and iDecimal 1 becomes 125, is padded
                            // to '00125', and takes the sign at the end as '00125-'; a positive
                            // value ends with '+'. A result longer than iLen keeps its leftmost
                            // iLen - 1 characters plus the sign. Text that is not a number is
                            // returned unchanged.
                            if (sValue.Substring(0, 1).Equals("-"))
                            {
                                sSign = "-";
                            }
                            else
                            {
                                sSign = "+";
                            }

                            sBlank = new string('0', iLen - 1);
                            sValue = string.Format("{0," + iLen + ":" + sBlank + "}" + sSign, System.Math.Abs(Convert.ToDouble(sValue) * System.Math.Pow(10, iDecimal))).Trim();
                            if (sValue.Length > iLen)
                            {
                                sValue = sValue.Substring(0, iLen - 1) + sSign;
                            }
                        }
                        break;
                    case 4:

                        // For decimal and double values, only the text before the first '.' is
                        // kept; the text is then padded with spaces or cut to iLen, so 'ABC' in
                        // five places gives 'ABC  '.
                        if (sValueType.ToString().Equals("System.Decimal") || sValueType.ToString().Equals("System.Float") || sValueType.ToString().Equals("System.Double"))
                        {
                            sValue = sValue.Substring(0, sValue.IndexOf('.'));
                        }

                        sBlank = new string(' ', iLen);
                        sValue = (sValue + sBlank).Substring(0, iLen);
                        break;
                    case 5:
                        // Y, 1 or TRUE (letters in any case) give Y; N, 0 or FALSE give N; any
                        // other text is returned as given.
                        if (sValue.ToUpper().Equals("Y") || sValue.Equals("1") || sValue.ToUpper().Equals("TRUE"))
                        {
                            sValue = "Y";
                        }
                        else if (sValue.ToUpper().Equals("N") || sValue.Equals("0") || sValue.ToUpper().Equals("FALSE"))
                        {
                            sValue = "N";
                        }

                        break;
                    case 6:
                        // Colons are removed and the first iLen characters kept, so '13:45:30'
                        // with iLen 4 gives '1345'. Text that is not a time is returned unchanged.
                        if (DateTime.TryParse(sValue, out strTime))
                        {

                            sValue = sValue.Replace(":", "").Substring(0, iLen);
                        }
                        break;
                    case 7:
                        // The TryParse result is not tested, so text that is not a date leaves
                        // strDate at its default and writes 0001.
                        DateTime.TryParse(sValue, out strDate);
                        sValue = strDate.ToString("yyyy");
                        break;
                }
            }
            else
            {
                sValue = new string(' ', iLen);
            }

            return sValue;
        }

        /// <summary>
        /// Turns fixed-width field text into a value by type: null for blank text, "?" when the
        /// text starts with ?, a double for types 1 and 3, a DateTime or null for type 2, text for
        /// types 4 and 7, "Y" or "N" for type 5, and a DateTime for type 6; an unknown type gives
        /// null.
        /// </summary>
        private Object FormatValue(String sValue, int iType, int iDecimal)
        {
            DateTime strDate;
            double dVal;
            int iVal;

            string sTemp = "";
            string sYear;
            Object vValue;

            // For numeric types, a sign anywhere in the text is moved to the front, so '00125-'
            // becomes '-00125', and a '+' is dropped; the blank and ? checks still use the
            // untouched sValue.
            string sValue2 = sValue;

            //Added 12/17/2013 - This conditional removes the '+' or '-' prefacing the AL3 negative value i.e. 1 BPI simplified total other rated premium.  
            if ((iType == 1 || iType == 3) && sValue2.Contains("+"))
            {
                sValue2 = sValue2.Replace("+", "");
            }
            else if ((iType == 1 || iType == 3) && sValue2.Contains("-"))
            {
                sValue2 = sValue2.Replace("-", "");
                sValue2 = '-' + sValue2;
            }
            //End of 12/17/2013 Addition

            if (sValue == null || string.IsNullOrEmpty(sValue.Trim()))
            {
                vValue = null;
            }
            else
            {
                if (sValue.Substring(0, 1).Equals("?"))
                {
                    vValue = "?";
                }
                else
                {
                    switch (iType)
                    {
                        case 1:
                            // int.TryParse is used, so type 1 text with a decimal point, or with
                            // digits beyond Int32 range, gives an empty string. Otherwise the
                            // number is divided by 10 to the power iDecimal, so '0001250' with 2
                            // decimals gives 12.5.
                            if (int.TryParse(sValue2, out iVal))
                            {
                                if (iDecimal == 0)
                                {
                                    vValue = Convert.ToDouble(sValue2);
                                }
                                else
                                {
                                    vValue = Convert.ToDouble(sValue2) / System.Math.Pow(10, iDecimal);
                                }
                            }
                            else
                            {
                                vValue = "";
                            }
                            break;
                        case 3:
                            // Type 3 accepts any text that parses as a double, so '-00125' with
                            // one decimal gives -12.5.
                            if (double.TryParse(sValue2, out dVal))
                            {
                                if (iDecimal == 0)
                                {
                                    vValue = Convert.ToDouble(sValue2);
                                }
                                else
                                {
                                    vValue = Convert.ToDouble(sValue2) / System.Math.Pow(10, iDecimal);
                                }
                            }
                            else
                            {
                                vValue = "";
                            }
                            break;
                        case 2:
                            string intCurDate = DateTime.Now.Year.ToString().Substring(2, 2) + PIVOT_YEAR;
                            // intPrevious is the first two digits of the current year. A two-digit
                            // year above PIVOT_YEAR goes into the century before: with leading
                            // digits CC, '75' gives (CC - 1) followed by 75, and '25' gives CC25.
                            string intPrevious = DateTime.Now.Year.ToString().Substring(0, 2);

                            switch (sValue.Trim().Length)
                            {
                                case 2:
                                    if (Convert.ToInt32(sValue) > Convert.ToInt32(PIVOT_YEAR))
                                    { sTemp = ((Convert.ToInt32(intPrevious) - 1).ToString().Trim() + sValue); }
                                    else
                                    { sTemp = (intPrevious.Trim() + sValue); }
                                    break;
                                case 4:
                                    // Four characters are MMyy (as ValueSet writes them) with the same
                                    // 50 pivot; the date is the first of the month.
                                    sYear = sValue.Substring(2, 2);
                                    if (Convert.ToInt32(sYear) > Convert.ToInt32(PIVOT_YEAR))
                                    { sYear = ((Convert.ToInt32(intPrevious) - 1).ToString().Trim() + sYear); }
                                    else
                                    { sYear = (intPrevious.Trim() + sYear); }
                                    sTemp = sYear + "/" + sValue.Substring(0, 2) + "/01";
                                    break;
                                // Six characters are yyMMdd under the same pivot and are rebuilt
                                // as a four-digit year, month and day separated by slashes; eight
                                // characters are yyyyMMdd rebuilt the same way. Any other length
                                // yields no date.
                                case 6:
                                    if (Convert.ToInt32(sValue.Substring(0, 2)) > Convert.ToInt32(PIVOT_YEAR))
                                    { sTemp = (Convert.ToInt32(intPrevious) - 1).ToString().Trim() + sValue.Substring(0, 2) + "/" + sValue.Substring(2, 2) + "/" + sValue.Substring(4, 2); }
                                    else
                                    { sTemp = Convert.ToInt32(intPrevious).ToString().Trim() + sValue.Substring(0, 2) + "/" + sValue.Substring(2, 2) + "/" + sValue.Substring(4, 2); }
                                    break;
                                case 8:
                                    sTemp = sValue.Substring(0, 4) + "/" + sValue.Substring(4, 2) + "/" + sValue.Substring(6, 2);
                                    break;
                                default:
                                    sTemp = "";
                                    break;
                            }

                            // A parsed date before the lower bound in the code adds a warning to
                            // m_clsExceptions and yields null. Text that does not parse yields
                            // null, except a two-character input, which returns the expanded
                            // four-digit year text itself.
                            if (DateTime.TryParse(sTemp, out strDate))
                            {
                                if (DateTime.Compare(Convert.ToDateTime(sTemp), Convert.ToDateTime("01/01/1753")) < 0)
                                {
                                    if (m_clsExceptions == null)
                                        m_clsExceptions = new CExceptionCollection();

                                    m_clsExceptions.AddNew(CException.enumExceptionSeverity.esWarning,
                                    "A date value is out of the required date range:" + sTemp + ".");

                                    vValue = null;
                                }
                                else
                                {
                                    vValue = Convert.ToDateTime(sTemp);
                                }
                            }
                            else
                            {
                                if (sValue.Length == 2)
                                {
                                    vValue = sTemp;
                                }
                                else
                                {
                                    vValue = null;
                                }
                            }

                            break;
                        case 4:
                            //AnnualRevenue and FTEmp are the only two AL3 min/max char items.
                            //Our query converts spaces in an alphaNumeric to null. 
                            vValue = sValue;
                            break;
                        case 5:
                            if (sValue.ToUpper().Equals("Y"))
                            {
                                vValue = "Y";
                            }
                            else
                            {
                                vValue = "N";
                            }
                            break;
                        // Four characters HHmm gain ':00' seconds, and six characters HHmmss get
                        // colons. Convert.ToDateTime then gives today's date at that time, so
                        // '1345' becomes today at 13:45:00; text that is not a time throws.
                        case 6:
                            //August 14, 2013 Change

                            if (sValue.Length == 4)
                                sValue = sValue.Substring(0, 2) + ":" + sValue.Substring(2, 2) + ":00";
                            else if (sValue.Length == 6)
                                sValue = sValue.Substring(0, 2) + ":" + sValue.Substring(2, 2) + ":" + sValue.Substring(4, 2);
                            //End of August 14, 2013 Change

                            vValue = Convert.ToDateTime(sValue);
                            break;
                        case 7:
                            // Type 7 returns text, not a DateTime: a four-digit year yyyy gives
                            // '01/01/yyyy', which GetDate later converts.
                            vValue = "01/01/" + sValue;
                            break;
                        default:
                            vValue = null;
                            break;
                    }
                }
            }
            return vValue;
        }

        /// <summary>
        /// Returns the date warnings gathered by FormatAcord and FormatValue, or null when none has
        /// occurred; nothing in this class clears them.
        /// </summary>
        public CExceptionCollection GetErrorMessages()
        {
            return m_clsExceptions;
        }

    }
}
