/*
 * Serves an in-memory string through IStream. The string is set once by Initialize, and mlOffset
 * marks the next character to read. Read copies characters into the caller's buffer at a given
 * index and advances the offset. StreamSeek moves the offset directly. A caller can read a header,
 * seek back and read again, because seeking is free. Close does nothing, and setting Position is
 * ignored, so StreamSeek is the only way to move.
 */
namespace ZENNEZO
{
    /// <summary>
    /// Serves a string through IStream. mlOffset is the position reached, from 0 to the length.
    /// </summary>
    class CTextStream : IStream
    {
        private string msBuffer;
        private int mlBufferLen;
        private int mlOffset;

        #region IStream Members

        public void Close()
        {
        }

        public int Read (ref string sBuffer, int lOffset, int lCount)
        {
            // Read and StreamSeek never set the offset past the length, so this guard only resets
            // the offset to the end and reports 0 characters.
            if (mlOffset > mlBufferLen)
            {
                int lret1 = 0;
                mlOffset = mlBufferLen;
                return lret1;
            }
            else
            {
                int lRetCount = 0;

                // A short read pads with nulls to lCount, moves the offset to the end and reports
                // the characters actually read. The null padding is what makes the reader stop at
                // the end.
                if ((mlOffset + lCount) > mlBufferLen)
                {
                    // For example, with length 10, offset 8 and a count of 4, this copies 2
                    // characters plus 2 nulls, sets the offset to 10 and returns 2.
                    lRetCount = mlBufferLen - mlOffset;
                    string sBuf = msBuffer.Substring(mlOffset, lRetCount);
                    mlOffset = mlBufferLen;
                    // sBuffer must already hold at least lOffset + lCount characters, or Remove
                    // throws.
                    sBuffer = sBuffer.Remove(lOffset, lCount);
                    for (int i = 0; i < (lCount - lRetCount); i++)
                    {
                        sBuf += "\0";
                    }

                    sBuffer = sBuffer.Insert(lOffset, sBuf);
                    return lRetCount;
                }
                else
                {
                    // This is the full read: exactly lCount characters replace the same number in
                    // sBuffer, so the buffer length does not change.
                    sBuffer = sBuffer.Remove(lOffset, lCount);
                    sBuffer = sBuffer.Insert(lOffset, msBuffer.Substring(mlOffset, lCount));
                    mlOffset += lCount;
                    if (mlOffset > mlBufferLen)
                    {
                        mlOffset = mlBufferLen;
                    }
                    return lCount;
                }
            }
        }

        public string ReadLine() 
        {
            if (EOF())
            {
                return "";
            }
            else
            {
                // IndexOf searches only from the current offset, so a break before it is ignored.
                long lIndex = msBuffer.IndexOf("\r\n", mlOffset);
                // IndexOf gives -1 when there is no line break, so this branch only runs on a
                // break at index 0.
                if (lIndex == 0)
                {
                    string sRet1 = msBuffer.Substring(mlOffset - 1, mlBufferLen - mlOffset);
                    mlOffset = mlBufferLen;
                    return sRet1;
                }

                string sRet = msBuffer.Substring(mlOffset - 1, (int)lIndex - mlOffset);
                // Skips the two break characters. A break at the very end leaves the offset equal
                // to the length, so EOF becomes true.
                if (lIndex + 2 <= mlBufferLen)
                {
                    mlOffset = (int)lIndex + 2;
                }
                else
                {
                    mlOffset = mlBufferLen;
                }

                return sRet;
            }
        }

        /// <summary>
        /// An offset past the length gives -1 and leaves the position unchanged. Seeking exactly to
        /// the length makes EOF true.
        /// </summary>
        public int StreamSeek(int lOffset)
        {
            if (lOffset > mlBufferLen)
            {
                return -1;
            }
            else
            {
                mlOffset = lOffset;
                return mlOffset;
            }
        }

        public int Length
        {
            get
            {
                return mlBufferLen;
            }
            set 
            {
                throw new System.NotSupportedException();
            }
        }

        public int Position
        {
            get
            {
                return mlOffset;
            }
            // Assignments are ignored, so callers must move the position with StreamSeek.
            set
            {

            }
        }

        public bool EOF()
        {
            // True when every character has been read, and also right away for an empty string.
            return mlBufferLen == mlOffset;
        }

        public CStreamFactory.enumStreamType GetType()
        {
            return CStreamFactory.enumStreamType.TextStream;
        }

        #endregion

        public void Initialize(string sBuffer)
        {
            msBuffer = sBuffer;
            mlBufferLen = sBuffer.Length;
            // Resets the offset, so the same object can be reused for a new string.
            mlOffset = 0;
        }
    }
}
