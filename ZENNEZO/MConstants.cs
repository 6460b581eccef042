using System;

namespace ZENNEZO
{
	// ----------------------------------------------------------------------
	//  DESCRIPTION:  Constant Values used in the ZENNEZO Library
	// ----------------------------------------------------------------------

	public class MConstants
	{
		// --- AL3 Header and Trailer block constants
		public const string CST_AL3_MESSAGE_HEADER = "1MHG";
		/// <summary>
		/// The text of CST_MSG_BAD_MESSAGE_TRAILER names this tag literally, so a change here must
		/// be matched in that message.
		/// </summary>
		public const string CST_AL3_MESSAGE_TRAILER = "3MTG";
		/// <summary>
		/// Both parts are constants, so the concatenation is folded at compile time and the field
		/// stays a single const string. The record opens with CST_AL3_MESSAGE_TRAILER and is padded
		/// with spaces to a fixed width, so changing the padding changes the record length.
		/// </summary>
		public const string CST_AL3_MESSAGE_TRAILER_TEXT = "3MTG240           00" + "                                                                                                                                                                                                                            ";

		// --- AL3 Policy Header constants
		public const string CST_AL3_POLICY_HEADER = "2TRG";
		/// <summary>
		/// 2TAG, 2TCG, 2GCG and 2ACI are further policy header tags kept beside 2TRG.
		/// CST_MSG_BAD_2TRG names only 2TRG, so its text covers none of these.
		/// </summary>
		public const string CST_AL3_POLICY_HEADER_2TAG = "2TAG";
		public const string CST_AL3_POLICY_HEADER_2TCG = "2TCG";
		public const string CST_AL3_POLICY_HEADER_2GCG = "2GCG";
		public const string CST_AL3_POLICY_HEADER_2ACI = "2ACI";

		// --- AL3 Policy Information constants
		public const string CST_AL3_POLICY_INFO = "5BPI";

		// --- AL3 Previous Policy Information constants
		public const string CST_AL3_PREVIOUS_POLICY_INFO = "5PPH";

		// --- AL3 Basic Insured Information constants
		public const string CST_AL3_BASIC_INSURED_INFO = "5BIS";

		// --- AL3 Additional Insured Information constants
		public const string CST_AL3_ADDITIONAL_INSURED_INFO = "9BIS";

		// --- AL3 DBill Information constants
		public const string CST_AL3_DBILL_LINE_ITEM = "6DBD";

		// --- AL3 Rolldex Insured Information constants
		public const string CST_AL3_ROLLODEX_INSURED_INFO = "6COM";

		// --- location constants for the AL3 fields

		// --- AL3 Policy Header constants
		public const short CST_AL3_CONTRACT_NO_START = 47;
		// --- Length of the Contract Number in the AL3 record
		public const short CST_AL3_CONTRACT_NO_LENGTH = 10;
		// --- Start position of SubContract Number in AL3 Policy Header record (2TAG)
		public const short CST_AL3_SUB_CONTRACT_NO_START = 73;
		// --- Length of SubContract Number in AL3 Policy Header record (2TAG)
		public const short CST_AL3_SUB_CONTRACT_NO_LENGTH = 10;

		// --- AL3 Policy Information constants
		// --- Start position of Policy Number in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_NUMBER_START = 31;
		// --- Length of Policy Number in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_NUMBER_LENGTH = 25;
		// --- Start position of Company Code in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_COMPANY_CODE_START = 66;
		// --- Length of Company Code in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_COMPANY_CODE_LENGTH = 6;
		// --- Start position of Transaction Type in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_TRANSACTION_TYPE_START = 168;
		// --- Length of Transaction Type in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_TRANSACTION_TYPE_LENGTH = 3;
		// --- Start position of Automation Level in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_AUTOMATION_LEVEL_START = 22;
		// --- Length of Automation Level in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_AUTOMATION_LEVEL_LENGTH = 1;
		// --- Start position of Transaction Effective Date in RLH_AL3POLICYINFO (5BPI) record (pre-1.5 format)
		public const short CST_AL3_TRANSACTION_EFFECTIVE_DATE_START_23 = 161;
		// --- Length of Transaction Effective Date in RLH_AL3POLICYINFO (5BPI) record (pre-1.5 format)
		public const short CST_AL3_TRANSACTION_EFFECTIVE_DATE_LENGTH_23 = 6;
		// --- Start position of Transaction Effective Date in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_TRANSACTION_EFFECTIVE_DATE_START = 205;
		// --- Length of Transaction Effective Date in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_TRANSACTION_EFFECTIVE_DATE_LENGTH = 8;
		// --- Start position of Message Number in RLH_AL3HEADER (1MHG) record
		public const short CST_AL3_MESSAGE_NUMBER_START = 79;
		// --- Length of Message Number in RLH_AL3HEADER (1MHG) record
		public const short CST_AL3_MESSAGE_NUMBER_LENGTH = 6;
		// --- Start position of Sequence Number in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_SEQUENCE_NUMBER_START = 143;
		// --- Length of Sequence Number in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_SEQUENCE_NUMBER_LENGTH = 4;
		// --- Start position of Policy Type/Routing Code in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_TYPE_ROUTING_CODE_START = 25;
		// --- Length of Policy Type/Routing Code in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_TYPE_ROUTING_CODE_LENGTH = 1;

		// --- AL3 Basic Insured Information constants
		// --- Start position of Named Insured in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_NAME_START = 31;
		// --- Length of Named Insured in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_NAME_LENGTH = 60;
		// Start position of Address Line 1 in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_ADDR1_START = 31;
		// --- Length of Address Line 1 in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_ADDR1_LENGTH = 30;
		// --- Start position of Address Line 2 in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_ADDR2_START = 61;
		// --- Length of Address Line 2 in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_ADDR2_LENGTH = 30;
		// --- Start position of City in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_CITY_START = 91;
		// --- Length of City in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_CITY_LENGTH = 19;
		// --- Start position of State in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_STATE_START = 110;
		// --- Length of State in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_STATE_LENGTH = 2;
		// --- Start position of Zip Code in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_ZIPCODE_START = 112;
		// --- Length of Zip Code in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_ZIPCODE_LENGTH = 9;
		// --- Start position of County in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_COUNTY_START = 149;
		// --- Length of County in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_COUNTY_LENGTH = 19;
		// --- Start position of Phone 1 in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_PHONE1_START = 121;
		// --- Length of Phone 1 in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_PHONE1_LENGTH = 14;
		// --- Start position of Phone 2 in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_PHONE2_START = 135;
		// --- Length of Phone 2 in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_PHONE2_LENGTH = 14;
		// --- Start position of Phone 1 Extension in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_PHONE1EXT_START = 239;
		// --- Length of Phone 1 Extension in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_PHONE1EXT_LENGTH = 10;
		// --- Start position of Phone 2 Extension in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_PHONE2EXT_START = 249;
		// --- Length of Phone 2 Extension in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_PHONE2EXT_LENGTH = 10;
		// --- Start position of Client ID in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_CLIENTID_START = 121;
		// --- Length of Client ID in RLH_AL3BASICINSURED (5BIS) record
		public const short CST_AL3_INSURED_CLIENTID_LENGTH = 30;

		// --- AL3 Previous Policy Information constants
		// --- Start position of Prev Policy Number in RLH_AL3PREVPOLICYINFO (5PPH) record
		public const short CST_AL3_PREV_POLICY_NUMBER_START = 57;
		// --- Length of Prev Policy Number in RLH_AL3PREVPOLICYINFO (5PPH) record
		public const short CST_AL3_PREV_POLICY_NUMBER_LENGTH = 25;
		// --- Start position of Prev Exp Date in RLH_AL3PREVPOLICYINFO (5PPH) record
		public const short CST_AL3_PREV_EXP_DATE_START = 120;
		// --- Length of Prev Exp Date in RLH_AL3PREVPOLICYINFO (5PPH) record
		public const short CST_AL3_PREV_EXP_DATE_LENGTH = 8;

		// --- AL3 Policy Information constants
		// --- Start position of Policy Inception Date in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_INCEPTION_DATE_START = 101;
		// --- Length of Policy Inception Date in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_INCEPTION_DATE_LENGTH = 8;
		// --- Start position of Policy Effective Date in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_OLD_EFFECTIVE_DATE_START = 81;
		// --- Length of Policy Effective Date in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_OLD_EFFECTIVE_DATE_LENGTH = 6;
		// --- Start position of Policy Expiration Date in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_OLD_EXPIRATION_DATE_START = 87;
		// --- Length of Policy Expiration Date in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_OLD_EXPIRATION_DATE_LENGTH = 6;
		// --- Start position of Policy Effective Date in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_EFFECTIVE_DATE_START = 258;
		// --- Length of Policy Effective Date in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_EFFECTIVE_DATE_LENGTH = 8;
		// --- Start position of Policy Expiration Date in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_EXPIRATION_DATE_START = 266;
		// --- Length of Policy Expiration Date in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_EXPIRATION_DATE_LENGTH = 8;
		// --- Start position of Policy LOB Code in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_LOB_CODE_START = 72;
		// --- Length of Policy LOB Code in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_LOB_CODE_LENGTH = 5;
		// --- Start position of Policy LOB Subcode in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_LOB_SUBCODE_START = 77;
		// --- Length of Policy LOB Subcode in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_LOB_SUBCODE_LENGTH = 4;
		// --- Start position of Policy Producer Subcode in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_PRODUCER_SUBCODE_START = 93;
		// --- Length of Policy Producer Subcode in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_PRODUCER_SUBCODE_LENGTH = 8;
		// --- Start position of Policy Product Code in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_PRODUCT_CODE_START = 144;
		// --- Length of Policy Product Code in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_PRODUCT_CODE_LENGTH = 4;
		// --- Start position of Policy Current Term Amount in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_CURRENT_TERM_AMOUNT_START = 112;
		// --- Length of Policy Current Term Amount in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_CURRENT_TERM_AMOUNT_LENGTH = 12;
		// --- Start position of Policy Net Change Amount in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_NET_CHANGE_AMOUNT_START = 124;
		// --- Length of Policy Net Change Amount in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_NET_CHANGE_AMOUNT_LENGTH = 12;
		// --- Start position of Premium Amount in RLH_AL3DBILLITEMS (5BPI) record
		public const short CST_AL3_POLICY_PREMIUM_AMOUNT_START = 286;
		// --- Length of Premium Amount in RLH_AL3DBILLITEMS (5BPI) record
		public const short CST_AL3_POLICY_PREMIUM_AMOUNT_LENGTH = 12;
		// --- Start position of Renew Term in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_RENEWAL_TERM_START = 109;
		// --- Length of Renew Term in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_RENEWAL_TERM_LENGTH = 3;
		// --- Start position of Policy Version in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_VERSION_START = 208;
		// --- Length of Policy Version in RLH_AL3POLICYINFO (5BPI) record
		public const short CST_AL3_POLICY_VERSION_LENGTH = 4;

		// --- AL3 DBill Information constants
		// --- Start position of DBill Company Code Number in RLH_AL3DBILL (6DBD) record
		public const short CST_AL3_DBILL_COMPANY_CODE_START = 118;
		// --- Start position of 6COM Type in RLH_AL3ROLLODEXINSURED (6COM) record
		public const int CST_AL3_6COM_TYPE_START = 31;
		// --- Length of 6COM Type in RLH_AL3ROLLODEXINSURED (6COM) record
		public const int CST_AL3_6COM_TYPE_LENGTH = 5;
		// --- Start position of 6COM Entry(s) in RLH_AL3ROLLODEXINSURED (6COM) record
		public const int CST_AL3_6COM_ENTRY_START = 36;
		// --- Length of 6COM Entry in RLH_AL3ROLLODEXINSURED (6COM) record
		public const int CST_AL3_6COM_ENTRY_LENGTH = 300;
		// --- Error Message for invalid 1MHG header.
		public const string CST_MSG_BAD_MESSAGE_HEADER = "Invalid AL3 - Missing 1MHG header";
		// --- Error Message for invalid 3MTG header.
		public const string CST_MSG_BAD_MESSAGE_TRAILER = "Invalid AL3 - Missing 3MTG trailer";
		// --- Error Message for invalid 2TRG header.
		public const string CST_MSG_BAD_2TRG = "Missing or out of order 2TRG";
	}
}
