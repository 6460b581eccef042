// Stand-in for the ADO 2.x COM library (ADODB): the in-memory rowset that a recordset and its
// clones share, and the conversion of values to a field's type.
using System;
using System.Collections.Generic;
using System.Globalization;

namespace ADODB
{
    internal enum RowState
    {
        Unchanged, New, Modified, Deleted
    }

    internal class Row
    {
        public int Id;
        public object[] Values;
        public object[] Original;
        public RowState State;
    }

    /// <summary>Columns and rows shared by a recordset and its clones.</summary>
    internal class RowData
    {
        public List<Column> Columns = new List<Column>();
        public List<Row> Rows = new List<Row>();
        public int NextId = 1;
        public int Version;
        public bool Updatable = true;
        public Dictionary<string, object> Props = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public RowData()
        {
            Props["Reshape Name"] = "";
        }

        public int ColumnIndex(object index, bool bThrow)
        {
            if (index is Field)
                index = ((Field)index).Name;
            if (index is string)
            {
                string s = (string)index;
                for (int i = 0; i < Columns.Count; i++)
                    if (string.Equals(Columns[i].Name, s, StringComparison.OrdinalIgnoreCase))
                        return i;
            }
            else if (index != null && !(index is System.Reflection.Missing))
            {
                int i = Convert.ToInt32(index, CultureInfo.InvariantCulture);
                if (i >= 0 && i < Columns.Count)
                    return i;
            }
            if (!bThrow)
                return -1;
            throw new System.Runtime.InteropServices.COMException(
                "Item cannot be found in the collection corresponding to the requested name or ordinal.",
                unchecked((int)0x800A0CC1));
        }

        public void AddColumn(Column c)
        {
            Columns.Add(c);
            foreach (Row r in Rows)
            {
                Array.Resize(ref r.Values, Columns.Count);
                r.Values[Columns.Count - 1] = DBNull.Value;
                if (r.Original != null)
                {
                    Array.Resize(ref r.Original, Columns.Count);
                    r.Original[Columns.Count - 1] = DBNull.Value;
                }
            }
        }

        public void RemoveColumn(int i)
        {
            Columns.RemoveAt(i);
            foreach (Row r in Rows)
            {
                List<object> l = new List<object>(r.Values);
                l.RemoveAt(i);
                r.Values = l.ToArray();
                r.Original = null;
            }
        }

        public Row NewRow(bool bNew)
        {
            Row r = new Row { Id = NextId++, Values = new object[Columns.Count], State = bNew ? RowState.New : RowState.Unchanged };
            for (int i = 0; i < r.Values.Length; i++)
                r.Values[i] = DBNull.Value;
            Rows.Add(r);
            Version++;
            return r;
        }

        /// <summary>A new, empty rowset with the same schema (for chapters and fabricated copies).</summary>
        public static RowData FromColumns(List<Column> cols)
        {
            RowData d = new RowData();
            if (cols != null)
                d.Columns = cols.ConvertAll(x => x.Copy());
            return d;
        }

        /// <summary>Converts a value to the CLR type that ADO hands back for a field of this type.</summary>
        public static object Coerce(object value, DataTypeEnum type)
        {
            if (value is Field)
                value = ((Field)value).Value;
            if (value == null || value is DBNull || value is System.Reflection.Missing)
                return DBNull.Value;
            IFormatProvider ci = CultureInfo.CurrentCulture;
            // A value that cannot be converted raises a .NET Convert, Parse or cast exception
            // here, not the COM error that ADO gives.
            switch (type)
            {
                case DataTypeEnum.adTinyInt: return Convert.ToSByte(value, ci);
                case DataTypeEnum.adUnsignedTinyInt: return Convert.ToByte(value, ci);
                case DataTypeEnum.adSmallInt: return Convert.ToInt16(value, ci);
                case DataTypeEnum.adUnsignedSmallInt: return Convert.ToUInt16(value, ci);
                case DataTypeEnum.adInteger: return Convert.ToInt32(value, ci);
                case DataTypeEnum.adUnsignedInt: return Convert.ToUInt32(value, ci);
                case DataTypeEnum.adBigInt: return Convert.ToInt64(value, ci);
                case DataTypeEnum.adUnsignedBigInt: return Convert.ToUInt64(value, ci);
                case DataTypeEnum.adSingle: return Convert.ToSingle(value, ci);
                case DataTypeEnum.adDouble: return Convert.ToDouble(value, ci);
                // Currency keeps every decimal place here, while ADO's currency type holds four,
                // so 1.23456 would come back from ADO as 1.2346.
                case DataTypeEnum.adCurrency:
                case DataTypeEnum.adDecimal:
                case DataTypeEnum.adNumeric:
                case DataTypeEnum.adVarNumeric: return Convert.ToDecimal(value, ci);
                case DataTypeEnum.adBoolean:
                    if (value is string)
                    {
                        string s = ((string)value).Trim();
                        double d;
                        if (double.TryParse(s, NumberStyles.Any, ci, out d)) return d != 0;
                        return bool.Parse(s);
                    }
                    return Convert.ToBoolean(value, ci);
                case DataTypeEnum.adDate:
                case DataTypeEnum.adDBDate:
                case DataTypeEnum.adDBTime:
                case DataTypeEnum.adDBTimeStamp:
                case DataTypeEnum.adFileTime:
                    if (value is double) return DateTime.FromOADate((double)value);
                    return Convert.ToDateTime(value, ci);
                case DataTypeEnum.adChar:
                case DataTypeEnum.adVarChar:
                case DataTypeEnum.adLongVarChar:
                case DataTypeEnum.adWChar:
                case DataTypeEnum.adVarWChar:
                case DataTypeEnum.adLongVarWChar:
                case DataTypeEnum.adBSTR:
                    if (value is bool) return (bool)value ? "True" : "False";
                    return Convert.ToString(value, ci);
                case DataTypeEnum.adGUID:
                    if (value is Guid) return ((Guid)value).ToString("B").ToUpperInvariant();
                    return Convert.ToString(value, ci);
                case DataTypeEnum.adBinary:
                case DataTypeEnum.adVarBinary:
                case DataTypeEnum.adLongVarBinary:
                    if (value is string) return System.Text.Encoding.Unicode.GetBytes((string)value);
                    return (byte[])value;
                default:
                    return value;
            }
        }
    }
}
