// Stand-in for the ADO 2.x COM library (ADODB): Fields, Field, Properties, Property, Error.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;

namespace ADODB
{
    /// <summary>
    /// One column of a rowset. A chapter column (adChapter) holds the whole child rowset, shared by
    /// all parent rows, and the relation that picks each parent row's chapter out of it: the child
    /// column RelChild equals the parent column RelParent.
    /// </summary>
    internal class Column
    {
        public string Name;
        public DataTypeEnum Type;
        public int DefinedSize;
        public byte Precision;
        public byte NumericScale;
        public int Attributes;
        public bool Optimize;
        public RowData ChildData;
        public string RelParent;
        public string RelChild;

        /// <summary>The same schema, with an empty child rowset for a chapter.</summary>
        public Column Copy()
        {
            Column c = (Column)MemberwiseClone();
            if (ChildData != null)
                c.ChildData = RowData.FromColumns(ChildData.Columns);
            return c;
        }

        /// <summary>
        /// Takes the child rowset of a chapter. Without a shape command to name the relation, a child
        /// column named "Parent" + a parent column's name (ParentXSetID for XSetID) relates the two.
        /// </summary>
        public void SetChild(RowData child, List<Column> parentColumns)
        {
            ChildData = child;
            if (!(child.Props.TryGetValue("Reshape Name", out object sName) && Convert.ToString(sName).Length > 0))
                child.Props["Reshape Name"] = Name;
            RelParent = RelChild = null;
            foreach (Column cc in child.Columns)
                foreach (Column pc in parentColumns)
                    if (pc.Type != DataTypeEnum.adChapter && string.Equals(cc.Name, "Parent" + pc.Name, StringComparison.OrdinalIgnoreCase))
                    {
                        RelParent = pc.Name;
                        RelChild = cc.Name;
                        return;
                    }
        }
    }

    public class Fields : IEnumerable
    {
        private readonly Recordset mrs;

        internal Fields(Recordset rs)
        {
            mrs = rs;
        }

        public int Count
        {
            get { return mrs.Data.Columns.Count; }
        }

        public Field this[object Index]
        {
            get { return new Field(mrs, mrs.Data.ColumnIndex(Index, true)); }
        }

        public void Append(string Name, DataTypeEnum Type, [System.Runtime.InteropServices.Optional, System.Runtime.InteropServices.DefaultParameterValue(0)] int DefinedSize,
            [System.Runtime.InteropServices.Optional, System.Runtime.InteropServices.DefaultParameterValue(FieldAttributeEnum.adFldUnspecified)] FieldAttributeEnum Attrib,
            [System.Runtime.InteropServices.Optional] object FieldValue)
        {
            if (mrs.State != 0 && !(mrs.Data.Rows.Count == 0))
                throw new InvalidOperationException("Operation is not allowed in this context.");
            if (mrs.Data.ColumnIndex(Name, false) >= 0)
                throw new ArgumentException("Field '" + Name + "' already exists.");
            int attrs = Attrib == FieldAttributeEnum.adFldUnspecified ? 0 : (int)Attrib;
            attrs |= (int)FieldAttributeEnum.adFldUpdatable | (int)FieldAttributeEnum.adFldUnknownUpdatable;
            if (Type == DataTypeEnum.adChapter)
                attrs |= (int)FieldAttributeEnum.adFldIsChapter;
            Column c = new Column { Name = Name, Type = Type, DefinedSize = DefinedSize, Attributes = attrs };
            switch (Type)
            {
                case DataTypeEnum.adDecimal:
                case DataTypeEnum.adNumeric: c.Precision = 18; break;
                case DataTypeEnum.adInteger: c.Precision = 10; break;
                case DataTypeEnum.adDouble: c.Precision = 15; break;
            }
            mrs.Data.AddColumn(c);
        }

        public void Delete(object Index)
        {
            mrs.Data.RemoveColumn(mrs.Data.ColumnIndex(Index, true));
        }

        public void Refresh()
        {
        }

        public IEnumerator GetEnumerator()
        {
            for (int i = 0; i < Count; i++)
                yield return new Field(mrs, i);
        }
    }

    public class Field : IConvertible
    {
        private readonly Recordset mrs;
        private readonly int miCol;

        internal Field(Recordset rs, int iCol)
        {
            mrs = rs;
            miCol = iCol;
        }

        private Column Col
        {
            get { return mrs.Data.Columns[miCol]; }
        }

        public string Name
        {
            get { return Col.Name; }
        }

        public object Value
        {
            get { return mrs.GetValue(miCol); }
            set { mrs.SetValue(miCol, value); }
        }

        public object OriginalValue
        {
            get { return mrs.GetOriginalValue(miCol); }
        }

        public object UnderlyingValue
        {
            // This stub returns the original value here, whereas ADO's UnderlyingValue reads the
            // value currently stored in the data source, which can differ from OriginalValue when
            // another user has changed the row.
            get { return mrs.GetOriginalValue(miCol); }
        }

        public DataTypeEnum Type
        {
            get { return Col.Type; }
            set { Col.Type = value; }
        }

        public int DefinedSize
        {
            get { return Col.DefinedSize; }
            set { Col.DefinedSize = value; }
        }

        public int ActualSize
        {
            get
            {
                object v = Value;
                if (v == null || v is DBNull) return 0;
                if (v is string) return ((string)v).Length;
                if (v is byte[]) return ((byte[])v).Length;
                return Col.DefinedSize;
            }
        }

        public byte Precision
        {
            get { return Col.Precision; }
            set { Col.Precision = value; }
        }

        public byte NumericScale
        {
            get { return Col.NumericScale; }
            set { Col.NumericScale = value; }
        }

        public int Attributes
        {
            get { return Col.Attributes; }
            set { Col.Attributes = value; }
        }

        public Properties Properties
        {
            get { return Properties.ForField(Col); }
        }

        public void AppendChunk(object Data)
        {
            // This stub always appends to whatever value the field holds. In ADO, the first
            // AppendChunk call after other field operations overwrites the existing data, and only
            // the calls after that one append.
            object v = Value;
            if (Data is byte[])
            {
                byte[] a = v as byte[] ?? new byte[0], b = (byte[])Data, r = new byte[a.Length + b.Length];
                Buffer.BlockCopy(a, 0, r, 0, a.Length);
                Buffer.BlockCopy(b, 0, r, a.Length, b.Length);
                Value = r;
            }
            else
                Value = (v is string ? (string)v : "") + Convert.ToString(Data);
        }

        public object GetChunk(int Length)
        {
            // This stub always returns the first Length bytes or characters. In ADO, each GetChunk
            // call carries on from where the previous call stopped, so repeated calls walk through
            // a long value.
            object v = Value;
            if (v is byte[])
            {
                byte[] a = (byte[])v;
                byte[] r = new byte[Math.Min(Length, a.Length)];
                Buffer.BlockCopy(a, 0, r, 0, r.Length);
                return r;
            }
            if (v is string)
                return ((string)v).Substring(0, Math.Min(Length, ((string)v).Length));
            return v;
        }

        public override string ToString()
        {
            return Convert.ToString(Value);
        }

        #region IConvertible (a Field converts as its Value, like VB's default property)
        private IConvertible V
        {
            get { return (IConvertible)Value; }
        }

        TypeCode IConvertible.GetTypeCode() { return Value is IConvertible ? V.GetTypeCode() : TypeCode.Object; }
        bool IConvertible.ToBoolean(IFormatProvider p) { return V.ToBoolean(p); }
        byte IConvertible.ToByte(IFormatProvider p) { return V.ToByte(p); }
        char IConvertible.ToChar(IFormatProvider p) { return V.ToChar(p); }
        DateTime IConvertible.ToDateTime(IFormatProvider p) { return V.ToDateTime(p); }
        decimal IConvertible.ToDecimal(IFormatProvider p) { return V.ToDecimal(p); }
        double IConvertible.ToDouble(IFormatProvider p) { return V.ToDouble(p); }
        short IConvertible.ToInt16(IFormatProvider p) { return V.ToInt16(p); }
        int IConvertible.ToInt32(IFormatProvider p) { return V.ToInt32(p); }
        long IConvertible.ToInt64(IFormatProvider p) { return V.ToInt64(p); }
        sbyte IConvertible.ToSByte(IFormatProvider p) { return V.ToSByte(p); }
        float IConvertible.ToSingle(IFormatProvider p) { return V.ToSingle(p); }
        string IConvertible.ToString(IFormatProvider p) { return V.ToString(p); }
        object IConvertible.ToType(Type t, IFormatProvider p) { return V.ToType(t, p); }
        ushort IConvertible.ToUInt16(IFormatProvider p) { return V.ToUInt16(p); }
        uint IConvertible.ToUInt32(IFormatProvider p) { return V.ToUInt32(p); }
        ulong IConvertible.ToUInt64(IFormatProvider p) { return V.ToUInt64(p); }
        #endregion
    }

    public class Property
    {
        private readonly Properties mOwner;

        internal Property(Properties owner, string name)
        {
            mOwner = owner;
            Name = name;
        }

        public string Name { get; private set; }

        public object Value
        {
            get { return mOwner.Get(Name); }
            set { mOwner.Set(Name, value); }
        }

        public DataTypeEnum Type
        {
            // This stub gives adVariant for every property, while ADO reports the property's
            // actual data type.
            get { return DataTypeEnum.adVariant; }
        }

        public int Attributes
        {
            // This stub always reads 0 and ignores assignments. In ADO, the value carries
            // PropertyAttributesEnum flags such as adPropRead and adPropWrite.
            get { return 0; }
            set { }
        }
    }

    /// <summary>Dynamic properties of a recordset ("Reshape Name", ...) or of a field ("Optimize").</summary>
    public class Properties : IEnumerable
    {
        private readonly Dictionary<string, object> mValues;
        private readonly Column mCol;

        internal Properties(Dictionary<string, object> values)
        {
            mValues = values;
        }

        private Properties(Column col)
        {
            mCol = col;
        }

        internal static Properties ForField(Column col)
        {
            return new Properties(col);
        }

        private IEnumerable<string> Names
        {
            // A field exposes only "Optimize" in this stub, and Get and Set ignore the name for
            // fields. ADO fields can carry further provider-defined dynamic properties.
            get { return mCol != null ? new[] { "Optimize" } : (IEnumerable<string>)mValues.Keys; }
        }

        public int Count
        {
            get { return new List<string>(Names).Count; }
        }

        public Property this[object Index]
        {
            get
            {
                List<string> names = new List<string>(Names);
                if (!(Index is string))
                    return new Property(this, names[Convert.ToInt32(Index)]);
                foreach (string n in names)
                    if (string.Equals(n, (string)Index, StringComparison.OrdinalIgnoreCase))
                        return new Property(this, n);
                throw new System.Runtime.InteropServices.COMException(
                    "Item cannot be found in the collection corresponding to the requested name or ordinal.",
                    unchecked((int)0x800A0CC1));
            }
        }

        internal object Get(string name)
        {
            if (mCol != null) return mCol.Optimize;
            return mValues[name];
        }

        internal void Set(string name, object value)
        {
            if (mCol != null)
                mCol.Optimize = Convert.ToBoolean(value, CultureInfo.InvariantCulture);
            else
                mValues[name] = value;
        }

        /// <summary>
        /// This stub does nothing here, while ADO refreshes the collection with the dynamic
        /// properties the provider exposes.
        /// </summary>
        public void Refresh()
        {
        }

        public IEnumerator GetEnumerator()
        {
            foreach (string n in new List<string>(Names))
                yield return new Property(this, n);
        }
    }

    public class Error
    {
        /// <summary>
        /// All Error properties have public setters in this stub; ADO's Error properties are
        /// read-only.
        /// </summary>
        public int Number { get; set; }
        public string Description { get; set; }
        public string Source { get; set; }
        public string SQLState { get; set; }
        public int NativeError { get; set; }
    }

    public class Errors : IEnumerable
    {
        internal readonly List<Error> mList = new List<Error>();

        public int Count
        {
            get { return mList.Count; }
        }

        public Error this[object Index]
        {
            get { return mList[Convert.ToInt32(Index)]; }
        }

        public void Clear()
        {
            mList.Clear();
        }

        public IEnumerator GetEnumerator()
        {
            return mList.GetEnumerator();
        }
    }
}
