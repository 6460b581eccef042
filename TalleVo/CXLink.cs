/*
 * Presents a hierarchy held in a CXSet as a flat, in-memory ADO mark table, and lets callers read
 * and write node fields through it. A comma-separated relation string is parsed into a path table
 * with one row per level, giving each level's prefix, node name, filter, parent column and
 * ordinal. OpenXLink then builds the mark table, where column 0 holds the root mark and column k+1
 * holds the XSetID found for path row k. Field writes address a node by mark column and create any
 * missing ancestor nodes first. In connected mode they go straight to the CXSet; after Disconnect,
 * creates, updates and deletes are appended as fixed-width lines to a text buffer exposed as
 * ExecutionPlan. A field definition maps aliases to node fields and columns, and GetRS uses it to
 * build a data recordset whose change handlers route edits back through the mark rows.
 */
using System;
using System.Runtime.InteropServices;
using System.CodeDom;
using System.Collections.Generic;
using ADODB;
using SISXSet;
using VBA;
using SISXVBA;

namespace TalleVo
{
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("5BE7D4A8-B1F0-4968-8359-5A761BC74E8E")]
    public class CXLink
        : TalleVo.MMain
    {
        #region Data Members

        /// <summary>
        /// Comma-separated path rows, each colon-separated as
        /// prefix:node:filter:parentColumn:ordinal, which ProcessRelationString parses into mvPath.
        /// </summary>
        private string msRelationString = "";
        /// <summary>
        /// Starting mark for root resolution, copied into msRoot by the build methods; when not
        /// blank, SetFieldWithDeleteNullRow also adds it to UpdatedXSETIDs.
        /// </summary>
        private string msParentXMark = "";
        /// <summary>
        /// When set before parsing, the root row's filter becomes XSetID=&lt;mark&gt;, and
        /// BuildXLink reads its root records from this mark's SuperNode.
        /// </summary>
        private string msRootXMark = "";
        /// <summary>
        /// ANDed into the root row's filter during parsing, unless a root mark is set.
        /// </summary>
        private string msRootFilter = "";
        /// <summary>
        /// ANDs a PKGRefXSetID test into the filter of any path row whose node is in PACKAGE_LIST;
        /// it is read only while parsing.
        /// </summary>
        private string msPackageXMark = "";
        /// <summary>
        /// Root mark that the build methods resolve from msParentXMark and the root row's prefix;
        /// it is stored in column 0 of new rows.
        /// </summary>
        private string msRoot = "";
        /// <summary>
        /// Comma-separated entries of the form name.column.alias, parsed into mvField and
        /// mcolField; GetRS and the field-by-name members require it.
        /// </summary>
        private string msFieldDefinition = "";
        /// <summary>
        /// Becomes the Source of the data recordset built by BuildRecordset.
        /// </summary>
        private string msReshapeName = "";
        /// <summary>
        /// Counter appended as five digits to the temporary marks made in disconnected mode;
        /// Disconnect resets it to 0.
        /// </summary>
        private long mlSeq;
        /// <summary>
        /// Once true, creates, updates and deletes are written to msExecBuffer instead of the
        /// CXSet; nothing in this class sets it back to false.
        /// </summary>
        private bool mbDisconnected;
        /// <summary>
        /// Recorded length of the padded plan buffer, grown in steps of 5000.
        /// </summary>
        private long mlExecBuffer;
        /// <summary>
        /// Space-padded text of the execution plan, one line per logged action.
        /// </summary>
        private string msExecBuffer;
        /// <summary>
        /// One-based position of the next character to write in msExecBuffer, so every string call
        /// subtracts 1 from it.
        /// </summary>
        private long mlExecPos;
        /// <summary>
        /// Passed for the optional COM arguments of ADO calls.
        /// </summary>
        private object missingArgument = Type.Missing;
        /// <summary>
        /// Node store that every connected read, write, create and delete goes through; it must be
        /// set before OpenXLink.
        /// </summary>
        private CXSet mclsXSet;
        private bool mbReadOnly;
        /// <summary>
        /// Makes column 0 hold a per-row parent mark instead of msRoot. Without a root mark, it
        /// also makes BuildXLink read its root records from a SuperNode.
        /// </summary>
        private bool mbMultiRoot;
        /// <summary>
        /// In-memory mark table with columns named "0" to miColCount+1, each varchar(10). Column 0
        /// holds the root mark and column k+1 holds the XSetID for path row k. Every field member
        /// acts on its current row.
        /// </summary>
        private ADODB.Recordset mrsXMark;
        /// <summary>
        /// Highest path-row index, that is, the number of comma-separated rows minus one; the mark
        /// table has miColCount+2 columns.
        /// </summary>
        private int miColCount;
        /// <summary>
        /// Path table sized [miColCount+1, 5]. Slot 0 is the dotted prefix, 1 the node name, 2 the
        /// filter, 3 the parent mark column as text, and 4 the ordinal (-1 when not given).
        /// </summary>
        private object[,] mvPath;
        /// <summary>
        /// Column names of the mark table; index i always holds "i".
        /// </summary>
        private string[] mvXMFieldName;
        /// <summary>
        /// Scratch row of values; index i is written to mark column "i".
        /// </summary>
        private object[] mvXMFieldVal;
        /// <summary>
        /// Data recordset from BuildRecordset, with one column per field definition entry, named by
        /// its alias.
        /// </summary>
        private ADODB.Recordset mrsData;
        /// <summary>
        /// Last position reported by mrsData's move handler; the delete handler uses it to place
        /// the mark table.
        /// </summary>
        private long mlAbsPos;
        /// <summary>
        /// True while BuildRecordset fills mrsData, so the record-change handler does not treat
        /// those adds as user edits.
        /// </summary>
        private bool mbLoadingRS;
        /// <summary>
        /// One entry per field definition: [0] is the node field name, [1] the mark column and [2]
        /// the alias.
        /// </summary>
        private object[][] mvField;
        /// <summary>
        /// Maps each alias to its index in mvField. VBA collection keys must be unique, so a
        /// repeated alias makes parsing throw.
        /// </summary>
        private VBA.Collection mcolField;
        /// <summary>
        /// Set by parsing when the relation string is a single row containing packageinfo::, in
        /// which case BuildXLink reads its root records from PackageNode.
        /// </summary>
        private bool mbMultiPackage;
        /// <summary>
        /// Marks touched by SetFieldWithDeleteNullRow, each keyed by itself so it appears once;
        /// BuildXLink creates a fresh collection.
        /// </summary>
        private VBA.Collection mcolXSETID;

        #endregion

        #region Constructors

        /// <summary>
        /// Only logging is set here. mrsXMark, mvPath and mvField stay null until OpenXLink or the
        /// definition setters fill them, so navigation and field members fail if called first.
        /// </summary>
        public CXLink()
            : base()
        {
            geLogging = enumLog.elogNone;
        }

        #endregion

        #region Client Properties

        /// <summary>
        /// Strips trailing whitespace, including the final line end. The buffer is allocated only
        /// by Disconnect, so reading this property earlier fails.
        /// </summary>
        public string ExecutionPlan
        {
            get
            {
                return msExecBuffer.TrimEnd(null);
            }
        }

        /// <summary>
        /// Switches to logging mode and starts an empty plan: a 5000-space buffer, write position 1
        /// and sequence 0. Calling it again discards any plan already logged. It always returns
        /// true.
        /// </summary>
        public bool Disconnect()
        {
            this.mbDisconnected = true;
            string BufferPad = new string(' ', 5000);
            this.mlSeq = 0;
            this.msExecBuffer = BufferPad;
            this.mlExecBuffer = 5000;
            this.mlExecPos = 1;
            return this.mbDisconnected;
        }

        /// <summary>
        /// Reads one mark column of the current row as text. ADO reports a position that is not
        /// positive when no row is current, for example at BOF or EOF; in that case an empty string
        /// is returned and the field is not read.
        /// </summary>
        public string XMarks( int iCol)
        {
            string functionReturnValue = "";
            if ((int)mrsXMark.AbsolutePosition > 0)
            {
                functionReturnValue = Convert.ToString(mrsXMark.Fields[iCol].Value) ?? "";
            }
            return functionReturnValue;
        }

        /// <summary>
        /// Read by AddNew and BuildXLink; the parameterless AddNew sets it to false.
        /// </summary>
        public bool MultiRoot
        {
            get
            {
                return this.mbMultiRoot;
            }
            set
            {
                mbMultiRoot = value;
            }
        }

        /// <summary>
        /// Makes OpenXLink choose BuildXView over BuildXLink, and blocks AddNew and both delete
        /// members; set it before opening.
        /// </summary>
        public bool ReadOnly
        {
            get
            {
                return this.mbReadOnly;
            }
            set
            {
                this.mbReadOnly = value;
            }
        }

        public string FieldDefinition
        {
            get
            {
                return this.msFieldDefinition;
            }
            // Setting the definition reparses it at once, rebuilding mvField and mcolField. If
            // parsing throws, msFieldDefinition already holds the new text.
            set
            {

                this.msFieldDefinition = value;
                ProcessFieldDefinition();
            }
        }

        public string ReshapeName
        {
            get
            {
                return this.msReshapeName;
            }
            set
            {
                this.msReshapeName = value;
            }
        }

        public string RelationString
        {
            get
            {
                return this.msRelationString;
            }
            // Setting the relation string reparses it at once into mvPath and miColCount, using
            // the root mark, root filter and package mark already set. The mark table is not
            // rebuilt until OpenXLink runs.
            set
            {
                this.msRelationString = value;
                ProcessRelationString();
            }
        }

        public CXSet XSetSource
        {
            get
            {
                return this.mclsXSet;
            }
            set
            {
                this.mclsXSet = value;
            }
        }

        /// <summary>
        /// Changing this after RelationString is set has no effect until the relation string is
        /// assigned again or passed to OpenXLink.
        /// </summary>
        public string PackageXMark
        {
            get
            {
                return this.msPackageXMark;
            }
            set
            {
                this.msPackageXMark = value;
            }
        }

        /// <summary>
        /// ANDed into the root row filter at parse time, and ignored when a root mark is set.
        /// </summary>
        public string RootFilter
        {
            get
            {
                return this.msRootFilter;
            }
            set
            {
                this.msRootFilter = value;
            }
        }

        /// <summary>
        /// Null until BuildXLink runs, then filled by SetFieldWithDeleteNullRow.
        /// </summary>
        public VBA.Collection UpdatedXSETIDs
        {
            get
            {
                return this.mcolXSETID;
            }
        }

        #endregion

        #region Client Methods

        /// <summary>
        /// These navigation members move only the mark table; mrsData keeps its own position.
        /// </summary>
        public void MoveFirst()
        {
            mrsXMark.MoveFirst();
        }

        public void MoveLast()
        {
            mrsXMark.MoveLast();
        }

        /// <summary>
        /// The guard leaves the table at EOF instead of letting ADO raise an error for moving past
        /// the end.
        /// </summary>
        public void MoveNext()
        {
            if (!mrsXMark.EOF)
            {
                mrsXMark.MoveNext();
            }
        }

        public void MovePreviouse()
        {
            if (!mrsXMark.BOF)
            {
                mrsXMark.MovePrevious();
            }
        }

        public bool BOF()
        {
            return mrsXMark.BOF;
        }

        public bool EOF()
        {
            return mrsXMark.EOF;
        }

        /// <summary>
        /// Returns -3, the value ADO uses for adPosEOF, whenever reading the position throws, for
        /// example before any table exists.
        /// </summary>
        public long AbsolutePosition
        {
            get
            {
                try
                {
                    return (int)mrsXMark.AbsolutePosition;
                }
                catch (System.Exception)
                {
                    return -3;
                }
            }
            // Moves the current mark row by casting the value to ADO's position type.
            set
            {

                mrsXMark.AbsolutePosition = (PositionEnum_Param)value;
            }
        }

        public long RecordCount()
        {
            return mrsXMark.RecordCount;
        }

        /// <summary>
        /// Removes the node in column 1, the first path row, for the current row. Connected, the
        /// CXSet delete runs, and the whole mark row is removed only if it succeeds. Disconnected,
        /// a D line is logged and the row stays. A blank column 1 does nothing, and true is
        /// returned whenever no exception occurs.
        /// </summary>
        public bool Delete()
        {

            if (this.mbReadOnly)
            {
                throw new Exception("TalleVo.XView.Delete , Recordset is ReadOnly");
            }
            else
            {

                string sXSetID = Convert.ToString(mrsXMark.Fields[1].Value);
                if (!string.IsNullOrEmpty(sXSetID))
                {
                    if (this.mbDisconnected)
                    {
                        AddNewExecRow("D", 1, -1, "", "");
                    }
                    else if (this.mclsXSet.Delete(sXSetID))
                    {
                        mrsXMark.Delete(AffectEnum.adAffectCurrent);

                    }
                }

                return true;
            }

        }

        /// <summary>
        /// Works like Delete but for any mark column. On a connected success only that cell is
        /// blanked, so the row and its other marks remain.
        /// </summary>
        public void DeleteByColumn(int iCol)
        {
            if (!(this.mbReadOnly))
            {
                string sXSetID = Convert.ToString(mrsXMark.Fields[iCol].Value);
                if (!string.IsNullOrEmpty(sXSetID))
                {
                    if (this.mbDisconnected)
                    {
                        AddNewExecRow("D", iCol, -1, "", "");
                    }
                    else if (this.mclsXSet.Delete(sXSetID))
                    {
                        mrsXMark.Fields[iCol].Value = "";
                    }
                }
            }
            else
            {
                throw new Exception("TalleVo.XView.Delete , Recordset is ReadOnly.");
            }
        }

        /// <summary>
        /// Turns MultiRoot off, and it stays off, so column 0 of this row and of every later AddNew
        /// or build uses msRoot.
        /// </summary>
        public void AddNew()
        {
            this.mbMultiRoot = false;
            AddNew("");

        }

        /// <summary>
        /// Appends a mark row holding only column 0: sXSetID when MultiRoot is on, otherwise
        /// msRoot. The other columns stay blank until SetXSetField calls ValidatePath, which
        /// creates each missing node before the write. Example: with two path rows, the new row is
        /// {root, "", ""}.
        /// </summary>
        public void AddNew(string sXSetID)
        {
            int i;

            if (!this.mbReadOnly)
            {
                // The array is resized and then every slot is blanked, so no values from an
                // earlier row carry over.
                System.Array.Resize(ref mvXMFieldVal, miColCount + 2);

                for (i = 0; i < mvXMFieldVal.Length; i++)
                {
                    mvXMFieldVal[i] = "";
                }
                if (this.mbMultiRoot)
                {
                    mvXMFieldVal[0] = sXSetID;
                }
                else
                {
                    mvXMFieldVal[0] = msRoot;
                }

                mrsXMark.AddNew(missingArgument, missingArgument);

                for (i = 0; i < mvXMFieldVal.Length; i++)
                {
                    // Writing by column name keeps index i in column "i".
                    mrsXMark.Fields[mvXMFieldName[i]].Value = mvXMFieldVal[i];
                }
                mrsXMark.Update(missingArgument, missingArgument);
            }
            else
            {
                throw new Exception("TalleVo.XView.AddNew , Recordset is ReadOnly.");
            }
        }

        /// <summary>
        /// Writes a field as SetXSetField does, then records the touched marks in UpdatedXSETIDs. A
        /// null value is handled differently: if the cell is blank nothing happens. Otherwise the
        /// node's row is scanned, and when bEmpty stays true the whole node is deleted, with
        /// neither the write nor the recording taking place. A deleted node's mark stays in the
        /// mark table.
        /// </summary>
        public void SetFieldWithDeleteNullRow(string FieldName, int XCol, object NewValue)
        {
            if (NewValue == null)
            {
                if (string.IsNullOrEmpty(Convert.ToString(mrsXMark.Fields[XCol].Value)) || Convert.ToString(mrsXMark.Fields[XCol].Value).Length == 0)
                {
                    return;
                }
                else
                {
                    if (!mrsXMark.Fields[XCol].Value.Equals(null))
                    {
                        ADODB.Fields lclsFieldRow = this.mclsXSet.Row(Convert.ToString(mrsXMark.Fields[XCol].Value));
                        bool bEmpty = true;
                        // The scan starts at field index 5 and passes over fields whose names
                        // appear in the text of slot 3 of this column's path row. The first
                        // remaining field that passes the non-null test keeps the node.
                        for (var i = 5; i <= lclsFieldRow.Count - 1; i++)
                        {
                            if (!mvPath.GetValue(XCol - 1, 3).ToString().Contains(lclsFieldRow[i].Name))
                            {
                                if (!lclsFieldRow[i].Value.Equals(null))
                                {
                                    bEmpty = false;
                                    break;
                                }
                            }

                        }

                        lclsFieldRow = null;

                        if (bEmpty == true)
                        {
                            this.mclsXSet.Delete(Convert.ToString(mrsXMark.Fields[XCol].Value));
                            return;
                        }

                    }
                }
            }
            // Reached for any non-null value, and for a null value that did not lead to a delete.
            SetXSetField(FieldName, XCol, NewValue);
            UpdateXSETIDCol(XCol);

        }

        /// <summary>
        /// Walks from a mark column up through its parent columns. It adds each non-blank mark to
        /// mcolXSETID, along with the ParentXSETID of any node whose name is in NODE_HOLDER_LIST
        /// and msParentXMark. The walk ends at the first blank cell or after column 0 is processed,
        /// and any error ends it silently. Example: if column 2's row names parent column 1 and
        /// column 1's row names column 0, the marks of columns 2, 1 and 0 are added.
        /// </summary>
        private void UpdateXSETIDCol(int iCol)
        {
            string GetPParentXSETID = "";
            try
            {
                while (!(string.Empty == Convert.ToString(mrsXMark.Fields[iCol].Value) || iCol < 0))
                {
                    // Let's add the field XSETIDs to the collection so that the client can use them for updating later.
                    try
                    {
                        this.mcolXSETID.Add(mrsXMark.Fields[iCol].Value, Convert.ToString(mrsXMark.Fields[iCol].Value));

                    }
                    catch
                    {
                    } // Make it unique.
                    // Add the associated ParentXSETID to the collection for the XSETIDNode.
                    string NodeType = this.mclsXSet.NodeName(Convert.ToString(mrsXMark.Fields[iCol].Value)).Trim();
                    // The node name is lowercased and wrapped in commas, so only a whole entry of
                    // the comma-delimited list matches.
                    if (NODE_HOLDER_LIST.Contains("," + NodeType.ToLower() + ","))
                    {
                        GetPParentXSETID = Convert.ToString(this.mclsXSet.Row(Convert.ToString(mrsXMark.Fields[iCol].Value))["ParentXSETID"].Value);
                        try
                        {
                            this.mcolXSETID.Add(GetPParentXSETID, GetPParentXSETID);

                        }
                        catch
                        {
                        } // Make it unique.

                    }

                    // Let's also add the mark of the element that the element whose field is being updated is a child of.
                    if (msParentXMark.Trim().Length > 0)
                    {
                        try
                        {
                            this.mcolXSETID.Add(msParentXMark, msParentXMark);

                        }
                        catch
                        {
                        } // Make it unique.

                    }

                    // If not first row.
                    if (iCol > 0)
                    {
                        // Get row holding the mark of the element that the element whose field is being updated is a child of.
                        iCol = Convert.ToInt32(mvPath.GetValue(iCol - 1, 3));
                    }
                    else
                    {
                        break;
                    }
                }
            }
            catch (System.Exception)
            {
            }
        }

        /// <summary>
        /// ValidatePath runs first, so a blank target column and any blank ancestors get nodes
        /// created or logged before the write. Disconnected, a U line is logged with the value as
        /// text; connected, an empty string is stored as null. A column still blank after
        /// ValidatePath, such as column 0 with no root mark, gets no write.
        /// </summary>
        public void SetXSetField(string FieldName, int XCol, object NewValue)
        {

            this.ValidatePath(XCol);

            if (!string.IsNullOrEmpty(Convert.ToString(mrsXMark.Fields[XCol].Value)))
            {
                if (this.mbDisconnected)
                {
                    AddNewExecRow("U", XCol, -1, FieldName, Convert.ToString(NewValue));
                }
                else
                {
                    if (NewValue.Equals(""))
                    {
                        NewValue = null;
                    }

                    mclsXSet.Field(Convert.ToString(mrsXMark.Fields[XCol].Value), FieldName).Value = NewValue;

                    // A VREFXSETID write, matched in any letter case, also looks for a holder node
                    // whose refXSetID equals the new value. If none exists, one is created, the
                    // edited node is re-parented under it and column 0 of the row takes the
                    // holder's mark. An existing holder leaves the parentage unchanged.
                    if (FieldName.ToUpper().Equals("VREFXSETID"))
                    {
                        // The holder node name is formed by adding "s" to the node name of the
                        // column's path row (column XCol is filled from row XCol - 1).
                        string NodeName = mvPath.GetValue(XCol - 1, 1).ToString() + "s";
                        string[] strArray = { "refXSetID=" + NewValue };

                        object[] Nodes = this.mclsXSet.Query(NodeName, strArray);

                        // An empty result array has an upper bound of -1.
                        if (System.Convert.ToInt32(Nodes.GetUpperBound(0)) == -1)
                        {
                            Fields NewHolder = this.mclsXSet.AddNew(NodeName);
                            NewHolder["refXSetID"].Value = NewValue;
                            string NewXSETID = Convert.ToString(NewHolder["XSetID"].Value);

                            mclsXSet.Field(Convert.ToString(mrsXMark.Fields[XCol].Value), "ParentXSetID").Value = NewXSETID;
                            mrsXMark.Fields[0].Value = NewXSETID;
                        }

                    }
                }
            }
        }

        /// <summary>
        /// Returns an empty string, not null, when the table has no rows or the column is blank, so
        /// a blank mark reads the same as a stored empty string.
        /// </summary>
        public object GetXSetField(string FieldName, int XCol)
        {
            object functionReturnValue = "";


            if (mrsXMark.RecordCount > 0)
            {
                if (!string.IsNullOrEmpty(Convert.ToString(mrsXMark.Fields[XCol].Value)))
                {
                    functionReturnValue = mclsXSet.Field(Convert.ToString(mrsXMark.Fields[XCol].Value), FieldName).Value;
                }
            }

            return functionReturnValue;

        }

        /// <summary>
        /// Returns null when the column is blank; otherwise returns the node's whole row from the
        /// CXSet.
        /// </summary>
        public Fields XSetRow(int XCol)
        {
            Fields functionReturnValue = null;

            if (!string.IsNullOrEmpty(Convert.ToString(mrsXMark.Fields[XCol].Value)))
            {
                functionReturnValue = mclsXSet.Row(Convert.ToString(mrsXMark.Fields[XCol].Value));
            }

            return functionReturnValue;

        }

        /// <summary>
        /// Resolves a field definition entry by numeric index or by alias through mcolField, then
        /// calls SetXSetField with that entry's field name and mark column. Example: with the
        /// definition "FirstName.2.First", both 0 and "First" write FirstName in column 2.
        /// </summary>
        private void SetFieldValue(object FieldName, object NewValue)
        {
            int Index;

            if (!string.IsNullOrEmpty(msFieldDefinition))
            {
                // Any text that parses as an integer is taken as an index, so an alias made only
                // of digits cannot be reached by name.
                if (int.TryParse(FieldName.ToString(), out Index))
                {
                    Index = Convert.ToInt32(FieldName);
                }
                else
                {
                    Index = (int)mcolField.Item(FieldName);
                }

                FieldName = mvField[Index][0];
                Index = Convert.ToInt32(mvField[Index][1]);
   
                this.SetXSetField(Convert.ToString(FieldName), Index, NewValue);
            }
            else
            {
                throw new Exception("TalleVo.XView.FieldValue ,Field Definition must be set in order to use this feature.");
            }
        }

        /// <summary>
        /// Read counterpart of SetFieldValue with the same index-or-alias lookup. An unknown alias
        /// makes the collection lookup throw, and an index past the last entry makes the array
        /// access throw.
        /// </summary>
        public object GetFieldValue(object FieldName)
        {
            int Index;

            if (!string.IsNullOrEmpty(msFieldDefinition))
            {
                if (int.TryParse(FieldName.ToString(), out Index))
                {
                    Index = Convert.ToInt32(FieldName);
                }
                else
                {
                    Index = (int)mcolField.Item(FieldName);
                }

                FieldName = mvField[Index][0];
                Index = Convert.ToInt32(mvField[Index][1]);
                return GetXSetField(Convert.ToString(FieldName), Index);
            }
            else
            {
                throw new Exception("TalleVo.XView.FieldValue ,Field Definition must be set in order to use this feature.");
            }
        }

        /// <summary>
        /// Returns the alias, which defaults to the field name when the entry has fewer than three
        /// parts.
        /// </summary>
        public string FieldName(int Index)
        {
            if (!string.IsNullOrEmpty(msFieldDefinition))
            {
                return mvField[Index][2].ToString();
            }
            else
            {
                throw new Exception("TalleVo.XView.FieldName , Field Definition must be set in order to use this feature.");
            }
        }

        /// <summary>
        /// Number of comma-separated entries in the definition.
        /// </summary>
        public int FieldCount
        {
            get
            {
                if (!string.IsNullOrEmpty(msFieldDefinition))
                {
                    return mvField.GetUpperBound(0) + 1;
                }
                else
                {
                    throw new Exception("TalleVo.XView.FieldCount , Field Definition must be set in order to use this feature.");
                }
            }
        }

        /// <summary>
        /// Counts the mark columns, miColCount+2, but throws when the table has no rows even though
        /// the columns exist.
        /// </summary>
        public int XViewFieldCount
        {
            get
            {
                if (this.mrsXMark.RecordCount > 0)
                {
                    return this.mrsXMark.Fields.Count;
                }
                else
                {
                    throw new Exception("TalleVo.XView.XViewFieldCount , Recordset is Empty.");
                }
            }
        }

        #endregion

        #region Local Methods

        /// <summary>
        /// Makes sure a mark column and its blank ancestors have nodes. It climbs from iCol through
        /// parent columns while the cell is blank and the column is above 0, recording each column.
        /// It then creates nodes from the highest recorded ancestor down, so each parent exists
        /// before its child. Example: column 3 blank, its parent column 2 blank and column 2's
        /// parent column 1 filled give Path ".3.2", and AddNewChild runs for path row 1, then row
        /// 2.
        /// </summary>
        private void ValidatePath(int iCol)
        {
            string Path = "";
            object[] PathArray;
            int i;

            try
            {
                while (!(Convert.ToString(mrsXMark.Fields[iCol].Value) != "" || iCol <= 0))
                {
                    Path = Path + "." + iCol.ToString();
                    iCol = System.Convert.ToInt32(mvPath.GetValue(iCol - 1, 3));
                }

                // A filled starting column leaves Path empty. Substring(1) then throws, the catch
                // turns that into an empty list, and nothing is created.
                try
                {
                    PathArray = Path.Substring(1).Split('.');
                }
                catch
                {
                    PathArray = new object[0];
                }

                for (i = PathArray.Length; i > 0; i--)
                {
                    // Column c is filled from path row c - 1, hence the minus one.
                    this.AddNewChild(Convert.ToInt32(PathArray[i - 1]) - 1);
                }

            }
            catch (Exception ex)
            {
                throw new Exception("ValidatePath" + ex.Source + ex.Message);
            }
        }

        /// <summary>
        /// Creates the node for path row iCol and puts its mark in column iCol+1. The parent mark
        /// comes from the column named in slot 3, and the node is created under parent.node, or
        /// under the bare node name when the parent column is blank. The row's filter, if it has no
        /// OR, then seeds field values on the new node.
        /// </summary>
        private void AddNewChild(int iCol)
        {
            try
            {
                object[] DebuggParamArray;
                object[] FieldParamArray;
                string ParentXSETID = Convert.ToString(mrsXMark.Fields[System.Convert.ToInt32(mvPath.GetValue(iCol, 3))].Value);
                string ParentPath;

                if (string.IsNullOrEmpty(ParentXSETID))
                {
                    ParentPath = Convert.ToString(mvPath.GetValue(iCol, 1));
                }
                else
                {
                    ParentPath = string.Concat(ParentXSETID, ".", mvPath.GetValue(iCol, 1));
                }

                // Disconnected, no node exists yet. A temporary mark is made from the path's
                // NodeID plus the sequence as five digits (00007 for the seventh), and an A line
                // is logged. Its parent slot is -1 with no parent mark, 0 for path row 0, and
                // otherwise the parent column.
                if (this.mbDisconnected)
                {
                    mlSeq = mlSeq + 1;
                    mrsXMark.Fields[iCol + 1].Value = mclsXSet.NodeID(ParentPath) + string.Format("{0:00000}", mlSeq);

                    if (string.IsNullOrEmpty(ParentXSETID))
                    {
                        AddNewExecRow("A", iCol + 1, -1, "", "");
                    }
                    else
                    {
                        if (iCol == 0)
                        {
                            AddNewExecRow("A", iCol + 1, 0, "", "");
                        }
                        else
                        {
                            AddNewExecRow("A", iCol + 1, Convert.ToInt32(mvPath.GetValue(iCol, 3)), "", "");
                        }
                    }
                }
                else
                {
                    // Connected, the first field of the row returned by CXSet.AddNew is stored as
                    // the new mark.
                    mrsXMark.Fields[iCol + 1].Value = mclsXSet.AddNew(ParentPath)[0];
                }

                if (!string.IsNullOrEmpty(Convert.ToString(mvPath.GetValue(iCol, 2))))
                {
                    // Only AND-joined filters are used; any OR leaves the new node without seeded
                    // values.
                    if (!mvPath.GetValue(iCol, 2).ToString().Contains(" OR "))
                    {
                        string[] deliminator1 = { " and " };

                        // AND is lowercased in mvPath itself, so the stored filter stays changed
                        // for later reads.
                        mvPath.SetValue(mvPath.GetValue(iCol, 2).ToString().Replace(" AND ", " and "), iCol, 2);

                        DebuggParamArray = mvPath.GetValue(iCol, 2).ToString().Split(deliminator1 ,System.StringSplitOptions.None);

                        // Each term has < and > removed and is split on =. Example: "Status='A'
                        // AND Kind=<5>" sets Status to A and Kind to 5. A term with no = is
                        // skipped, and a value of null, in any case, is not written.
                        foreach (string UnknownParmString in DebuggParamArray)
                        {
                            string myString = UnknownParmString;
                            myString = myString.Replace("<", "");
                            myString = myString.Replace(">", "");

                            FieldParamArray = myString.Split('=');

                            if (FieldParamArray.Length > 1)
                            {
                                // Is this query a string?  What is not listed is a switch for input other than string
                                string TestQuotes = FieldParamArray[1].ToString().Substring(0, 1);
                                // A leading single quote marks text, so the first and last
                                // characters are dropped. An empty value after = makes Substring
                                // throw, which surfaces as an AddNewChild error.
                                if (TestQuotes.Equals("'"))
                                {
                                    // Its a string so chop off its first and last character.
                                    FieldParamArray[1] = FieldParamArray[1].ToString().Substring(1, FieldParamArray[1].ToString().Length - 2);
                                }

                                if (!(FieldParamArray[1].ToString().ToLower() == "null"))
                                {
                                    if (mbDisconnected)
                                    {
                                        // U lines do not use the parent argument, so the 0 passed
                                        // here has no effect.
                                        AddNewExecRow("U", iCol + 1, 0, FieldParamArray[0].ToString(), FieldParamArray[1].ToString());
                                    }
                                    else
                                    {
                                        this.mclsXSet.Field(Convert.ToString(mrsXMark.Fields[iCol + 1].Value), FieldParamArray[0].ToString()).Value = FieldParamArray[1];
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception("AddNewChild." + ex.Source + ex.Message);
            }
        }

        /// <summary>
        /// Appends one fixed-column line to the plan by overwriting pad spaces. The line holds an
        /// action letter, then a 10-character mark slot (the mark right-aligned in 9, followed by #
        /// for A and U or a space for D), padding, a 30-character field-name slot, the value and a
        /// line end. Example for a U line starting at position 1: letter at 1, mark at 2 to 11,
        /// field name from 27, value from 57.
        /// </summary>
        private void AddNewExecRow(string sAction, int iCol, int iParentCol, string sFieldName, string sValue)
        {
            string BufferPad;

            // The buffer grows by 5000 spaces when the write position comes within 1000 of the
            // recorded size.
            if (mlExecPos + 1000 > mlExecBuffer)
            {
                mlExecBuffer = mlExecBuffer + 5000;
                BufferPad = new string(' ', 5000);
                this.msExecBuffer = msExecBuffer + BufferPad;
            }

            if (sAction.Equals("A"))
            {
                msExecBuffer = msExecBuffer.Remove((int)mlExecPos - 1, 1).Insert((int)mlExecPos - 1, "A");

                mlExecPos = mlExecPos + 1;

                // With no parent, the parent slot stays blank and the position jumps 25, to the
                // field-name column.
                if (iParentCol == -1)
                {
                    // No Parent Row needed in log.
                    msExecBuffer = msExecBuffer.Remove((int)mlExecPos - 1, 10).Insert((int)mlExecPos - 1, string.Format("{0,9}#", mrsXMark.Fields[iCol].Value));
                    mlExecPos = mlExecPos + 25;
                }
                else
                {
                    // Update the Child Row Field value.
                    msExecBuffer = msExecBuffer.Remove((int)mlExecPos - 1, 10).Insert((int)mlExecPos - 1, string.Format("{0,9}#", mrsXMark.Fields[iCol].Value));
                    mlExecPos = mlExecPos + 10;

                    // Here the root mark is written as 9 characters with no #. The 16-character
                    // advance puts this line's field name at position 28 when the line starts at
                    // 1, while the other A layouts put it at 27.
                    if (iParentCol == 0)
                    {
                        // Parent is the node the XLink views.
                        msExecBuffer = msExecBuffer.Remove((int)mlExecPos - 1, 9).Insert((int)mlExecPos - 1, string.Format("{0,9}", mrsXMark.Fields[0].Value));
                        mlExecPos = mlExecPos + 16;
                    }
                    else
                    {
                        // Parent is the node of the parent row.
                        msExecBuffer = msExecBuffer.Remove((int)mlExecPos - 1, 10).Insert((int)mlExecPos - 1, string.Format("{0,9}#", mrsXMark.Fields[iParentCol].Value));
                        mlExecPos = mlExecPos + 15;
                    }
                }

                // The name overwrites only as many pad characters as it has. An empty name writes
                // nothing, but the 30-character slot is still skipped.
                msExecBuffer = msExecBuffer.Remove((int)mlExecPos - 1, sFieldName.Length).Insert((int)mlExecPos - 1, sFieldName);
                // The field name slot is a fixed 30 characters; the value that follows is variable
                // length, then a line end.
                mlExecPos = mlExecPos + 30;

                msExecBuffer = msExecBuffer.Remove((int)mlExecPos - 1, sValue.Length).Insert((int)mlExecPos - 1, sValue);
                mlExecPos = mlExecPos + sValue.Length;

                // Two pad characters are replaced by one line end, so the buffer string gets one
                // character shorter for each line.
                msExecBuffer = msExecBuffer.Remove((int)mlExecPos - 1, 2).Insert((int)mlExecPos - 1, "\n");
                mlExecPos = mlExecPos + 1;

            }
            else if (sAction.Equals("U"))
            {

                msExecBuffer = msExecBuffer.Remove((int)mlExecPos - 1, 1).Insert((int)mlExecPos - 1, "U");

                mlExecPos = mlExecPos + 1;

                msExecBuffer = msExecBuffer.Remove((int)mlExecPos - 1, 10).Insert((int)mlExecPos - 1, string.Format("{0,9}#", mrsXMark.Fields[iCol].Value));
                mlExecPos = mlExecPos + 25;

                msExecBuffer = msExecBuffer.Remove((int)mlExecPos - 1, sFieldName.Length).Insert((int)mlExecPos - 1, sFieldName);
                mlExecPos = mlExecPos + 30;

                msExecBuffer = msExecBuffer.Remove((int)mlExecPos - 1, sValue.Length).Insert((int)mlExecPos - 1, sValue);
                mlExecPos = mlExecPos + sValue.Length;

                msExecBuffer = msExecBuffer.Remove((int)mlExecPos - 1, 2).Insert((int)mlExecPos - 1, "\n");
                mlExecPos = mlExecPos + 1;

            }
            else
            {
                // Any action other than A or U is logged as D.
                msExecBuffer = msExecBuffer.Remove((int)mlExecPos - 1, 1).Insert((int)mlExecPos - 1, "D");
                mlExecPos = mlExecPos + 1;

                msExecBuffer = msExecBuffer.Remove((int)mlExecPos - 1, 10).Insert((int)mlExecPos - 1, string.Format("{0,9} ", mrsXMark.Fields[iCol].Value));
                mlExecPos = mlExecPos + 25;

                msExecBuffer = msExecBuffer.Remove((int)mlExecPos - 1, sFieldName.Length).Insert((int)mlExecPos - 1, sFieldName);
                mlExecPos = mlExecPos + 30;

                msExecBuffer = msExecBuffer.Remove((int)mlExecPos - 1, sValue.Length).Insert((int)mlExecPos - 1, sValue);
                mlExecPos = mlExecPos + sValue.Length;

                msExecBuffer = msExecBuffer.Remove((int)mlExecPos - 1, 2).Insert((int)mlExecPos - 1, "\n");
                mlExecPos = mlExecPos + 1;
            }
        }

        /// <summary>
        /// Applies each non-empty argument to its setting, parses the field definition and relation
        /// string, then builds the mark table: BuildXView when read-only, BuildXLink otherwise. The
        /// root mark, root filter and package mark are assigned before the relation string is
        /// parsed, because parsing reads them. An empty relation argument reuses a string already
        /// set through the property. Every error is rethrown with the method name, inner source and
        /// message.
        /// </summary>
        public bool OpenXLink(object vRelationString, object vFieldDefinition, object vReshapeName, object vReadOnly, object vParentXMark, object vRootXMark, object vRootFilter, object vMultiRoot, object vPackageXMark)
        {
            try
            {

                // The string casts throw for non-string arguments, and that error leaves through
                // the catch below.
                if (!string.IsNullOrEmpty((string)vFieldDefinition))
                {
                    msFieldDefinition = vFieldDefinition.ToString();
                    ProcessFieldDefinition();
                }


                if (!string.IsNullOrEmpty((string)vReshapeName))
                {
                    msReshapeName = vReshapeName.ToString();
                }

                // These object comparisons with "" test reference equality, so for a boxed bool
                // only null is treated as absent.
                if (!(vReadOnly == "" || vReadOnly == null))
                {
                    mbReadOnly = (bool)vReadOnly;
                }

                if (!(vParentXMark == "" || vParentXMark == null))
                {
                    msParentXMark = vParentXMark.ToString();
                }

                if (!string.IsNullOrEmpty((string)vRootXMark))
                {
                    msRootXMark = vRootXMark.ToString();
                }

                if (!string.IsNullOrEmpty((string)vRootFilter))
                {
                    msRootFilter = vRootFilter.ToString();
                }

                if (!(vMultiRoot == "" || vMultiRoot == null))
                {
                    mbMultiRoot = (bool)vMultiRoot;
                }

                if (!(vPackageXMark == null || string.IsNullOrEmpty(vPackageXMark.ToString())))
                {
                    msPackageXMark = vPackageXMark.ToString();
                }

                if (!(vRelationString == null || string.IsNullOrEmpty(vRelationString.ToString())))
                {
                    msRelationString = vRelationString.ToString();
                    this.ProcessRelationString();
                }

                if (string.IsNullOrEmpty(msRelationString))
                {
                    throw new Exception("TalleVo.XView.OpenXView , RelationString not set.");
                }

                if (this.mbReadOnly)
                {
                    BuildXView();
                }
                else
                {
                    BuildXLink();
                }
                return true;
            }
            catch (Exception ex)
            {
                throw new Exception("TalleVo.XView.OpenXLink." + ex.Source + ex.Message);
            }
        }

        /// <summary>
        /// Builds the editable mark table, one row per matching root record. It resets mcolXSETID,
        /// defines columns "0" to miColCount+1, resolves msRoot and picks the root source. Then,
        /// for each root record, it looks up one child per later path row under that row's parent
        /// column mark. A root row is added even when its child lookups find nothing, leaving those
        /// columns blank.
        /// </summary>
        private void BuildXLink()
        {
           
                try
                {


                    int i;


                    mvXMFieldName = new string[miColCount + 2];
                    mvXMFieldVal = new object[miColCount + 2];

                    for (i = 0; i <= miColCount; i++)
                    {
                        mvXMFieldName[i] = "";
                        mvXMFieldVal[i] = "";
                    }

                    mrsXMark = new Recordset();


                    //cls the collection and erase it. We'll use teh collection to hold the xsetids of the LaunchPad rows that need to be updated.
                    this.mcolXSETID = null;

                    var cls = new SISXVBA.Main();

                    this.mcolXSETID = cls.CreateVBACollection();



                   mvXMFieldName[0] = "0";
                    mrsXMark.Fields.Append("0", DataTypeEnum.adVarChar, 10, FieldAttributeEnum.adFldUnspecified, missingArgument);

                    for (i = 1; i <= miColCount + 1; i++)
                    {
                        string ss = i.ToString();
                        mvXMFieldName[i] = ss;
                       
                            mrsXMark.Fields.Append(ss, DataTypeEnum.adVarChar, 10, FieldAttributeEnum.adFldUnspecified, missingArgument);

                        


                    }

                    

                    // Opened with no connection, the recordset is a client-side table held only in
                    // memory.
                    mrsXMark.Open(missingArgument, missingArgument, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockUnspecified, -1);

                    msRoot = msParentXMark;

                    // The root row's dotted prefix is followed one node at a time from
                    // msParentXMark, each step taking the XSetID of the named child. A null step
                    // leaves msRoot unchanged, and an empty result ends the build with no rows.
                    // Example: the prefix "A.B" looks up child A of the parent mark, then child B
                    // of that.
                    if (!string.IsNullOrEmpty(Convert.ToString(mvPath.GetValue(0, 0))))
                    {
                        string[] Nodes = mvPath.GetValue(0, 0).ToString().Split('.');

                        for (i = 0; i < Nodes.Length; i++)
                        {

                            if (!(this.mclsXSet.ChildField(msRoot, Nodes[i].ToString(), "XSetID", 0, "") == null))
                            {

                                string GetParentString = this.mclsXSet.ChildField(msRoot, Nodes[i].ToString(), "XSetID", 0, "").ToString();
                                if (GetParentString.Length <= 0)
                                {
                                    return;
                            }
                                msRoot = GetParentString;
                            }
                        }
                    }

                    ADODB.Recordset rslocal;

                    // The root source is chosen in this order. A root mark reads that mark's
                    // SuperNode filtered to itself. MultiRoot reads the SuperNode of the prefixed
                    // or root-prefixed node path, with the root row's filter. A single packageinfo
                    // row reads PackageNode. A Location node (in any case) with an LOB filter
                    // reads LocationNode, limited to RefXSETID of the parent mark when set.
                    // Otherwise the children of msRoot matching the root row's node and filter are
                    // read.
                    if (!string.IsNullOrEmpty(msRootXMark))
                    {
                        rslocal = mclsXSet.SuperNode(msRootXMark);
                        rslocal.Filter = "XSetID=" + msRootXMark;
                    }
                    else if (mbMultiRoot)
                    {

                        if (!string.IsNullOrEmpty(Convert.ToString(mvPath.GetValue(0, 0))))
                        {
                            rslocal = mclsXSet.SuperNode(mvPath.GetValue(0, 0) + "." + mvPath.GetValue(0, 1));
                        }
                        else if (!string.IsNullOrEmpty(msRoot))
                        {
                            rslocal = mclsXSet.SuperNode(msRoot + "." + mvPath.GetValue(0, 1));
                        }
                        else
                        {
                            rslocal = mclsXSet.SuperNode((string)mvPath.GetValue(0, 1));
                        }

                        if (!string.IsNullOrEmpty((string)mvPath.GetValue(0, 2)))
                        {
                            rslocal.Filter = (string)mvPath.GetValue(0, 2);
                        }
                    }
                    else if (mbMultiPackage)
                    {

                        rslocal = mclsXSet.PackageNode();

                        if (!string.IsNullOrEmpty((string)mvPath.GetValue(0, 2)))
                        {
                            rslocal.Filter = (string)mvPath.GetValue(0, 2);
                        }
                    }
                    else if (mvPath.GetValue(0, 1).ToString().ToLower().Equals("Location".ToLower()) && !(mclsXSet.LOBFilter == null || string.IsNullOrEmpty(mclsXSet.LOBFilter)))
                    {


                        rslocal = mclsXSet.LocationNode(false, "");

                        if (!string.IsNullOrEmpty(msParentXMark))
                        {
                            rslocal.Filter = "RefXSETID=" + msParentXMark;
                        }
                    }
                    else
                    {
                        rslocal = this.mclsXSet.Child(msRoot, (string)mvPath.GetValue(0, 1), (string)mvPath.GetValue(0, 2));
                    }

                    if ((rslocal != null))
                    {
                        // The CXSet recordset is cloned so that moving through it here leaves the
                        // original in place. A clone starts unfiltered, so the filter is read
                        // first and put back; ADO reports no filter as 0.
                        if (rslocal.Filter.ToString() != "0")
                        {
                            string myFilter = rslocal.Filter.ToString();
                            rslocal = rslocal.Clone(LockTypeEnum.adLockUnspecified);
                            rslocal.Filter = myFilter;
                            myFilter = "";
                        }
                        else
                        {
                            rslocal = rslocal.Clone(LockTypeEnum.adLockUnspecified);
                        }

                        // For MultiRoot on a package node with an LOB filter id, a PKGRefXSETId
                        // test is ANDed in front of the filter, or becomes the filter when there
                        // is none.
                        if (mbMultiRoot && !(mclsXSet.LOBFilterID == null || string.IsNullOrEmpty(mclsXSet.LOBFilterID)) && PACKAGE_LIST.Contains("," + mvPath.GetValue(0, 1).ToString().ToLower() + ","))
                        {
                            if (rslocal.Filter.ToString() != "0")
                            {
                                rslocal.Filter = "PKGRefXSETId=" + mclsXSet.LOBFilterID + " AND " + rslocal.Filter;
                            }
                            else
                            {
                                rslocal.Filter = "PKGRefXSETId=" + mclsXSet.LOBFilterID;
                            }
                        }

                        // j numbers the root records from 1. When slot 4 of the root row is not
                        // negative, only the record at that ordinal is kept; for example, 2 keeps
                        // only the second record, and the default -1 keeps all.
                        long j = 1;
                        if (rslocal.RecordCount > 0)
                        {
                            while (!rslocal.EOF)
                            {
                                if (System.Convert.ToInt32(mvPath.GetValue(0, 4)) < 0 || j == System.Convert.ToInt32(mvPath.GetValue(0, 4)))
                                {
                                    // k = 0 starts a fresh row. Each later k fills column k+1 from
                                    // the child of the mark in row k's parent column.
                                    for (int k = 0; k <= miColCount; k++)
                                    {
                                        if (k == 0)
                                        {
                                            mvXMFieldVal = new object[miColCount + 2];
                                            for (i = 0; i <= miColCount + 1; i++)
                                            {
                                                mvXMFieldVal[i] = "";
                                            }
                                            mvXMFieldVal[0] = msRoot;
                                            mvXMFieldVal[1] = Convert.ToString(rslocal.Fields[0].Value);
                                        }
                                        else
                                        {
                                            string PPath = Convert.ToString(mvXMFieldVal[System.Convert.ToInt32(mvPath.GetValue(k, 3))]);
                                            string CPath = Convert.ToString(mvPath.GetValue(k, 1));
                                            string CPathAttribute = Convert.ToString(mvPath.GetValue(k, 2));
                                          
                                            Fields rslocal2;
                                            // The lookup is skipped when the parent column is
                                            // above 0 but blank, or when the node name is blank.
                                            if ((string.IsNullOrEmpty(PPath) && System.Convert.ToInt32(mvPath.GetValue(k, 3)) > 0) || string.IsNullOrEmpty(CPath))
                                            {
                                                rslocal2 = null;
                                            }
                                            else
                                            {
                                                // The ordinal is passed as its absolute value, so
                                                // the default -1 becomes 1.
                                                rslocal2 = this.mclsXSet.ChildRow(PPath, CPath, System.Math.Abs(System.Convert.ToInt32(mvPath.GetValue(k, 4))), CPathAttribute);
                                            }

                                            if ((rslocal2 != (null)))
                                            {
                                                if (rslocal2.Count > 0)
                                                {
                                                    mvXMFieldVal[k + 1] = Convert.ToString(rslocal2[0].Value);
                                                }
                                                // In MultiRoot, finding the node for path row 1 sets
                                                // column 0 to that node's parent mark. Any other
                                                // found row sets column 0 to msRoot, including later
                                                // rows under MultiRoot.
                                                if (k == 1 && mbMultiRoot)
                                                {
                                                    mvXMFieldVal[0] = mclsXSet.ParentXSetID(Convert.ToString(mvXMFieldVal[k + 1]));
                                                }
                                                else
                                                {
                                                    mvXMFieldVal[0] = msRoot;
                                                }
                                            }
                                            else
                                            {
                                                // When nothing is found, the column stays blank. k
                                                // then advances while row k's slot 3 names column
                                                // k+1 and k is below miColCount, passing over those
                                                // rows.
                                                while (k != miColCount && System.Convert.ToInt32(mvPath.GetValue(k, 3)) == k + 1)
                                                {
                                                    k = k + 1;
                                                }
                                            }

                                            rslocal2 = null;
                                        }
                                    }
                                    mrsXMark.AddNew(missingArgument, missingArgument);
                                    for (i = 0; i < this.mvXMFieldName.Length; i++)
                                    {
                                        mrsXMark.Fields[this.mvXMFieldName[i]].Value = mvXMFieldVal[i];
                                    }
                                    mrsXMark.Update(missingArgument, missingArgument);
                                }
                                rslocal.MoveNext();
                                j = j + 1;
                            }
                        }
                    }

                    rslocal = null;

                    // The table is left on its first row when any rows exist, so the current-row
                    // members start there.
                    if (!(this.mrsXMark.RecordCount <= 0))
                    {
                        this.mrsXMark.MoveFirst();

                    }

                }
                catch (Exception ex)
                {
                    throw new Exception("BuildXLink." + ex.Source + ex.Message);
                }
           
        }

        /// <summary>
        /// Builds the read-only mark table, where a root record with several children yields one
        /// row per combination. Root resolution matches BuildXLink, except that a null step ends
        /// the build. A source with no records still yields one row holding only the root mark.
        /// </summary>
        private void BuildXView()
        {
            try
            {
                mvXMFieldName = new string[miColCount + 2];
                mvXMFieldVal = new object[miColCount + 2];

                mrsXMark = new ADODB.Recordset();

                mvXMFieldName[0] = "0";
                mrsXMark.Fields.Append("0", DataTypeEnum.adVarChar, 10, 0, missingArgument);

                for (int i = 1; i <= miColCount + 1; i++)
                {
                    string ss = i.ToString();
                    mvXMFieldName[i] = ss;
                    mrsXMark.Fields.Append(i.ToString(), DataTypeEnum.adVarChar, 10, 0, missingArgument);
                }

                mrsXMark.Open(missingArgument, missingArgument, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockUnspecified, -1);

                msRoot = msParentXMark;

                if (!string.IsNullOrEmpty(Convert.ToString(mvPath.GetValue(0, 0))))
                {
                    string[] Nodes = mvPath.GetValue(0, 0).ToString().Split('.');

                    for (int i = 0; i < Nodes.Length; i++)
                    {
                        object GetParentString = this.mclsXSet.ChildField(msRoot, Nodes[i].ToString(), "XSetID", 0, "");
                        if ((GetParentString == null))
                        {
                            return;
                        }
                        msRoot = GetParentString.ToString();
                    }
                }

                ADODB.Recordset rslocal;

                // Location is matched here with exact case, unlike in BuildXLink.
                if (mvPath.GetValue(0, 1).ToString().Equals("Location") && !(mclsXSet.LOBFilter == null || string.IsNullOrEmpty(mclsXSet.LOBFilter)))
                {
                    rslocal = mclsXSet.LocationNode(false, "");
                }
                else
                {
                    rslocal = mclsXSet.Child(msRoot, (string)mvPath.GetValue(0, 1), "");
                }

                if ((rslocal == null))
                {
                    return;
                }

                // The clone starts unfiltered, so the source filter is put back. The root row's
                // own filter, when it is not an empty string, then replaces it.
                string myFilt = rslocal.Filter.ToString();
                rslocal = rslocal.Clone(LockTypeEnum.adLockUnspecified);
                if (myFilt != "0")
                {
                    rslocal.Filter = myFilt;
                }

                if ((string)mvPath.GetValue(0, 2) != "")
                {
                    rslocal.Filter = (string)mvPath.GetValue(0, 2);
                }

                if ((rslocal == null))
                {
                    mvXMFieldVal[0] = msRoot;


                    this.mrsXMark.AddNew(missingArgument, missingArgument);
                    for (int i = 0; i < mvXMFieldName.Length; i++)
                    {
                        mrsXMark.Fields[mvXMFieldName[i]].Value = mvXMFieldVal[i];
                    }
                    this.mrsXMark.Update(missingArgument, missingArgument);
                }
                else
                {
                    if (rslocal.RecordCount == 0)
                    {
                        mvXMFieldVal[0] = msRoot;

                        mrsXMark.AddNew(missingArgument, missingArgument);
                        for (int i = 0; i < mvXMFieldName.Length; i++)
                        {
                            mrsXMark.Fields[mvXMFieldName[i]].Value = mvXMFieldVal[i];
                        }
                        mrsXMark.Update(missingArgument, missingArgument);
                    }
                    else
                    {
                        while (!rslocal.EOF)
                        {
                            mvXMFieldVal = new object[miColCount + 2];
                            mvXMFieldVal[0] = msRoot;
                            mvXMFieldVal[1] = Convert.ToString(rslocal.Fields[0].Value);

                            // BuildRow fills the child columns and may itself add rows for earlier
                            // sibling combinations. The row left in mvXMFieldVal when it returns
                            // is added here.
                            if (miColCount > 0)
                            {
                                this.BuildRow(1);
                            }

                            mrsXMark.AddNew(missingArgument, missingArgument);
                            for (int i = 0; i < mvXMFieldName.Length; i++)
                            {
                                mrsXMark.Fields[mvXMFieldName[i]].Value = mvXMFieldVal[i];
                            }
                            mrsXMark.Update(missingArgument, missingArgument);

                            rslocal.MoveNext();

                        }

                        rslocal = null;
                    }
                }

                if (!(this.mrsXMark.RecordCount <= 0))
                {
                    this.mrsXMark.MoveFirst();

                }
            }
            catch (Exception ex)
            {
                throw new Exception("BuildXView." + ex.Source + ex.Message);
            }
        }

        /// <summary>
        /// Fills column iLevel+1 from the children of the mark in path row iLevel's parent column,
        /// then recurses into the next path row. Siblings fan out: before a second or later child
        /// is placed, the row built so far is added to the table and deeper columns are cleared.
        /// Example: a root record R with children A and B on row 1 adds {root, R, A} during the
        /// loop, and BuildXView adds {root, R, B} after the return.
        /// </summary>
        private void BuildRow(int iLevel) //uses = iLevel, miColCount, mvPath, mvXMFieldVal(array) 
        {

            ADODB.Recordset rslocal;
            int x, ii;
            bool bResults = false;

            int Child = 0;


            try
            {
                int ParentLevel;
                int i;

                ii = iLevel + 1;

                string PPath;
                if (mvXMFieldVal.GetValue(Convert.ToInt16(mvPath.GetValue(iLevel, 3))) == null)
                {
                    PPath = "";
                }
                else
                {
                    PPath = mvXMFieldVal.GetValue(Convert.ToInt16(mvPath.GetValue(iLevel, 3))).ToString();
                }

                string CPath = mvPath.GetValue(iLevel, 1).ToString();
                string CPathAttribute = mvPath.GetValue(iLevel, 2).ToString();

                // The lookup runs when the parent mark is present, or when path row 0's slot 3 is
                // blank or 0; Child is still 0 at this point.
                if (PPath != "" || Convert.ToInt16(string.IsNullOrEmpty(mvPath.GetValue(Child, 3).ToString()) ? "0" : mvPath.GetValue(Child, 3)) == 0)
                {
                    try
                    {

                        // A Locations node with an LOB filter id reads from LocationsNode instead
                        // of the parent's children. A lookup that throws counts as having no
                        // children.
                        if (CPath == "Locations" && !(mclsXSet.LOBFilterID == null || string.IsNullOrEmpty(mclsXSet.LOBFilterID)))
                        {
                            rslocal = this.mclsXSet.LocationsNode(false, "");
                        }
                        else
                        {
                            rslocal = this.mclsXSet.Child(PPath, CPath, CPathAttribute);
                        }
                    }
                    catch
                    {
                        rslocal = null;
                    }
                    if ((rslocal != null))
                    {
                        if (rslocal.RecordCount > 0)
                        {
                            bResults = true;

                            object[] FI;
                            FI = new object[rslocal.RecordCount];
                            // Child, still 0, is reused as the write index while the child marks
                            // are copied out.
                            while (!rslocal.EOF)
                            {
                                FI[Child] = rslocal.Fields[0].Value;
                                Child = Child + 1;

                                rslocal.MoveNext();
                            }

                            for (i = 0; i < FI.Length; i++)
                            {

                                if (!(mvXMFieldVal.GetValue(ii) == null || mvXMFieldVal.GetValue(ii).ToString() == ""))
                                {
                                    mrsXMark.AddNew(missingArgument, missingArgument);
                                    for (x = 0; x < mvXMFieldName.Length; x++)
                                    {
                                        mrsXMark.Fields[mvXMFieldName[x]].Value = mvXMFieldVal[x];
                                    }
                                    mrsXMark.Update(missingArgument, missingArgument);

                                    for (Child = ii + 1; Child <= miColCount + 1; Child++)
                                    {
                                        mvXMFieldVal[Child] = "";
                                    }
                                }

                                mvXMFieldVal[ii] = FI[i];

                                if ((ii <= miColCount))
                                {
                                    BuildRow(ii);
                                }
                            }
                        }
                    }
                }

                // With no children, path rows nested below this one are skipped. The level moves
                // on while a row's parent column is greater than this level, stopping at the last
                // row, and BuildRow continues there, so later sibling rows are still filled.
                if ((!bResults))
                {
                    ParentLevel = iLevel;
                    iLevel = iLevel + 1;

                    if ((iLevel <= miColCount))
                    {
                        while (System.Convert.ToInt16(mvPath.GetValue(iLevel, 3)) > ParentLevel && iLevel < miColCount)
                        {
                            iLevel = iLevel + 1;
                        }
                        BuildRow(iLevel);

                    }
                }

            }
            catch (Exception ex)
            {
                throw new Exception("BuildRow." + ex.Source + ex.Message);
            }
        }

        /// <summary>
        /// Splits the relation string on commas into path rows, sizes mvPath and parses each row.
        /// Example: ":Policy::0,:Driver::1" gives miColCount 1 and mark columns 0 to 2, with Policy
        /// marks in column 1 under the root and Driver marks in column 2 under the Policy in column
        /// 1. An empty string still yields one row.
        /// </summary>
        private void ProcessRelationString()
        { //uses = msRelationString, miColCount, mvPath

            try
            {
                this.mbMultiPackage = false;

                string[] PathArray = this.msRelationString.Split(',');
                this.miColCount = PathArray.GetUpperBound(0);

                // MultiPackage is cleared on every parse, and set only for a single row that
                // contains packageinfo:: in any case.
                if (this.msRelationString.ToLower().Contains("packageinfo::"))
                {
                    if (PathArray.Length == 1)
                    {
                        this.mbMultiPackage = true;
                    }
                }

                this.mvPath = new object[miColCount + 1, 5];

                int i;
                for (i = 0; i <= miColCount; i++)
                {
                    ProcessPath(PathArray[i], i);
                }

            }
            catch (Exception ex)
            {
                throw new Exception("ProcessRelationString." + ex.Source + ex.Message);
            }
        }

        /// <summary>
        /// Copies up to five colon-separated parts into row iLevel of mvPath. Extra parts are
        /// ignored, missing middle slots stay null, and a missing ordinal becomes -1. The root
        /// row's filter is then replaced by XSetID=&lt;root mark&gt;, or has the root filter ANDed
        /// in. Any row whose node is in PACKAGE_LIST gets the package mark test ANDed in. Example:
        /// the filter Status='A' with the root filter Kind=1 becomes "Status='A' AND Kind=1".
        /// </summary>
        private void ProcessPath(string vPath, int iLevel)
            //uses = msRootXMark, msPackageXMark, mvPath
        {

            try
            {
                string[] PathArray = vPath.Split(':');

                int PathMax = PathArray.Length - 1;
                if (PathMax >= 4)
                {
                    PathMax = 4;
                }

                int i;

                for (i = 0; i <= PathMax; i++)
                {
                    mvPath.SetValue(PathArray[i], iLevel, i);
                }

                if (!(PathMax >= 4))
                {
                    mvPath.SetValue(-1, iLevel, 4);
                }

                if (iLevel == 0)
                {
                    if (!string.IsNullOrEmpty(msRootXMark))
                    {
                        mvPath.SetValue("XSetID=" + msRootXMark, iLevel, 2);
                    }
                    else if (!string.IsNullOrEmpty(msRootFilter))
                    {
                        if (!(mvPath.GetValue(iLevel, 2) == null || string.IsNullOrEmpty(mvPath.GetValue(iLevel, 2).ToString())))
                        {
                            mvPath.SetValue(mvPath.GetValue(iLevel, 2) + " AND " + msRootFilter, iLevel, 2);
                        }
                        else
                        {
                            mvPath.SetValue(msRootFilter, iLevel, 2);
                        }
                    }
                }

                // These fields are read during parsing, so PackageXMark, RootFilter and the root mark
                // must be set before RelationString or they do not reach mvPath.
                if (!(string.IsNullOrEmpty(this.msPackageXMark)))
                {
                    // The node name is compared with exact case here and wrapped in commas, so
                    // only a whole list entry matches.
                    if (PACKAGE_LIST.Contains("," + mvPath.GetValue(iLevel, 1).ToString() + ","))
                    {
                        if (!(mvPath.GetValue(iLevel, 2) == null || string.IsNullOrEmpty(mvPath.GetValue(iLevel, 2).ToString())))
                        {
                            mvPath.SetValue(mvPath.GetValue(iLevel, 2).ToString() + " AND (PKGRefXSetID=" + this.msPackageXMark + ")", iLevel, 2);
                        }
                        else
                        {
                            mvPath.SetValue("PKGRefXSetID=" + this.msPackageXMark, iLevel, 2);
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                throw new Exception("ProcessPath." + ex.Source + ex.Message);
            }
        }

        /// <summary>
        /// Splits the definition on commas into mvField entries of name, column and alias, and
        /// registers each alias in mcolField with its index. An entry with fewer than three
        /// dot-separated parts is padded to three, taking its alias from the name. Example:
        /// "FirstName.2.First,Status.1" gives the entries FirstName/2/First and Status/1/Status,
        /// with First mapped to 0 and Status to 1.
        /// </summary>
        private void ProcessFieldDefinition()
        {
            try
            {
                int i;
                string[] RawArr = msFieldDefinition.Split(',');
                int FieldCt = RawArr.GetUpperBound(0);
                mvField = new object[FieldCt + 1][];

                var cls = new SISXVBA.Main();


                object varMissing = Type.Missing;

                mcolField = cls.CreateVBACollection();

                for (i = 0; i <= FieldCt; i++)
                {
                    object[] CleanFieldArr = RawArr[i].ToString().Split('.');
                    if (!(CleanFieldArr.Length >= 3))
                    {
                        // An entry with no column part leaves slot 1 null, which later converts to
                        // column 0.
                        System.Array.Resize(ref CleanFieldArr, 3);
                        CleanFieldArr[2] = CleanFieldArr[0];
                    }
                    mvField[i] = CleanFieldArr;
                    this.mcolField.Add(i, CleanFieldArr[2], varMissing, varMissing);
                }

            }
            catch (Exception ex)
            {
                throw new Exception("ProcessFieldDefinition." + ex.Source + ex.Message);
            }
        }

        #endregion

        #region Internal Methods

        /// <summary>
        /// Builds and returns the data recordset for the current mark table, so OpenXLink must
        /// already have run; the field definition and reshape name can be replaced first.
        /// mbLoadingRS is raised around the build so the record-change handler ignores the rows
        /// being added; if BuildRecordset throws, the flag stays true. With bDisconnect, Disconnect
        /// runs afterwards, so later edits are logged to the plan rather than written.
        /// </summary>
        internal ADODB.Recordset GetRS(bool bDisconnect, object vFieldDefinition, object vReshapeName)
        {
            ADODB.Recordset functionReturnValue;

            if (vFieldDefinition != null)
            {
                msFieldDefinition = vFieldDefinition.ToString();
                this.ProcessFieldDefinition();
            }

            if (vReshapeName != null)
            {
                msReshapeName = vReshapeName.ToString();
            }

            if (msFieldDefinition.Length > 0)
            {
                mbLoadingRS = true;

                functionReturnValue = this.BuildRecordset();

                mbLoadingRS = false;

                if (bDisconnect)
                {
                    this.Disconnect();
                }
            }
            else
            {
                throw new Exception("TalleVo.XView.GetRS , Field Definition has not been set.");
            }

            return functionReturnValue;
        }

        /// <summary>
        /// Defines one nullable column per field definition entry, named by alias, copying type,
        /// size, precision and scale from the node schema found through SuperNode. It then adds one
        /// data row per mark row by reading each field from the mark in its column. Blank marks,
        /// and fields the CXSet returns as null, become nulls.
        /// </summary>
        private ADODB.Recordset BuildRecordset() //uses = mvField, mvPath
        {
            object FP;

            object[] Path;
            int GoUpTo, FieldCt, i;
            string Mark = string.Empty;

            object[] NewValues, FieldList;
            string XSetID = "";

            try
            {
                FieldCt = mvField.Length;
                NewValues = new object[FieldCt];
                FieldList = new object[FieldCt];


                mrsData = new Recordset();

                if (!string.IsNullOrEmpty(msReshapeName))
                {
                    mrsData.Source = msReshapeName;
                }

                for (i = 0; i < FieldCt; i++)
                {

                    Path = mvField[i];
                    // GoUpTo is the path row behind the entry's column: column c is filled from
                    // row c - 1, so column 0 gives -1.
                    GoUpTo = System.Convert.ToInt16(Path[1]) - 1;

                    // For column 0, the schema path comes from XSetID, which this method leaves
                    // empty, and a blank msRoot throws. For a row whose parent column is 0, the
                    // path is prefix.node, or the bare node when there is no prefix; any other row
                    // also uses prefix.node.
                    if (GoUpTo < 0)
                    {
                        if (this.msRoot != "")
                        {
                            Mark = XSetID;
                        }
                        else
                        {

                            throw new Exception("BuildRecordset , Missing Parent XMark.");
                        }

                    }
                    else if (System.Convert.ToInt16(mvPath.GetValue(GoUpTo, 3)) == 0)
                    {
                        if (XSetID == "")
                        {
                            if (mvPath.GetValue(GoUpTo, 0).ToString() != "")
                            {
                                Mark = mvPath.GetValue(GoUpTo, 0) + "." + mvPath.GetValue(GoUpTo, 1);
                            }
                            else
                            {
                                Mark = (string)mvPath.GetValue(GoUpTo, 1);
                            }
                        }
                        else
                        {
                            Mark = XSetID + "." + mvPath.GetValue(GoUpTo, 1);
                        }
                    }
                    else
                    {
                        Mark = mvPath.GetValue(GoUpTo, 0) + "." + mvPath.GetValue(GoUpTo, 1);
                    }
                    FP = mclsXSet.SuperNode(Mark).Fields[Path[0]];

                    // NatureInterestCd gets a fixed size of 200 instead of its schema size.
                    if (Path[0] != null && (string)Path[0] == "NatureInterestCd")
                    {
                        mrsData.Fields.Append((string)Path[2], ((Field)FP).Type, 200, FieldAttributeEnum.adFldIsNullable, null);
                    }
                    else
                    {
                        mrsData.Fields.Append((string)Path[2], ((Field)FP).Type, ((Field)FP).DefinedSize, FieldAttributeEnum.adFldIsNullable, null);
                    }


                    mrsData.Fields[i].Precision = ((Field)FP).Precision;
                    mrsData.Fields[i].NumericScale = ((Field)FP).NumericScale;

                    FieldList[i] = Path[2];

                }

                unchecked
                {
                    // Opened with no connection and cursor and lock types of -1, ADO's unspecified
                    // values, as an in-memory table.
                    mrsData.Open(System.Reflection.Missing.Value, System.Reflection.Missing.Value, (CursorTypeEnum)(-1), (LockTypeEnum)(-1), 0);
                }

                if (!mrsXMark.BOF)
                {
                    this.mrsXMark.MoveFirst();
                    // MoreThanJustXMark is set by the first field found and is not cleared per
                    // row. Mark rows before that point are skipped, and every row after it is
                    // added, even one that is all nulls.
                    bool MoreThanJustXMark = false;
                    while (!mrsXMark.EOF)
                    {
                        for (i = 0; i < FieldCt; i++)
                        {
                            Path = mvField[i];

                            Mark = Convert.ToString(mrsXMark.Fields[System.Convert.ToInt32(Path[1])].Value);
                            if (Mark == "")
                            {
                                NewValues[i] = null;
                            }
                            else
                            {
                                Field Val = mclsXSet.Field(Mark, Path[0].ToString());
                                if ((Val != null))
                                {
                                    NewValues[i] = Val.Value;
                                    MoreThanJustXMark = true;
                                }
                                else
                                {
                                    NewValues[i] = null;
                                }
                            }
                        }

                        if (MoreThanJustXMark)
                        {
                            // AddNew with parallel alias and value arrays fills the whole row in
                            // one call.
                            mrsData.AddNew(FieldList, NewValues);
                        }

                        mrsXMark.MoveNext();
                    }

                    // The mark table is returned to its first row after the scan.
                    mrsXMark.MoveFirst();
                }

                if (!mrsData.BOF)
                {
                    mrsData.MoveFirst();
                }

                return mrsData;

            }
            catch (Exception ex)
            {
                throw new Exception("BuildRecordset." + ex.Source + ex.Message);
            }

        }

        /// <summary>
        /// Writes an edited data cell back. The mark table is moved to the data row's position, the
        /// first changed field's alias is matched to a definition entry, and SetXSetField writes it
        /// to that entry's node field and column. Only the first changed field is written, and
        /// read-only links ignore edits.
        /// </summary>
        private void mrsData_FieldChangeComplete(long cFields, ADODB.Fields Fields, ADODB.Error pError, ADODB.EventStatusEnum adStatus, ADODB.Recordset pRecordset)
        {

            if (!(this.mbReadOnly))
            {
                this.mrsXMark.AbsolutePosition = pRecordset.AbsolutePosition;
                for (int i = 0; i < mvField.Length; i++)
                {
                    if (mvField[i][2].ToString() == Fields[0].Name)
                    {
                        SetXSetField(mvField[i][0].ToString(), Convert.ToInt32(mvField[i][1]), Fields[0].Value);
                        break;
                    }
                }
            }

        }

        /// <summary>
        /// Remembers the data recordset's position so the delete handler can place the mark table
        /// later.
        /// </summary>
        private void mrsData_MoveComplete(ADODB.EventReasonEnum adReason, ADODB.Error pError, ADODB.Recordset pRecordset) //uses mlAbsPos
        {
            mlAbsPos = (int)pRecordset.AbsolutePosition;
        }

        /// <summary>
        /// Mirrors row adds and deletes made on the data recordset into the mark table, except
        /// while BuildRecordset is loading. An add appends a mark row holding only the root mark,
        /// or a blank column 0 under MultiRoot. A delete removes the column 1 node of the mark row
        /// at the last remembered position.
        /// </summary>
        private void mrsData_RecordChangeComplete(ADODB.EventReasonEnum adReason, long cRecords, ADODB.Error pError, ADODB.EventReasonEnum adStatus, ADODB.Recordset pRecordset)
        {
            //uses = mbLoadingRS, mlAbsPos

            if (!(this.mbLoadingRS))
            {
                if ((adReason == ADODB.EventReasonEnum.adRsnAddNew))
                {
                    AddNew("");

                }
                else if ((adReason == ADODB.EventReasonEnum.adRsnDelete))
                {
                    // set xmark to current locale. (we hopefully just clicked the Move XXX buttons that fire this event, so not exact but close).
                    this.mrsXMark.AbsolutePosition = (PositionEnum_Param)this.mlAbsPos;
                    this.Delete();
                }
            }
        }

        #endregion
    }
}
