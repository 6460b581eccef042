// Stand-in for the ADO 2.x COM library (ADODB): Recordset.Save / Open of a saved recordset.
// adPersistXML writes ADO's rowset XML (s:Schema, rs:data, z:row, single-quoted attributes);
// adPersistADTG writes a binary form of this stand-in's own (schema, rows and chapters).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Xml;

namespace ADODB
{
    internal static class Persist
    {
        private const string NS_S = "uuid:BDC6E3F0-6DA3-11d1-A2A3-00AA00C14882";
        private const string NS_DT = "uuid:C2F41010-65B3-11d1-A29F-00AA00C14882";
        private const string NS_RS = "urn:schemas-microsoft-com:rowset";
        private const string NS_Z = "#RowsetSchema";
        private static readonly byte[] MAGIC = Encoding.ASCII.GetBytes("ADODBRS1");

        public static RowData Load(byte[] bytes, out LockTypeEnum eLock)
        {
            if (bytes.Length >= MAGIC.Length && Encoding.ASCII.GetString(bytes, 0, MAGIC.Length) == "ADODBRS1")
            {
                using (BinaryReader br = new BinaryReader(new MemoryStream(bytes, MAGIC.Length, bytes.Length - MAGIC.Length), Encoding.UTF8))
                {
                    eLock = (LockTypeEnum)br.ReadInt32();
                    return ReadData(br);
                }
            }
            // Any input without the marker goes to the XML parser. An ADTG stream saved by ADO
            // itself is therefore not read as ADTG here but fails as XML, whereas ADO loads it.
            return LoadXml(bytes, out eLock);
        }

        #region Binary
        public static byte[] SaveBinary(RowData data, List<Row> rows, LockTypeEnum eLock)
        {
            MemoryStream ms = new MemoryStream();
            using (BinaryWriter bw = new BinaryWriter(ms, Encoding.UTF8))
            {
                // ADO cannot open the bytes written here as an ADTG stream.
                bw.Write(MAGIC);
                bw.Write((int)eLock);
                WriteData(bw, data, rows);
            }
            return ms.ToArray();
        }

        private static void WriteData(BinaryWriter bw, RowData data, List<Row> rows)
        {
            bw.Write(data.Props.Count);
            foreach (KeyValuePair<string, object> kv in data.Props)
            {
                bw.Write(kv.Key);
                bw.Write(Convert.ToString(kv.Value, CultureInfo.InvariantCulture) ?? "");
            }
            bw.Write(data.Updatable);
            WriteColumns(bw, data.Columns);
            bw.Write(rows.Count);
            foreach (Row r in rows)
                for (int i = 0; i < data.Columns.Count; i++)
                    WriteValue(bw, data.Columns[i].Type == DataTypeEnum.adChapter ? DBNull.Value : r.Values[i]);
        }

        private static RowData ReadData(BinaryReader br)
        {
            RowData d = new RowData();
            int n = br.ReadInt32();
            for (int i = 0; i < n; i++)
            {
                string k = br.ReadString();
                d.Props[k] = br.ReadString();
            }
            d.Updatable = br.ReadBoolean();
            d.Columns = ReadColumns(br);
            int rows = br.ReadInt32();
            for (int r = 0; r < rows; r++)
            {
                Row row = d.NewRow(false);
                for (int i = 0; i < d.Columns.Count; i++)
                    row.Values[i] = ReadValue(br);
            }
            return d;
        }

        private static void WriteColumns(BinaryWriter bw, List<Column> cols)
        {
            bw.Write(cols.Count);
            foreach (Column c in cols)
            {
                bw.Write(c.Name);
                bw.Write((int)c.Type);
                bw.Write(c.DefinedSize);
                bw.Write(c.Precision);
                bw.Write(c.NumericScale);
                bw.Write(c.Attributes);
                bw.Write(c.Optimize);
                bw.Write(c.ChildData != null);
                if (c.ChildData != null)
                {
                    WriteData(bw, c.ChildData, c.ChildData.Rows.FindAll(r => r.State != RowState.Deleted));
                    bw.Write(c.RelParent ?? "");
                    bw.Write(c.RelChild ?? "");
                }
            }
        }

        private static List<Column> ReadColumns(BinaryReader br)
        {
            int n = br.ReadInt32();
            List<Column> cols = new List<Column>();
            for (int i = 0; i < n; i++)
            {
                Column c = new Column();
                c.Name = br.ReadString();
                c.Type = (DataTypeEnum)br.ReadInt32();
                c.DefinedSize = br.ReadInt32();
                c.Precision = br.ReadByte();
                c.NumericScale = br.ReadByte();
                c.Attributes = br.ReadInt32();
                c.Optimize = br.ReadBoolean();
                if (br.ReadBoolean())
                {
                    c.ChildData = ReadData(br);
                    c.RelParent = br.ReadString();
                    c.RelChild = br.ReadString();
                    if (c.RelParent.Length == 0) c.RelParent = c.RelChild = null;
                }
                cols.Add(c);
            }
            return cols;
        }

        private static void WriteValue(BinaryWriter bw, object v)
        {
            if (v == null || v is DBNull) { bw.Write((byte)0); return; }
            if (v is string) { bw.Write((byte)1); bw.Write((string)v); return; }
            if (v is int) { bw.Write((byte)2); bw.Write((int)v); return; }
            if (v is short) { bw.Write((byte)3); bw.Write((short)v); return; }
            if (v is byte) { bw.Write((byte)4); bw.Write((byte)v); return; }
            if (v is sbyte) { bw.Write((byte)5); bw.Write((sbyte)v); return; }
            if (v is long) { bw.Write((byte)6); bw.Write((long)v); return; }
            if (v is double) { bw.Write((byte)7); bw.Write((double)v); return; }
            if (v is float) { bw.Write((byte)8); bw.Write((float)v); return; }
            if (v is decimal) { bw.Write((byte)9); bw.Write((decimal)v); return; }
            if (v is bool) { bw.Write((byte)10); bw.Write((bool)v); return; }
            if (v is DateTime) { bw.Write((byte)11); bw.Write(((DateTime)v).ToBinary()); return; }
            if (v is byte[]) { bw.Write((byte)12); bw.Write(((byte[])v).Length); bw.Write((byte[])v); return; }
            if (v is ushort) { bw.Write((byte)14); bw.Write((ushort)v); return; }
            if (v is uint) { bw.Write((byte)15); bw.Write((uint)v); return; }
            if (v is ulong) { bw.Write((byte)16); bw.Write((ulong)v); return; }
            bw.Write((byte)1);
            bw.Write(Convert.ToString(v, CultureInfo.InvariantCulture));
        }

        private static object ReadValue(BinaryReader br)
        {
            byte tag = br.ReadByte();
            switch (tag)
            {
                case 0: return DBNull.Value;
                case 1: return br.ReadString();
                case 2: return br.ReadInt32();
                case 3: return br.ReadInt16();
                case 4: return br.ReadByte();
                case 5: return br.ReadSByte();
                case 6: return br.ReadInt64();
                case 7: return br.ReadDouble();
                case 8: return br.ReadSingle();
                case 9: return br.ReadDecimal();
                case 10: return br.ReadBoolean();
                case 11: return DateTime.FromBinary(br.ReadInt64());
                case 12: return br.ReadBytes(br.ReadInt32());
                case 14: return br.ReadUInt16();
                case 15: return br.ReadUInt32();
                case 16: return br.ReadUInt64();
            }
            throw new InvalidDataException("Recordset cannot be created. Source XML is incomplete or invalid.");
        }
        #endregion

        #region XML
        private static string XmlType(Column c, out string dbtype)
        {
            dbtype = null;
            switch (c.Type)
            {
                case DataTypeEnum.adInteger: return "int";
                case DataTypeEnum.adSmallInt: return "i2";
                case DataTypeEnum.adTinyInt: return "i1";
                case DataTypeEnum.adUnsignedTinyInt: return "ui1";
                case DataTypeEnum.adUnsignedSmallInt: return "ui2";
                case DataTypeEnum.adUnsignedInt: return "ui4";
                case DataTypeEnum.adUnsignedBigInt: return "ui8";
                case DataTypeEnum.adBigInt: return "i8";
                case DataTypeEnum.adSingle: return "r4";
                case DataTypeEnum.adDouble: return "float";
                case DataTypeEnum.adCurrency: dbtype = "currency"; return "number";
                case DataTypeEnum.adNumeric: case DataTypeEnum.adVarNumeric: dbtype = "numeric"; return "number";
                case DataTypeEnum.adDecimal: dbtype = "decimal"; return "number";
                case DataTypeEnum.adBoolean: return "boolean";
                case DataTypeEnum.adDBTimeStamp: dbtype = "timestamp"; return "dateTime";
                case DataTypeEnum.adDate: dbtype = "variantdate"; return "dateTime";
                case DataTypeEnum.adFileTime: dbtype = "filetime"; return "dateTime";
                case DataTypeEnum.adDBDate: return "date";
                case DataTypeEnum.adDBTime: return "time";
                case DataTypeEnum.adChar: case DataTypeEnum.adVarChar: case DataTypeEnum.adLongVarChar: dbtype = "str"; return "string";
                case DataTypeEnum.adWChar: case DataTypeEnum.adVarWChar: case DataTypeEnum.adLongVarWChar: case DataTypeEnum.adBSTR: return "string";
                case DataTypeEnum.adBinary: case DataTypeEnum.adVarBinary: case DataTypeEnum.adLongVarBinary: return "bin.hex";
                case DataTypeEnum.adGUID: return "uuid";
            }
            return null;
        }

        private static DataTypeEnum AdoType(string type, string dbtype, bool fixedLen, bool isLong)
        {
            switch (type ?? "")
            {
                case "int": case "i4": return DataTypeEnum.adInteger;
                case "i2": return DataTypeEnum.adSmallInt;
                case "i1": return DataTypeEnum.adTinyInt;
                case "ui1": return DataTypeEnum.adUnsignedTinyInt;
                case "ui2": return DataTypeEnum.adUnsignedSmallInt;
                case "ui4": return DataTypeEnum.adUnsignedInt;
                case "ui8": return DataTypeEnum.adUnsignedBigInt;
                case "i8": return DataTypeEnum.adBigInt;
                case "r4": return DataTypeEnum.adSingle;
                case "float": case "r8": return DataTypeEnum.adDouble;
                case "number":
                    if (dbtype == "currency") return DataTypeEnum.adCurrency;
                    if (dbtype == "decimal") return DataTypeEnum.adDecimal;
                    if (dbtype == "varnumeric") return DataTypeEnum.adVarNumeric;
                    return DataTypeEnum.adNumeric;
                case "boolean": return DataTypeEnum.adBoolean;
                case "dateTime": case "dateTime.tz":
                    if (dbtype == "timestamp") return DataTypeEnum.adDBTimeStamp;
                    if (dbtype == "filetime") return DataTypeEnum.adFileTime;
                    return DataTypeEnum.adDate;
                case "date": return DataTypeEnum.adDBDate;
                case "time": case "time.tz": return DataTypeEnum.adDBTime;
                case "string":
                    if (dbtype == "str")
                        return isLong ? DataTypeEnum.adLongVarChar : fixedLen ? DataTypeEnum.adChar : DataTypeEnum.adVarChar;
                    return isLong ? DataTypeEnum.adLongVarWChar : fixedLen ? DataTypeEnum.adWChar : DataTypeEnum.adVarWChar;
                case "bin.hex": case "bin.base64":
                    return isLong ? DataTypeEnum.adLongVarBinary : fixedLen ? DataTypeEnum.adBinary : DataTypeEnum.adVarBinary;
                case "uuid": return DataTypeEnum.adGUID;
            }
            return DataTypeEnum.adVariant;
        }

        private static string XmlValue(object v, Column c)
        {
            if (v is bool) return (bool)v ? "True" : "False";
            if (v is DateTime)
            {
                DateTime d = (DateTime)v;
                if (c.Type == DataTypeEnum.adDBDate) return d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                if (c.Type == DataTypeEnum.adDBTime) return d.ToString("HH:mm:ss", CultureInfo.InvariantCulture);
                return d.ToString(d.Millisecond != 0 ? "yyyy-MM-ddTHH:mm:ss.fff" : "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
            }
            if (v is byte[])
            {
                StringBuilder sb = new StringBuilder();
                foreach (byte b in (byte[])v) sb.Append(b.ToString("x2"));
                return sb.ToString();
            }
            if (v is double) return ((double)v).ToString("R", CultureInfo.InvariantCulture);
            if (v is float) return ((float)v).ToString("R", CultureInfo.InvariantCulture);
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        private static object ParseXmlValue(string s, Column c)
        {
            switch (c.Type)
            {
                case DataTypeEnum.adBinary: case DataTypeEnum.adVarBinary: case DataTypeEnum.adLongVarBinary:
                    byte[] b = new byte[s.Length / 2];
                    for (int i = 0; i < b.Length; i++) b[i] = byte.Parse(s.Substring(i * 2, 2), NumberStyles.HexNumber);
                    return b;
                case DataTypeEnum.adDate: case DataTypeEnum.adDBDate: case DataTypeEnum.adDBTime:
                case DataTypeEnum.adDBTimeStamp: case DataTypeEnum.adFileTime:
                    return DateTime.Parse(s, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces);
                case DataTypeEnum.adBoolean:
                    return s == "1" || string.Equals(s, "true", StringComparison.OrdinalIgnoreCase) || s == "-1";
                case DataTypeEnum.adVariant: case DataTypeEnum.adChapter:
                    return s;
            }
            string t = XmlType(c, out string _);
            if (t == "string" || t == "uuid") return s;
            if (c.Type == DataTypeEnum.adDouble || c.Type == DataTypeEnum.adSingle)
                return RowData.Coerce(double.Parse(s, NumberStyles.Float, CultureInfo.InvariantCulture), c.Type);
            return RowData.Coerce(decimal.Parse(s, NumberStyles.Float, CultureInfo.InvariantCulture), c.Type);
        }

        public static byte[] SaveXml(RowData data, List<Row> rows)
        {
            MemoryStream ms = new MemoryStream();
            XmlTextWriter w = new XmlTextWriter(ms, new UTF8Encoding(false));
            w.QuoteChar = '\'';
            w.Formatting = Formatting.Indented;
            w.Indentation = 1;
            w.IndentChar = '\t';
            w.WriteStartElement("xml");
            w.WriteAttributeString("xmlns", "s", null, NS_S);
            w.WriteAttributeString("xmlns", "dt", null, NS_DT);
            w.WriteAttributeString("xmlns", "rs", null, NS_RS);
            w.WriteAttributeString("xmlns", "z", null, NS_Z);
            w.WriteStartElement("s", "Schema", NS_S);
            w.WriteAttributeString("id", "RowsetSchema");
            WriteElementType(w, "row", data.Columns, data.Updatable);
            w.WriteEndElement();
            w.WriteStartElement("rs", "data", NS_RS);
            // Each row passed is written as a plain z:row, whatever its pending state. ADO writes
            // pending batch changes inside rs:insert, rs:update and rs:delete elements so that
            // they survive a reload.
            WriteRows(w, null, data.Columns, rows);
            w.WriteEndElement();
            w.WriteEndElement();
            w.Flush();
            return ms.ToArray();
        }

        /// <summary>The XML names of the columns: the name itself, or cN when it is not a valid XML name.</summary>
        private static List<string> XmlNames(List<Column> cols)
        {
            List<string> names = new List<string>();
            for (int i = 0; i < cols.Count; i++)
            {
                string xmlName = XmlConvert.EncodeLocalName(cols[i].Name);
                if (xmlName != cols[i].Name || names.Contains(xmlName)) xmlName = "c" + i;
                names.Add(xmlName);
            }
            return names;
        }

        private static void WriteElementType(XmlTextWriter w, string name, List<Column> cols, bool bUpdatable)
        {
            w.WriteStartElement("s", "ElementType", NS_S);
            w.WriteAttributeString("name", name);
            w.WriteAttributeString("content", "eltOnly");
            if (bUpdatable)
                w.WriteAttributeString("rs", "updatable", NS_RS, "true");
            List<string> attrNames = XmlNames(cols);
            for (int i = 0; i < cols.Count; i++)
            {
                Column c = cols[i];
                string xmlName = attrNames[i];
                if (c.Type == DataTypeEnum.adChapter)
                {
                    // A chapter is a nested element type; its rows are nested in the parent row.
                    WriteElementType(w, xmlName, c.ChildData != null ? c.ChildData.Columns : new List<Column>(), true);
                    continue;
                }
                w.WriteStartElement("s", "AttributeType", NS_S);
                w.WriteAttributeString("name", xmlName);
                if (xmlName != c.Name) w.WriteAttributeString("rs", "name", NS_RS, c.Name);
                w.WriteAttributeString("rs", "number", NS_RS, (i + 1).ToString(CultureInfo.InvariantCulture));
                if ((c.Attributes & ((int)FieldAttributeEnum.adFldIsNullable)) != 0)
                    w.WriteAttributeString("rs", "nullable", NS_RS, "true");
                if ((c.Attributes & (int)FieldAttributeEnum.adFldKeyColumn) != 0)
                    w.WriteAttributeString("rs", "keycolumn", NS_RS, "true");
                if ((c.Attributes & (int)FieldAttributeEnum.adFldUnknownUpdatable) != 0 && (c.Attributes & (int)FieldAttributeEnum.adFldUpdatable) == 0)
                    w.WriteAttributeString("rs", "writeunknown", NS_RS, "true");
                if ((c.Attributes & (int)FieldAttributeEnum.adFldUpdatable) != 0)
                    w.WriteAttributeString("rs", "write", NS_RS, "true");
                w.WriteStartElement("s", "datatype", NS_S);
                string t = XmlType(c, out string dbtype);
                if (t != null) w.WriteAttributeString("dt", "type", NS_DT, t);
                if (dbtype != null) w.WriteAttributeString("rs", "dbtype", NS_RS, dbtype);
                int size = c.DefinedSize > 0 ? c.DefinedSize : Command.FixedSize(c.Type);
                w.WriteAttributeString("dt", "maxLength", NS_DT, size.ToString(CultureInfo.InvariantCulture));
                if (c.Precision > 0) w.WriteAttributeString("rs", "precision", NS_RS, c.Precision.ToString(CultureInfo.InvariantCulture));
                if (c.NumericScale > 0) w.WriteAttributeString("rs", "scale", NS_RS, c.NumericScale.ToString(CultureInfo.InvariantCulture));
                if ((c.Attributes & (int)FieldAttributeEnum.adFldFixed) != 0 || Command.IsFixed(c.Type) && c.Type != DataTypeEnum.adChar && c.Type != DataTypeEnum.adWChar && c.Type != DataTypeEnum.adBinary)
                    w.WriteAttributeString("rs", "fixedlength", NS_RS, "true");
                if ((c.Attributes & (int)FieldAttributeEnum.adFldLong) != 0)
                    w.WriteAttributeString("rs", "long", NS_RS, "true");
                if ((c.Attributes & ((int)FieldAttributeEnum.adFldIsNullable | (int)FieldAttributeEnum.adFldMayBeNull)) == 0)
                    w.WriteAttributeString("rs", "maybenull", NS_RS, "false");
                w.WriteEndElement();
                w.WriteEndElement();
            }
            w.WriteStartElement("s", "extends", NS_S);
            w.WriteAttributeString("type", "rs:rowbase");
            w.WriteEndElement();
            w.WriteEndElement();
        }

        /// <summary>Writes rows; a chapter's child rows are nested in their parent row (with no
        /// relation, the whole child rowset is nested in the first parent row).</summary>
        private static void WriteRows(XmlTextWriter w, string elementName, List<Column> cols, List<Row> rows)
        {
            List<string> attrNames = XmlNames(cols);
            bool bFirst = true;
            foreach (Row r in rows)
            {
                if (elementName == null)
                    w.WriteStartElement("z", "row", NS_Z);
                else
                    w.WriteStartElement(elementName);
                for (int i = 0; i < cols.Count; i++)
                {
                    object v = r.Values[i];
                    if (v == null || v is DBNull || cols[i].Type == DataTypeEnum.adChapter) continue;
                    w.WriteAttributeString(attrNames[i], XmlValue(v, cols[i]));
                }
                for (int i = 0; i < cols.Count; i++)
                {
                    Column c = cols[i];
                    if (c.Type != DataTypeEnum.adChapter || c.ChildData == null) continue;
                    List<Row> kids;
                    if (c.RelParent == null)
                        kids = bFirst ? c.ChildData.Rows.FindAll(x => x.State != RowState.Deleted) : new List<Row>();
                    else
                    {
                        Criteria crit = Criteria.Chapter(c.ChildData.ColumnIndex(c.RelChild, true), r.Values[cols.FindIndex(x => string.Equals(x.Name, c.RelParent, StringComparison.OrdinalIgnoreCase))]);
                        kids = c.ChildData.Rows.FindAll(x => x.State != RowState.Deleted && crit.Match(x));
                    }
                    WriteRows(w, attrNames[i], c.ChildData.Columns, kids);
                }
                w.WriteEndElement();
                bFirst = false;
            }
        }

        private static RowData LoadXml(byte[] bytes, out LockTypeEnum eLock)
        {
            XmlDocument doc = new XmlDocument();
            using (MemoryStream ms = new MemoryStream(bytes))
                doc.Load(ms);
            XmlNamespaceManager nm = new XmlNamespaceManager(doc.NameTable);
            nm.AddNamespace("s", NS_S);
            nm.AddNamespace("dt", NS_DT);
            nm.AddNamespace("rs", NS_RS);
            nm.AddNamespace("z", NS_Z);
            XmlElement et = (XmlElement)doc.SelectSingleNode("//s:Schema/s:ElementType", nm);
            if (et == null)
                throw new System.Runtime.InteropServices.COMException("Recordset cannot be created. Source XML is incomplete or invalid.", unchecked((int)0x80004005));
            RowData d = new RowData();
            d.Updatable = et.GetAttribute("updatable", NS_RS) == "true";
            eLock = d.Updatable ? LockTypeEnum.adLockBatchOptimistic : LockTypeEnum.adLockReadOnly;
            List<string> xmlNames = new List<string>();
            d.Columns = ReadElementType(et, nm, xmlNames);
            // Only direct z:row elements and those under rs:insert are read. Rows inside the
            // rs:update and rs:delete sections that ADO writes for pending changes are skipped, so
            // those rows are missing after the load instead of coming back as pending changes.
            foreach (XmlNode n in doc.SelectNodes("//rs:data/z:row | //rs:data/rs:insert/z:row", nm))
                ReadRow((XmlElement)n, d, xmlNames, n.ParentNode.LocalName == "insert");
            return d;
        }

        private static List<Column> ReadElementType(XmlElement et, XmlNamespaceManager nm, List<string> xmlNames)
        {
            List<Column> cols = new List<Column>();
            foreach (XmlNode n in et.ChildNodes)
            {
                XmlElement at = n as XmlElement;
                if (at == null || at.NamespaceURI != NS_S) continue;
                if (at.LocalName == "ElementType")
                {
                    Column ch = new Column { Name = at.GetAttribute("name"), Type = DataTypeEnum.adChapter, DefinedSize = 4 };
                    ch.Attributes = (int)FieldAttributeEnum.adFldIsChapter | (int)FieldAttributeEnum.adFldUpdatable;
                    RowData cd = new RowData();
                    cd.Updatable = at.GetAttribute("updatable", NS_RS) == "true";
                    cd.Columns = ReadElementType(at, nm, new List<string>());
                    ch.ChildData = cd;
                    cols.Add(ch);
                    xmlNames.Add(ch.Name);
                    continue;
                }
                if (at.LocalName != "AttributeType") continue;
                XmlElement dtEl = (XmlElement)at.SelectSingleNode("s:datatype", nm) ?? at;
                Column c = new Column();
                c.Name = at.HasAttribute("name", NS_RS) ? at.GetAttribute("name", NS_RS) : at.GetAttribute("name");
                bool fixedLen = dtEl.GetAttribute("fixedlength", NS_RS) == "true";
                bool isLong = dtEl.GetAttribute("long", NS_RS) == "true";
                c.Type = AdoType(dtEl.GetAttribute("type", NS_DT), dtEl.GetAttribute("dbtype", NS_RS), fixedLen, isLong);
                int.TryParse(dtEl.GetAttribute("maxLength", NS_DT), NumberStyles.Integer, CultureInfo.InvariantCulture, out c.DefinedSize);
                byte.TryParse(dtEl.GetAttribute("precision", NS_RS), NumberStyles.Integer, CultureInfo.InvariantCulture, out c.Precision);
                byte.TryParse(dtEl.GetAttribute("scale", NS_RS), NumberStyles.Integer, CultureInfo.InvariantCulture, out c.NumericScale);
                int attrs = 0;
                if (at.GetAttribute("nullable", NS_RS) == "true") attrs |= (int)FieldAttributeEnum.adFldIsNullable;
                if (dtEl.GetAttribute("maybenull", NS_RS) != "false") attrs |= (int)FieldAttributeEnum.adFldMayBeNull;
                if (at.GetAttribute("write", NS_RS) == "true") attrs |= (int)FieldAttributeEnum.adFldUpdatable;
                if (at.GetAttribute("writeunknown", NS_RS) == "true") attrs |= (int)FieldAttributeEnum.adFldUnknownUpdatable;
                if (at.GetAttribute("keycolumn", NS_RS) == "true") attrs |= (int)FieldAttributeEnum.adFldKeyColumn;
                if (fixedLen) attrs |= (int)FieldAttributeEnum.adFldFixed;
                if (isLong) attrs |= (int)FieldAttributeEnum.adFldLong;
                c.Attributes = attrs;
                cols.Add(c);
                xmlNames.Add(at.GetAttribute("name"));
            }
            foreach (Column c in cols)
                if (c.ChildData != null)
                    c.SetChild(c.ChildData, cols);
            return cols;
        }

        private static void ReadRow(XmlElement re, RowData d, List<string> xmlNames, bool bNew)
        {
            Row row = d.NewRow(bNew);
            for (int i = 0; i < d.Columns.Count; i++)
            {
                Column c = d.Columns[i];
                if (c.Type == DataTypeEnum.adChapter)
                {
                    List<string> childNames = XmlNames(c.ChildData.Columns);
                    foreach (XmlNode n in re.ChildNodes)
                        if (n is XmlElement && n.LocalName == xmlNames[i])
                            ReadRow((XmlElement)n, c.ChildData, childNames, false);
                    continue;
                }
                XmlAttribute a = re.GetAttributeNode(xmlNames[i]);
                if (a != null)
                    row.Values[i] = ParseXmlValue(a.Value, c);
            }
        }
        #endregion
    }
}
