using System;
using System.Collections.Generic;
using ADODB;
using ZENNEZO;
using MelnoZa;
using TalleVo;
using Recordset = ADODB.Recordset;
namespace GalbeNia
{
	/// <summary>
	/// Converts an AL3 message into xSET data, the reverse of CMain. Each group is written, in key
	/// order, through its AL3Conv mapping rows into the xSET row that matches it on the key fields
	/// of CAL3Config, or into a new row. A group with no mapping is kept as a CompanyUnique row and
	/// a 5RMK group as a Remarks row, tied to the row of their parent group by refXSetID. Rows the
	/// xSET held before and the message did not update are removed at the end.
	/// </summary>
	public class CPhxAL3ToXSet : MMain, IAL3ToXSetConverter
	{
		// Columns of one mapping row, as read by ReadMapping.
		private const int MAP_SEQ = 0, MAP_PATH = 1, MAP_LEVEL = 2, MAP_CODE = 3, MAP_XOR = 4, MAP_RECORDSET = 5, MAP_RELATION = 6;

		private CExceptionCollection mclsExceptions = new CExceptionCollection();
		/// <summary>
		/// Set, a "?" value means unknown and the stored value is kept (see CTransactionRecord);
		/// not set, a "?" value is read as blank.
		/// </summary>
		private bool mbQMProcessing;

		public CExceptionCollection Exceptions
		{
			get { return mclsExceptions; }
		}

		public bool QMProcessing
		{
			set { mbQMProcessing = value; }
		}

		public bool Convert(AL3 clsAL3, string sBaseLOB, CXSet clsXSet, Recordset rsConfig, CCodeList clsCodeList, CAL3Config clsAL3Config)
		{
			CTransaction clsTransaction = new CTransaction();
			// Taken before any change: the rows of the xSET this message replaces.
			VBA.Collection colBaseXSetIDs = clsTransaction.GetBaseXSETIDS(clsXSet);
			// The mapping and the code list were loaded for the base line of business when there is one.
			string sLOB = (sBaseLOB ?? "").Length > 0 ? sBaseLOB : clsXSet.LOB;
			// Each converted group leaves its XSetID in the AL3 reference list under its key, where
			// its child groups find the row they belong to.
			clsAL3.ClearReference();
			foreach (string sKey in GroupKeysParentsFirst(clsAL3))
			{
				string sGroup = sKey.Substring(2, 4);
				try
				{
					string sParentKey = clsAL3.Parent(sKey);
					List<string[]> aMapping = ReadMapping(rsConfig, sGroup);
					// Message headers (groups 1 to 3) without a mapping are not policy data.
					if (aMapping.Count == 0 && sGroup[0] < '5')
					{
						continue;
					}
					// A group whose parent was not converted has no row to belong to.
					if (clsTransaction.ContainsIgnoredGroup(sParentKey) || (aMapping.Count > 0 && mbQMProcessing && clsAL3.IsQuestionMarkRow(sKey)))
					{
						clsTransaction.AddIgnoredGroup(sKey);
						continue;
					}
					string sParentXSetID = ReferenceValue(clsAL3, sParentKey);
					if (aMapping.Count == 0)
					{
						// The raw record keeps the group's own name and its place in the message.
						string sRawData = clsAL3.Row(sKey);
						AddRow(clsXSet, "CompanyUnique", sParentXSetID, "GroupName", sRawData.Substring(0, 4), "RawData", sRawData);
					}
					else if (sGroup == "5RMK")
					{
						List<object> aFieldValues = new List<object>();
						foreach (string[] aField in aMapping.FindAll(a => !IsHeader(a)))
						{
							object vValue = ValueGet(clsAL3, sKey, sGroup + aField[MAP_SEQ]);
							if (vValue != null && !"?".Equals(vValue))
							{
								aFieldValues.Add(aField[MAP_PATH]);
								aFieldValues.Add(vValue);
							}
						}
						AddRow(clsXSet, "Remarks", sParentXSetID, aFieldValues.ToArray());
					}
					else
					{
						string sXSetID = ProcessGroup(clsAL3, sKey, sGroup, sParentXSetID, clsXSet, rsConfig, aMapping, clsCodeList, clsAL3Config, clsTransaction, sLOB);
						if (sXSetID.Length > 0)
						{
							clsAL3.SetRefernceValue(sKey, sXSetID);
						}
					}
				}
				catch (Exception ex)
				{
					clsTransaction.AddIgnoredGroup(sKey);
					mclsExceptions.AddNew(CException.enumExceptionSeverity.esError, "CPhxAL3ToXSet.Convert: group " + sKey.Trim() + " was not converted. " + ex.Message);
				}
			}

			clsTransaction.PolicyGroups = clsAL3.PolicyGroups;
			clsTransaction.DeleteOldRecords(clsXSet, rsConfig, clsAL3Config, colBaseXSetIDs);

			// Values the AL3 model could not read (dates out of range) are reported with the rest.
			CExceptionCollection clsAL3Errors = clsAL3.GetErrorMessages();
			for (int i = 1; clsAL3Errors != null && i <= clsAL3Errors.Count; i++)
			{
				mclsExceptions.Add(clsAL3Errors.Item(i));
			}
			return mclsExceptions.Count == 0;
		}

		/// <summary>
		/// The message's group keys, each after its parent's. The AL3 model's sort puts a group next
		/// to its parent group, but a grandchild whose parent reference sorts lower comes before its
		/// parent; such a key waits until its parent has been taken.
		/// </summary>
		private static List<string> GroupKeysParentsFirst(AL3 clsAL3)
		{
			List<string> aPending = new List<string>();
			string sKey;
			while ((sKey = clsAL3.GetNextGroupKey()) != "")
			{
				aPending.Add(sKey);
			}
			List<string> aKeys = new List<string>();
			while (aPending.Count > 0)
			{
				int iPending = aPending.Count;
				foreach (string sPending in aPending.ToArray())
				{
					string sParentKey = clsAL3.Parent(sPending);
					if (sParentKey == sPending || !aPending.Contains(sParentKey))
					{
						aPending.Remove(sPending);
						aKeys.Add(sPending);
					}
				}
				// A loop of parent references: the rest keep their order.
				if (aPending.Count == iPending)
				{
					aKeys.AddRange(aPending);
					aPending.Clear();
				}
			}
			return aKeys;
		}

		/// <summary>
		/// Writes one mapped group. Its mapping rows come in sets by XOR, each opened by a header
		/// row (Seq 00) holding the relation string of the xSET rows that set fills. Returns the
		/// XSetID of the first row written, or "" when no row was.
		/// </summary>
		private string ProcessGroup(AL3 clsAL3, string sKey, string sGroup, string sParentXSetID, CXSet clsXSet, Recordset rsConfig, List<string[]> aMapping,
									CCodeList clsCodeList, CAL3Config clsAL3Config, CTransaction clsTransaction, string sLOB)
		{
			string sXSetID = "";
			foreach (string[] aHeader in aMapping.FindAll(a => IsHeader(a)))
			{
				CTransactionRecord clsRecord = new CTransactionRecord();
				// Fields mapped to a recordset go to a row of that child node of the linked row.
				Dictionary<string, CTransactionRecord> colRecordsets = new Dictionary<string, CTransactionRecord>();
				bool bFields = false;
				// %ROWPRESENCE only tells the export that a row exists; it carries no value.
				List<string[]> aFields = aMapping.FindAll(a => !IsHeader(a) && a[MAP_XOR] == aHeader[MAP_XOR] && (!a[MAP_PATH].StartsWith("%") || a[MAP_PATH].ToUpper() == "%NAMEFORMAT"));
				foreach (string[] aField in aFields)
				{
					if (clsAL3Config.IsFieldProtected(sGroup, System.Convert.ToInt32(aField[MAP_SEQ])))
					{
						continue;
					}
					object vValue = ValueGet(clsAL3, sKey, sGroup + aField[MAP_SEQ]);
					if ("?".Equals(vValue))
					{
						vValue = mbQMProcessing ? vValue : null;
					}
					else if (vValue != null && aField[MAP_CODE].Length > 0)
					{
						// AL3 code to product code; an untranslated value is kept as it came.
						string sCode = clsCodeList.GetSISCode(sLOB, aField[MAP_CODE], vValue.ToString(), CCodeList.enumCodeType.SISCODE, CCodeList.enumCodeType.CODE, CCodeList.enumDescription.SHORT);
						if (sCode.Length > 0)
						{
							vValue = sCode;
						}
					}
					bool bDuplicatePath = aFields.FindAll(a => a[MAP_PATH] == aField[MAP_PATH] && a[MAP_LEVEL] == aField[MAP_LEVEL] && a[MAP_RECORDSET] == aField[MAP_RECORDSET]).Count > 1;
					int iLevel;
					int.TryParse(aField[MAP_LEVEL], out iLevel);
					if (aField[MAP_RECORDSET].Length > 0)
					{
						if (!colRecordsets.ContainsKey(aField[MAP_RECORDSET]))
						{
							colRecordsets.Add(aField[MAP_RECORDSET], new CTransactionRecord());
						}
						// Recordset key values are looked up at level 0.
						colRecordsets[aField[MAP_RECORDSET]].AddChangedField(aField[MAP_PATH], vValue, 0, bDuplicatePath);
						continue;
					}
					clsRecord.AddChangedField(aField[MAP_PATH], vValue, iLevel, bDuplicatePath);
					if (aField[MAP_PATH].ToUpper() == "%NAMEFORMAT" && vValue is string && !"?".Equals(vValue))
					{
						AddNameFields(clsRecord, (string)vValue, iLevel);
					}
					bFields = true;
				}
				if (!bFields)
				{
					continue;
				}
				CXLink clsXLink = clsXSet.CreateXlink(aHeader[MAP_RELATION], null, null, false, LinkParent(clsXSet, sParentXSetID, aHeader[MAP_RELATION]), null, null, null, null);
				int lXSetID = clsRecord.CopyToMatchingXLinkRecord(mclsExceptions, clsTransaction, clsXLink, sGroup, rsConfig, clsAL3Config, null, null);
				if (lXSetID == 0)
				{
					continue;
				}
				foreach (KeyValuePair<string, CTransactionRecord> oRecordset in colRecordsets)
				{
					oRecordset.Value.CopyToMatchingXSetRecord(clsTransaction, clsXSet, lXSetID + "." + oRecordset.Key, oRecordset.Key, sGroup, rsConfig, clsAL3Config, null);
				}
				if (sXSetID.Length == 0)
				{
					sXSetID = lXSetID.ToString();
				}
			}
			return sXSetID;
		}

		/// <summary>
		/// The group's mapping rows as strings: Seq, XSetPath, RowRelation, SISCdName, XOR,
		/// Recordset and RelationString.
		/// </summary>
		private static List<string[]> ReadMapping(Recordset rsConfig, string sGroup)
		{
			List<string[]> aMapping = new List<string[]>();
			rsConfig.Filter = RS_GROUP_NAME + " = '" + sGroup + "'";
			for (; !rsConfig.EOF; rsConfig.MoveNext())
			{
				string[] aRow = new string[7];
				string[] asColumns = { RS_SEQ, RS_XSET_FIELD, RS_XSET_LEVEL, "SISCdName", "XOR", "Recordset", RS_RELATION_STRING };
				for (int i = 0; i < asColumns.Length; i++)
				{
					aRow[i] = System.Convert.ToString(rsConfig.Fields[asColumns[i]].Value).Trim();
				}
				aMapping.Add(aRow);
			}
			return aMapping;
		}

		private static bool IsHeader(string[] aRow)
		{
			return System.Convert.ToInt32("0" + aRow[MAP_SEQ]) == 0;
		}

		/// <summary>
		/// Text comes padded to its AL3 field width and is stored trimmed.
		/// </summary>
		private static object ValueGet(AL3 clsAL3, string sKey, string sFieldName)
		{
			object vValue = clsAL3.ValueGet(sKey, sFieldName);
			return vValue is string ? ((string)vValue).Trim() : vValue;
		}

		private static string ReferenceValue(AL3 clsAL3, string sKey)
		{
			try
			{
				return clsAL3.GetReferenceValue(sKey).ToString();
			}
			catch
			{
				return "";
			}
		}

		/// <summary>
		/// A relation hangs under the parent group's row when its first node is a child node of
		/// that row; otherwise it starts at the top of the xSET.
		/// </summary>
		private static string LinkParent(CXSet clsXSet, string sParentXSetID, string sRelation)
		{
			string[] asPath = sRelation.Split(',')[0].Split(':');
			string sNode = asPath[0].Length > 0 ? asPath[0].Split('.')[0] : asPath[1];
			if (sParentXSetID.Length > 0 && Array.Exists(clsXSet.ChildName(sParentXSetID), o => sNode.Equals(o.ToString(), StringComparison.OrdinalIgnoreCase)))
			{
				return sParentXSetID;
			}
			return "";
		}

		/// <summary>
		/// Adds a row to a node kept by reference (CompanyUnique, Remarks); refXSetID 0 means the
		/// row belongs to no other row.
		/// </summary>
		private static void AddRow(CXSet clsXSet, string sNode, string sRefXSetID, params object[] aFieldValues)
		{
			Fields objFields = clsXSet.AddNew(sNode);
			objFields["refXSetID"].Value = sRefXSetID.Length > 0 ? System.Convert.ToInt32(sRefXSetID) : 0;
			for (int i = 0; i < aFieldValues.Length; i += 2)
			{
				objFields[aFieldValues[i].ToString()].Value = aFieldValues[i + 1];
			}
		}

		/// <summary>
		/// Splits an AL3 name, laid out as CNameInfo.ParseACORDName reads it, into the name fields
		/// that a %NameFormat key is compared on in CTransactionRecord.
		/// </summary>
		private static void AddNameFields(CTransactionRecord clsRecord, string sName, int iLevel)
		{
			string sType = sName.Substring(0, 1).ToUpper();
			string[] asLayout;
			switch (sType)
			{
				case "P":
					asLayout = new[] { "nameprefix", "1", "8", "fname", "9", "16", "mname", "25", "11", "lname", "36", "20", "namesuffix", "56", "4" };
					break;
				case "F":
					asLayout = new[] { "nameprefix", "1", "8", "fname", "9", "27", "lname", "36", "20", "namesuffix", "56", "4" };
					break;
				case "G":
					asLayout = new[] { "fname", "1", "30", "lname", "31", "29" };
					break;
				default:
					asLayout = new[] { "fname", "1", "51", "indexname", "52", "8" };
					break;
			}
			sName = sName.PadRight(60);
			clsRecord.AddChangedField("NameTcd", sType, iLevel, false);
			for (int i = 0; i < asLayout.Length; i += 3)
			{
				clsRecord.AddChangedField(asLayout[i], sName.Substring(int.Parse(asLayout[i + 1]), int.Parse(asLayout[i + 2])).Trim(), iLevel, false);
			}
		}
	}
}
