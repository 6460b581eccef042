using System;
using System.Diagnostics;

namespace TalleVo
{
    public class MMain
    {
        //Format any ID fields as 000000000
        public const string ID_FORMAT = "000000000";
        /// <summary>
        /// This must stay equal to the number of digits in ID_FORMAT, which is nine zeros.
        /// </summary>
        public const int ID_LENGTH = 9;

        //Nodes with a separate SetID to hold root node reference
        public const string NODE_HOLDER_LIST = ",additionalinterest,coverage,questionanswer,form,nameinfo,";

        //Nodes with a separate SetID to hold root node reference
        //There is a subset rule in the code which prevents adding the node to the set a second time for the same root node
        public const string REFXSETID_LIST = ",remarks,companyunique,commlcoveragesupplement,policysupplement,commlpolicysupplement," +
                                            "dwellinspectionvaluation,glasssigninfo,location," +
                                            "mobilehome,propertyschedule,safevaultcharacteristics,texasadditionalinsured,additionalinterests,coverages,questionanswers," +
                                            "forms,nameinfos,commlpropertyinfo,statementvalues,watercraft,marineunitatrisk,commlsublocation," +
                                            "CommlParentOrSubsidiary,ProductCompletedOpsInfo,GeneralLiabilityClassification,commlpropertyotherins,alarmsecurity," +
                                            "valuereporting,workcompratestate,workcomplocinfo,workcomprateclass,workcompindividuals,bmoccupancyrate," +
                                            "crimeinfo,crimemoneysecurities,scaplocationinfo,boplocationinfo,glasssignSchedule,SharedPolicyInfo,BMObject,"+
                                            "ExcessLocationInfo,ExcessUnderlyingInfo,CareCustodyControlInfo,CommlVehicleFleet,"+
                                            "ExcessAdditionalExposure,SCAPUnderlyingInfo,CommlScheduleItem,EquipmentStorage,"+
                                            "UnscheduledEquipment,BldgConstructionInfo,Community,GaragePhysicalDamages,GarageLiability,";

        //Nodes that don't need to be under a parent
        //Note:  There is no code in place to prevent an anywhere node from being added a second time to the xset
        public const string ANYWHERE_LIST = ",remarks,companyunique,form,";

        /// <summary>
        /// Each entry is a parent.child pair. Like the other lists, it starts and ends with a comma
        /// so that a lookup of ",name," only matches whole entries.
        /// </summary>
        public const string IDREF_LIST = ",location.propertyschedule,location.dwell,location.realestate,location.watercraft,";
        /// <summary>
        /// With comma delimiters, ",form," does not match inside ",forms,", so both singular and
        /// plural names are listed explicitly. Entries mix letter case, so a lookup must either
        /// match case or lower both sides.
        /// </summary>
        public const string PACKAGE_LIST = ",commldriverinfo,commlhiredborrowed,commlpropertyinfo,commlratestate,commlvehicle,driverinfo," +
                                          "persdriverinfo,dwell,glasssigninfo,liabilityinfo,mobilehome,persumbrella,propertyinfo,propertyschedule,realestate," +
                                          "statesupplementinfo,vehicleinfo,watercraft,idref,forms,form,nameinfos,nameinfo,coverages,coverage,questionanswers,questionanswer,additionalinterests,additionalinterest,attachment,"+
                                          "DwellInspectionValuation,glasssignSchedule,SharedPolicyInfo,BMObject,companyunique,remarks,ExcessLocationInfo,"+
                                          "CareCustodyControlInfo,CommlVehicleFleet,ExcessAdditionalExposure,ExcessUnderlyingInfo,SCAPCoverage,SCAPUnderlyingInfo," +
                                          "ExcessAddExposureCoverage,CommlUmbrellaWatercraft,commlscheduleitem,ComputerGeneralInfo,MarineMediaInfo,ComputerRoomInfo," +
                                          "TerritoryOperation,BldgConstructionInfo,Community,coveredauto,coveredautosymbol,";

        /// <summary>
        /// The enum's default is elogNone (0), so LogErrors writes nothing until this field is set.
        /// </summary>
        public enumLog geLogging;

        public enum enumLog
        {
            elogNone = 0,
            elogLogErrors = 1,
            elogLogAll = 2
        }

        /// <summary>
        /// Each char becomes one byte holding its low 8 bits. An empty string gives an empty array.
        /// </summary>
        public byte[] StringToByteArr(string sValue)
        {
            //Takes a string and returns an ascii string array
            decimal lIndex;
            var lLen = sValue.Length;
            char[] ch;
            var vStrByte = new byte[lLen];
            int ccIndex;
            ch = sValue.ToCharArray();

            for (lIndex = 1; lIndex <= lLen; lIndex++)
            {
                ccIndex = ch[Convert.ToInt32(lIndex - 1)];
                vStrByte[Convert.ToInt32(lIndex - 1)] = (byte) ccIndex;
            }

            return vStrByte;
        }

        /// <summary>
        /// The final element of the array is read as the count of leading bytes to turn into chars,
        /// so the array must carry its own length in its last byte, which caps it at 255. For
        /// example, {65,66,2} gives "AB".
        /// </summary>
        public string ByteArrToString(byte[] vValue)
        {            
            var lCount = vValue[vValue.GetUpperBound(0)];           
            string sChar;
            var vBytes = new char[lCount];
            
            for (var i = 0; i < lCount; i++)
            {
                vBytes[i] = (char) vValue[i];
            }
            sChar = new string(vBytes);

            return sChar;
        }

        /// <summary>
        /// Reads lLength bytes (at most 4) starting at the zero-based lStart, treating the last
        /// byte as the most significant. For 4-byte values, the top bit of that last byte is taken
        /// as a sign flag.
        /// </summary>
        public long ByteStringToNumber(string sBytes, long lStart, long lLength)
        {
            long lSum;
            long lIndex;

            //Returns the value of the converted Bytes
            var bIsNeg = false;

            try
            {
                Debug.Assert(lLength <= 4);

                //This will convert a string of bytes into a number
                //Sets the first byte as the one indicated by the lStart position
                lStart = lStart + 1;

                //Gets the first byte position value, if this is the last byte then it can contain a sign
                char[] ch = sBytes.ToCharArray();
                lSum = ch[Convert.ToInt32((lStart) + (lLength) - 1)];
                if (lLength == 4 & lSum > 127)
                {
                    lSum = lSum & 127;
                    bIsNeg = true;
                }

                //Starts summing the sum
                lIndex = (lStart + lLength) - 2;
                while (lIndex == lStart)
                {
                    lSum = (lSum * 256) + ch[Convert.ToInt32(lIndex)];
                    lIndex = lIndex - 1;
                }

                //If its negative, then its negative, leave it to code to proper calcuation
                if (bIsNeg)
                {
                    // This sets bit 31 of a 64-bit long, so the result stays positive, at 2^31
                    // plus the magnitude. Callers have to interpret that bit themselves.
                    lSum = lSum | 0x80000000L;
                }

                //Returns the value
                return lSum;
            }

            catch (Exception e)
            {
                Debug.Print("Error in ByteStringToNumber:" + e);
                throw new Exception("An error occured in ByteStringToNumber: " + e);
            }
        }

        /// <summary>
        /// Little-endian: the byte at lStart is the least significant. For example, {0x34,0x12}
        /// with start 0 and length 2 gives 0x1234, which is 4660. There is no sign handling, so 4
        /// bytes give 0 to 4294967295.
        /// </summary>
        public long ByteArrayToNum(byte[] vBytes, long lStart, long lLength)
        {
            long lSum;
            long lIndex;

            //About the same as ByteStringToNumber but uses byte arrays
            try
            {
                Debug.Assert(lLength <= 4);

                lSum = vBytes[Convert.ToInt32((lStart) + (lLength - 1))];

                lIndex = (lStart + lLength) - 1;
                while (lIndex > lStart)
                {
                    lSum = (lSum * 256) + vBytes[Convert.ToInt32(lIndex - 1)];
                    lIndex = lIndex - 1;
                }

                return lSum;
            }

            catch (Exception e)
            {
                throw new Exception("An error occured in ByteStringToNumber: " + e);
            }
        }

        /// <summary>
        /// Zero bytes are dropped wherever they appear, not only at the end. Each remaining byte
        /// maps to the char with the same code.
        /// </summary>
        public string ByteArrayToString(byte[] vBytes)
        {
            //Convert any byte array into a string
            try
            {
                var lMax = vBytes.Length;
                var sString = "";
                var lIndex = 0;

                while (lIndex < lMax)
                {
                    if (vBytes[lIndex] != 0)
                    {
                        sString = sString + Convert.ToChar(vBytes[lIndex]);
                    }
                    lIndex++;
                }
                return sString;
            }
            catch (Exception e)
            {
                throw new Exception("An error occured in ByteStringToNumber: " + e);
            }
        }

        /// <summary>
        /// Writes the lLen least significant bytes, low byte first, and any higher bytes of lNumber
        /// are dropped. For example, 4660 with length 2 gives {0x34,0x12}. The return type is
        /// object, so callers must cast to byte[].
        /// </summary>
        public object NumToByteArray(long lNumber, long lLen)
        {
            var vReturnArray = new byte[lLen];

            //Convert any number into a byte array
            for (long i = 0; i <= lLen - 1; i++)
            {
                var iNum = lNumber % 256;
                lNumber = (lNumber / 256);
                vReturnArray[i] = (byte) iNum;
            }
            return vReturnArray;
        }

        public byte[][] DateToByte(DateTime dtDate)
        {
            //Change the date to a byte array that is supported in XSet
            byte[][] arrDate = { null, null };
            
            // The date is stored as the integer MMddyyyy in 3 bytes. For example, 12312024 fits
            // because 3 bytes hold at most 16777215. The time value HHmmss is at most 235959,
            // which also fits in 3 bytes.
            var vByteDate = (byte[])NumToByteArray(Convert.ToInt32(dtDate.ToString("MMddyyyy")), 3);
            var vByteTime = (byte[])NumToByteArray(Convert.ToInt32(dtDate.ToString("HHmmss")), 3);

            arrDate[0] = vByteDate;
            arrDate[1] = vByteTime;
            
            return arrDate;            
        }

        /// <summary>
        /// The log file path is relative to the current working directory. The file is opened even
        /// when logging is off.
        /// </summary>
        public void LogErrors(long lNumber, string strDescription, string strSource)
        {
            //Logs any errors to tracking file
            System.IO.TextWriter Ph;
            Ph = new System.IO.StreamWriter("XSETError.log");
            try
            {
                if (geLogging == enumLog.elogLogAll | geLogging == enumLog.elogLogErrors)
                {
                    Ph.Write("Date:" + DateTime.Now + "\t");
                    Ph.Write("Error #:" + lNumber + "\t");
                    Ph.Write("Description:" + strDescription + "\t");
                    Ph.Write("Source:" + strSource + "\t");
                    Ph.Write("\n");
                    Ph.Close();
                    // Setting this to null stops the finally block from closing the writer a
                    // second time.
                    Ph = null;
                }
            }
            catch (Exception e)
            {
                throw new Exception("An error occured in ByteStringToNumber: " + e);
            }
            finally
            {
                if (Ph != null)
                {
                    Ph.Close();
                }
            }
        }
    }
}
