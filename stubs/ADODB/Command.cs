// Stand-in for the ADO 2.x COM library (ADODB): Connection, Command, Parameters and Parameter,
// run on System.Data.SqlClient (the OLE DB "Provider=" keyword is dropped from the connection string).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

namespace ADODB
{
    public class Connection
    {
        private SqlConnection mcn;
        private string msConnectionString = "";

        public string ConnectionString
        {
            get { return msConnectionString; }
            set { msConnectionString = value ?? ""; }
        }

        public int CommandTimeout { get; set; } = 30;
        /// <summary>
        /// ConnectionTimeout, CursorLocation and Mode are only stored and never read here. In ADO
        /// they set how long opening waits, which cursor engine is used and the sharing mode.
        /// </summary>
        public int ConnectionTimeout { get; set; } = 15;
        public CursorLocationEnum CursorLocation { get; set; } = CursorLocationEnum.adUseServer;
        public ConnectModeEnum Mode { get; set; }
        /// <summary>
        /// Provider is only stored. Every connection runs on SqlClient, and ToSqlClient drops
        /// Provider= from the string, whereas ADO loads the OLE DB provider named here.
        /// </summary>
        public string Provider { get; set; } = "SQLOLEDB.1";
        public Errors Errors { get; } = new Errors();

        public string DefaultDatabase
        {
            get { return mcn != null ? mcn.Database : ""; }
            set { if (mcn != null) mcn.ChangeDatabase(value); }
        }

        public int State
        {
            get { return mcn != null && mcn.State == System.Data.ConnectionState.Open ? 1 : 0; }
        }

        internal SqlTransaction Transaction;

        internal SqlConnection SqlConnection
        {
            get
            {
                if (State == 0)
                    throw new COMException("Operation is not allowed when the object is closed.", unchecked((int)0x800A0E78));
                return mcn;
            }
        }

        /// <summary>The connection string as SqlClient takes it: without Provider= (and other OLE DB-only keywords).</summary>
        internal static string ToSqlClient(string s)
        {
            List<string> parts = new List<string>();
            foreach (string part in (s ?? "").Split(';'))
            {
                string key = part.Split('=')[0].Trim().ToLowerInvariant();
                if (key.Length == 0 || key == "provider" || key == "auto translate" || key == "use procedure for prepare"
                    || key == "tag with column collation when possible")
                    continue;
                parts.Add(part);
            }
            return string.Join(";", parts.ToArray());
        }

        /// <summary>
        /// Options is ignored, so adAsyncConnect still opens synchronously and returns only once
        /// the connection is open, unlike ADO.
        /// </summary>
        public void Open(string ConnectionString = "", string UserID = "", string Password = "", int Options = -1)
        {
            if (State != 0)
                throw new COMException("Operation is not allowed when the object is open.", unchecked((int)0x800A0E79));
            if (!string.IsNullOrEmpty(ConnectionString)) msConnectionString = ConnectionString;
            SqlConnectionStringBuilder b = new SqlConnectionStringBuilder(ToSqlClient(msConnectionString));
            if (!string.IsNullOrEmpty(UserID)) b.UserID = UserID;
            if (!string.IsNullOrEmpty(Password)) b.Password = Password;
            mcn = new SqlConnection(b.ConnectionString);
            mcn.Open();
        }

        public void Close()
        {
            if (State == 0)
                throw new COMException("Operation is not allowed when the object is closed.", unchecked((int)0x800A0E78));
            mcn.Close();
            mcn.Dispose();
            mcn = null;
            Transaction = null;
        }

        public Recordset Execute(string CommandText, [Optional] ref object RecordsAffected, int Options = -1)
        {
            Command cmd = new Command();
            cmd.ActiveConnection = this;
            cmd.CommandText = CommandText;
            object missing = Type.Missing;
            return cmd.Execute(ref RecordsAffected, ref missing, Options);
        }

        public int BeginTrans()
        {
            Transaction = SqlConnection.BeginTransaction();
            return 1;
        }

        /// <summary>
        /// Without an earlier BeginTrans, Transaction is null and this throws
        /// NullReferenceException, where ADO raises its own COM error. RollbackTrans behaves the
        /// same way.
        /// </summary>
        public void CommitTrans()
        {
            Transaction.Commit();
            Transaction = null;
        }

        public void RollbackTrans()
        {
            Transaction.Rollback();
            Transaction = null;
        }
    }

    public class Command
    {
        private readonly Parameters mParams = new Parameters();

        public object ActiveConnection { get; set; }
        public string CommandText { get; set; } = "";
        /// <summary>
        /// Run takes its timeout from the connection's CommandTimeout, so this value has no effect,
        /// unlike ADO, where the command's own CommandTimeout applies. Prepared and Name are also
        /// only stored.
        /// </summary>
        public int CommandTimeout { get; set; } = 30;
        public CommandTypeEnum CommandType { get; set; } = CommandTypeEnum.adCmdUnknown;
        public bool Prepared { get; set; }
        public string Name { get; set; } = "";
        public int State { get { return 0; } }

        public Parameters Parameters
        {
            get { return mParams; }
        }

        public Parameter CreateParameter([Optional, DefaultParameterValue("")] string Name, [Optional, DefaultParameterValue(DataTypeEnum.adEmpty)] DataTypeEnum Type,
            [Optional, DefaultParameterValue(ParameterDirectionEnum.adParamInput)] ParameterDirectionEnum Direction, [Optional, DefaultParameterValue(0)] int Size,
            [Optional] object Value)
        {
            return new Parameter { Name = Name, Type = Type, Direction = Direction, Size = Size, Value = Value };
        }

        public Recordset Execute([Optional] ref object RecordsAffected, [Optional] ref object Parameters, int Options = -1)
        {
            object[] args = Parameters is Array ? ToObjects((Array)Parameters)
                : (Parameters == null || Parameters is System.Reflection.Missing) ? null : new[] { Parameters };
            // Only adExecuteNoRecords is read from Options, here and through Connection.Execute.
            // Command-type bits such as adCmdStoredProc, which ADO also reads from Options, do not
            // change how CommandText is run; only the CommandType property and the {call ...} form
            // do.
            bool bNoRecords = Options != -1 && (Options & (int)ExecuteOptionEnum.adExecuteNoRecords) != 0;
            List<RowData> sets = Run(args, bNoRecords, out int iAffected);
            RecordsAffected = iAffected;
            if (bNoRecords)
                return null;
            Recordset rs = new Recordset();
            if (sets.Count > 0)
            {
                rs.ActiveConnection = ActiveConnection;
                rs.LockType = LockTypeEnum.adLockReadOnly;
                rs.Open(new ResultSource(sets));
            }
            return rs;
        }

        private static object[] ToObjects(Array a)
        {
            object[] r = new object[a.Length];
            int i = 0;
            foreach (object o in a) r[i++] = o;
            return r;
        }

        /// <summary>Runs the command and buffers every result set that has columns.</summary>
        internal List<RowData> Run(object[] args, bool bNoRecords, out int iAffected)
        {
            Connection cn = ActiveConnection as Connection;
            bool bOwn = false;
            if (cn == null && ActiveConnection is string)
            {
                cn = new Connection { ConnectionString = (string)ActiveConnection };
                cn.Open();
                bOwn = true;
            }
            if (cn == null)
                throw new COMException("The connection cannot be used to perform this operation. It is either closed or invalid in this context.", unchecked((int)0x800A0E7D));
            try
            {
                using (SqlCommand cmd = cn.SqlConnection.CreateCommand())
                {
                    cmd.Transaction = cn.Transaction;
                    cmd.CommandTimeout = cn.CommandTimeout;
                    string text = CommandText;
                    if (CommandType == CommandTypeEnum.adCmdStoredProc)
                        cmd.CommandType = System.Data.CommandType.StoredProcedure;
                    else if (CommandType == CommandTypeEnum.adCmdTable || CommandType == CommandTypeEnum.adCmdTableDirect)
                        text = "SELECT * FROM " + text;
                    else
                    {
                        Match m = Regex.Match(text ?? "", @"^\s*\{\s*(\?\s*=\s*)?call\s+([^\s(}]+)", RegexOptions.IgnoreCase);
                        if (m.Success)
                        {
                            text = m.Groups[2].Value;
                            cmd.CommandType = System.Data.CommandType.StoredProcedure;
                        }
                    }
                    cmd.CommandText = text;
                    List<SqlParameter> sqlParams = new List<SqlParameter>();
                    int iArg = 0;
                    int iQ = 0;
                    foreach (Parameter p in mParams)
                    {
                        SqlParameter sp = p.ToSql(ref iQ);
                        if (args != null && iArg < args.Length && p.Direction != ParameterDirectionEnum.adParamReturnValue)
                            sp.Value = Parameter.ToDb(args[iArg++]);
                        cmd.Parameters.Add(sp);
                        sqlParams.Add(sp);
                    }
                    if (cmd.CommandType == System.Data.CommandType.Text && sqlParams.Count > 0)
                        cmd.CommandText = ReplaceMarkers(text, sqlParams);
                    List<RowData> sets = new List<RowData>();
                    if (bNoRecords)
                        iAffected = cmd.ExecuteNonQuery();
                    else
                    {
                        using (SqlDataReader rdr = cmd.ExecuteReader())
                        {
                            do
                            {
                                if (rdr.FieldCount > 0)
                                    sets.Add(ReadResult(rdr));
                            } while (rdr.NextResult());
                            iAffected = rdr.RecordsAffected;
                        }
                    }
                    int i = 0;
                    foreach (Parameter p in mParams)
                    {
                        SqlParameter sp = sqlParams[i++];
                        if (sp.Direction != ParameterDirection.Input)
                            p.SetFromDb(sp.Value);
                    }
                    return sets;
                }
            }
            finally
            {
                if (bOwn) cn.Close();
            }
        }

        /// <summary>Replaces the ? markers of ADO command text with the parameters' names.</summary>
        private static string ReplaceMarkers(string text, List<SqlParameter> ps)
        {
            int i = 0;
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            bool inQuote = false;
            foreach (char c in text)
            {
                if (c == '\'') inQuote = !inQuote;
                if (c == '?' && !inQuote && i < ps.Count)
                    sb.Append(ps[i++].ParameterName);
                else
                    sb.Append(c);
            }
            return sb.ToString();
        }

        internal static RowData ReadResult(SqlDataReader rdr)
        {
            RowData d = new RowData();
            DataTable schema = null;
            try { schema = rdr.GetSchemaTable(); } catch (Exception) { }
            for (int i = 0; i < rdr.FieldCount; i++)
            {
                DataRow sr = schema != null && i < schema.Rows.Count ? schema.Rows[i] : null;
                string sTypeName = (rdr.GetDataTypeName(i) ?? "").ToLowerInvariant();
                Column c = new Column { Name = rdr.GetName(i) };
                c.Type = MapType(sTypeName, rdr.GetFieldType(i));
                c.DefinedSize = IntOf(sr, "ColumnSize");
                int iPrecision = IntOf(sr, "NumericPrecision"), iScale = IntOf(sr, "NumericScale");
                c.Precision = (byte)(iPrecision > 0 && iPrecision <= 38 ? iPrecision : 0);
                c.NumericScale = (byte)(iScale > 0 && iScale <= 38 ? iScale : 0);
                int attrs = (int)FieldAttributeEnum.adFldUnknownUpdatable;
                if (sr == null || !(sr["AllowDBNull"] is bool) || (bool)sr["AllowDBNull"])
                    attrs |= (int)FieldAttributeEnum.adFldIsNullable | (int)FieldAttributeEnum.adFldMayBeNull;
                if (IsFixed(c.Type)) attrs |= (int)FieldAttributeEnum.adFldFixed;
                if (c.Type == DataTypeEnum.adLongVarChar || c.Type == DataTypeEnum.adLongVarWChar || c.Type == DataTypeEnum.adLongVarBinary)
                    attrs |= (int)FieldAttributeEnum.adFldLong;
                c.Attributes = attrs;
                if (c.DefinedSize <= 0) c.DefinedSize = FixedSize(c.Type);
                d.Columns.Add(c);
            }
            object[] vals = new object[rdr.FieldCount];
            while (rdr.Read())
            {
                rdr.GetValues(vals);
                Row r = d.NewRow(false);
                for (int i = 0; i < vals.Length; i++)
                    r.Values[i] = RowData.Coerce(vals[i], d.Columns[i].Type);
            }
            return d;
        }

        private static int IntOf(DataRow r, string col)
        {
            if (r == null || !r.Table.Columns.Contains(col) || r[col] is DBNull) return 0;
            try { return Convert.ToInt32(r[col]); } catch (Exception) { return 0; }
        }

        internal static bool IsFixed(DataTypeEnum t)
        {
            switch (t)
            {
                case DataTypeEnum.adVarChar: case DataTypeEnum.adVarWChar: case DataTypeEnum.adLongVarChar:
                case DataTypeEnum.adLongVarWChar: case DataTypeEnum.adVarBinary: case DataTypeEnum.adLongVarBinary:
                case DataTypeEnum.adBSTR: case DataTypeEnum.adChapter: case DataTypeEnum.adVariant:
                    return false;
            }
            return true;
        }

        internal static int FixedSize(DataTypeEnum t)
        {
            switch (t)
            {
                case DataTypeEnum.adTinyInt: case DataTypeEnum.adUnsignedTinyInt: return 1;
                case DataTypeEnum.adSmallInt: case DataTypeEnum.adUnsignedSmallInt: case DataTypeEnum.adBoolean: return 2;
                case DataTypeEnum.adInteger: case DataTypeEnum.adUnsignedInt: case DataTypeEnum.adSingle: return 4;
                case DataTypeEnum.adBigInt: case DataTypeEnum.adUnsignedBigInt: case DataTypeEnum.adDouble:
                case DataTypeEnum.adCurrency: case DataTypeEnum.adDate: return 8;
                case DataTypeEnum.adDBTimeStamp: return 16;
                case DataTypeEnum.adDecimal: case DataTypeEnum.adNumeric: return 19;
                case DataTypeEnum.adGUID: return 16;
            }
            return 0;
        }

        internal static DataTypeEnum MapType(string sTypeName, Type t)
        {
            switch (sTypeName)
            {
                case "int": return DataTypeEnum.adInteger;
                case "smallint": return DataTypeEnum.adSmallInt;
                case "tinyint": return DataTypeEnum.adUnsignedTinyInt;
                case "bigint": return DataTypeEnum.adBigInt;
                case "bit": return DataTypeEnum.adBoolean;
                case "money": case "smallmoney": return DataTypeEnum.adCurrency;
                case "decimal": case "numeric": return DataTypeEnum.adNumeric;
                case "float": return DataTypeEnum.adDouble;
                case "real": return DataTypeEnum.adSingle;
                case "datetime": case "smalldatetime": case "datetime2": return DataTypeEnum.adDBTimeStamp;
                case "date": return DataTypeEnum.adDBDate;
                case "time": return DataTypeEnum.adDBTime;
                case "char": return DataTypeEnum.adChar;
                case "varchar": return DataTypeEnum.adVarChar;
                case "text": return DataTypeEnum.adLongVarChar;
                case "nchar": return DataTypeEnum.adWChar;
                case "nvarchar": case "sysname": return DataTypeEnum.adVarWChar;
                case "ntext": case "xml": return DataTypeEnum.adLongVarWChar;
                case "binary": case "timestamp": case "rowversion": return DataTypeEnum.adBinary;
                case "varbinary": return DataTypeEnum.adVarBinary;
                case "image": return DataTypeEnum.adLongVarBinary;
                case "uniqueidentifier": return DataTypeEnum.adGUID;
            }
            if (t == typeof(int)) return DataTypeEnum.adInteger;
            if (t == typeof(short)) return DataTypeEnum.adSmallInt;
            if (t == typeof(byte)) return DataTypeEnum.adUnsignedTinyInt;
            if (t == typeof(long)) return DataTypeEnum.adBigInt;
            if (t == typeof(bool)) return DataTypeEnum.adBoolean;
            if (t == typeof(decimal)) return DataTypeEnum.adNumeric;
            if (t == typeof(double)) return DataTypeEnum.adDouble;
            if (t == typeof(float)) return DataTypeEnum.adSingle;
            if (t == typeof(DateTime)) return DataTypeEnum.adDBTimeStamp;
            if (t == typeof(byte[])) return DataTypeEnum.adVarBinary;
            if (t == typeof(Guid)) return DataTypeEnum.adGUID;
            return DataTypeEnum.adVarWChar;
        }
    }

    /// <summary>Result sets already read, handed to Recordset.Open by Command.Execute.</summary>
    internal class ResultSource
    {
        public List<RowData> Sets;

        public ResultSource(List<RowData> sets)
        {
            Sets = sets;
        }
    }

    public class CommandClass : Command
    {
    }

    public class Parameters : IEnumerable
    {
        private readonly List<Parameter> mList = new List<Parameter>();

        public int Count
        {
            get { return mList.Count; }
        }

        public Parameter this[object Index]
        {
            get
            {
                if (Index is string)
                {
                    string s = ((string)Index).TrimStart('@');
                    foreach (Parameter p in mList)
                        if (string.Equals((p.Name ?? "").TrimStart('@'), s, StringComparison.OrdinalIgnoreCase))
                            return p;
                    throw new COMException("Item cannot be found in the collection corresponding to the requested name or ordinal.", unchecked((int)0x800A0CC1));
                }
                return mList[Convert.ToInt32(Index)];
            }
        }

        public void Append(object Object)
        {
            mList.Add((Parameter)Object);
        }

        public void Delete(object Index)
        {
            mList.Remove(this[Index]);
        }

        /// <summary>
        /// Refresh does nothing in this stub. ADO fills the collection with the parameters the
        /// provider reports for the command, so here every parameter has to be appended by hand.
        /// </summary>
        public void Refresh()
        {
        }

        public IEnumerator GetEnumerator()
        {
            return mList.GetEnumerator();
        }
    }

    public class Parameter
    {
        private object mValue = DBNull.Value;

        public string Name { get; set; } = "";
        public DataTypeEnum Type { get; set; } = DataTypeEnum.adEmpty;
        public ParameterDirectionEnum Direction { get; set; } = ParameterDirectionEnum.adParamInput;
        public int Size { get; set; }
        public byte Precision { get; set; }
        public byte NumericScale { get; set; }
        public int Attributes { get; set; }

        public object Value
        {
            get { return mValue; }
            set { mValue = value is System.Reflection.Missing || value == null ? DBNull.Value : value is Field ? ((Field)value).Value : value; }
        }

        public void AppendChunk(object Val)
        {
            if (Val is byte[] && mValue is byte[])
            {
                byte[] a = (byte[])mValue, b = (byte[])Val, r = new byte[a.Length + b.Length];
                Buffer.BlockCopy(a, 0, r, 0, a.Length);
                Buffer.BlockCopy(b, 0, r, a.Length, b.Length);
                mValue = r;
            }
            else if (mValue is string)
                mValue = (string)mValue + Convert.ToString(Val);
            else
                mValue = Val;
        }

        internal static object ToDb(object v)
        {
            if (v == null || v is System.Reflection.Missing) return DBNull.Value;
            if (v is Field) return ((Field)v).Value;
            return v;
        }

        internal SqlParameter ToSql(ref int iUnnamed)
        {
            string name = string.IsNullOrEmpty(Name) ? "@P" + (++iUnnamed) : (Name.StartsWith("@") ? Name : "@" + Name);
            SqlParameter sp = new SqlParameter();
            sp.ParameterName = name;
            SqlDbType? t = SqlTypeOf(Type);
            if (t.HasValue) sp.SqlDbType = t.Value;
            if (Size > 0) sp.Size = Size;
            if (Precision > 0) sp.Precision = Precision;
            if (NumericScale > 0) sp.Scale = NumericScale;
            switch (Direction)
            {
                case ParameterDirectionEnum.adParamOutput: sp.Direction = ParameterDirection.Output; break;
                case ParameterDirectionEnum.adParamInputOutput: sp.Direction = ParameterDirection.InputOutput; break;
                case ParameterDirectionEnum.adParamReturnValue: sp.Direction = ParameterDirection.ReturnValue; break;
                default: sp.Direction = ParameterDirection.Input; break;
            }
            object v = ToDb(mValue);
            if (!(v is DBNull) && Type != DataTypeEnum.adEmpty && Type != DataTypeEnum.adVariant)
            {
                try { v = RowData.Coerce(v, Type); } catch (Exception) { }
                if (Type == DataTypeEnum.adGUID && v is string) v = new Guid((string)v);
            }
            sp.Value = v;
            return sp;
        }

        internal void SetFromDb(object v)
        {
            mValue = v == null ? DBNull.Value : (Type != DataTypeEnum.adEmpty && !(v is DBNull) ? RowData.Coerce(v, Type) : v);
        }

        internal static SqlDbType? SqlTypeOf(DataTypeEnum t)
        {
            switch (t)
            {
                case DataTypeEnum.adInteger: case DataTypeEnum.adUnsignedSmallInt: return SqlDbType.Int;
                case DataTypeEnum.adSmallInt: return SqlDbType.SmallInt;
                case DataTypeEnum.adTinyInt: case DataTypeEnum.adUnsignedTinyInt: return SqlDbType.TinyInt;
                case DataTypeEnum.adBigInt: case DataTypeEnum.adUnsignedInt: case DataTypeEnum.adUnsignedBigInt: return SqlDbType.BigInt;
                case DataTypeEnum.adBoolean: return SqlDbType.Bit;
                case DataTypeEnum.adCurrency: return SqlDbType.Money;
                case DataTypeEnum.adDecimal: case DataTypeEnum.adNumeric: case DataTypeEnum.adVarNumeric: return SqlDbType.Decimal;
                case DataTypeEnum.adDouble: return SqlDbType.Float;
                case DataTypeEnum.adSingle: return SqlDbType.Real;
                case DataTypeEnum.adDate: case DataTypeEnum.adDBDate: case DataTypeEnum.adDBTime:
                case DataTypeEnum.adDBTimeStamp: case DataTypeEnum.adFileTime: return SqlDbType.DateTime;
                case DataTypeEnum.adChar: return SqlDbType.Char;
                case DataTypeEnum.adVarChar: return SqlDbType.VarChar;
                case DataTypeEnum.adLongVarChar: return SqlDbType.Text;
                case DataTypeEnum.adWChar: return SqlDbType.NChar;
                case DataTypeEnum.adVarWChar: case DataTypeEnum.adBSTR: return SqlDbType.NVarChar;
                case DataTypeEnum.adLongVarWChar: return SqlDbType.NText;
                case DataTypeEnum.adBinary: return SqlDbType.Binary;
                case DataTypeEnum.adVarBinary: return SqlDbType.VarBinary;
                case DataTypeEnum.adLongVarBinary: return SqlDbType.Image;
                case DataTypeEnum.adGUID: return SqlDbType.UniqueIdentifier;
            }
            return null;
        }
    }

    public class ParameterClass : Parameter
    {
    }

    public class ConnectionClass : Connection
    {
    }

    public class StreamClass : Stream
    {
    }
}
