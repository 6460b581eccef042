/*
 * Reads a stream of AL3 groups one at a time and exposes each group's expanded text for
 * fixed-position field access. OpenFile or OpenString supplies the stream, MoveFirst rewinds and
 * reads the first group, and each later MoveNext reads the next one. A group is a four-character
 * code and a three-digit length, followed by text whose compressed runs are expanded into a shared
 * buffer. After a successful MoveNext, Group, GroupLength and Data describe the current group and
 * the stream sits at the start of the next one, while GetField and GetNiceField slice Data by
 * 1-based positions.
 */
using System;
using System.Linq;

namespace ZENNEZO
{
    public class CAL3Reader
    {
        /// <summary>
        /// Marks a compressed run: the marker is followed by two hex digits giving a repeat count
        /// and then the single character to repeat.
        /// </summary>
        const string CST_ACORD_COMPRESS_CHAR = "ú";
        private string msGroup = "";
        private string msData = "";
        /// <summary>
        /// Declared length of the current group, taken from its three-digit header; it is -1 until
        /// a group is read and 0 after EOF clears state.
        /// </summary>
        private int mlGroupLength;
        private ZENNEZO.IStream moStream;
        /// <summary>
        /// Reused for every group: MoveNext resets it and appends the expanded characters, and the
        /// count Append returns is compared with the declared length.
        /// </summary>
        CStringBuffer mclsLineBuffer;
        private bool mbGroupLengthCorrect;
        private bool openFile = false;
        private CStreamFactory clsStreamFactory;

        public bool GroupLengthIsCorrect
        {
            get { return mbGroupLengthCorrect; }
        }

        /// <summary>
        /// True only while no stream has been opened. Reading it in that state also clears the
        /// current group, data and length.
        /// </summary>
        public bool EOF
        {
            get
            {
                bool bRet;

                if (moStream == null)
                    bRet = true;
                else
                    bRet = false;

                if (bRet)
                {
                    msData = "";
                    msGroup = "";
                    mlGroupLength = 0;
                }
                return bRet;
            }
        }

        public int GroupLength
        {
            get { return mlGroupLength; }
        }

        public CAL3Reader()
        {
            msGroup = new string(' ', 4);
            msData = "";
            mlGroupLength = -1;
            mclsLineBuffer = new CStringBuffer(); ;
        }

        /// <summary>
        /// Needs an opened stream. An empty stream returns false without reading; otherwise it
        /// seeks to offset 0 so the read starts at the first group header.
        /// </summary>
        public bool MoveFirst()
        {
            bool bRet; 
            if (moStream.Length > 0)
            {
                moStream.StreamSeek(0);
                bRet = MoveNext();
            }
            else
            {
                bRet = false;
            }
            
            return bRet;
        }

        /// <summary>
        /// Returns true when a group was read, and false at end of data or on a truncated or short
        /// group. It throws when a header is not a four-character code followed by a number. The
        /// declared length counts expanded characters: line breaks are read past without being
        /// counted, and a compressed run counts as its repeat count.
        /// </summary>
        public bool MoveNext()
        {
            string sLen = new string(' ', 2);
            string sGrpLen= new string(' ', 3);
            int lCol, lB, lCnt, lChars;
            string sLine, c;
            bool bRet = true;
            int TestINT;

            if (EOF)
            {
                bRet = false;
                goto Finished;
            }

            try 
            { 
            // A failed read of the group code is treated as end of data rather than as an error.
            moStream.Read(ref msGroup, 0, 4);
            }
            catch
            {                
                bRet = false;
                goto Finished;
            }

            if (msGroup.Contains("\0") || msGroup.Length < 4)
            {
                bRet = false;
                goto Finished;
            }

            moStream.Read(ref sGrpLen, 0, 3);

            // Added 9/15/2015 after discovering files that just stopped or had one char byte was a value of \0
            if (sGrpLen.Contains("\0") || sGrpLen.Length < 3)
            {
                bRet = false;
                goto Finished;
            }

            if (msGroup.Trim().Length != 4 || !int.TryParse(sGrpLen, out TestINT))
            {
                throw new Exception("AL3 Reader, The AL3 file contains invalid data after the following line: \r\n" + msData);
            }

            mlGroupLength = Convert.ToInt32(sGrpLen);
            // Steps back over the seven header characters, because the declared length includes
            // the header, and the group is read again from its start, so Data begins with the
            // group code.
            moStream.StreamSeek(moStream.Position - 7);

            sLine = new string(' ', mlGroupLength);
            lChars = moStream.Read(ref sLine, 0, mlGroupLength);

            // For 3MTG groups the number of characters actually read replaces the declared length,
            // so a shorter final group is still accepted.
            if (msGroup.Contains("3MTG"))
            {
                mlGroupLength = lChars;
            }

            // A short read fails unless the text holds compressed runs, whose stored form is
            // shorter than the expanded length.
            if (mlGroupLength != lChars && !sLine.Contains(CST_ACORD_COMPRESS_CHAR))
            {
                bRet = false;
                goto Finished;
            }

            lCnt = 0;
            mbGroupLengthCorrect = true;

            mclsLineBuffer.Reset();


            for (lCol = 0; lCol < lChars; lCol++)
            {
                c = sLine.Substring(lCol, 1);

                if (c == CST_ACORD_COMPRESS_CHAR)
                {
                    // Expands only when the count and the character both follow the marker.
                    // Example: the marker, 05 and a space append five spaces, lCnt rises by 5, and
                    // lCol skips the three consumed characters.
                    if (lCol + 3 <= sLine.Length - 1)
                    {
                        lB = HexToInt(sLine.Substring(lCol + 1, 2));
                        lCnt = mclsLineBuffer.Append(new string(System.Convert.ToChar(sLine.Substring(lCol + 3, 1)),lB));
                        lCol += 3;
                    }
                }
                else if (c.Equals('\r'.ToString()) || c.Equals('\n'.ToString()))
                {

                    // A line break inside the group is not counted. One more character is read,
                    // appended to sLine and added to lChars, so the loop can still reach the
                    // declared count.
                    try
                    {
                        moStream.Read(ref c, 1, 1);
                        sLine += c;
                        lChars++;
                    }
                    catch
                    {
                    }
                }
                else
                {
                    lCnt = mclsLineBuffer.Append(c);
                }
                // Stops as soon as the expanded count reaches the declared length, even when
                // read-ahead characters remain in sLine.
                if (lCnt >= mlGroupLength)
                {
                    moStream.StreamSeek(moStream.Position - (lChars - lCol));
                    msData = mclsLineBuffer.GetBuffer();

                    // The seek above lands on the group's last character, so the next two characters
                    // are it and what follows: a line break, nulls at the end of data, or the next
                    // group. Each branch positions the stream at the start of the next group.
                    while (true)
                    {
                        moStream.Read(ref sLen, 0, 2);
                        if (sLen.Contains('\r') || sLen.Contains('\n') || sLen.Equals("\0\0"))
                        {
                            if (sLen.Equals(Environment.NewLine))
                            {
                                moStream.StreamSeek(moStream.Position);
                                bRet = true;
                                goto Finished;
                            }
                            else if (sLen.Contains('\r') && !sLen.Contains('\n'))
                            {
                                // Example: the last data character is at offset 99, with CR at 100
                                // and LF at 101. The pair read is that character and the CR, which
                                // leaves the position at 101, and the +1 seek puts the stream at
                                // 102, past the LF.
                                moStream.StreamSeek(moStream.Position + 1);
                                bRet = true;
                                goto Finished;
                            }
                            else if (sLen.Contains('\n') && !sLen.Contains('\r'))
                            {
                                moStream.StreamSeek(moStream.Position);
                                bRet = true;
                                goto Finished;
                            }
                            else
                            {
                                moStream.StreamSeek(moStream.Position - 2);
                                bRet = true;
                                goto Finished;
                            }
                        }
                        else
                        {
                            // The next group follows the last character directly, so stepping back
                            // one leaves the stream on its first character.
                            moStream.StreamSeek(moStream.Position - 1);
                            bRet = true;
                            goto Finished;
                        }
                    }

                }
            }

            // The loop ran out before the count reached the declared length: a 3MTG group is still
            // reported as read, and any other group ends reading.
            if (lCnt < mlGroupLength)
            {

                if (msGroup.Contains("3MTG"))
                {
                    bRet = true;
                    goto Finished;
                }
                else
                {
                    bRet = false;
                    goto Finished;
                }
                
            }
            else
            {
                


                // Repositions as in the block above, but the pair is read from the current
                // position, so a plain pair steps back two and most break pairs step back one.
                msData = mclsLineBuffer.GetBuffer();
                while (true)
                    {
                        moStream.Read(ref sLen, 0, 2);
                    

                        if (sLen.Contains('\r') || sLen.Contains('\n') || sLen.Equals("\0\0"))
                        {
                            
                            if (sLen.Equals(Environment.NewLine))
                            {
                                // CRLF 
                                moStream.StreamSeek(moStream.Position);
                                bRet = true;
                                goto Finished;
                            }
                            else if (sLen.Contains('\r') && !sLen.Contains('\n'))
                            {
                                moStream.StreamSeek(moStream.Position + 1);
                                bRet = true;
                                goto Finished;
                            }
                            else
                            {
                                moStream.StreamSeek(moStream.Position - 1);
                                bRet = true;
                                goto Finished;
                            }
                        }
                        else
                        {
                            moStream.StreamSeek(moStream.Position - 2);
                            bRet = true;
                            goto Finished;
                        }
                    }
            }
        Finished: return bRet;
        }

        /// <summary>
        /// Positions are 1-based: GetField(5, 3) returns characters 5 to 7 of Data through
        /// Substring(4, 3). A range that runs past the end of Data returns an empty string, not a
        /// partial field.
        /// </summary>
        public string GetField(int lStart, int lLength)
        {
            if ((lStart - 1 + lLength) <= msData.Length)
            {
                return msData.Substring(lStart - 1, lLength);
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// Takes the same slice as GetField, then trims it and passes it through
        /// MUtility.ReplaceQuestionMarks, unless a flag turns either step off.
        /// </summary>
        public string GetNiceField(int lStart, int lLength, bool bTrimeSpace = true, bool bReplaceQuestionMarks = true)
        {
            string sRet;

            sRet = GetField(lStart, lLength);

            if (bTrimeSpace)
            {
                sRet = sRet.Trim();
            }

            if (bReplaceQuestionMarks)
            {
                sRet = MUtility.ReplaceQuestionMarks(sRet);
            }

            return sRet;
        }

        public string Group
        {
            get { return msGroup; }            
        }

        /// <summary>
        /// The setter replaces the current group's text, and later GetField calls read the new
        /// value.
        /// </summary>
        public string Data
        {
            get { return msData; }
            set { msData = value; }
        }

        /// <summary>
        /// Replaces the current stream with a file-backed one from the factory, so EOF becomes
        /// false and MoveFirst can start reading.
        /// </summary>
        public void OpenFile(string sFileName)
        {
            openFile = true;
            CStreamFactory sf;
            sf = new CStreamFactory();
            if (moStream != null)
                moStream = null;

            moStream = sf.CreateStreamFromFile(CStreamFactory.enumStreamType.FileStream, sFileName);
        }

        /// <summary>
        /// Reads groups from an in-memory string instead of a file; like OpenFile, it replaces
        /// moStream.
        /// </summary>
        public void OpenString(String sBuffer)
        {
            clsStreamFactory = new CStreamFactory();
            if (moStream != null)
                moStream = null;

            moStream = clsStreamFactory.CreateTextStream(sBuffer);
        }

        private void HandleError()
        {
        }

        public void Close()
        {
            moStream.Close();
        }

        /// <summary>
        /// Trims and uppercases the text, then parses it as hexadecimal: 0A gives 10 and FF gives
        /// 255. Blank text gives 0, and text that is not hex makes Int32.Parse throw.
        /// </summary>
        private int HexToInt(string sHexString)
        {
            int nRet;
            string sHexNum;
            int val;

            sHexNum = sHexString.Trim().ToUpper();

            if (sHexNum.Length == 0)
            {
                nRet = 0;
            }
            else
            {
                if (sHexNum.Substring(0, 2) == "0x")
                {
                    sHexNum = sHexNum.Substring(2);
                }
                val = System.Int32.Parse(sHexNum, System.Globalization.NumberStyles.HexNumber);
                if (val != 0)
                {
                    nRet = Convert.ToInt32(val);
                }
                else
                {
                    nRet = 0;
                }
            }

            return nRet;
        }
    }
}
