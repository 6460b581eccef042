/*
 * Accumulates appended text in a space-padded string that has a separate logical length, so
 * appends overwrite padding instead of growing the string each time. Append doubles the capacity
 * when needed and returns the new length. Reset only zeroes the length, and GetBuffer returns the
 * first m_nLength characters.
 */
namespace ZENNEZO
{
    public class CStringBuffer
    {
        private string m_strBuffer;
        private int m_nBufferSize;
        private int m_nLength;

        public string GetBuffer()
        {
            return m_strBuffer.Substring(0, m_nLength); ;
        }

        public int Append(string strAppend)
        {
            int nAppendLength = strAppend.Length;

            // Doubles the buffer until it is large enough to hold the whole append.
            while ((m_nLength + nAppendLength) > m_nBufferSize)
            {
                string strNewBuffer;
                strNewBuffer = new string(' ', m_nBufferSize * 2);
                strNewBuffer = strNewBuffer.Remove(0, m_nLength);
                strNewBuffer = strNewBuffer.Insert(0, m_strBuffer);
                m_nBufferSize = 2 * m_nBufferSize;
                m_strBuffer = strNewBuffer;
            }

            // Overwrites the padding at the current end with the appended text.
            m_strBuffer = m_strBuffer.Remove(m_nLength, nAppendLength);
            m_strBuffer = m_strBuffer.Insert(m_nLength, strAppend);

            m_nLength += nAppendLength;

            return m_nLength;
        }

        public void Reset()
        {
            m_nLength = 0;
        }

        public CStringBuffer()
        {
            m_nBufferSize = 4069;
            m_strBuffer = new string(' ', m_nBufferSize);
        }
    }
}
