using System;
using System.Text;

namespace ZENNEZO
{
    /// <summary>
    /// One AL3 file split into its policy transactions. A message runs from 1MHG to 3MTG and holds
    /// one transaction per 2TRG; each policy gets the text of its message header, its own groups
    /// and a message trailer, so it stands alone as an AL3 message.
    /// </summary>
    public class CAL3FileInfo
    {
        private CAL3PolicyInfoCollection mclsPolicies = new CAL3PolicyInfoCollection();
        private string mstrFilePath = "";
        private bool mbIsInValidFormat = true;

        public CAL3PolicyInfoCollection Policies
        {
            get { return mclsPolicies; }
        }

        public string FilePath
        {
            get { return mstrFilePath; }
        }

        public int PolicyCount
        {
            get { return mclsPolicies.Count; }
        }

        public int InvalidPolicyCount
        {
            get
            {
                int iTotal = 0;
                for (int i = 1; i <= mclsPolicies.Count; i++)
                {
                    if (!mclsPolicies.Item(i).IsValid)
                    {
                        iTotal++;
                    }
                }
                return iTotal;
            }
        }

        /// <summary>
        /// True while no message of the file has been found out of form.
        /// </summary>
        public bool IsInValidFormat
        {
            get { return mbIsInValidFormat; }
        }

        /// <summary>
        /// Reads the file group by group. Format problems go to clsExceptions and make the file
        /// invalid; the policies found are loaded whatever their own validity.
        /// </summary>
        public bool Load(CExceptionCollection clsExceptions, string strFilePath)
        {
            CAL3Reader clsReader = new CAL3Reader();
            string strHeader = null;
            string strContractNo = "";
            string strMessageNo = "";
            StringBuilder sbPolicy = null;

            mstrFilePath = strFilePath;
            try
            {
                clsReader.OpenFile(strFilePath);
                for (bool bMore = clsReader.MoveFirst(); bMore; bMore = clsReader.MoveNext())
                {
                    switch (clsReader.Group)
                    {
                        case MConstants.CST_AL3_MESSAGE_HEADER:
                            if (strHeader != null)
                            {
                                RecordError(clsExceptions, MConstants.CST_MSG_BAD_MESSAGE_TRAILER);
                            }
                            AddPolicy(sbPolicy, strHeader, strContractNo, strMessageNo);
                            sbPolicy = null;
                            strHeader = clsReader.Data;
                            strContractNo = clsReader.GetNiceField(MConstants.CST_AL3_CONTRACT_NO_START, MConstants.CST_AL3_CONTRACT_NO_LENGTH);
                            strMessageNo = clsReader.GetNiceField(MConstants.CST_AL3_MESSAGE_NUMBER_START, MConstants.CST_AL3_MESSAGE_NUMBER_LENGTH);
                            break;
                        case MConstants.CST_AL3_POLICY_HEADER:
                            if (strHeader == null && sbPolicy == null)
                            {
                                RecordError(clsExceptions, MConstants.CST_MSG_BAD_MESSAGE_HEADER);
                            }
                            AddPolicy(sbPolicy, strHeader, strContractNo, strMessageNo);
                            sbPolicy = new StringBuilder(clsReader.Data + "\r\n");
                            break;
                        case MConstants.CST_AL3_MESSAGE_TRAILER:
                            AddPolicy(sbPolicy, strHeader, strContractNo, strMessageNo);
                            sbPolicy = null;
                            strHeader = null;
                            strContractNo = "";
                            strMessageNo = "";
                            break;
                        default:
                            // A group before any 2TRG of its message is reported once; the groups
                            // are still gathered, so the policy shows its own "Missing 2TRG".
                            if (sbPolicy == null)
                            {
                                RecordError(clsExceptions, MConstants.CST_MSG_BAD_2TRG);
                                sbPolicy = new StringBuilder();
                            }
                            sbPolicy.Append(clsReader.Data + "\r\n");
                            break;
                    }
                }
                if (strHeader != null)
                {
                    RecordError(clsExceptions, MConstants.CST_MSG_BAD_MESSAGE_TRAILER);
                }
                AddPolicy(sbPolicy, strHeader, strContractNo, strMessageNo);
            }
            catch (Exception exc)
            {
                RecordError(clsExceptions, exc.Message);
            }
            finally
            {
                if (!clsReader.EOF)
                {
                    clsReader.Close();
                }
            }
            return mbIsInValidFormat;
        }

        private void AddPolicy(StringBuilder sbPolicy, string strHeader, string strContractNo, string strMessageNo)
        {
            bool bFatalError = false;
            CAL3PolicyInfo clsPolicy;

            if (sbPolicy != null)
            {
                clsPolicy = mclsPolicies.Add(strContractNo);
                clsPolicy.MessageNumber = strMessageNo;
                clsPolicy.Load((strHeader == null ? "" : strHeader + "\r\n") + sbPolicy.ToString() + MConstants.CST_AL3_MESSAGE_TRAILER_TEXT + "\r\n", ref bFatalError);
            }
        }

        private void RecordError(CExceptionCollection clsExceptions, string sDescription)
        {
            mbIsInValidFormat = false;
            clsExceptions.AddNew(CException.enumExceptionSeverity.esError, sDescription);
        }
    }
}
