// Stand-in for the ADO 2.x COM library (ADODB): the Stream object, a growable buffer of bytes
// (binary) or text, loaded from and saved to files.
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace ADODB
{
    public class Stream
    {
        private MemoryStream mBuf;
        private StreamTypeEnum meType = StreamTypeEnum.adTypeText;

        public StreamTypeEnum Type
        {
            get { return meType; }
            // ADO allows changing Type only while Position is 0; this stub allows it at any
            // position.
            set { meType = value; }
        }

        public string Charset { get; set; } = "Unicode";
        public LineSeparatorEnum LineSeparator { get; set; } = LineSeparatorEnum.adCRLF;
        public ConnectModeEnum Mode { get; set; }

        public ObjectStateEnum State
        {
            get { return mBuf != null ? ObjectStateEnum.adStateOpen : ObjectStateEnum.adStateClosed; }
        }

        private MemoryStream Buf
        {
            get
            {
                if (mBuf == null)
                    throw new COMException("Operation is not allowed when the object is closed.", unchecked((int)0x800A0E78));
                return mBuf;
            }
        }

        public int Position
        {
            get { return (int)Buf.Position; }
            set
            {
                if (value < 0 || value > Buf.Length)
                    throw new COMException("Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another.", unchecked((int)0x800A0BB9));
                Buf.Position = value;
            }
        }

        public int Size
        {
            get { return (int)Buf.Length; }
        }

        public bool EOS
        {
            get { return Buf.Position >= Buf.Length; }
        }

        /// <summary>
        /// Source, Options, UserName and Password are ignored here: the stream always opens empty,
        /// where ADO opens what Source names.
        /// </summary>
        public void Open([Optional] object Source, ConnectModeEnum Mode = ConnectModeEnum.adModeUnknown,
            StreamOpenOptionsEnum Options = StreamOpenOptionsEnum.adOpenStreamUnspecified, string UserName = "", string Password = "")
        {
            if (mBuf != null)
                throw new COMException("Operation is not allowed when the object is open.", unchecked((int)0x800A0E79));
            this.Mode = Mode;
            mBuf = new MemoryStream();
        }

        public void Close()
        {
            Buf.Dispose();
            mBuf = null;
        }

        public void Flush()
        {
        }

        public void SetEOS()
        {
            Buf.SetLength(Buf.Position);
        }

        /// <summary>
        /// Unlike ADO, Read and Write do not refuse a text-type stream.
        /// </summary>
        public object Read(int NumBytes = -1)
        {
            int n = (int)(Buf.Length - Buf.Position);
            if (NumBytes >= 0 && NumBytes < n) n = NumBytes;
            byte[] b = new byte[n];
            Buf.Read(b, 0, n);
            return b;
        }

        public void Write(object Buffer)
        {
            byte[] b = Buffer as byte[];
            if (b == null)
                throw new COMException("Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another.", unchecked((int)0x800A0BB9));
            Buf.Write(b, 0, b.Length);
        }

        private Encoding TextEncoding
        {
            get
            {
                string cs = (Charset ?? "").ToLowerInvariant();
                if (cs == "unicode" || cs == "utf-16") return Encoding.Unicode;
                return Encoding.GetEncoding(Charset);
            }
        }

        public string ReadText(int NumChars = -1)
        {
            int n = (int)(Buf.Length - Buf.Position);
            byte[] b = new byte[n];
            Buf.Read(b, 0, n);
            string s = TextEncoding.GetString(b);
            // adReadLine (-2) reads all that is left in this stub, where ADO stops at the
            // LineSeparator.
            if (NumChars >= 0 && NumChars < s.Length)
            {
                Buf.Position -= TextEncoding.GetByteCount(s.Substring(NumChars));
                s = s.Substring(0, NumChars);
            }
            return s;
        }

        public void WriteText(string Data, StreamWriteEnum Options = StreamWriteEnum.adWriteChar)
        {
            // CR LF is appended whatever LineSeparator says, where ADO uses that property.
            if (Options == StreamWriteEnum.adWriteLine) Data += "\r\n";
            byte[] b = TextEncoding.GetBytes(Data ?? "");
            Buf.Write(b, 0, b.Length);
        }

        public void LoadFromFile(string FileName)
        {
            byte[] b = File.ReadAllBytes(FileName);
            Buf.SetLength(0);
            Buf.Write(b, 0, b.Length);
            Buf.Position = 0;
        }

        public void SaveToFile(string FileName, SaveOptionsEnum Options = SaveOptionsEnum.adSaveCreateNotExist)
        {
            if (Options == SaveOptionsEnum.adSaveCreateNotExist && File.Exists(FileName))
                throw new COMException("Write to file failed.", unchecked((int)0x800A0BBC));
            File.WriteAllBytes(FileName, Buf.ToArray());
        }

        public void CopyTo(Stream DestStream, int CharNumber = -1)
        {
            DestStream.Write((byte[])Read(CharNumber));
        }

        /// <summary>The bytes from the current position to the end (Recordset.Open reads a stream from here).</summary>
        internal byte[] ReadRest()
        {
            int n = (int)(Buf.Length - Buf.Position);
            byte[] b = new byte[n];
            Buf.Read(b, 0, n);
            return b;
        }
    }
}
