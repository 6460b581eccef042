/*
 * Reads and writes fixed-offset fields of a binary header held in an ADODB stream: a one-byte
 * source type at 0, file date and time at 1–6, a three-character state at 7, line of business at
 * 14–20, a four-byte company number at 21, a code at 25, transaction date and time at 44–49, a
 * status byte at 50, a database key at 51 and a version byte at 55. Each accessor first moves the
 * stream's Position to its own offset, so accessors can be called in any order. XSetStream must be
 * assigned before any of them is used.
 */
namespace TalleVo
{

    //======================================================================
    // XSet Header for managed code.
    //======================================================================
    internal class CXSetHeader : MMain
    {
        /// <summary>
        /// Every property uses this stream and none checks it for null, so reading or writing a
        /// field before XSetStream is set throws a NullReferenceException.
        /// </summary>
        private ADODB.Stream mstrmXSet;

        public ADODB.Stream XSetStream
        {
            get
            {
                return mstrmXSet;
            }
            set
            {
                mstrmXSet = value;
            }
        }

        //----------------------------------------------------------------------
        public string SourceType
        {
            get
            {
                mstrmXSet.Position = 0;
                return ByteArrayToString((byte[])mstrmXSet.Read(1));
            }
            set
            {
                // Uppercasing before the check lets lowercase codes pass, and a null value throws
                // here before any check.
                System.String strSourceType = value.ToUpper();

                // The length test is needed because Contains also accepts substrings such as "AS"
                // or the empty string; with it, only a single A, S, X or C reaches the stream.
                if (strSourceType.Length == 1 && "ASXC".Contains(strSourceType))
                {
                    mstrmXSet.Position = 0;
                    byte[] bytSourceType = StringToByteArr(string.Format("{0,1}", strSourceType));
                    mstrmXSet.Write(bytSourceType);
                }
                else
                {
                    throw new System.Exception("TalleVo.Property Let SourceType , Invalid Source Type... must be the following..." + "\r" + "\n" + "\r" + "\n" + "   'A' - AL3" + "\r" + "\n" + "   'X' - XML" + "\r" + "\n" + "   'S' - VELTEVIK" + "\r" + "\n" + "   'C' - Company");
                }
            }
        }

        //----------------------------------------------------------------------
        public System.DateTime FileDateTime
        {
            get
            {
                // The date occupies bytes 1–3 and the time bytes 4–6; the second Read continues
                // from where the first one ended.
                mstrmXSet.Position = 1;
                string strDate = ByteArrayToNum((byte[])mstrmXSet.Read(3), 0, 3).ToString();
                // Only one zero is prepended, so a seven-digit number becomes eight digits, which
                // are then split into two digits, two digits and all remaining digits.
                if (!(strDate.Length >= 8))
                {
                    strDate = "0" + strDate;
                }
                strDate = strDate.Substring(0, 2) + "/" + strDate.Substring(2, 2) + "/" + strDate.Substring(4);

                string strTime = ByteArrayToNum((byte[])mstrmXSet.Read(3), 0, 3).ToString();
                // A time of 93015 is padded to 093015 and read as "09:30:15"; leading zeros are
                // added up to six digits.
                if (!(strTime.Length >= 6))
                {
                    strTime = strTime.PadLeft(6, '0');
                }
                strTime = strTime.Substring(0, 2) + ":" + strTime.Substring(2, 2) + ":" + strTime.Substring(4, 2);

                // Convert.ToDateTime parses with the current culture, so the two-two-rest order is
                // read in that culture's date order, and a string it cannot parse throws a
                // FormatException.
                return System.Convert.ToDateTime(strDate + " " + strTime);
            }
        }

        //----------------------------------------------------------------------
        public string ControllingState
        {
            get
            {
                mstrmXSet.Position = 7;
                return ByteArrayToString((byte[])mstrmXSet.Read(3));
            }
            set
            {
                mstrmXSet.Position = 7;
                // The value is left-aligned in a three-wide field and uppercased, so "ab" is
                // written as "AB " with a trailing space filling the third byte.
                byte[] bytState = StringToByteArr(string.Format("{0,-3}", value).ToUpper());
                mstrmXSet.Write(bytState);
            }
        }

        //----------------------------------------------------------------------
        public string LOB
        {
            get
            {
                mstrmXSet.Position = 14;
                return ByteArrayToString((byte[])mstrmXSet.Read(6));
            }
        }

        //----------------------------------------------------------------------
        public string LOBType
        {
            get
            {
                mstrmXSet.Position = 20;
                return ByteArrayToString((byte[])mstrmXSet.Read(1));
            }
        }

        //----------------------------------------------------------------------
        public long CompanyID
        {
            get
            {
                mstrmXSet.Position = 21;
                // Bytes 21–24 hold the number, and the setter writes the same four-byte width
                // through NumToByteArray, so a value written here is read back from the same
                // offsets.
                return ByteArrayToNum((byte[])mstrmXSet.Read(4), 0, 4);
            }
            set
            {
                mstrmXSet.Position = 21;
                byte[] bytArray = (byte[])NumToByteArray(value, 4);
                mstrmXSet.Write(bytArray);
            }
        }

        //----------------------------------------------------------------------
        public string NAICCode
        {
            get
            {
                mstrmXSet.Position = 25;
                return ByteArrayToString((byte[])mstrmXSet.Read(5));
            }
            set
            {
                mstrmXSet.Position = 25;
                byte[] bytCode = StringToByteArr(string.Format("{0,-3}", value).ToUpper());
                mstrmXSet.Write(bytCode);
            }
        }

        //----------------------------------------------------------------------
        public System.DateTime TransactionDate
        {
            get
            {
                // Bytes 44-46 hold the date and bytes 47-49 the time, decoded as in FileDateTime.
                mstrmXSet.Position = 44;
                string strDate = ByteArrayToNum((byte[])mstrmXSet.Read(3), 0, 3).ToString();
                if (!(strDate.Length >= 8))
                {
                    strDate = "0" + strDate;
                }
                strDate = strDate.Substring(0, 2) + "/" + strDate.Substring(2, 2) + "/" + strDate.Substring(4);

                string strTime = ByteArrayToNum((byte[])mstrmXSet.Read(3), 0, 3).ToString();
                if (!(strTime.Length >= 6))
                {
                    strTime = strTime.PadLeft(6, '0');
                }
                strTime = strTime.Substring(0, 2) + ":" + strTime.Substring(2, 2) + ":" + strTime.Substring(4, 2);

                return System.Convert.ToDateTime(strDate + " " + strTime);
            }
            set
            {
                mstrmXSet.Position = 44;
                byte[] bytArray;
                byte[][] bytBuffArray;
                // DateToByte returns the date bytes first and the time bytes second. Writing them
                // back to back from 44 fills 44–46 and then 47–49, because each Write advances
                // Position.
                bytBuffArray = DateToByte(value);
                bytArray = bytBuffArray[0];
                mstrmXSet.Write(bytArray);
                bytArray = bytBuffArray[1];
                mstrmXSet.Write(bytArray);
            }
        }

        //----------------------------------------------------------------------
        public string TransStatus
        {
            get
            {
                mstrmXSet.Position = 50;
                return ByteArrToString((byte[])mstrmXSet.Read(1));
            }
            set
            {
                mstrmXSet.Position = 50;
                // The value is padded to at least one character and uppercased. Unlike SourceType,
                // no list of allowed codes is checked here.
                byte[] bytStatus = StringToByteArr(string.Format("{0,1}", value).ToUpper());
                mstrmXSet.Write(bytStatus);
            }
        }

        //----------------------------------------------------------------------
        public long DatabaseKey
        {
            get
            {
                mstrmXSet.Position = 51;
                return ByteArrayToNum((byte[])mstrmXSet.Read(4), 0, 4);
            }
        }

        //----------------------------------------------------------------------
        public byte XSetVersion
        {
            get
            {
                mstrmXSet.Position = 55;
                // A one-byte number always fits in a byte, so the cast keeps the full value.
                return (byte)ByteArrayToNum((byte[])mstrmXSet.Read(1), 0, 1);
            }
        }

    }
}
