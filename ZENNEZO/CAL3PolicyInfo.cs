/*
 * Parses one AL3 policy transaction from a text buffer and exposes its fields as read-only
 * properties. Load resets the parse state and steps a CAL3Reader over each line. ProcessAL3Line
 * dispatches on the group code (2TRG header, 5BPI policy, 5BIS and 9BIS insured, 5PPH prior
 * policy, 6DBD company codes, 6COM contact) and copies fixed-position fields into private strings.
 * Every problem goes through RecordError, which logs it to the policy's own exception collection
 * and clears the valid flag. DoExtraValidation then checks for required groups, and
 * ProcessingCategory and ProcessorType classify the transaction type read from 2TRG.
 */
using System;
using System.Data.SqlClient;
using VBA;
using TALROVEX;

namespace ZENNEZO
{
	public class CAL3PolicyInfo
	{
		private string mvarPolicyNumber;

		private string mvarNAICCode;
		
		/// <summary>
		/// Stays null until the first 6DBD group is read, so MultiNAICs returns null for policies
		/// without one. After that it holds each distinct code once, keyed by itself.
		/// </summary>
		private Collection mcolMultiNAICs;
		 
		private string mvarTransactionType;
		
		/// <summary>
		/// Read from the 2TRG header, where a blank field gives 0 and records an error.
		/// ProcessorType sends levels 1 and 2 to message logic.
		/// </summary>
		private int mnAutomationLevel;
		private string mstrAL3Data;
		private string mstrEffectiveDate;
		private string mstrExpirationDate;
		private string mstrPriorPolicyNumber;
		
		private string mstrPriorExpirationDate;
		
		private string mstrLOB;
		
		private string mstrLOBSubCode;
		
		private CNameInfo mclsInsuredName;
		
		private string mstrInsuredAddressLine1;
		private string mstrInsuredAddressLine2;
		private string mstrInsuredCity;
		private string mstrInsuredCounty;
		private string mstrInsuredState;
		private string mstrInsuredZipCode;
		private string mstrInsuredClientID;
		
		private string mstrInsuredPhone1;
		private string mstrInsuredPhone1Extension;
		
		private string mstrInsuredPhone2;
		
		private string mstrInsuredPhone2Extension;
		
		private string mstrProductCode;
		
		/// <summary>
		/// Load sets this true, and any RecordError call clears it. The constructor leaves it
		/// false, so IsValid is false until Load runs.
		/// </summary>
		private bool mbIsValid;
		private string mstrContractNo;
		
		private string mstrSubContractNo;
		private int mlngContractID;
		
		private string mstrPremiumAmount;
		
		private string mstrTransactionEffectiveDate;
		
		private string mstrInceptionDate;
		private string mstrNetChangeAmount;
		private string mstrProducerSubCode;
		private string mstrRenewalTerm;
		private string mstrPolicyVersion;
		private string mstrSequenceNumber;
		private string mstrMessageNumber;
		
		/// <summary>
		/// Set only from 2TRG and read when a 5BPI's line of business is FLOOD, so a 2TRG must come
		/// before such a 5BPI.
		/// </summary>
		private string mstrPolTypeRoutingCd;
		private CExceptionCollection mclsPolicyExceptions;
		
		/// <summary>
		/// These counters are reset at every 2TRG, so they describe only the groups read since the
		/// latest header.
		/// </summary>
		private bool mbHeaderFound;
		private bool mbLineSizeCorrect;
		private int mn5BPICount;
		private int mn5BISCount;
		public string SequenceNumber
		{
			get
			{
				return mstrSequenceNumber;
			}
		}
		public string MessageNumber
		{
			get
			{
				return mstrMessageNumber;
			}
			set
			{
				mstrMessageNumber = value;
				// An empty value is stored as "0", the same default the constructor sets.
				if (mstrMessageNumber == "")
				{
					mstrMessageNumber = "0";
				}
			}
		}
		public string InsuredFName
		{
			get
			{
				return mclsInsuredName.FullName;
			}
		}
		public string InsuredSortName
		{
			get
			{
				return mclsInsuredName.SortName;
			}
		}
		public CExceptionCollection ValidationErrors
		{
			get
			{
				return mclsPolicyExceptions;
			}
		}
		public string PolicyVersion
		{
			get
			{
				return mstrPolicyVersion;
			}
		}
		public string RenewalTerm
		{
			get
			{
				return mstrRenewalTerm;
			}
		}
		public string PremiumAmount
		{
			get
			{
				return mstrPremiumAmount;
			}
		}
		public string NetChangeAmount
		{
			get
			{
				return mstrNetChangeAmount;
			}
		}
		public string TransactionEffectiveDate
		{
			get
			{
				return mstrTransactionEffectiveDate;
			}
		}
		public string InceptionDate
		{
			get
			{
				return mstrInceptionDate;
			}
		}
		public string ProducerSubCode
		{
			get
			{
				return mstrProducerSubCode;
			}
		}
		/// <summary>
		/// Before Load runs, the level is 0 and the type is empty, which gives
		/// eProcessorCImportOtherLogic.
		/// </summary>
		public CAL3PolicyInfo.enumPolicyProcessorTypes ProcessorType
		{
			get
			{
				CAL3PolicyInfo.enumPolicyProcessorTypes eRet;

				// The automation level is checked first: level 1 or 2 gives message logic for any
				// transaction type. Otherwise "COM" gives commission logic, even though
				// ProcessingCategory files COM with the non-policy codes. For example, "ACR" or an
				// unlisted "XYZ" gives other logic, while "RWL", "NBQ" or "POL" gives policy
				// logic.
				if ((mnAutomationLevel == 1) || (mnAutomationLevel == 2))
				{
					eRet = enumPolicyProcessorTypes.eProcessorCImportMsgLogic;
				}
				else
				{
					if (mvarTransactionType.Equals("COM"))
					{
						eRet = enumPolicyProcessorTypes.eProcessorCImportCommissionLogic;
					}
					else
					{
						switch (ProcessingCategory)
						{
							case enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting:
								eRet = enumPolicyProcessorTypes.eProcessorCImportOtherLogic;
								break;
							case enumPolicyProcessingCategory.eUnknownProcessingCategory:
								eRet = enumPolicyProcessorTypes.eProcessorCImportOtherLogic;
								break;
							default:
								eRet = enumPolicyProcessorTypes.eProcessorCImportPolicyLogic;
								break;
						}

					}
					
				}
				return eRet;
			}
		}
		public CAL3PolicyInfo.enumPolicyProcessingCategory ProcessingCategory
		{
			get
			{
				CAL3PolicyInfo.enumPolicyProcessingCategory eRet;
				
				// Matching is exact and case-sensitive. An empty type, meaning no 2TRG has been
				// read, or any unlisted code falls to eUnknownProcessingCategory. PRT and PAB sit
				// among the non-policy codes but map to eRequiresPreviousToExist.
				switch(mvarTransactionType)
				{
					case "ARR" : eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;
					case "NRA" : eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;
					case "PCH" : eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;
					case "PNQ" : eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;
					case "POL" : eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;
					case "REI" : eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;
					case "REW" : eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;
					case "RIX" : eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;
					case "RNR" : eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;
					case "RWR" : eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;
					case "RWX" : eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;
					case "XLC" : eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;
					case "XLN" : eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;
					case "NOT" : eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;
					case "RES" : eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;
					case "XLP" : eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;
					case "NBS" : eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;
					case "OVN" : eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;
					case "SYN" : eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;

					case "RWL" : eRet = enumPolicyProcessingCategory.eRepresentsNewPolicy; break;
					
					case "NBQ" : eRet = enumPolicyProcessingCategory.eCreatesNewImageNoOverwriteExisting; break;
					case "PCQ": eRet = enumPolicyProcessingCategory.eCreatesNewImageNoOverwriteExisting; break;
					case "RRQ": eRet = enumPolicyProcessingCategory.eCreatesNewImageNoOverwriteExisting; break;
					case "RWQ": eRet = enumPolicyProcessingCategory.eCreatesNewImageNoOverwriteExisting; break;

					case "ACR": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "BND": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "CLI": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "CSQ": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "DBR": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "DBS": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "LNT": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "APV": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "BDC": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "BOR": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "BRQ": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "BRS": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "CER": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "COM": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "CON": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "DIV": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "DSP": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "EPI": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "ERR": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "IID": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "MEM": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "PRT": eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;
					case "REV": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "SNL": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "SOV": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "SYR": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "ADJ": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "BBA": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "BIL": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "SWP": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "PAB": eRet = enumPolicyProcessingCategory.eRequiresPreviousToExist; break;
					case "PMT": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;
					case "PAY": eRet = enumPolicyProcessingCategory.eNotPolicyDataRequiresExisting; break;


					default: eRet = enumPolicyProcessingCategory.eUnknownProcessingCategory; break;
				}
				
				return eRet;
			}
		}
		public string ContractNo
		{
			get
			{
				return mstrContractNo;
			}
			set
			{
				mstrContractNo = value;
			}
		}
		public string SubContractNo
		{
			get
			{
				return mstrSubContractNo;
			}
			set
			{
				mstrSubContractNo = value;
			}
		}
		public int ContractID
		{
			get
			{
				return mlngContractID;
			}
			set
			{
				mlngContractID = value;
			}
		}
		public string InsuredName
		{
			get
			{
				return mclsInsuredName.ACORDName;
			}
		}
		public string InsuredAddr1
		{
			get
			{
				return mstrInsuredAddressLine1;
			}
		}
		public string InsuredAddr2
		{
			get
			{
				return mstrInsuredAddressLine2;
			}
		}
		public string InsuredCity
		{
			get
			{
				return mstrInsuredCity;
			}
		}
		public string InsuredState
		{
			get
			{
				return mstrInsuredState;
			}
		}
		public string InsuredCounty
		{
			get
			{
				return mstrInsuredCounty;
			}
		}
		public string InsuredZipCode
		{
			get
			{
				return mstrInsuredZipCode;
			}
		}
		public string InsuredPhone1
		{
			get
			{
				return mstrInsuredPhone1;
			}
		}
		public string InsuredPhone1Ext
		{
			get
			{
				return mstrInsuredPhone1Extension;
			}
		}
		public string InsuredPhone2
		{
			get
			{
				return mstrInsuredPhone2;
			}
		}
		public string InsuredPhone2Ext
		{
			get
			{
				return mstrInsuredPhone2Extension;
			}
		}
		public string InsuredClientID
		{
			get
			{
				return mstrInsuredClientID;
			}
		}
		/// <summary>
		/// Set only by a 6COM group of the matching type and left empty otherwise; the fax and web
		/// fields below work the same way.
		/// </summary>
		private string mstrInsuredEmail = "";
		public string InsuredEmail
		{
			get
			{
				return mstrInsuredEmail;
			}
		}
		private string mstrInsuredFax = "";
		public string InsuredFax
		{
			get
			{
				return mstrInsuredFax;
			}
		}
		private string mstrInsuredFaxExt = "";
		public string InsuredFaxExt
		{
			get
			{
				return mstrInsuredFaxExt;
			}
		}

		private string mstrInsuredWebAddress = "";
		public string InsuredWebAddress
		{
			get
			{
				return mstrInsuredWebAddress;
			}
		}
		public bool PriorPolicyExists
		{
			get
			{
				// True only when a 5PPH group supplied a non-blank prior policy number.
				return (mstrPriorPolicyNumber.Length > 0);
			}
		}
		public string LOBCode
		{
			get
			{
				return mstrLOB;
			}
		}
		public string LOBSubCode
		{
			get
			{
				return mstrLOBSubCode;
			}
		}
		public string ProductCode
		{
			get
			{
				return mstrProductCode;
			}
		}
		public bool IsValid
		{
			get
			{
				return mbIsValid;
			}
		}
		public bool IsQuote
		{
			get
			{
				bool eRet;
				// These are the same four codes that ProcessingCategory maps to
				// eCreatesNewImageNoOverwriteExisting.
				if (mvarTransactionType.Equals("NBQ") || mvarTransactionType.Equals("PCQ") || mvarTransactionType.Equals("RRQ") || mvarTransactionType.Equals("RWQ"))
				{
					eRet = true;
				}
				else
				{
					eRet = false;
				}
				return eRet;
			}
		}
		public string PreviousPolicyNumber
		{
			get
			{
				return mstrPriorPolicyNumber;
			}
		}
		public string PreviousExpirationDate
		{
			get
			{
				return mstrPriorExpirationDate;
			}
		}
		
		public string EffectiveDate
		{
			get
			{
				return mstrEffectiveDate;
			}
		}
		public string ExpirationDate
		{
			get
			{
				return mstrExpirationDate;
			}
		}
		public string AL3Data
		{
			get
			{
				return mstrAL3Data;
			}
		}
		public int AutomationLevel
		{
			get
			{
				return mnAutomationLevel;
			}
		}
		public string TransactionType
		{
			get
			{
				return mvarTransactionType;
			}
		}
		public string NAICCode
		{
			get
			{
				return mvarNAICCode;
			}
		}
		public string PolicyNumber
		{
			get
			{
				return mvarPolicyNumber;
			}
		}
		public Collection MultiNAICs
		{
			get
			{
				return mcolMultiNAICs;
			}
		}
		public bool Load(string strBuffer, ref bool bOutFatalErrorOccured)
		{
			try
			{
				CAL3Reader mclsAL3Reader = new CAL3Reader();
				
				// Only the header, counters, validity and line-size state are reset here. Policy,
				// insured and contact fields, the name object and the exception collection keep
				// values from an earlier Load on the same instance until a new group overwrites
				// them.
				mstrAL3Data = strBuffer;
				mbHeaderFound = false;
				mstrSequenceNumber = "0";
				mvarTransactionType = "";
				mnAutomationLevel = 0;
				mn5BPICount = 0;
				mn5BISCount = 0;
				mbLineSizeCorrect = true;
				mbIsValid = true;
				
				mclsAL3Reader.OpenString(strBuffer);
				
				// If MoveFirst returns false, no line is processed, and only DoExtraValidation's
				// errors apply, starting with "Missing 2TRG".
				for (bool moreLines = mclsAL3Reader.MoveFirst(); moreLines; moreLines = mclsAL3Reader.MoveNext())
				{
					ProcessAL3Line(mclsPolicyExceptions, mclsAL3Reader);
				}
				mclsAL3Reader.Close();

				// This check must run after the loop, because it looks for groups that never
				// appeared.
				DoExtraValidation(mclsPolicyExceptions);

				return mbIsValid;
			}
			catch (SqlException exc)
			{
				// Only SqlException is wrapped here. Any other exception, such as a
				// FormatException from the automation level, reaches the caller unchanged.
				throw new Exception("Error occured during parsing of AL3 policy: " + exc.Message);
			}
		}
		private void ProcessAL3Line(CExceptionCollection clsExceptions, CAL3Reader clsReader)
		{
			// Lines with a blank group are skipped without touching the line-size flag.
			if (clsReader.Group.Equals(""))
			{
				//do nothing - blank group
			}
			else
			{
				// Once one group has a wrong length, this flag stays false. That line's fields are
				// not read, and DoExtraValidation later folds the flag into the result.
				mbLineSizeCorrect = (mbLineSizeCorrect && clsReader.GroupLengthIsCorrect);
				if (!clsReader.GroupLengthIsCorrect)
				{
					RecordError(clsExceptions, "Can not determine ACORD Group Length for Group " + clsReader.Group);
				}
				else
				{
					if (clsReader.Group == "2TRG")
					{
						// The field arguments are a start position and a width within the line. A
						// blank sequence number becomes "0".
						mstrSequenceNumber = clsReader.GetNiceField(143, 4);
						mstrPolTypeRoutingCd = clsReader.GetNiceField(25, 1);
						if (mstrSequenceNumber.Equals(""))
						{
							mstrSequenceNumber = "0";
						}
						mvarTransactionType = clsReader.GetNiceField(168, 3);
						// "0" is prefixed so that a blank field converts instead of throwing. A
						// blank field gives "0", which becomes 0 and triggers the error below, and
						// "3" gives "03", which becomes 3. A non-digit character still throws.
						mnAutomationLevel = System.Convert.ToInt32("0" + clsReader.GetNiceField(22, 1, false, false));
						if (mnAutomationLevel == 0)
						{
							RecordError(clsExceptions, "Invalid 2TRG04 - Not a valid Automation level");
						}
						// ProcessingCategory reads mvarTransactionType, so the type must already
						// be set, as it is above. An unknown type is an error only at level 3.
						if (ProcessingCategory == CAL3PolicyInfo.enumPolicyProcessingCategory.eUnknownProcessingCategory && mnAutomationLevel == 3)
						{
							RecordError(clsExceptions, "Invalid 2TRG25 - Not a Valid Cycle Business Purpose");
						}
						// The 8-wide field is preferred, and the 6-wide field at 161 is used only
						// when it is blank.
						mstrTransactionEffectiveDate = clsReader.GetNiceField(205, 8);
						if (mstrTransactionEffectiveDate.Equals(""))
						{
							mstrTransactionEffectiveDate = clsReader.GetNiceField(161, 6);
						}
						mbHeaderFound = true;
						// Resetting here means a second 2TRG restarts the duplicate checks for
						// 5BPI and 5BIS, so the second header's groups raise no "Multiple" error.
						mn5BPICount = 0;
						mn5BISCount = 0;
					}
					else if (clsReader.Group == "5BPI")
					{
						// Only the first 5BPI since the header is read. The second records a
						// single "Multiple 5BPI Groups" error, and any later one is ignored
						// silently.
						mn5BPICount = mn5BPICount + 1;
						if (mn5BPICount == 1)
						{
							mvarPolicyNumber = clsReader.GetNiceField(31, 25);
							mvarNAICCode = clsReader.GetNiceField(66, 6);
							mstrLOB = clsReader.GetNiceField(72, 5);
							// FLOOD becomes FLDP when the 2TRG routing code is P in either case,
							// and FLDC for any other code.
							if (mstrLOB.ToUpper().Equals("FLOOD"))
							{
								if (mstrPolTypeRoutingCd.ToUpper().Equals("P"))
								{
									mstrLOB = "FLDP";
								}
								else
								{
									mstrLOB = "FLDC";
								}
								
							}
							mstrLOBSubCode = clsReader.GetNiceField(77, 4);
							mstrProductCode = clsReader.GetNiceField(144, 4);
							mstrProducerSubCode = clsReader.GetNiceField(93, 8, true, false);
							// This overwrites any value given to SubContractNo through its setter
							// before Load.
							mstrSubContractNo = mstrProducerSubCode;
							mstrInceptionDate = clsReader.GetNiceField(101, 8);
							mstrNetChangeAmount = clsReader.GetNiceField(124, 12);
							mstrPremiumAmount = clsReader.GetNiceField(286, 12);
							mstrRenewalTerm = clsReader.GetNiceField(109, 3);
							mstrPolicyVersion = clsReader.GetNiceField(208, 4);
							mstrEffectiveDate = clsReader.GetNiceField(258, 8);
							// Each date prefers its 8-wide field and falls back to a 6-wide field
							// when that is blank.
							if (mstrEffectiveDate.Equals(""))
							{
								mstrEffectiveDate = clsReader.GetNiceField(81, 6);
							}
							mstrExpirationDate = clsReader.GetNiceField(266, 8);
							if (mstrExpirationDate.Equals(""))
							{
								mstrExpirationDate = clsReader.GetNiceField(87, 6);
							}
							// The policy-number suffix goes on the later messages only.
							// AddPolicyNumberToMessage returns empty text when no number was
							// found.
							if (mvarPolicyNumber.Equals(""))
							{
								RecordError(clsExceptions, "Invalid 5BPI - No Policy Number");
							}
							if (mvarNAICCode.Equals(""))
							{
								RecordError(clsExceptions, "Invalid 5BPI - No Writing Company Number" + AddPolicyNumberToMessage());
							}
							if (mstrEffectiveDate.Equals(""))
							{
								RecordError(clsExceptions, "Invalid 5BPI - No Effective Date" + AddPolicyNumberToMessage());
							}
							if (mstrExpirationDate.Equals(""))
							{
								RecordError(clsExceptions, "Invalid 5BPI - No Expiration Date" + AddPolicyNumberToMessage());
							}
						}
						else if (mn5BPICount == 2)
						{
							RecordError(clsExceptions, "Multiple 5BPI Groups");
						}
					}
					else if (clsReader.Group == "5BIS")
					{
						mn5BISCount = mn5BISCount + 1;
						if (mn5BISCount == 1)
						{
							// A blank name records an error and leaves the name object as
							// constructed; the client ID is read either way.
							string strName = clsReader.GetNiceField(31, 60, false);
							if (strName.Length == 0)
							{
								RecordError(clsExceptions, "Invalid 5BIS - No Insured Name");
							}
							else
							{
								mclsInsuredName.ParseACORDName(strName, "");
							}
							mstrInsuredClientID = clsReader.GetNiceField(121, 30);
						}
						else if (mn5BISCount == 2)
						{
							RecordError(clsExceptions, "Multiple 5BIS Groups");
						}
					}
					else if (clsReader.Group == "9BIS")
					{
						// 9BIS has no counter, so each occurrence overwrites the address and phone
						// fields and the last one wins.
						mstrInsuredAddressLine1 = clsReader.GetNiceField(31, 30);
						mstrInsuredAddressLine2 = clsReader.GetNiceField(61, 30);
						mstrInsuredPhone1 = clsReader.GetNiceField(121, 14);
						mstrInsuredPhone1Extension = clsReader.GetNiceField(239, 10);
						mstrInsuredPhone2 = clsReader.GetNiceField(135, 14);
						mstrInsuredPhone2Extension = clsReader.GetNiceField(249, 10);
						mstrInsuredCity = clsReader.GetNiceField(91, 19);
						mstrInsuredState = clsReader.GetNiceField(110, 2);
						mstrInsuredZipCode = clsReader.GetNiceField(112, 9);
						mstrInsuredCounty = clsReader.GetNiceField(149, 19);
					}
					else if (clsReader.Group == "5PPH")
					{
						// The same holds here: the last 5PPH wins.
						mstrPriorExpirationDate = clsReader.GetNiceField(120, 8);
						mstrPriorPolicyNumber = clsReader.GetNiceField(57, 25);
					}
					else if (clsReader.Group == "6DBD")
					{
						Main clsMain = new Main();
						if (mcolMultiNAICs == null)
						{
							mcolMultiNAICs = clsMain.CreateVBACollection();
						}
						string sNAIC = clsReader.GetNiceField(118, 6);
						// The code serves as both item and key, so a code repeated across 6DBD
						// groups is kept once.
						if (!MUtility.CollectionContainsKey(mcolMultiNAICs, sNAIC))
						{
							mcolMultiNAICs.Add(sNAIC, sNAIC);
						}
					}
					else if (clsReader.Group == "6COM")
					{
						int i = 0;
						string sCommunicationType = clsReader.GetNiceField(31, 5);
						// The type is compared exactly and any other type is ignored. A later
						// group of the same type overwrites the earlier value.
						if (sCommunicationType == "EMAIL")
						{
							mstrInsuredEmail = clsReader.GetNiceField(36, 300);
						}
						else if (sCommunicationType == "FAX")
						{
							string sTemp = clsReader.GetNiceField(36, 300);
							// Fax text of up to 10 characters is kept whole. Longer text is split
							// on spaces, and pieces are joined until the number reaches 10
							// characters. The first non-empty piece after that becomes the
							// extension. For example, "123 456 7890 55" gives fax "1234567890" and
							// extension "55".
							if (sTemp.Length <= 10)
							{
								mstrInsuredFax = sTemp;
							}
							else
							{
								string[] arrTemp = sTemp.Split(' ');
								mstrInsuredFax = arrTemp[0];
								i = 1;
								while (mstrInsuredFax.Length < 10 && i < arrTemp.Length)
								{
									mstrInsuredFax = mstrInsuredFax + arrTemp[i];
									i += 1;
								}
								for (int ctr = i; ctr < arrTemp.Length; ctr++)
								{
									if (arrTemp[ctr] != "")
									{
										mstrInsuredFaxExt = arrTemp[ctr];
										break;
									}
								}
							}
						}
						else if (sCommunicationType == "WWW")
						{
							mstrInsuredWebAddress = clsReader.GetNiceField(36, 300);
						}
					}
				}
			}
		}
		private void DoExtraValidation(CExceptionCollection clsExceptions)
		{
			// A missing header is an error for every transaction.
			if (!mbHeaderFound)
			{
				RecordError(clsExceptions, "Missing 2TRG");
			}
			// The required-group checks apply only when ProcessorType selects policy logic.
			// Message, commission and other transactions may omit 5BPI and 5BIS without error.
			if (ProcessorType == enumPolicyProcessorTypes.eProcessorCImportPolicyLogic)
			{
				if (mn5BPICount == 0)
				{
					RecordError(clsExceptions, "Missing 5BPI");
				}
				if (mn5BISCount == 0)
				{
					RecordError(clsExceptions, "Missing 5BIS");
				}
				if (mstrLOB.Length == 0)
				{
					RecordError(clsExceptions, "Missing Line of Business from 5BPI");
				}
			}
			
			mbIsValid = mbIsValid && mbLineSizeCorrect;
		}
		private void RecordError(CExceptionCollection clsExceptions, string sDescription)
		{
			// Every recorded problem has error severity and makes the policy invalid.
			mbIsValid = false;
			clsExceptions.AddNew(CException.enumExceptionSeverity.esError, sDescription);
		}
		private string AddPolicyNumberToMessage()
		{
			string result = "";
			if (mvarPolicyNumber.Length > 0)
			{
				result = " (policy number = " + mvarPolicyNumber + ")";
			}
			return result;
		}
		
		public CAL3PolicyInfo()
		{
			mclsInsuredName = new CNameInfo();
			// Most string fields start empty, so their properties return "" before Load. The
			// validity and line-size flags start false until Load sets them true.
			mstrMessageNumber = "0";			
			mstrSequenceNumber = "0";
			mclsPolicyExceptions = new CExceptionCollection();
			mvarPolicyNumber = "";
			mvarNAICCode = "";
			mvarTransactionType = "";
			mnAutomationLevel = 0;
			mstrAL3Data = "";
			mstrEffectiveDate = "";
			mstrExpirationDate = "";
			mstrPriorPolicyNumber = "";
			mstrPriorExpirationDate = "";
			mstrLOB = "";
			mstrLOBSubCode = "";
			mstrInsuredAddressLine1 = "";
			mstrInsuredAddressLine2 = "";
			mstrInsuredCity = "";
			mstrInsuredCounty = "";
			mstrInsuredState = "";
			mstrInsuredZipCode = "";
			mstrInsuredClientID = "";
			mstrInsuredPhone1 = "";
			mstrInsuredPhone1Extension = "";
			mstrInsuredPhone2 = "";
			mstrInsuredPhone2Extension = "";
			mstrProductCode = "";
			mbIsValid = false;
			mstrContractNo = "";
			mstrPremiumAmount = "";
			mstrTransactionEffectiveDate = "";
			mstrInceptionDate = "";
			mstrNetChangeAmount = "";
			mstrProducerSubCode = "";
			mstrRenewalTerm = "";
			mstrPolicyVersion = "";
			mbHeaderFound = false;
			mbLineSizeCorrect = false;
			mn5BPICount = 0;
			mn5BISCount = 0;
			mcolMultiNAICs = null;
		}


		/// <summary>
		/// ProcessingCategory is the only code here that produces these values.
		/// </summary>
		public enum enumPolicyProcessingCategory
		{
			eUnknownProcessingCategory = 0,
			eRequiresPreviousToExist = 1,
			eRepresentsNewPolicy = 2,
			eCreatesNewImageNoOverwriteExisting = 3,
			eNotPolicyDataRequiresExisting = 4
		}

		public enum enumPolicyProcessorTypes
		{
			eProcessorCImportMsgLogic = 1,
			eProcessorCImportPolicyLogic = 2,
			eProcessorCImportCommissionLogic = 3,
			eProcessorCImportOtherLogic = 4,
			/// <summary>
			/// These later names are aliases that share values, so Policy, ptPrimary and
			/// eProcessorCImportPolicyLogic compare equal.
			/// </summary>
			CompanyMessages = eProcessorCImportMsgLogic,
			Policy = eProcessorCImportPolicyLogic,
			ptPrimary = eProcessorCImportPolicyLogic,
			Commission = eProcessorCImportCommissionLogic
		}
	}
}
