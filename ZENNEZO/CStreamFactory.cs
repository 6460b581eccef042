/*
 * Builds IStream readers. A caller gets a string-backed stream either from a string it already
 * holds or from a whole file decoded in memory. It can also get a stream that keeps the file open
 * and reads it on demand. Each stream is initialized before it is returned, so it is ready to read
 * from position 0.
 */
namespace ZENNEZO
{
    /// <summary>
    /// Builds either an in-memory text stream or a stream that reads the file directly.
    /// </summary>
    public class CStreamFactory
    {
        public enum enumStreamType
        {
            TextStream = 0,
            FileStream
        }

        public IStream CreateTextStream(string sBuffer)
        {
            CTextStream clsTextStream = new CTextStream();
            IStream clsStream = clsTextStream;
            clsTextStream.Initialize(sBuffer);
            
            return clsStream;
        }
        
        public IStream CreateStreamFromFile(CStreamFactory.enumStreamType clsStreamType, string sFileName)
        {
            IStream clsStream = null;
            switch (clsStreamType)
            {
                // Reads the whole file as code page 1252 into memory.
                case enumStreamType.TextStream:
                    // The size comes from FileInfo and is cast to int, so the whole file has to
                    // fit in one byte array.
                    int lFileSize;
                    byte[] b1252;

                    System.IO.FileStream Doc = new System.IO.FileStream(@sFileName,
                            System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite);
                    System.IO.FileInfo fi = new System.IO.FileInfo(@sFileName);

                    lFileSize = (int) fi.Length;
                    fi = null;

                    clsStream = new CTextStream();
                    b1252 = new byte[lFileSize];
                    Doc.Read(b1252, 0, lFileSize);
                    Doc.Close();
                    // Code page 1252 maps each byte to one character. The text length therefore
                    // equals the byte count, and string positions match file offsets.
                    System.Text.Encoding E1252 = System.Text.Encoding.GetEncoding(1252);
                    ((CTextStream)clsStream).Initialize(E1252.GetString(b1252));

                    return clsStream;

                // CFileStream keeps the file open and decodes each Read on demand, without loading
                // the file into memory.
                case enumStreamType.FileStream:
                    clsStream = new CFileStream();
                    ((CFileStream)clsStream).Initialize(sFileName);
                    return clsStream;

                default:
                    // A value outside the two enum members gives null.
                    return null;
            }
        }
    }
}
