/*
 * Collects changed fields keyed by field name and level, then writes them into a matching or newly
 * added XLink or xSET row, recording in the CTransaction which xSET IDs were updated, duplicated
 * or made suspect. Callers add values with AddChangedField, where a repeated name and level merges
 * into the existing entry, and then call CopyToMatchingXLinkRecord or CopyToMatchingXSetRecord.
 * Each of these first runs a Find step that moves to the row whose key fields do not differ from
 * the collected values, appending a row when a scan finds none and leaving the outcome in
 * meXSETResult, and then runs the matching CopyToBase step over that row. CompareValues classifies
 * every pair of values, and a value of "?" stands for an unknown value that keeps what is stored.
 * Clear discards the collected fields between records.
 */
using System;
using System.Linq;
using ADODB;
using ZENNEZO;
using MelnoZa;
using TalleVo;
using VBA;
using SISXVBA;
using Recordset = ADODB.Recordset;
namespace GalbeNia {
    public class CTransactionRecord :MMain
	{
		private const string CLASS_NAME = "CTransactionRecord";
		/// <summary>
		/// Changed fields keyed as "FieldName|Level", so field fname at level 1 is stored under
		/// "fname|1"; GetNewValue and GetNewFormattedName look entries up by the same key.
		/// </summary>
		private VBA.Collection mcolChangedFields;


		/// <summary>
		/// Outcome of CompareValues. HasFieldChanged treats crUnchanged and crEmpty as no change,
		/// and the CopyToBase methods handle crEmpty and crDeleted separately and write the new
		/// value for every other result.
		/// </summary>
		private enum enumCompareResults
		{
			crAdded = 1,
			crChanged = 2,
			crDeleted = 3,
			crEmpty = 4,
			crError = 5,
			crUnchanged = 6
		}

		public CTransactionRecord ()
		{
			Main clsMain = new MainClass();
			// Starts with an empty collection made through the Main helper; Clear builds a new one
			// the same way.
			mcolChangedFields = clsMain.CreateVBACollection();
		}
//----------------------------------------------------------------------
// Name:     AddChangedField
// Purpose:  Adds an AL3 changed field to the collection of changed
//           fields.
//----------------------------------------------------------------------
		public void AddChangedField (string sFieldName, object vNewValue, int iLevel, bool bDuplicatePath)
		{
			// Only SqlException is caught and logged here; any other exception from building or
			// merging the entry reaches the caller.
			try {
				CChangedField clsChangedField = new CChangedField();
				clsChangedField.FieldName = sFieldName;
				clsChangedField.NewValue = vNewValue;
				clsChangedField.Level = iLevel;
				clsChangedField.DuplicatePath = bDuplicatePath;

                // This block throws an exception when there is a key collision.
                // The existing logic expects and handles this exception.
                try {
					mcolChangedFields.Add(clsChangedField,sFieldName + "|" + iLevel);
				}
                catch {
					CChangedField clsExistingChangedField;
					enumCompareResults lCompareResult;
					clsExistingChangedField = (CChangedField) mcolChangedFields.Item(sFieldName + "|" + iLevel);
					// When either the stored or the incoming value is the "?" marker, the incoming
					// value replaces the stored one only if it is neither "?" nor empty, so a "?"
					// never overwrites a known value.
					if (clsExistingChangedField.NewValue == (object)"?" ||
						vNewValue == (object)"?") {
						if (vNewValue.ToString () != "?" && vNewValue.ToString().Length > 0) {
							clsExistingChangedField.NewValue = vNewValue;
						};
					}
					else {
						// Otherwise the stored value is kept unless the new one adds or changes
						// it. For example, "Smith" then "" gives crDeleted and "Smith" stays; ""
						// then "Smith" gives crAdded and "Smith" is stored.
						lCompareResult = CompareValues(clsExistingChangedField.NewValue, vNewValue);
						if (lCompareResult == enumCompareResults.crAdded || lCompareResult == enumCompareResults.crChanged) {
							clsExistingChangedField.NewValue = vNewValue;
						};
					};
				};
			}
			catch (System.Data.SqlClient.SqlException e) {
				LogErrors(e.Number, e.Message, e.Source);
			};
		}
//----------------------------------------------------------------------
// Name:     Clear
// Purpose:  Clears the collection of changed fields, fields not written
//           to any database.
//----------------------------------------------------------------------
		public void Clear ()
		{
			// Replaces the collection rather than emptying it, so entries not yet copied to a
			// record are dropped.
			Main clsMain = new MainClass();
            mcolChangedFields = clsMain.CreateVBACollection();
        }
//----------------------------------------------------------------------
// Name:     CopyToMatchingXLinkRecord
// Purpose:  Locates an XLink record that matches the key defined for the
//           group name passed in, and updates it with the changed fields.
//----------------------------------------------------------------------
		public int CopyToMatchingXLinkRecord (CExceptionCollection clsExceptions, CTransaction clsTransaction, CXLink clsXLink, string sGroupName, Recordset rsConfig, CAL3Config clsAL3Config, object vKeyFields, object vKeyCols)
		{
			// Find must run first: it positions the XLink on the matched or appended row that
			// CopyToBaseXLinkRecord then writes.
			FindBaseXLinkRecord (clsTransaction, clsXLink, sGroupName, rsConfig, clsAL3Config, vKeyFields, vKeyCols);
			CopyToBaseXLinkRecord (clsExceptions, clsTransaction, clsXLink);
			int lResult;
			try {
				// Returns the xSET ID at level 1 of the positioned row, or 0 when it cannot be
				// read or converted to an integer.
				lResult = Convert.ToInt32(clsXLink.GetXSetField(RS_XSET_ID, 1));
			} catch {
				lResult = 0;
			};

			// IDs that the XLink reports as updated are merged into the transaction after the
			// copy.
			AddUpdatedIDstoCollection(clsTransaction, clsXLink);
			return lResult;
		}


		/// <summary>
		/// Copies each entry of the XLink's UpdatedXSETIDs into the transaction's updated-ID list;
		/// a null collection adds nothing.
		/// </summary>
		public void AddUpdatedIDstoCollection(CTransaction clsTransaction, CXLink clsXLink)
		{
		VBA.Collection col;
		try
		{
			col = clsXLink.UpdatedXSETIDs;

			if (col != null)
			{
				// The collection is read by 1-based position, from 1 to Count inclusive, with the
				// index boxed as the Item argument.
				for (int i = 1; i <= col.Count(); i++)
				{
					object item = i;
					clsTransaction.AddUpdatedXSetID(Convert.ToInt32(col.Item(item)));
				}
			}

			col = null;
		}
		catch (System.Runtime.InteropServices.COMException cexc)
		{
			// Keeps the low 16 bits of the COM error code. Code 457 ends the method quietly and
			// leaves the IDs already added in place; any other code is rethrown as a plain
			// Exception whose message joins the code, source and message.
			int err = cexc.ErrorCode & 65535;
			if (err == 457)
			{
				return;
			}
			else
			{
				col = null;
				throw new System.Exception(err + cexc.Source + cexc.Message);
			}
		}
	}

//----------------------------------------------------------------------
// Name:     CopyToMatchingXSetRecord
// Purpose:  Locates an XSet record that matches the key defined for the
//           group name passed in, and updates it with the changed fields.
//           Hold notes are updated by the parent node.
//----------------------------------------------------------------------
		public int CopyToMatchingXSetRecord (CTransaction clsTransaction, CXSet clsXSet, string sNodeKey, string sRecordset, string sGroupName, Recordset rsConfig, CAL3Config clsAL3Config, object vKeyFields)
		{
			// Find positions the node and returns the Fields of the chosen or new row, which the
			// copy then writes.
			Fields objFields = FindBaseXSetRecord (clsTransaction, clsXSet, sNodeKey, sRecordset, sGroupName, rsConfig, clsAL3Config, vKeyFields);
			CopyToBaseXSetRecord(clsTransaction, objFields);
			// The value returned is the xSET ID of that row.
			int lResult = (int) objFields[RS_XSET_ID].Value;
			// Parent and VRef IDs are marked updated only when this row ended up in the updated-ID
			// list and its node name is in the holder list.
			if (clsTransaction.ContainsUpdatedXSetID((int)objFields[RS_XSET_ID].Value)) {
				// The holder list is searched with commas around the node name. Both sides are
				// upper-cased, and a match at any index, including 0, is counted.
				if (NODE_HOLDER_LIST.ToUpper().IndexOf(("," + clsXSet.NodeName(objFields[RS_XSET_ID].Value.ToString()) + ",").ToUpper(), 0) >= 0) {
					clsTransaction.AddUpdatedXSetID((int)objFields["ParentXsetID"].Value);
					clsTransaction.AddUpdatedXSetID((int)objFields["VRefXsetID"].Value);
				}
			}
			return lResult;
		}

//----------------------------------------------------------------------
// Name:     CompareValues
// Purpose:  Compares the original and the new value according to the
//           type of the original value.  The comparison result
//           is returned.
//----------------------------------------------------------------------
		private enumCompareResults CompareValues (object vOriginalValue, object vNewValue)
		{
			// Classifies in steps: a "?" new value is crUnchanged whatever the original; both
			// empty is crEmpty; only the new value filled is crAdded; only the original filled is
			// crDeleted. Null counts as empty. Only when both are non-empty does the type of the
			// original decide how they are compared.
			enumCompareResults lResult;
			object vTempOriginalValue = vOriginalValue;
			object vTempNewValue = vNewValue;
			if (vOriginalValue == null) {
				vTempOriginalValue = "";
			};
			if (vNewValue == null) {
				vTempNewValue = "";
			};

		//	Handle the case of an unknown value
			if ((vTempNewValue.ToString()).Equals("?")) {
				lResult = enumCompareResults.crUnchanged;
				return lResult;
			};

		//	Handle the case of both values empty
			if (((vTempOriginalValue.ToString()).Length == 0) &&
				((vTempNewValue.ToString()).Length == 0)) {
				lResult = enumCompareResults.crEmpty;
				return lResult;
			};


		//	Handle the case where the original value is empty
			if (((vTempOriginalValue.ToString()).Length == 0) &&
				((vTempNewValue.ToString()).Length > 0)) {
				lResult = enumCompareResults.crAdded;
				return lResult;
			};


		//	Handle the case where the new value is empty
			if ((vTempOriginalValue.ToString()).Length > 0 && (vTempNewValue.ToString()).Length == 0) {
				lResult = enumCompareResults.crDeleted;
				return lResult;
			};


			try {
			// Past the checks above both values are non-null. The switch uses the runtime type of
			// the original and converts the new value to it, so original 5 (Int32) with new "5"
			// gives crUnchanged, while new "abc" raises FormatException and gives crError. Other
			// exceptions, such as an OverflowException from a numeric conversion, reach the
			// caller.
			switch (vOriginalValue.GetType().ToString()) {

				//  Datatype is Boolean
				case "System.Boolean":
					if (Convert.ToBoolean(vOriginalValue) == Convert.ToBoolean(vNewValue))
					{
						lResult = enumCompareResults.crUnchanged;
					}
					else
					{
						lResult = enumCompareResults.crChanged;
					};
					break;

				//  These datatypes are all numeric
				case "System.Int32":
				case "System.Int16":
				case "System.Byte":
					if (Convert.ToInt32(vOriginalValue) == Convert.ToInt32(vNewValue)) {
						lResult = enumCompareResults.crUnchanged;
					} else {
						lResult = enumCompareResults.crChanged;
					}
					break;

				//  This datatype is a decimal
				case "System.Decimal":
					if ((Convert.ToDecimal(vOriginalValue) == Convert.ToDecimal(vNewValue))) {
						lResult = enumCompareResults.crUnchanged;
					} else {
						lResult = enumCompareResults.crChanged;
					};
					break;

				//  This datatype is a date/time
				case "System.DateTime":
					if ((Convert.ToDateTime(vOriginalValue) == Convert.ToDateTime(vNewValue))) {
						lResult = enumCompareResults.crUnchanged;
					} else {
						lResult = enumCompareResults.crChanged;
					};
					break;

				//  These datatypes are floating point
				case "System.Single":
				case "System.Double":
					if ((Convert.ToDouble(vOriginalValue) == Convert.ToDouble(vNewValue))) {
						lResult = enumCompareResults.crUnchanged;
					} else {
						lResult = enumCompareResults.crChanged;
					};
					break;

				//  This datatype is a string
				case "System.String":
					// Strings are compared after trimming and with case: "ABC " and "ABC" are
					// unchanged, "ABC" and "abc" are changed. Both CopyToBase methods pass a
					// trimmed string as the original, so their comparisons land here.
					if ((vOriginalValue.ToString().Trim()) == vNewValue.ToString().Trim()) {
						lResult = enumCompareResults.crUnchanged;
					} else {
						lResult = enumCompareResults.crChanged;
					};
					break;

				//  Do not know how to deal with this  datatype here, so just report it
				default:
					if (vOriginalValue == vNewValue) {
						lResult = enumCompareResults.crUnchanged;
					} else {
						lResult = enumCompareResults.crChanged;
					};
					break;

			}
			} catch (System.Data.SqlClient.SqlException e) {
				LogErrors(e.Number, e.Message, e.Source);
				lResult = enumCompareResults.crError;
			} catch (FormatException) {
				lResult = enumCompareResults.crError;
			};
			return lResult;
		}


//----------------------------------------------------------------------
// Name:     CopyToBaseXLinkRecord
// Purpose:  Does the work of the CopyToMatchingXLinkRecord function,
//           which it does not call.
// Note:     It is dependent on the FindBaseXlinkRecord function being
//           called prior to this function being called.  FindBase... positions
//           the xlink recordset at the appropriate record.
//----------------------------------------------------------------------
		private void CopyToBaseXLinkRecord (CExceptionCollection clsExceptions, CTransaction clsTransaction, CXLink clsXLink)
		{
			object vOri;
			int lErrCnt;

			// Each changed field is processed in collection order against the row
			// FindBaseXLinkRecord positioned, and a failure on one field does not stop the rest.
			foreach (CChangedField oChangedField in mcolChangedFields) {
				try {
					lErrCnt = 0;
					// A "?" means keep the stored value: NewValue is overwritten with the stored
					// trimmed value, so the comparison gives crUnchanged (or crEmpty when nothing
					// is stored) and the default branch writes the same value back. The
					// replacement stays in the collection for later calls. A "?" on %NAMEFORMAT
					// skips the field entirely.
					if (oChangedField.NewValue != null && oChangedField.NewValue.ToString () == "?") {
						if (oChangedField.FieldName.ToUpper().Equals("%NAMEFORMAT")) {
                             	continue;
						};
						oChangedField.NewValue = clsXLink.GetXSetField(oChangedField.FieldName, oChangedField.Level).ToString().Trim ();
					};
					vOri = clsXLink.GetXSetField(oChangedField.FieldName, oChangedField.Level).ToString().Trim ();

					switch (CompareValues(vOri, oChangedField.NewValue)) {
						case enumCompareResults.crEmpty:
							break;
						case enumCompareResults.crDeleted:
							// A deletion is written only when the field is not on a duplicate
							// path, or when this level's xSET ID is not yet in the transaction's
							// duplicated list; otherwise the stored value is kept.
							if (! oChangedField.DuplicatePath || ! clsTransaction.ContainsDuplicatedXSetID((int) clsXLink.GetXSetField(RS_XSET_ID, oChangedField.Level))) {
								clsXLink.SetFieldWithDeleteNullRow (oChangedField.FieldName, oChangedField.Level, oChangedField.NewValue);
							};
							break;
						// crAdded, crChanged, crUnchanged and crError all write the new value. A
						// failed write sets lErrCnt and skips the ID bookkeeping; a successful one
						// marks a duplicate-path ID as duplicated and marks the level-1 xSET ID as
						// updated, even when the value was unchanged.
						default:
							try {
								clsXLink.SetFieldWithDeleteNullRow (oChangedField.FieldName, oChangedField.Level, oChangedField.NewValue);
							}
						catch {
							lErrCnt = 1;
						};
							if (lErrCnt == 0) {
								if (oChangedField.DuplicatePath) {
									clsTransaction.AddDuplicatedXSetID(Convert.ToInt32(clsXLink.GetXSetField(RS_XSET_ID, oChangedField.Level)));
								};

								try {
									clsTransaction.AddUpdatedXSetID(Convert.ToInt32(clsXLink.GetXSetField(RS_XSET_ID, 1)));
								} catch {
								};
							};
							break;
					};
				} catch (NullReferenceException) {
					// Do nothing
				} catch (Exception ex) {
					// Any other exception becomes a warning in clsExceptions and the loop moves to
					// the next field, while a NullReferenceException is dropped without a record.
					clsExceptions.AddNew(CException.enumExceptionSeverity.esWarning, "CTransactionRecord.CopyToBaseXLinkRecord. Unexpected error : " + ex.Message);
				};
			};
		}



//********************************:  Helper methods *********************

//----------------------------------------------------------------------
// Name:     CopyToBaseXSetRecord
// Purpose:  Does the work of the CopyToMatchingXSetRecord function,
//           which it does not call.
// Note:     It is dependent on the FindBaseXSetRecord function being
//           called prior to this function being called.  FindBase... positions
//           the recordset at the appropriate record.
//----------------------------------------------------------------------
		private void CopyToBaseXSetRecord(CTransaction clsTransaction, Fields objFields)
		{
			object vOri;

			// Follows the same per-field rules as CopyToBaseXLinkRecord, but on the Fields
			// returned by FindBaseXSetRecord, with no %NameFormat skip and no per-field catch, so
			// the first error ends the loop and reaches the caller.
			foreach (CChangedField oChangedField in mcolChangedFields) {
				// The stored value is read as a trimmed string and is the original in every
				// comparison below; a "?" takes this value, as in the XLink copy.
				vOri = objFields[oChangedField.FieldName].Value.ToString().Trim();
				if (oChangedField.NewValue != null && oChangedField.NewValue.ToString() == "?") {
					oChangedField.NewValue = vOri;
				};
				switch (CompareValues(vOri, oChangedField.NewValue)) {
					case enumCompareResults.crEmpty:
					break;
					case enumCompareResults.crDeleted:
						// An allowed deletion also marks the row's ID as suspect in the
						// transaction.
						if (! oChangedField.DuplicatePath || ! clsTransaction.ContainsDuplicatedXSetID((int)objFields[RS_XSET_ID].Value)) {
							objFields[oChangedField.FieldName].Value = oChangedField.NewValue;
							clsTransaction.AddSuspectXSetID((int)objFields[RS_XSET_ID].Value);
						};
						break;
					default:
						// Every result other than crEmpty and crDeleted writes the value and marks
						// the row updated, unchanged values included.
						objFields[oChangedField.FieldName].Value = oChangedField.NewValue;
						if (oChangedField.DuplicatePath) {
							clsTransaction.AddDuplicatedXSetID((int)objFields[RS_XSET_ID].Value);
						};
						clsTransaction.AddUpdatedXSetID((int)objFields[RS_XSET_ID].Value);
						break;
				}
			}
		}


//-------------------------------------------------------------------
// Name:     FindBaseXLinkRecord
// Purpose:  Used when the key fields in the XLink record are different
//           from the xSET.
//-------------------------------------------------------------------
		private void FindBaseXLinkRecord (CTransaction clsTransaction, CXLink clsXLink, string sGroupName, Recordset rsConfig, CAL3Config clsAL3Config, object vKeyFields, object vKeyCols)
		{
			// Leaves the outcome in meXSETResult: xsAdded when a row was appended, xsUpdate when
			// an existing row matched, and xsReset when no scan ran.
			meXSETResult = enumXSETAddUpdate.xsReset;
			// An XLink with no rows gets a new row without any key check.
			if (clsXLink.RecordCount() == 0) {
				clsXLink.AddNew("");
				meXSETResult = enumXSETAddUpdate.xsAdded;
			}
			else {
				// With caller-supplied keys, an array lists field names, and vKeyCols holds each
				// field's level as a string at the same index; a single value is one field name,
				// with vKeyCols as its level.
				if (vKeyFields != null && vKeyFields != System.Reflection.Missing.Value) {
					clsXLink.MoveFirst();
					while (! clsXLink.EOF())
					{
					bool blnMatch;
						if (vKeyFields is System.Array)
						{
                            blnMatch = true;
							for (int i = 0; i <= ((object[])vKeyFields).GetUpperBound(0); i++) {
								// A row matches when no key field has changed, meaning
								// CompareValues gives crUnchanged or crEmpty. Keys that were never
								// collected compare as "", so a row whose stored key is also empty
								// still matches.
								if (HasFieldChanged(clsXLink.GetXSetField((((object[])vKeyFields)[i]).ToString(), Convert.ToInt32(((((string[])vKeyCols)[i])))), GetNewValue(((object[])vKeyFields)[i].ToString(), Convert.ToInt32(((((string[])vKeyCols)[i]))))))
								{
									blnMatch = false;
								}
							};
							if (blnMatch) {
								meXSETResult = enumXSETAddUpdate.xsUpdate;
								break;
							}
						}
						else
						{
							if (! HasFieldChanged(clsXLink.GetXSetField(vKeyFields.ToString(), Convert.ToInt32(vKeyCols)), GetNewValue(vKeyFields.ToString(), Convert.ToInt32(vKeyCols))))
							{
								meXSETResult = enumXSETAddUpdate.xsUpdate;
								break;
							}
						};
						clsXLink.MoveNext();
					};
					// A match breaks out of the loop while still on that row, so EOF here means no
					// row matched and one is appended.
					if (clsXLink.EOF()) {
						clsXLink.AddNew("");
						meXSETResult = enumXSETAddUpdate.xsAdded;
					};
				}
				else {
					// Without caller keys, key sequence numbers come from the AL3 configuration
					// for the group; a negative first entry means no key, so the cursor is left
					// where it is and meXSETResult stays xsReset.
					int[] vKeyFieldsTemp = clsAL3Config.GetKeyFields(sGroupName);
					if (vKeyFieldsTemp[0] < 0) {
						// Do Nothing
					}
					else {
						string[] vSeqArray = new string[vKeyFieldsTemp.Count()];
						int[] vLevelArray = new int[vKeyFieldsTemp.Count()];

						for (int i = 0; i < vKeyFieldsTemp.Count(); i++) {
							// Each sequence number is formatted as two digits in the Filter, so 3
							// becomes Seq = '03'; a missing configuration row aborts the search
							// with an exception. The filter stays set on rsConfig afterwards.
							rsConfig.Filter = "GroupID = '" + sGroupName + "' AND Seq = '" + string.Format("{0:00}", vKeyFieldsTemp[i]) + "'";
							if (rsConfig.EOF) {
								throw new Exception ("Unable to find the configuration record for group '" + sGroupName + "', seq " + string.Format("{0:00}", vKeyFieldsTemp[i]) + ".CTransactionRecord.ProcessSingleGroup");
							} else {
								vSeqArray[i] = rsConfig.Fields[RS_XSET_FIELD].Value.ToString();
								// Each key's xSET field name and level are gathered into parallel
								// arrays.
								vLevelArray[i] = Convert.ToInt32(rsConfig.Fields[RS_XSET_LEVEL].Value);
							}
						};
						clsXLink.MoveFirst();
						while ( ! clsXLink.EOF()) {
                            bool blnMatch = true;
							for (int i = 0; i < vSeqArray.Count(); i++) {
								// A %NameFormat key, in any case, compares the composed stored
								// name from GetFormattedName with the one built from the collected
								// fields by GetNewFormattedName, instead of a single field.
								if (vSeqArray[i] != null && (vSeqArray[i]).ToUpper() == "%NameFormat".ToUpper()) {
									if (HasFieldChanged(GetFormattedName(clsXLink), GetNewFormattedName())) {
										blnMatch = false;
										break;
									}
								}
								else {
									if (HasFieldChanged(clsXLink.GetXSetField(vSeqArray[i], vLevelArray[i]), GetNewValue(vSeqArray[i], vLevelArray[i])))
									{
										blnMatch = false;
										break;
									}
								}
							};
							if (blnMatch) {
								meXSETResult = enumXSETAddUpdate.xsUpdate;
								break;
							};
							clsXLink.MoveNext();
						};
						if (clsXLink.EOF()) {
							clsXLink.AddNew("");
							meXSETResult = enumXSETAddUpdate.xsAdded;
						};
					}
				}
			}
		}


//----------------------------------------------------------------------
// Name:     HasFieldChanged
// Purpose:  Compares the two values passed in for changes.  Uses the
//           CompareValues method.
//
// Returns:  Boolean true if the fields have changed.
//
//----------------------------------------------------------------------
		private bool HasFieldChanged (object vOriginalValue, object vNewValue)
		{
			// True for crAdded, crChanged, crDeleted and crError. Because crError counts as
			// changed, a key whose new value cannot be converted to the stored type never matches.
			enumCompareResults lResult = CompareValues(vOriginalValue, vNewValue);
			if (lResult != enumCompareResults.crUnchanged &&
				lResult != enumCompareResults.crEmpty) {
				return true;
			} else {
				return false;
			}
		}



//----------------------------------------------------------------------
// Name:     FindBaseXSetRecord
// Purpose:  Positions an xSET node at the appropriate location to insert
//           data into the node.
//----------------------------------------------------------------------
		private Fields FindBaseXSetRecord (CTransaction clsTransaction, CXSet clsXSet, string sNodeKey, string sRecordset, string sGroupName, Recordset rsConfig, CAL3Config clsAL3Config, object vKeyFields)
		{

			// Searches the node recordset for sNodeKey in the same way as FindBaseXLinkRecord, but
			// returns the Fields of the row to write: from AddNew for a new row, or from Row using
			// the matched row's xSET ID. New key values are looked up at level 0.
			meXSETResult = enumXSETAddUpdate.xsReset;
			Recordset rs = clsXSet.Node(sNodeKey, "");
			Fields objFields;

			if (rs.RecordCount == 0) {
				objFields = clsXSet.AddNew(sNodeKey);
				meXSETResult = enumXSETAddUpdate.xsAdded;
			}
			else {
				// Only an array of caller keys is compared; each name is read straight from the
				// node recordset.
				if (vKeyFields != null) {
					rs.MoveFirst();
					while (! rs.EOF) {
						if (vKeyFields is System.Array) {
                            bool blnMatch = true;
							for (int i = 0; i <= ((object[])vKeyFields).GetUpperBound(0); i++) {
								if (HasFieldChanged(rs.Fields[((object[])vKeyFields)[i]].Value, GetNewValue(((object[])vKeyFields)[i].ToString(), 0))) {
									blnMatch = false;
									break;
								}
							};
							if (blnMatch) {
								meXSETResult = enumXSETAddUpdate.xsUpdate;
								break;
							}
						};
						rs.MoveNext();
					};
					// EOF means no row matched, so a row is added; otherwise the matched row's ID
					// fetches its Fields.
					if (rs.EOF) {
						objFields = clsXSet.AddNew(sNodeKey);
						meXSETResult = enumXSETAddUpdate.xsAdded;
					}
					else {
						objFields = clsXSet.Row(rs.Fields[RS_XSET_ID].Value.ToString());
					}
				}
				else {
					int[] vKeyFieldsTemp = clsAL3Config.GetKeyFields(sGroupName);
					if (vKeyFieldsTemp[0] < 0) {
						// A group without keys writes to the row the node recordset is currently
						// on, and meXSETResult stays xsReset.
						objFields = clsXSet.Row(rs.Fields[RS_XSET_ID].Value.ToString());
					}
					else {
						// Upper bound plus one gives one slot for each key sequence.
						string[] vSeqArray = new string[vKeyFieldsTemp.GetUpperBound(0) + 1];
						string[] vSearchArray = new string[vKeyFieldsTemp.GetUpperBound(0) + 1];

						for (int i = 0; i <= vKeyFieldsTemp.GetUpperBound(0); i++) {
							rsConfig.Filter = "GroupID = '" + sGroupName + "' AND Seq = '" + string.Format("{0:00}", vKeyFieldsTemp[i]) + "'";
							if (rsConfig.EOF) {
								throw new Exception ("Unable to find the configuration record for group '" + sGroupName + "', seq " + string.Format("{0:00}", vKeyFieldsTemp[i]) + ".CTransactionRecord.ProcessSingleGroup");
							} else {
								vSeqArray[i] = rsConfig.Fields[RS_XSET_FIELD].Value.ToString();
								// Besides the field name, each key's Recordset column is kept for
								// the recordset check below.
								vSearchArray[i] = rsConfig.Fields["Recordset"].Value.ToString();
							}
						};
						rs.MoveFirst();
						while ( ! rs.EOF) {
							bool blnMatch = true;
							for (int i = 0; i <= vSeqArray.GetUpperBound(0); i++) {
								// A key column only matches when the recordset name of this call
								// equals the recordset name from the configuration. Any other key
								// makes the row a non-match, so a new row is added.
								if (sRecordset.ToUpper() == vSearchArray[i].ToUpper()) {
									if (HasFieldChanged(rs.Fields[vSeqArray[i]].Value.ToString(), GetNewValue(vSeqArray[i], 0))) {
										blnMatch = false;
										break;
									}
								}
								else {
									blnMatch = false;
									break;
								}
							};
							if (blnMatch) {
								meXSETResult = enumXSETAddUpdate.xsUpdate;
								break;
							};
							rs.MoveNext();
						};
						if (rs.EOF) {
							objFields = clsXSet.AddNew(sNodeKey);
							meXSETResult = enumXSETAddUpdate.xsAdded;
						}
						else {
							objFields = clsXSet.Row(rs.Fields[RS_XSET_ID].Value.ToString());
						}
					}
				}
			}
			return objFields;
		}

		/// <summary>
		/// Returns the collected value for the field at that level, or "" when none was collected
		/// or the lookup fails, so an uncollected key compares as empty.
		/// </summary>
		private object GetNewValue (string sFieldName, int iLevel)
		{
			try	{
				CChangedField clsChangedField;
				clsChangedField = (CChangedField) mcolChangedFields.Item(sFieldName + "|" + iLevel);
				return clsChangedField.NewValue;
			}	catch	{
				return "";
			}
		}

		// API Routine to determine name order for person and firm

		private string GetFormattedName(CXLink clsXLink)
		{
			// Builds a fixed-layout name string from the stored XLink fields for comparison with
			// GetNewFormattedName. The name type is the first letter of NameTcd at level 1, or at
			// level 2 when reading level 1 fails, for example because it is empty; if both fail
			// the type is "" and the result is "".
			string result = "";
			try {
				int seq = 1;
				string tcd = "";
				try {
					tcd = clsXLink.GetXSetField("NameTcd", seq).ToString().Substring(0, 1).ToUpper();
				} catch {
					try {
						seq = 2;
						tcd = clsXLink.GetXSetField("NameTcd", seq).ToString().Substring(0, 1).ToUpper();
					} catch {
						// handled below
					}
				};
				// C, P, F and G select a layout: the type letter, then parts left-aligned and
				// space-padded to fixed widths, then a trimmed last part; a longer part is not
				// cut. Any other letter gives "".
				switch (tcd) {
					case "C":
						result = "C" + string.Format("{0,-52}", clsXLink.GetXSetField("fname", seq).ToString()) + clsXLink.GetXSetField("indexname", seq).ToString().Trim ();
						break;
					case "P":
						// Example: fname ANN, mname B, lname LEE, suffix JR gives "P", then "ANN "
						// padded to 16, "B " padded to 11, "LEE " padded to 20, then "JR", for 50
						// characters.
						result = "P" + string.Format("{0,-16}", (clsXLink.GetXSetField("fname", seq) + " ")) + string.Format("{0,-11}", (clsXLink.GetXSetField("mname", seq) + " ")) + string.Format("{0,-20}", (clsXLink.GetXSetField("lname", seq) + " ")) + Convert.ToString(clsXLink.GetXSetField("namesuffix", seq)).Trim ();
						break;
					case "F":
						result = "F" + string.Format("{0,-8}", (clsXLink.GetXSetField("nameprefix", seq) + " ")) + string.Format("{0,-27}", (clsXLink.GetXSetField("fname", seq) + " ")) + string.Format("{0,-20}", (clsXLink.GetXSetField("lname", seq) + " ")) + Convert.ToString(clsXLink.GetXSetField("namesuffix", seq)).Trim ();
						break;
					case "G":
						result = "G" + string.Format("{0,-30}", (clsXLink.GetXSetField("fname", seq) + " ")) + Convert.ToString(clsXLink.GetXSetField("lname", seq)).Trim ();
						break;
					default:
						result = "";
						break;
				};
				return result;
			} catch (System.Data.SqlClient.SqlException e) {
				// Only SqlException is logged and answered with the result so far; other
				// exceptions from reading fields reach the caller.
				LogErrors(e.Number, e.Message, e.Source);
				return result;
			}
		}

		private string GetNewFormattedName()
		{
			// Builds the same layouts from the collected changed fields, using the level at which
			// NameTcd was found for every part. A missing entry or an empty NameTcd throws into
			// the outer catch, which returns what was built so far: for type P with no mname
			// collected, that is "P" plus the padded fname.
			string result = "";
			string tcd;
			object fieldName="";
			CChangedField cfield;
			try {
				// The new NameTcd is looked up at level 1, then at level 2, as the stored name
				// is read.
				int seq = 1;
				try {
					fieldName = "NameTcd|" + seq;
					cfield = (CChangedField)mcolChangedFields.Item(fieldName);
				} catch {
					seq = 2;
					fieldName = "NameTcd|" + seq;
					cfield = (CChangedField)mcolChangedFields.Item(fieldName);
				};
				tcd = cfield.NewValue.ToString();
				switch (tcd.Substring(0, 1).ToUpper()) {
					case "C":
						result = "C";
						fieldName = "fname|" + seq;
						cfield = (CChangedField)mcolChangedFields.Item(fieldName);
						result += string.Format("{0,-52}", (cfield.NewValue + " "));
						fieldName = "indexname|" + seq;
						cfield = (CChangedField)mcolChangedFields.Item(fieldName);
						result += Convert.ToString(cfield.NewValue).Trim ();
						break;
					case "P":
						result = "P";
						fieldName = "fname|" + seq;
						cfield = (CChangedField)mcolChangedFields.Item(fieldName);
						result += string.Format("{0,-16}", (cfield.NewValue + " "));
						fieldName = "mname|" + seq;
						cfield = (CChangedField)mcolChangedFields.Item(fieldName);
						result += string.Format("{0,-11}", (cfield.NewValue + " "));
						fieldName = "lname|" + seq;
						cfield = (CChangedField)mcolChangedFields.Item(fieldName);
						result += string.Format("{0,-20}", (cfield.NewValue + " "));
						fieldName = "namesuffix|" + seq;
						cfield = (CChangedField)mcolChangedFields.Item(fieldName);
						result += Convert.ToString(cfield.NewValue).Trim ();
						break;
					case "F":
						result = "F";
						fieldName = "nameprefix|" + seq;
						cfield = (CChangedField)mcolChangedFields.Item(fieldName);
						result += string.Format("{0,-8}", (cfield.NewValue + " "));
						fieldName = "fname|" + seq;
						cfield = (CChangedField)mcolChangedFields.Item(fieldName);
						result += string.Format("{0,-27}", (cfield.NewValue + " "));
						fieldName = "lname|" + seq;
						cfield = (CChangedField)mcolChangedFields.Item(fieldName);
						result += string.Format("{0,-20}", (cfield.NewValue + " "));
						fieldName = "namesuffix|" + seq;
						cfield = (CChangedField)mcolChangedFields.Item(fieldName);
						result += Convert.ToString(cfield.NewValue).Trim ();
						break;
					case "G":
						result = "G";
						fieldName = "fname|" + seq;
						cfield = (CChangedField)mcolChangedFields.Item(fieldName);
						result += string.Format("{0,-30}", (cfield.NewValue + " "));
						fieldName = "lname|" + seq;
						cfield = (CChangedField)mcolChangedFields.Item(fieldName);
						result += Convert.ToString(cfield.NewValue).Trim ();
						break;
					default:
						result = "";
						break;
				};
				return result;
			} catch {
				return result;
			}
		}


	}
}
