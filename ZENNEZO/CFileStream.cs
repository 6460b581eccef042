using System;
using System.IO;
using System.Text;
using System.Linq;

namespace ZENNEZO
{
    /// <summary>
    /// Reads a file in place through a FileStream, turning bytes into text with code page 1252.
    /// </summary>
    public class CFileStream : IStream
    {
        private string sFileName;
        private int mlFileSize;
        private int mlFilePos = 0;
        private FileStream Doc;
        private bool first = true;

        public void Initialize(string FileName)
        {
            sFileName = FileName;
            mlFilePos = 0;
            Doc = new FileStream(FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            mlFileSize = (int)Doc.Length;
            Doc.Position = 0;
        }

        public void Close()
        {
            if (Doc != null) Doc.Close();
        }


        public int Read(ref string sBuffer, int lOffset, int lCount)
        {
            byte[] b1252 = new byte[lCount];
            
            if (first)
            {
                Doc.Position = 0;
                first = false;
            }

            Doc.Read(b1252, 0, lCount);
            string sANSI;
            int nLength;

            //To handle files saved as default (something other than 1252, so the special symbols are read)
            Encoding E1252 = Encoding.GetEncoding(1252);
            sANSI = E1252.GetString(b1252); ;
            nLength = sANSI.Length;
            
            // Removes 0s if hitting the end before lCount
            if (sANSI.Contains('\0'))
            {
                int idx = sANSI.IndexOf('\0');
                sANSI = sANSI.Substring(0, idx);
            }

            if (nLength > 0)
            {
                sBuffer = sBuffer.Remove(lOffset, nLength);                
                sBuffer = sBuffer.Insert(lOffset, sANSI);
            }
            else
            {
                sBuffer = "";
                this.mlFilePos = mlFileSize;
            }

            if (sANSI.Length < lCount)
            {
                mlFilePos = mlFileSize;
            }

            return sANSI.Length;
        }

        /// <summary>
        /// Reopens the file as text to read one line from mlFilePos, then reopens the FileStream at
        /// the new position. The position counts the line break.
        /// </summary>
        public string ReadLine()
        {
            string sRet;
            Doc.Close(); // Close the filestream and open it as a StreamReader Class.
            StreamReader readLine = new StreamReader(sFileName); // To read the line
            char[] dum = new char[(mlFilePos + 1)]; //Use to push the reader to the the last known possition.
            readLine.ReadBlock(dum, 0, mlFilePos); // This should be the last known position of the file.
            sRet = readLine.ReadLine(); //Read the line
            //Calculate the new position after the line is read.
            this.mlFilePos = (this.mlFilePos + sRet.Length);
            this.mlFilePos = (this.mlFilePos + LineBreakLength(this.mlFilePos));
            readLine.Close();//Close The Stream and open it back up as the FileStream
            Doc = new FileStream(sFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            Doc.Seek(mlFilePos, SeekOrigin.Begin); //Set the FileStream to its last known position.

            return sRet;
        }

        private int LineBreakLength(int pos)
        {
            using (StreamReader r = new StreamReader(sFileName))
            {
                char[] buf = new char[pos + 2];
                int n = r.ReadBlock(buf, 0, pos + 2);
                if (n > pos && buf[pos] == '\r') return (n > pos + 1 && buf[pos + 1] == '\n') ? 2 : 1;
                if (n > pos && buf[pos] == '\n') return 1;
                return 0;
            }
        }

        public int StreamSeek(int lOffset)
        {
            return (int)Doc.Seek(lOffset, SeekOrigin.Begin);
        }

        public int Length
        {
            get
            {
                return mlFileSize;
            }
            set
            {
                throw new NotSupportedException();
            }
        }

        public int Position
        {
            get
            {
                return (int)Doc.Position;
            }
            set
            {
                throw new NotSupportedException();
            }
        }

        public bool EOF()
        {
            bool bEOF = (mlFilePos == mlFileSize || mlFileSize == 0);
            return bEOF;
        }

        public ZENNEZO.CStreamFactory.enumStreamType GetType()
        {
            return CStreamFactory.enumStreamType.FileStream;

        }
    }
}
