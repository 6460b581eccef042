// Stand-in for the ADO 2.x COM library (ADODB): the Recordset (_Recordset, Recordset, RecordsetClass),
// a client-side cursor over an in-memory rowset, filled from SQL Server, a saved file or stream, or by hand.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using System.Runtime.InteropServices;

namespace ADODB
{
    /// <summary>
    /// Keeps a cursor over an in-memory rowset. Open fills that rowset by running a command, by
    /// taking a result source, by loading a persisted byte stream or file, or leaves it empty with
    /// only the appended fields for a fabricated recordset. The view list holds the shared rows
    /// that pass the current Filter, Sort and chapter criteria. The position index points into that
    /// list, with -1 meaning BOF and the list's count meaning EOF. Clones and chapters share one
    /// rowset, so navigating members call Sync first, which compares a version counter to pick up
    /// rows deleted or added elsewhere. Edits change the shared rows in place and keep the old
    /// values until UpdateBatch or CancelBatch settles them.
    /// </summary>
    public interface _Recordset
    {
        PositionEnum_Param AbsolutePosition { get; set; }
        object ActiveConnection { get; set; }
        bool BOF { get; }
        bool EOF { get; }
        object Bookmark { get; set; }
        int CacheSize { get; set; }
        CursorTypeEnum CursorType { get; set; }
        CursorLocationEnum CursorLocation { get; set; }
        LockTypeEnum LockType { get; set; }
        int MaxRecords { get; set; }
        int RecordCount { get; }
        object Source { get; set; }
        object Filter { get; set; }
        string Sort { get; set; }
        int State { get; }
        EditModeEnum EditMode { get; }
        Fields Fields { get; }
        Field this[object Index] { get; }
        Properties Properties { get; }
        void AddNew([Optional] object FieldList, [Optional] object Values);
        void CancelUpdate();
        void CancelBatch(AffectEnum AffectRecords = AffectEnum.adAffectAll);
        void Close();
        void Delete(AffectEnum AffectRecords = AffectEnum.adAffectCurrent);
        object GetRows([Optional, DefaultParameterValue(-1)] int Rows, [Optional] object Start, [Optional] object Fields);
        void Move(int NumRecords, [Optional] object Start);
        void MoveFirst();
        void MoveLast();
        void MoveNext();
        void MovePrevious();
        void Open([Optional] object Source, [Optional] object ActiveConnection,
            CursorTypeEnum CursorType = CursorTypeEnum.adOpenUnspecified,
            LockTypeEnum LockType = LockTypeEnum.adLockUnspecified, int Options = -1);
        void Requery(int Options = -1);
        void Update([Optional] object Fields, [Optional] object Values);
        void UpdateBatch(AffectEnum AffectRecords = AffectEnum.adAffectAll);
        Recordset Clone(LockTypeEnum LockType = LockTypeEnum.adLockUnspecified);
        Recordset NextRecordset();
        Recordset NextRecordset([Optional] ref object RecordsAffected);
        bool Supports(CursorOptionEnum CursorOptions);
        bool StayInSync { get; set; }
        object get_Collect(object Index);
        void set_Collect(object Index, object value);
        void Find(string Criteria, [Optional, DefaultParameterValue(0)] int SkipRecords,
            [Optional, DefaultParameterValue(SearchDirectionEnum.adSearchForward)] SearchDirectionEnum SearchDirection, [Optional] object Start);
        void Save([Optional] object Destination, PersistFormatEnum PersistFormat = PersistFormatEnum.adPersistADTG);
    }

    public class Recordset : _Recordset
    {
        internal RowData Data = new RowData();
        private List<Row> mView = new List<Row>();
        private int miPos = -1;
        private int miVersion;
        private int miMaxId;
        private bool mbOpen;
        private object mFilter = 0;
        private string msSort = "";
        private object mConnection;
        private object mSource = "";
        private LockTypeEnum meLockType = LockTypeEnum.adLockReadOnly;
        private bool mbLockTypeSet;
        private CursorTypeEnum meCursorType = CursorTypeEnum.adOpenForwardOnly;
        private CursorLocationEnum meCursorLocation = CursorLocationEnum.adUseServer;
        // For a chapter of a shaped recordset: the rows of the shared child rowset that belong to the
        // parent row, and the child column that AddNew fills with the parent's key.
        private Criteria mChapter;
        private int miChapterCol = -1;
        private object mChapterKey;
        private Row mEditRow;
        private bool mbEditNew;
        // Result sets after the first, buffered at Open for NextRecordset.
        internal Queue<RowData> mPending;

        #region State and options
        public int State
        {
            get { return mbOpen ? (int)ObjectStateEnum.adStateOpen : (int)ObjectStateEnum.adStateClosed; }
        }

        public CursorTypeEnum CursorType
        {
            get { return meCursorType; }
            set { meCursorType = value; }
        }

        public CursorLocationEnum CursorLocation
        {
            get { return meCursorLocation; }
            set { meCursorLocation = value; }
        }

        public LockTypeEnum LockType
        {
            get { return meLockType; }
            set
            {
                // As in ADO, the lock type is fixed once the recordset is open.
                if (mbOpen)
                    return;
                meLockType = value;
                mbLockTypeSet = true;
            }
        }

        public int CacheSize { get; set; } = 1;
        public bool StayInSync { get; set; } = true;
        /// <summary>
        /// MaxRecords is stored but never read, so Open returns every row. In ADO a value above
        /// zero limits how many rows the query returns.
        /// </summary>
        public int MaxRecords { get; set; }

        public object ActiveConnection
        {
            get { return mConnection; }
            set { mConnection = value; }
        }

        public object Source
        {
            get { return mSource; }
            set { mSource = value; }
        }

        public EditModeEnum EditMode
        {
            get
            {
                if (mEditRow == null) return EditModeEnum.adEditNone;
                return mbEditNew ? EditModeEnum.adEditAdd : EditModeEnum.adEditInProgress;
            }
        }

        public Fields Fields
        {
            get { return new Fields(this); }
        }

        /// <summary>rs("Name") is rs.Fields("Name"), as ADO's default member gives it.</summary>
        public Field this[object Index]
        {
            get { return Fields[Index]; }
        }

        public Properties Properties
        {
            get { return new Properties(Data.Props); }
        }

        public bool Supports(CursorOptionEnum CursorOptions)
        {
            switch (CursorOptions)
            {
                case CursorOptionEnum.adAddNew:
                case CursorOptionEnum.adDelete:
                case CursorOptionEnum.adUpdate:
                case CursorOptionEnum.adUpdateBatch:
                    return Data.Updatable;
                // Every other option reports true whatever the cursor type. In ADO a forward-only
                // cursor reports false for options such as adMovePrevious and adBookmark.
                default:
                    return true;
            }
        }
        #endregion

        #region Open / Close
        public void Open([Optional] object Source, [Optional] object ActiveConnection,
            CursorTypeEnum CursorType = CursorTypeEnum.adOpenUnspecified,
            LockTypeEnum LockType = LockTypeEnum.adLockUnspecified, int Options = -1)
        {
            if (mbOpen)
                throw new COMException("Operation is not allowed when the object is open.", unchecked((int)0x800A0E79));
            if (CursorType != CursorTypeEnum.adOpenUnspecified) meCursorType = CursorType;
            if (LockType != LockTypeEnum.adLockUnspecified) { meLockType = LockType; mbLockTypeSet = true; }
            if (Source is Missing) Source = null;
            if (ActiveConnection is Missing) ActiveConnection = null;
            if (Source == null && mSource is Command) Source = mSource;
            if (ActiveConnection == null) ActiveConnection = mConnection;

            if (Source == null || (Source is string && ((string)Source).Length == 0 && ActiveConnection == null))
            {
                // A fabricated recordset: the fields appended so far, no rows.
                Data.Updatable = true;
                if (!mbLockTypeSet || meLockType == LockTypeEnum.adLockReadOnly) meLockType = LockTypeEnum.adLockBatchOptimistic;
            }
            else if (Source is Command)
            {
                Command cmd = (Command)Source;
                if (cmd.ActiveConnection == null) cmd.ActiveConnection = ActiveConnection;
                mConnection = cmd.ActiveConnection;
                List<RowData> sets = cmd.Run(null, false, out int _);
                TakeResults(sets);
                mSource = cmd.CommandText;
            }
            else if (Source is ResultSource)
            {
                TakeResults(((ResultSource)Source).Sets);
            }
            else if (Source is Stream)
            {
                LoadFrom(((Stream)Source).ReadRest());
            }
            else if (Source is string && ActiveConnection == null)
            {
                LoadFrom(System.IO.File.ReadAllBytes((string)Source));
                mSource = Source;
            }
            else if (Source is byte[])
            {
                LoadFrom((byte[])Source);
            }
            else
            {
                Command cmd = new Command();
                cmd.ActiveConnection = ActiveConnection;
                cmd.CommandText = Convert.ToString(Source);
                cmd.CommandType = CommandTypeEnum.adCmdText;
                List<RowData> sets = cmd.Run(null, false, out int _);
                TakeResults(sets);
                mConnection = ActiveConnection;
                mSource = Source;
            }
            mbOpen = true;
            mFilter = 0;
            msSort = "";
            Rebuild();
            miPos = 0;
        }

        private void TakeResults(List<RowData> sets)
        {
            if (sets.Count == 0)
                sets.Add(new RowData());
            Data = sets[0];
            Data.Updatable = meLockType != LockTypeEnum.adLockReadOnly;
            mPending = new Queue<RowData>();
            for (int i = 1; i < sets.Count; i++)
                mPending.Enqueue(sets[i]);
        }

        private void LoadFrom(byte[] bytes)
        {
            RowData d = Persist.Load(bytes, out LockTypeEnum eLock);
            Data = d;
            if (!mbLockTypeSet)
                meLockType = eLock;
            Data.Updatable = meLockType != LockTypeEnum.adLockReadOnly;
        }

        public void Close()
        {
            if (!mbOpen)
                throw new COMException("Operation is not allowed when the object is closed.", unchecked((int)0x800A0E78));
            mbOpen = false;
            mEditRow = null;
            mView = new List<Row>();
            Data = RowData.FromColumns(Data.Columns);
            miPos = -1;
        }

        public Recordset NextRecordset()
        {
            object ra = null;
            return NextRecordset(ref ra);
        }

        /// <summary>
        /// RecordsAffected is never assigned in this stub. ADO returns the affected-row count of
        /// the next command through it.
        /// </summary>
        public Recordset NextRecordset([Optional] ref object RecordsAffected)
        {
            if (mPending == null || mPending.Count == 0)
                return null;
            Recordset rs = new Recordset();
            rs.meCursorLocation = meCursorLocation;
            rs.meCursorType = meCursorType;
            rs.meLockType = meLockType;
            rs.mConnection = mConnection;
            rs.mSource = mSource;
            rs.Data = mPending.Dequeue();
            rs.Data.Updatable = meLockType != LockTypeEnum.adLockReadOnly;
            rs.mPending = mPending;
            mPending = null;
            rs.mbOpen = true;
            rs.Rebuild();
            rs.miPos = 0;
            return rs;
        }

        /// <summary>
        /// Rebuilds the view from the rows already held and ignores Options. ADO's Requery runs the
        /// source query again, so rows changed in the database since Open do not show up here.
        /// </summary>
        public void Requery(int Options = -1)
        {
            Rebuild();
            miPos = 0;
        }

        /// <summary>
        /// The LockType argument is ignored and the clone keeps this recordset's lock type. In ADO,
        /// passing adLockReadOnly makes the clone read-only.
        /// </summary>
        public Recordset Clone(LockTypeEnum LockType = LockTypeEnum.adLockUnspecified)
        {
            CheckOpen();
            Recordset rs = new Recordset();
            rs.Data = Data;
            rs.meCursorLocation = meCursorLocation;
            rs.meCursorType = meCursorType;
            rs.meLockType = meLockType;
            rs.mConnection = mConnection;
            rs.mSource = mSource;
            rs.mbOpen = true;
            rs.Rebuild();
            rs.miPos = 0;
            return rs;
        }

        public void Save([Optional] object Destination, PersistFormatEnum PersistFormat = PersistFormatEnum.adPersistADTG)
        {
            CheckOpen();
            Sync();
            List<Row> rows = mView.FindAll(r => r.State != RowState.Deleted);
            byte[] bytes = PersistFormat == PersistFormatEnum.adPersistXML
                ? Persist.SaveXml(Data, rows)
                : Persist.SaveBinary(Data, rows, meLockType);
            if (Destination is Stream)
                ((Stream)Destination).Write(bytes);
            else
            {
                string sPath = Convert.ToString(Destination);
                if (System.IO.File.Exists(sPath))
                    throw new COMException("File already exists.", unchecked((int)0x800A0BB0));
                System.IO.File.WriteAllBytes(sPath, bytes);
            }
        }
        #endregion

        #region Cursor
        private void CheckOpen()
        {
            if (!mbOpen)
                throw new COMException("Operation is not allowed when the object is closed.", unchecked((int)0x800A0E78));
        }

        /// <summary>
        /// Follows changes that a clone made to the shared rows: rows deleted there leave the view
        /// (unless current), rows added there join it at the end when they meet the filter.
        /// </summary>
        private void Sync()
        {
            if (miVersion == Data.Version)
                return;
            Row cur = CurrentRowOrNull();
            HashSet<Row> live = new HashSet<Row>(Data.Rows);
            for (int i = mView.Count - 1; i >= 0; i--)
            {
                Row r = mView[i];
                if (r == cur || r.State != RowState.Deleted && live.Contains(r))
                    continue;
                mView.RemoveAt(i);
                if (i < miPos) miPos--;
            }
            Criteria crit = Criteria.ForFilter(mFilter, Data);
            foreach (Row r in Data.Rows)
                if (r.Id > miMaxId && r.State != RowState.Deleted && (crit == null || crit.Match(r)) && (mChapter == null || mChapter.Match(r)))
                    mView.Add(r);
            if (miPos > mView.Count) miPos = mView.Count;
            miMaxId = Data.NextId - 1;
            miVersion = Data.Version;
        }

        /// <summary>Applies the filter and sort to the shared rows.</summary>
        private void Rebuild()
        {
            Criteria crit = Criteria.ForFilter(mFilter, Data);
            List<Row> view = new List<Row>();
            foreach (Row r in Data.Rows)
                if (r.State != RowState.Deleted && (crit == null || crit.Match(r)) && (mChapter == null || mChapter.Match(r)))
                    view.Add(r);
            if (!string.IsNullOrEmpty(msSort))
                view = Criteria.SortRows(view, msSort, Data);
            mView = view;
            miVersion = Data.Version;
            miMaxId = Data.NextId - 1;
        }

        private Row CurrentRowOrNull()
        {
            return miPos >= 0 && miPos < mView.Count ? mView[miPos] : null;
        }

        internal Row CurrentRow()
        {
            CheckOpen();
            Sync();
            Row r = CurrentRowOrNull();
            if (r == null)
                throw new COMException("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.", unchecked((int)0x800A0BCD));
            if (r.State == RowState.Deleted)
                throw new COMException("Row handle referred to a deleted row or a row marked for deletion.", unchecked((int)0x80040E23));
            return r;
        }

        /// <summary>Drops deleted rows from the view, keeping the cursor on the row it was on.</summary>
        private void Purge(bool bKeepCurrent)
        {
            for (int i = mView.Count - 1; i >= 0; i--)
            {
                if (mView[i].State != RowState.Deleted || (bKeepCurrent && i == miPos))
                    continue;
                mView.RemoveAt(i);
                if (i < miPos) miPos--;
            }
        }

        public bool EOF
        {
            get
            {
                CheckOpen();
                Sync();
                return mView.Count == 0 || miPos >= mView.Count;
            }
        }

        public bool BOF
        {
            get
            {
                CheckOpen();
                Sync();
                return mView.Count == 0 || miPos < 0;
            }
        }

        /// <summary>
        /// Counts the rows in the view for every cursor type. ADO returns -1 where it cannot tell
        /// the count, as with a server-side forward-only cursor.
        /// </summary>
        public int RecordCount
        {
            get
            {
                CheckOpen();
                Sync();
                int n = 0;
                foreach (Row r in mView)
                    if (r.State != RowState.Deleted) n++;
                return n;
            }
        }

        public void MoveFirst()
        {
            EndEdit();
            CheckOpen();
            Sync();
            Purge(false);
            miPos = 0;
        }

        public void MoveLast()
        {
            EndEdit();
            CheckOpen();
            Sync();
            Purge(false);
            miPos = mView.Count - 1;
            if (miPos < 0) miPos = 0;
        }

        public void MoveNext()
        {
            EndEdit();
            CheckOpen();
            Sync();
            if (miPos >= mView.Count)
                throw new COMException("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.", unchecked((int)0x800A0BCD));
            bool bOnDeleted = miPos >= 0 && mView[miPos].State == RowState.Deleted;
            Purge(bOnDeleted);
            if (bOnDeleted)
                mView.RemoveAt(miPos);
            else
                miPos++;
        }

        /// <summary>
        /// Moving back is allowed whatever the cursor type. In ADO, MovePrevious on a forward-only
        /// cursor raises an error.
        /// </summary>
        public void MovePrevious()
        {
            EndEdit();
            CheckOpen();
            Sync();
            if (miPos < 0)
                throw new COMException("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.", unchecked((int)0x800A0BCD));
            bool bOnDeleted = miPos < mView.Count && mView[miPos].State == RowState.Deleted;
            Purge(bOnDeleted);
            if (bOnDeleted)
                mView.RemoveAt(miPos);
            miPos--;
        }

        public void Move(int NumRecords, [Optional] object Start)
        {
            EndEdit();
            CheckOpen();
            Sync();
            Purge(false);
            int iFrom = miPos;
            if (Start != null && !(Start is Missing))
                iFrom = StartIndex(Start);
            miPos = Math.Max(-1, Math.Min(mView.Count, iFrom + NumRecords));
        }

        public PositionEnum_Param AbsolutePosition
        {
            get
            {
                CheckOpen();
                Sync();
                if (mView.Count == 0) return PositionEnum_Param.adPosUnknown;
                if (miPos < 0) return PositionEnum_Param.adPosBOF;
                if (miPos >= mView.Count) return PositionEnum_Param.adPosEOF;
                int n = 0;
                for (int i = 0; i <= miPos; i++)
                    if (mView[i].State != RowState.Deleted) n++;
                return (PositionEnum_Param)n;
            }
            set
            {
                EndEdit();
                CheckOpen();
                Sync();
                Purge(false);
                int i = (int)value;
                if (i < 1 || i > mView.Count)
                    throw new COMException("Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another.", unchecked((int)0x800A0BB9));
                miPos = i - 1;
            }
        }

        public object Bookmark
        {
            get { return CurrentRow().Id; }
            set
            {
                EndEdit();
                CheckOpen();
                Sync();
                int i = IndexOfBookmark(value);
                if (i < 0)
                    throw new COMException("Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another.", unchecked((int)0x800A0BB9));
                miPos = i;
            }
        }

        private int IndexOfBookmark(object bookmark)
        {
            int id = Convert.ToInt32(bookmark, CultureInfo.InvariantCulture);
            return mView.FindIndex(r => r.Id == id);
        }

        /// <summary>Index in the view for a Find/Move start: a BookmarkEnum value or a bookmark.</summary>
        private int StartIndex(object start)
        {
            if (start is BookmarkEnum || start is int && (int)start >= 0 && (int)start <= 2)
            {
                switch ((BookmarkEnum)Convert.ToInt32(start))
                {
                    case BookmarkEnum.adBookmarkFirst: return 0;
                    case BookmarkEnum.adBookmarkLast: return mView.Count - 1;
                    default: return miPos;
                }
            }
            int i = IndexOfBookmark(start);
            if (i < 0)
                throw new COMException("Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another.", unchecked((int)0x800A0BB9));
            return i;
        }

        public object Filter
        {
            get { return mFilter; }
            set
            {
                EndEdit();
                CheckOpen();
                object f = value;
                if (f == null || f is string && ((string)f).Trim().Length == 0) f = 0;
                if (f is FilterGroupEnum) f = (int)(FilterGroupEnum)f;
                Criteria.ForFilter(f, Data);
                mFilter = f;
                Rebuild();
                miPos = 0;
            }
        }

        public string Sort
        {
            get { return msSort; }
            set
            {
                EndEdit();
                CheckOpen();
                msSort = value ?? "";
                Rebuild();
                miPos = 0;
            }
        }

        public void Find(string Criteria, [Optional, DefaultParameterValue(0)] int SkipRecords,
            [Optional, DefaultParameterValue(SearchDirectionEnum.adSearchForward)] SearchDirectionEnum SearchDirection, [Optional] object Start)
        {
            EndEdit();
            CheckOpen();
            Sync();
            Purge(false);
            Criteria crit = ADODB.Criteria.Parse(Criteria, Data);
            int i = (Start == null || Start is Missing) ? miPos : StartIndex(Start);
            int step = SearchDirection == SearchDirectionEnum.adSearchBackward ? -1 : 1;
            i += step * SkipRecords;
            for (; i >= 0 && i < mView.Count; i += step)
            {
                if (crit.Match(mView[i]))
                {
                    miPos = i;
                    return;
                }
            }
            miPos = step > 0 ? mView.Count : -1;
        }

        public object GetRows([Optional, DefaultParameterValue(-1)] int Rows, [Optional] object Start, [Optional] object Fields)
        {
            CheckOpen();
            Sync();
            Purge(false);
            if (Start != null && !(Start is Missing))
                miPos = StartIndex(Start);
            List<int> cols = new List<int>();
            if (Fields == null || Fields is Missing)
                for (int c = 0; c < Data.Columns.Count; c++) cols.Add(c);
            else if (Fields is Array)
                foreach (object f in (Array)Fields) cols.Add(Data.ColumnIndex(f, true));
            else
                cols.Add(Data.ColumnIndex(Fields, true));
            int n = Math.Max(0, mView.Count - Math.Max(miPos, 0));
            if (Rows >= 0 && Rows < n) n = Rows;
            object[,] result = new object[cols.Count, n];
            for (int r = 0; r < n; r++)
            {
                Row row = mView[miPos + r];
                for (int c = 0; c < cols.Count; c++)
                    result[c, r] = OutValue(row, cols[c]);
            }
            miPos += n;
            return result;
        }
        #endregion

        #region Values and editing
        private object OutValue(Row r, int iCol)
        {
            Column col = Data.Columns[iCol];
            if (col.Type == DataTypeEnum.adChapter)
                return Chapter(r, col);
            return r.Values[iCol];
        }

        /// <summary>The parent row's chapter: the child rows related to it, in a recordset of their own.</summary>
        private Recordset Chapter(Row r, Column col)
        {
            if (col.ChildData == null)
                col.SetChild(new RowData(), Data.Columns);
            Recordset child = new Recordset();
            child.Data = col.ChildData;
            child.meLockType = child.Data.Updatable ? LockTypeEnum.adLockBatchOptimistic : LockTypeEnum.adLockReadOnly;
            if (col.RelParent != null)
            {
                child.miChapterCol = col.ChildData.ColumnIndex(col.RelChild, true);
                child.mChapterKey = r.Values[Data.ColumnIndex(col.RelParent, true)];
                child.mChapter = Criteria.Chapter(child.miChapterCol, child.mChapterKey);
            }
            child.mbOpen = true;
            child.Rebuild();
            child.miPos = 0;
            return child;
        }

        internal object GetValue(int iCol)
        {
            Row r = mEditRow ?? CurrentRow();
            return OutValue(r, iCol);
        }

        internal object GetOriginalValue(int iCol)
        {
            Row r = CurrentRow();
            return r.Original != null ? r.Original[iCol] : r.Values[iCol];
        }

        internal void SetValue(int iCol, object value)
        {
            Column col = Data.Columns[iCol];
            if (!Data.Updatable)
                throw new COMException("Current Recordset does not support updating. This may be a limitation of the provider, or of the selected locktype.", unchecked((int)0x800A0CB3));
            if ((col.Attributes & ((int)FieldAttributeEnum.adFldUpdatable | (int)FieldAttributeEnum.adFldUnknownUpdatable)) == 0)
                throw new COMException("Field cannot be updated.", unchecked((int)0x80040E21));
            if (col.Type == DataTypeEnum.adChapter)
            {
                // Assigning a recordset makes its rows the chapter's child rowset (for all parent rows).
                if (value is Recordset)
                    col.SetChild(((Recordset)value).Data, Data.Columns);
                return;
            }
            Row r = mEditRow ?? CurrentRow();
            object v;
            try
            {
                v = RowData.Coerce(value, col.Type);
            }
            catch (Exception e) when (e is FormatException || e is InvalidCastException || e is OverflowException)
            {
                throw new COMException("Multiple-step operation generated errors. Check each status value.", unchecked((int)0x80040E21));
            }
            if (r.State == RowState.Unchanged)
            {
                r.Original = (object[])r.Values.Clone();
                r.State = RowState.Modified;
            }
            r.Values[iCol] = v;
            if (mEditRow == null)
                mEditRow = r;
        }

        public object get_Collect(object Index)
        {
            return GetValue(Data.ColumnIndex(Index, true));
        }

        public void set_Collect(object Index, object value)
        {
            SetValue(Data.ColumnIndex(Index, true), value);
        }

        private void EndEdit()
        {
            mEditRow = null;
            mbEditNew = false;
        }

        private void SetFieldValues(object FieldList, object Values)
        {
            if (FieldList == null || FieldList is Missing)
                return;
            if (FieldList is Array)
            {
                Array names = (Array)FieldList, vals = (Array)Values;
                int j = vals.GetLowerBound(0);
                foreach (object n in names)
                    SetValue(Data.ColumnIndex(n, true), vals.GetValue(j++));
            }
            else
                SetValue(Data.ColumnIndex(FieldList, true), Values);
        }

        public void AddNew([Optional] object FieldList, [Optional] object Values)
        {
            CheckOpen();
            if (!Data.Updatable)
                throw new COMException("Current Recordset does not support updating. This may be a limitation of the provider, or of the selected locktype.", unchecked((int)0x800A0CB3));
            Sync();
            Purge(false);
            Row r = Data.NewRow(true);
            mView.Add(r);
            miVersion = Data.Version;
            miMaxId = r.Id;
            miPos = mView.Count - 1;
            mEditRow = r;
            mbEditNew = true;
            if (miChapterCol >= 0 && !(mChapterKey is DBNull))
                r.Values[miChapterCol] = RowData.Coerce(mChapterKey, Data.Columns[miChapterCol].Type);
            SetFieldValues(FieldList, Values);
            if (FieldList != null && !(FieldList is Missing))
                EndEdit();
        }

        /// <summary>
        /// Only ends the edit on the in-memory row. In ADO with an optimistic or pessimistic lock,
        /// Update also writes the record to the data source at once.
        /// </summary>
        public void Update([Optional] object Fields, [Optional] object Values)
        {
            CheckOpen();
            if (mEditRow == null)
                CurrentRow();
            SetFieldValues(Fields, Values);
            EndEdit();
        }

        public void CancelUpdate()
        {
            if (mEditRow != null)
            {
                if (mbEditNew)
                {
                    mEditRow.State = RowState.Deleted;
                    Data.Rows.Remove(mEditRow);
                    mView.Remove(mEditRow);
                    Data.Version++;
                    miVersion = Data.Version;
                    miPos = Math.Min(miPos, mView.Count);
                }
                else if (mEditRow.Original != null)
                {
                    mEditRow.Values = mEditRow.Original;
                    mEditRow.Original = null;
                    mEditRow.State = RowState.Unchanged;
                }
            }
            EndEdit();
        }

        /// <summary>
        /// AffectRecords is ignored and nothing goes to a data source: deleted rows are dropped and
        /// the rest are marked unchanged in memory. ADO's UpdateBatch sends the pending changes to
        /// the database for the rows AffectRecords names.
        /// </summary>
        public void UpdateBatch(AffectEnum AffectRecords = AffectEnum.adAffectAll)
        {
            CheckOpen();
            EndEdit();
            Data.Rows.RemoveAll(r => r.State == RowState.Deleted);
            foreach (Row r in Data.Rows)
            {
                r.State = RowState.Unchanged;
                r.Original = null;
            }
        }

        /// <summary>
        /// AffectRecords is ignored, so every pending change is undone. ADO limits the cancel to
        /// the current record or the filtered group when asked to.
        /// </summary>
        public void CancelBatch(AffectEnum AffectRecords = AffectEnum.adAffectAll)
        {
            CheckOpen();
            EndEdit();
            Data.Rows.RemoveAll(r => r.State == RowState.New);
            foreach (Row r in Data.Rows)
            {
                if (r.Original != null) r.Values = r.Original;
                r.Original = null;
                r.State = RowState.Unchanged;
            }
            Data.Version++;
        }

        public void Delete(AffectEnum AffectRecords = AffectEnum.adAffectCurrent)
        {
            if (!Data.Updatable)
                throw new COMException("Current Recordset does not support updating. This may be a limitation of the provider, or of the selected locktype.", unchecked((int)0x800A0CB3));
            if (AffectRecords == AffectEnum.adAffectCurrent)
            {
                Row r = mEditRow ?? CurrentRow();
                EndEdit();
                DeleteRow(r);
            }
            else
            {
                EndEdit();
                Sync();
                foreach (Row r in mView.ToArray())
                    if (r.State != RowState.Deleted) DeleteRow(r);
            }
        }

        private void DeleteRow(Row r)
        {
            if (r.State == RowState.New)
                Data.Rows.Remove(r);
            r.State = RowState.Deleted;
            Data.Version++;
            miVersion = Data.Version;
        }
        #endregion
    }

    public class RecordsetClass : Recordset
    {
    }
}
