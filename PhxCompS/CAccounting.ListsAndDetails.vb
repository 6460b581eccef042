' Loads accounting lists and detail records by running stored procedures through
' mclsAgency.DatabaseProxy, with every call passing the instance's miEntityID as @EntityID. Each
' query method fills a SqlCommand, opens a data reader, turns the reader into a classic ADO
' recordset with CADOConverter and adds it to a CRPCBag. Most private methods then serialize the
' bag into a CPhxParam, and on failure they log and serialize an error message instead, so their
' callers get a param back either way. The three public list methods return the bag itself and
' throw after logging. GetNextCheckNumber reads an output parameter instead of a recordset, and it
' throws on failure even though it returns a param. In every method sMsg records the current step
' so the log says where a failure happened.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports MelviVan
Imports PHXPolicyCfg

Partial Public Class CAccounting
	Implements PhxLibS.IPhxHandler


	''' <summary>
	''' Returns the recordset for one AR payment, read by sACT_frmReceipt_SelReceiptInfo. Failures
	''' are logged and turned into an error param, so this method does not throw to its caller.
	''' </summary>
	Private Function GetReceiptInformation(ByVal iActARPaymentID As Integer) As PhxLibS.CPhxParam
		Dim clsPhxParam As New PhxLibS.CPhxParam()
		Dim clsCommand As New SqlClient.SqlCommand()
		Dim rpcBag As New MelviVan.CRPCBag() ' set up for serialized recordsets
		Dim sMsg As String = String.Empty

		Try
			With clsCommand
				' sMsg is set before each phase, so the catch block can report the last step
				' reached. If ExecuteReader fails, the log reads "Exception raised while Executing
				' SQL for ActARPaymentID 42...".
				sMsg = "Building command object"
				.CommandText = "sACT_frmReceipt_SelReceiptInfo"
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", SqlDbType.Int)
				' The entity filter comes from the miEntityID field rather than from a parameter,
				' so results depend on the entity this instance holds when the call is made.
				.Parameters(.Parameters.Count - 1).Value = miEntityID
				.Parameters.Add("@ActARPaymentID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = iActARPaymentID
			End With

			sMsg = "Executing SQL"
			' The reader is converted inside the Using block because it is disposed when the block
			' ends and could not be read afterwards.
			Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(clsCommand)
				' Convert the data reader to classic ADO recordsets
				sMsg = "Converting to ADO classic recordset"
				rpcBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))
				' Serialization happens only after the recordset has been added. A failure in
				' either step skips it, and the catch writes an error param into the same
				' clsPhxParam instead.
				clsPhxParam.SerializeRPCBag(rpcBag)
			End Using
		Catch ex As Exception
			' The exception is logged here together with the client State and then swallowed. The
			' caller sees only the generic message serialized below, not the exception details.
			mclsLog.LogError(String.Format("Exception raised while {0} for ActARPaymentID {1}. Client State is {2}", _
				sMsg, _
				iActARPaymentID, _
				State), ex)
			clsPhxParam.SerializeErrorParam("Failed to Retrieve Receipt Information.  This error has been logged on the server, please Contact Support.")
		End Try

		Return (clsPhxParam)
	End Function

	''' <summary>
	''' Same flow as GetReceiptInformation, keyed by an AP payment ID through
	''' sACT_frmCheck_SelCheckInfo. Failures are logged and returned as an error param.
	''' </summary>
	Private Function GetCheckInformation(ByVal iActAPPaymentID As Integer) As PhxLibS.CPhxParam
		Dim clsPhxParam As New PhxLibS.CPhxParam()
		Dim clsCommand As New SqlClient.SqlCommand()
		Dim rpcBag As New MelviVan.CRPCBag() ' set up for serialized recordsets
		Dim sMsg As String = String.Empty

		Try
			With clsCommand
				sMsg = "Building command object"
				.CommandText = "sACT_frmCheck_SelCheckInfo"
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID
				.Parameters.Add("@ActAPPaymentID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = iActAPPaymentID
			End With

			sMsg = "Executing SQL"
			Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(clsCommand)
				' Convert the data reader to classic ADO recordsets
				sMsg = "Converting to ADO classic recordset"
				rpcBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))
				clsPhxParam.SerializeRPCBag(rpcBag)
			End Using
		Catch ex As Exception
			mclsLog.LogError(String.Format("Exception raised while {0} for ActARPaymentID {1}. Client State is {2}", _
				sMsg, _
				iActAPPaymentID, _
				State), ex)
			clsPhxParam.SerializeErrorParam("Failed to Retrieve Check Information.  This error has been logged on the server, please Contact Support.")
		End Try

		Return (clsPhxParam)
	End Function

	''' <summary>
	''' Returns the invoice grid rows from sACT_frmGridView_SelInvoices, filtered by two Boolean
	''' flags.
	''' </summary>
	Private Function GetInvoiceList(ByVal bPrintInd As Boolean, ByVal bBalanceInd As Boolean) As PhxLibS.CPhxParam
		Dim clsPhxParam As New PhxLibS.CPhxParam()
		Dim clsCommand As New SqlClient.SqlCommand()
		Dim rpcBag As New MelviVan.CRPCBag() ' set up for serialized recordsets
		Dim sMsg As String = String.Empty

		Try
			With clsCommand
				sMsg = "Building command object"
				.CommandText = "sACT_frmGridView_SelInvoices"
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID
				.Parameters.Add("@PrintInd", SqlDbType.Bit)
				' The Bit parameters get 1 or 0 from IIf. For example, bPrintInd = True sends 1
				' and False sends 0. IIf evaluates both branches, which does no harm here because
				' both branches are constants.
				.Parameters(.Parameters.Count - 1).Value = IIf(bPrintInd, 1, 0)
				.Parameters.Add("@BalanceInd", SqlDbType.Bit)
				.Parameters(.Parameters.Count - 1).Value = IIf(bBalanceInd, 1, 0)
			End With

			sMsg = "Executing SQL"
			Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(clsCommand)
				' Convert the data reader to classic ADO recordsets
				sMsg = "Converting to ADO classic recordset"
				rpcBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))
				clsPhxParam.SerializeRPCBag(rpcBag)
			End Using
		Catch ex As Exception
			' There is no row ID in this query, so the log identifies the call by EntityID.
			mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", _
				sMsg, _
				miEntityID, _
				State), ex)
			clsPhxParam.SerializeErrorParam("Failed to Retrieve the Invoice List.  This error has been logged on the server, please Contact Support.")
		End Try

		Return (clsPhxParam)
	End Function

	''' <summary>
	''' Returns outstanding vendor payables. The date passed to the procedure is dtCurrentSystemDt
	''' as supplied by the caller; it is not read from a clock here.
	''' </summary>
	Private Function GetVendorPayablesList(ByVal bAllOutstandingInd As Boolean, ByVal dtCurrentSystemDt As Date) As PhxLibS.CPhxParam
		Dim clsPhxParam As New PhxLibS.CPhxParam()
		Dim clsCommand As New SqlClient.SqlCommand()
		Dim rpcBag As New MelviVan.CRPCBag() ' set up for serialized recordsets
		Dim sMsg As String = String.Empty

		Try
			With clsCommand
				sMsg = "Building command object"
				.CommandText = "sACT_frmGridView_SelOutstandingVendorPayables"
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID
				.Parameters.Add("@AllOutstandingInd", SqlDbType.Bit)
				.Parameters(.Parameters.Count - 1).Value = IIf(bAllOutstandingInd, 1, 0)
				.Parameters.Add("@CurrentSystemDt", SqlDbType.DateTime)
				' The Date goes into a SqlDbType.DateTime parameter, so it must fall inside the
				' DateTime range that SQL Server accepts. Otherwise the failure occurs during
				' execution and is reported under "Executing SQL".
				.Parameters(.Parameters.Count - 1).Value = dtCurrentSystemDt
			End With

			sMsg = "Executing SQL"
			Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(clsCommand)
				' Convert the data reader to classic ADO recordsets
				sMsg = "Converting to ADO classic recordset"
				rpcBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))
				clsPhxParam.SerializeRPCBag(rpcBag)
			End Using
		Catch ex As Exception
			mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", _
				sMsg, _
				miEntityID, _
				State), ex)
			clsPhxParam.SerializeErrorParam("Failed to Retrieve the Vendor Payables List.  This error has been logged on the server, please Contact Support.")
		End Try

		Return (clsPhxParam)
	End Function

	''' <summary>
	''' The entity is the only filter, so the result depends solely on miEntityID.
	''' </summary>
	Private Function GetDirectAdvancePayablesList() As PhxLibS.CPhxParam
		Dim clsPhxParam As New PhxLibS.CPhxParam()
		Dim clsCommand As New SqlClient.SqlCommand()
		Dim rpcBag As New MelviVan.CRPCBag() ' set up for serialized recordsets
		Dim sMsg As String = String.Empty

		Try
			With clsCommand
				sMsg = "Building command object"
				.CommandText = "sACT_frmGridView_SelOutstandingDirectAdvancePayables"
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID
			End With

			sMsg = "Executing SQL"
			Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(clsCommand)
				' Convert the data reader to classic ADO recordsets
				sMsg = "Converting to ADO classic recordset"
				rpcBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))
				clsPhxParam.SerializeRPCBag(rpcBag)
			End Using
		Catch ex As Exception
			mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", _
				sMsg, _
				miEntityID, _
				State), ex)
			' As in the other private readers, the caller gets a serialized error param, never an
			' exception.
			clsPhxParam.SerializeErrorParam("Failed to Retrieve the Direct Advance Payables List.  This error has been logged on the server, please Contact Support.")
		End Try

		Return (clsPhxParam)
	End Function


	''' <summary>
	''' Returns the deposit detail rows for one bank transaction, read by
	''' sACT_frmGridView_SelDepDetails.
	''' </summary>
	Private Function GetDepositDetails(ByVal iActBankTransactionID As Integer) As PhxLibS.CPhxParam
		Dim clsPhxParam As New PhxLibS.CPhxParam()
		Dim clsCommand As New SqlClient.SqlCommand()
		Dim rpcBag As New MelviVan.CRPCBag() ' set up for serialized recordsets
		Dim sMsg As String = String.Empty

		Try
			With clsCommand
				sMsg = "Building command object"
				.CommandText = "sACT_frmGridView_SelDepDetails"
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID
				.Parameters.Add("@ActBankTransactionID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = iActBankTransactionID
			End With

			sMsg = "Executing SQL"
			Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(clsCommand)
				' Convert the data reader to classic ADO recordsets
				sMsg = "Converting to ADO classic recordset"
				rpcBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))
				clsPhxParam.SerializeRPCBag(rpcBag)
			End Using
		Catch ex As Exception
			' The log is keyed by the bank transaction ID, so a failed deposit lookup can be
			' traced to the row the client asked for.
			mclsLog.LogError(String.Format("Exception raised while {0} for ActBankTransactionID {1}. Client State is {2}", _
				sMsg, _
				iActBankTransactionID, _
				State), ex)
			clsPhxParam.SerializeErrorParam("Failed to Retrieve the Deposit Details.  This error has been logged on the server, please Contact Support.")
		End Try

		Return (clsPhxParam)
	End Function


	''' <summary>
	''' Returns month-end entries up to the given end-of-period date.
	''' </summary>
	Private Function GetMonthEndEntries(ByVal dtEndOfPeriodDt As Date) As PhxLibS.CPhxParam
		Dim clsPhxParam As New PhxLibS.CPhxParam()
		Dim clsCommand As New SqlClient.SqlCommand()
		Dim rpcBag As New MelviVan.CRPCBag() ' set up for serialized recordsets
		Dim sMsg As String = String.Empty

		Try
			With clsCommand
				sMsg = "Building command object"
				.CommandText = "sACT_frmGridView_SelMEEntries"
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID
				.Parameters.Add("@EndOfPeriodDt", SqlDbType.DateTime)
				.Parameters(.Parameters.Count - 1).Value = dtEndOfPeriodDt
			End With

			sMsg = "Executing SQL"
			Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(clsCommand)
				' Convert the data reader to classic ADO recordsets
				sMsg = "Converting to ADO classic recordset"
				rpcBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))
				clsPhxParam.SerializeRPCBag(rpcBag)
			End Using
		Catch ex As Exception
			' String.Format renders dtEndOfPeriodDt with the server's current culture, so the date
			' text in the log follows that culture's format.
			mclsLog.LogError(String.Format("Exception raised while {0} for EndOfPeriodDt {1}. Client State is {2}", _
				sMsg, _
				dtEndOfPeriodDt, _
				State), ex)
			clsPhxParam.SerializeErrorParam("Failed to Retrieve the Month-End Entries.  This error has been logged on the server, please Contact Support.")
		End Try

		Return (clsPhxParam)
	End Function


	''' <summary>
	''' Returns Direct Bill commission download automated entries for one company. The Bit flag
	''' narrows the result by assigned state (1 when bAssignedInd is True).
	''' </summary>
	Private Function GetDirectBillCommissionDownloadAutomatedEntries(ByVal iCompanyID As Integer, ByVal bAssignedInd As Boolean) As PhxLibS.CPhxParam
		Dim clsPhxParam As New PhxLibS.CPhxParam()
		Dim clsCommand As New SqlClient.SqlCommand()
		Dim rpcBag As New MelviVan.CRPCBag() ' set up for serialized recordsets
		Dim sMsg As String = String.Empty

		Try
			With clsCommand
				sMsg = "Building command object"
				.CommandText = "sACT_frmGridView_SelDBCommAutomatedEntries"
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID
				.Parameters.Add("@CompanyID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = iCompanyID
				.Parameters.Add("@AssignedInd", SqlDbType.Bit)
				.Parameters(.Parameters.Count - 1).Value = IIf(bAssignedInd, 1, 0)
			End With

			sMsg = "Executing SQL"
			Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(clsCommand)
				' Convert the data reader to classic ADO recordsets
				sMsg = "Converting to ADO classic recordset"
				rpcBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))
				clsPhxParam.SerializeRPCBag(rpcBag)
			End Using
		Catch ex As Exception
			' The log records CompanyID rather than EntityID, because the company is the value
			' that varies between calls for one instance.
			mclsLog.LogError(String.Format("Exception raised while {0} for CompanyID {1}. Client State is {2}", _
				sMsg, _
				iCompanyID, _
				State), ex)
			clsPhxParam.SerializeErrorParam("Failed to Retrieve the Direct Bill Commission Download Automated Entries.  This error has been logged on the server, please Contact Support.")
		End Try

		Return (clsPhxParam)
	End Function

	''' <summary>
	''' Returns month-end detail rows for a list of IDs that the caller packs into one string. The
	''' string is passed to the procedure as given, without parsing here.
	''' </summary>
	Private Function GetMonthEndDetails(ByVal sActAEListIDList As String) As PhxLibS.CPhxParam
		Dim clsPhxParam As New PhxLibS.CPhxParam()
		Dim clsCommand As New SqlClient.SqlCommand()
		Dim rpcBag As New MelviVan.CRPCBag() ' set up for serialized recordsets
		Dim sMsg As String = String.Empty

		Try
			With clsCommand
				sMsg = "Building command object"
				.CommandText = "sACT_frmGridView_SelMEDetails"
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID

				' Because the parameter Size is 1000, SqlClient sends at most 1000 characters of
				' sActAEListIDList. A longer list reaches the procedure cut off at that length, so
				' callers must keep the packed list within it.
				.Parameters.Add("@ActAEListIDList", SqlDbType.VarChar, 1000)
				.Parameters(.Parameters.Count - 1).Value = sActAEListIDList

			End With

			sMsg = "Executing SQL"
			Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(clsCommand)
				' Convert the data reader to classic ADO recordsets
				sMsg = "Converting to ADO classic recordset"
				rpcBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))
				clsPhxParam.SerializeRPCBag(rpcBag)
			End Using
		Catch ex As Exception
			' The whole ID list string goes into the log line, so long lists produce long log
			' entries.
			mclsLog.LogError(String.Format("Exception raised while {0} for ActAEListIDList {1}. Client State is {2}", _
				sMsg, _
				sActAEListIDList, _
				State), ex)
			clsPhxParam.SerializeErrorParam("Failed to Retrieve the Month-End Details.  This error has been logged on the server, please Contact Support.")
		End Try

		Return (clsPhxParam)
	End Function

	''' <summary>
	''' Loads the chart of accounts. Three caller-supplied filters are passed through unchanged:
	''' whether to include inactive accounts, the balance cutoff date, and whether to hide zero
	''' balances.
	''' </summary>
	Private Function GetChartOfAccounts(ByVal bIncludeInactiveInd As Boolean, ByVal dtBalanceThruDt As Date, ByVal bHideZeroBalances As Boolean) As PhxLibS.CPhxParam
		Dim clsPhxParam As New PhxLibS.CPhxParam()
		Dim clsCommand As New SqlClient.SqlCommand()
		Dim rpcBag As New MelviVan.CRPCBag() ' set up for serialized recordsets
		Dim sMsg As String = String.Empty

		Try
			With clsCommand
				sMsg = "Building command object"
				.CommandText = "sACT_frmTrn_LoadChartOfAcct"
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID
				.Parameters.Add("@IncludeInactiveInd", SqlDbType.Bit)
				.Parameters(.Parameters.Count - 1).Value = IIf(bIncludeInactiveInd, 1, 0)
				.Parameters.Add("@BalanceThruDt", SqlDbType.DateTime)
				.Parameters(.Parameters.Count - 1).Value = dtBalanceThruDt
				.Parameters.Add("@HideZeroBalances", SqlDbType.Bit)
				' Same Boolean-to-Bit mapping as above: bHideZeroBalances = True sends 1.
				.Parameters(.Parameters.Count - 1).Value = IIf(bHideZeroBalances, 1, 0)
			End With

			sMsg = "Executing SQL"
			Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(clsCommand)
				' Convert the data reader to classic ADO recordsets
				sMsg = "Converting to ADO classic recordset"
				rpcBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))
				clsPhxParam.SerializeRPCBag(rpcBag)
			End Using
		Catch ex As Exception
			mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", _
				sMsg, _
				miEntityID, _
				State), ex)
			clsPhxParam.SerializeErrorParam("Failed to Retrieve the Chart Of Accounts.  This error has been logged on the server, please Contact Support.")
		End Try

		Return (clsPhxParam)
	End Function

	''' <summary>
	''' Public, and unlike the private methods it returns the CRPCBag itself rather than a
	''' serialized param. On failure the error is logged and thrown.
	''' </summary>
	Public Function GetGeneralJournalEntries(ByVal dtStartDt As Date, ByVal dtEndDt As Date) As MelviVan.CRPCBag
		' clsPhxParam is created in this method, but the method returns the bag directly, so the
		' param is never serialized or returned.
		Dim clsPhxParam As New PhxLibS.CPhxParam()
		Dim clsCommand As New SqlClient.SqlCommand()
		Dim rpcBag As New MelviVan.CRPCBag() ' set up for serialized recordsets
		Dim sMsg As String = String.Empty

		Try
			With clsCommand
				sMsg = "Building command object"
				.CommandText = "sACT_frmTrn_LoadGLTrx"
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID
				.Parameters.Add("@StartDt", SqlDbType.DateTime)
				.Parameters(.Parameters.Count - 1).Value = dtStartDt
				.Parameters.Add("@EndDt", SqlDbType.DateTime)
				.Parameters(.Parameters.Count - 1).Value = dtEndDt
			End With

			sMsg = "Executing SQL"
			Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(clsCommand)
				' Convert the data reader to classic ADO recordsets
				sMsg = "Converting to ADO classic recordset"
				' No SerializeRPCBag call is made here. The recordset stays in rpcBag, which is
				' returned to the in-process caller after the Using block.
				rpcBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))
			End Using
		Catch ex As Exception
			mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", _
				sMsg, _
				miEntityID, _
				State), ex)
			' The new exception carries only the generic message and no inner exception, so
			' callers must look in the server log for the underlying cause.
			Throw New Exception("Failed to Retrieve the General Journal Entries.  This error has been logged on the server, please Contact Support.")
		End Try

		Return (rpcBag)
	End Function

	''' <summary>
	''' Loads journal entries filtered by a caller-built type string and a date range. The flow is
	''' the same as in GetGeneralJournalEntries: it returns the bag and throws on failure.
	''' </summary>
	Public Function GetJournalEntries(ByVal sTypes As String, ByVal dtStartDt As Date, ByVal dtEndDt As Date) As MelviVan.CRPCBag
		Dim clsPhxParam As New PhxLibS.CPhxParam()
		Dim clsCommand As New SqlClient.SqlCommand()
		Dim rpcBag As New MelviVan.CRPCBag() ' set up for serialized recordsets
		Dim sMsg As String = String.Empty

		Try
			With clsCommand
				sMsg = "Building command object"
				.CommandText = "sACT_frmTrn_LoadJournalEntries"
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID
				' sTypes is a VarChar of size 1000, so SqlClient truncates anything longer before
				' the procedure sees it. The string's content is passed as is.
				.Parameters.Add("@Types", SqlDbType.VarChar, 1000)
				.Parameters(.Parameters.Count - 1).Value = sTypes
				.Parameters.Add("@StartDt", SqlDbType.DateTime)
				.Parameters(.Parameters.Count - 1).Value = dtStartDt
				.Parameters.Add("@EndDt", SqlDbType.DateTime)
				.Parameters(.Parameters.Count - 1).Value = dtEndDt
			End With

			sMsg = "Executing SQL"
			Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(clsCommand)
				' Convert the data reader to classic ADO recordsets
				sMsg = "Converting to ADO classic recordset"
				rpcBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))
			End Using
		Catch ex As Exception
			mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", _
				sMsg, _
				miEntityID, _
				State), ex)
			' A thrown exception means no bag is returned at all, so callers must handle the
			' exception rather than check for an empty result.
			Throw New Exception("Failed to Retrieve the Journal Entries.  This error has been logged on the server, please Contact Support.")
		End Try

		Return (rpcBag)
	End Function

	''' <summary>
	''' Returns receipts for one bank account within a date range. When the flag is True (sent as
	''' 1), the procedure is asked for only the receipts still needing deposit.
	''' </summary>
	Public Function GetReceiptList(ByVal iBankAcctID As Integer, ByVal bOnlyNeedingDepositedInd As Boolean, ByVal dtStartDt As Date, ByVal dtEndDt As Date) As MelviVan.CRPCBag
		Dim clsPhxParam As New PhxLibS.CPhxParam()
		Dim clsCommand As New SqlClient.SqlCommand()
		Dim rpcBag As New MelviVan.CRPCBag() ' set up for serialized recordsets
		Dim sMsg As String = String.Empty

		Try
			With clsCommand
				sMsg = "Building command object"
				.CommandText = "sACT_frmReceiptList_SelReceiptList"
				.CommandType = CommandType.StoredProcedure
				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID
				.Parameters.Add("@BankAcctID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = iBankAcctID

				.Parameters.Add("@OnlyNeedingDepositedInd", SqlDbType.Bit)
				' The flag is mapped to 1 or 0 for the Bit parameter, the same mapping used by the
				' other list methods.
				.Parameters(.Parameters.Count - 1).Value = IIf(bOnlyNeedingDepositedInd, 1, 0)

				.Parameters.Add("@StartDt", SqlDbType.DateTime)
				.Parameters(.Parameters.Count - 1).Value = dtStartDt
				.Parameters.Add("@EndDt", SqlDbType.DateTime)
				.Parameters(.Parameters.Count - 1).Value = dtEndDt

			End With

			sMsg = "Executing SQL"
			Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(clsCommand)
				' Convert the data reader to classic ADO recordsets
				sMsg = "Converting to ADO classic recordset"
				rpcBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))
			End Using
		Catch ex As Exception
			' The log is keyed by BankAcctID, the most specific input this call receives.
			mclsLog.LogError(String.Format("Exception raised while {0} for BankAcctID {1}. Client State is {2}", _
				sMsg, _
				iBankAcctID, _
				State), ex)
			Throw New Exception("Failed to Retrieve the Receipt List.  This error has been logged on the server, please Contact Support.")
		End Try

		Return (rpcBag)
	End Function

	''' <summary>
	''' Asks sACT_GetNextCheckNumber for the next check number of a bank account and returns it as a
	''' single long in a serialized bag. Unlike the other private methods, it throws instead of
	''' returning an error param.
	''' </summary>
	Private Function GetNextCheckNumber(ByVal iBankAcctID As Integer) As PhxLibS.CPhxParam
		Dim clsPhxParam As New PhxLibS.CPhxParam()
		Dim rpcBag As New MelviVan.CRPCBag() ' set up for serialized recordsets
		Dim sMsg As String = String.Empty

		Try
			' Unlike the other methods, this one disposes the command with Using. The command text
			' is set through the constructor, so the With block only sets the type and parameters.
			Using clsCommand As New SqlClient.SqlCommand("sACT_GetNextCheckNumber")
				With clsCommand
					sMsg = "Building command object"
					.CommandType = CommandType.StoredProcedure
					.Parameters.Add("@EntityID", SqlDbType.Int)
					.Parameters(.Parameters.Count - 1).Value = miEntityID
					.Parameters.Add("@BankAcctID", SqlDbType.Int)
					.Parameters(.Parameters.Count - 1).Value = iBankAcctID

					' @NextCheckNumber is an output parameter with no input value. The procedure
					' must assign it, because its Value is read only after ExecuteNonQuery
					' returns.
					.Parameters.Add("@NextCheckNumber", SqlDbType.BigInt)
					.Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
				End With

				sMsg = "Executing SQL"
				' ExecuteNonQuery is used because no rows are read; the result comes back only
				' through the output parameter.
				mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCommand)

				' CType narrows the BigInt to Int32. A value above 2,147,483,647 raises
				' OverflowException, and a DBNull output raises InvalidCastException; both end up
				' in the catch block under the step label "Executing SQL".
				rpcBag.AddLong(CType(clsCommand.Parameters("@NextCheckNumber").Value, Int32))
				clsPhxParam.SerializeRPCBag(rpcBag)
			End Using

		Catch ex As Exception
			mclsLog.LogError(String.Format("Exception raised while {0} for BankAcctID {1}. Client State is {2}", _
				sMsg, _
				iBankAcctID, _
				State), ex)
			' The original exception is kept as the inner exception here, unlike the public list
			' methods. Callers therefore receive both the generic message and the cause.
			Throw New System.Exception("Failed to Get Next Check Number.  This error has been logged on the server, please Contact Support.", ex)
		End Try

		' This line is reached only on success, so the returned param always holds a serialized
		' bag containing the check number.
		Return (clsPhxParam)
	End Function


End Class
