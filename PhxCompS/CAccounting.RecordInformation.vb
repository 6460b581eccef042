' Loads accounting records for the client. Each function runs one stored procedure scoped by the
' instance's miEntityID and a single record ID, and two of them also pass a flag or a date. They
' all take the same path: build a SqlCommand, run it through
' mclsAgency.DatabaseProxy.ExecuteReader, convert every result set into an ADODB.Recordset, then
' write the recordset count and the collection into a CRPCBag that is serialized into the returned
' CPhxParam. No exception reaches the caller: a failure is logged through mclsLog with the stage
' reached, the record ID and Me.State, and the same CPhxParam then carries a fixed error message.
' Apart from reading miEntityID, mclsAgency and mclsLog, the functions share no state, so their
' call order does not matter.
Option Strict Off
Option Explicit On

Imports PhxLibS

Partial Public Class CAccounting
	Implements PhxLibS.IPhxHandler


#Region "Select Methods"

  ''' <summary>
  ''' Returns either the serialized company recordsets from sACT_frmCompany_SelCompanyInfo or an
  ''' error message, so callers tell success from failure by the param's contents rather than by
  ''' catching an exception.
  ''' </summary>
  Private Function GetCompanyInformation(ByVal iCompanyID As Integer) As PhxLibS.CPhxParam

    ' Created before the Try so the Catch can write its error message into the same object that is
    ' returned at the end.
    Dim clsPhxParam As New PhxLibS.CPhxParam
    Dim sqlCmd As New System.Data.SqlClient.SqlCommand
    Dim rpc As New MelviVan.CRPCBag

    ' Despite its name, this holds a description of the current stage rather than SQL text. It is
    ' overwritten before each phase so the log names the phase that failed.
    Dim sSQL As String = String.Empty
    ' rsColl and iRsTotal grow together in the loop below, so iRsTotal always equals rsColl.Count
    ' when the bag is built.
    Dim rsColl As New Collection
    Dim iRsTotal As Integer = 0

    Try

      With sqlCmd
        sSQL = "Building command object"
        .CommandText = "sACT_frmCompany_SelCompanyInfo"
        .CommandType = CommandType.StoredProcedure

        .Parameters.Add("@EntityID", SqlDbType.Int)
        ' Parameters(.Parameters.Count - 1) addresses the parameter just added, which works
        ' because Add appends to the end. The entity scope comes from the instance field, not from
        ' the caller.
        .Parameters(.Parameters.Count - 1).Value = Me.miEntityID

        .Parameters.Add("@CompanyID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = iCompanyID

      End With

      sSQL = "Executing SQL"

      ' The reader stays open for the whole block and is disposed when it ends. Every result set
      ' must therefore be converted, and the bag serialized, before the block closes.
      Using dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

        sSQL = "Converting to ADO classic recordset"
        ' Do...Loop While converts the current result set before asking NextResult for another, so
        ' the converter runs at least once. For example, a procedure returning three result sets
        ' yields three recordsets and iRsTotal = 3.
        Do
          Dim rs As ADODB.Recordset = MelviVan.CADOConverter.DataReaderToRecordset(dr)
          rsColl.Add(rs)
          iRsTotal += 1
        Loop While dr.NextResult()

        ' The count is written into the bag ahead of the collection, so anything reading the bag
        ' in order meets the integer first. Keep these two calls in this order.
        rpc.AddInteger(iRsTotal)
        rpc.AddRsCollection(rsColl)

        ' Serialization is the last step inside the Try, so the param only carries data once the
        ' whole bag has been built.
        clsPhxParam.SerializeRPCBag(rpc)

      End Using

    Catch ex As Exception

      ' If ExecuteReader throws for company 42, the log reads "Exception raised while Executing
      ' SQL for CompanyID 42. Client State is …", followed by the state value.
      mclsLog.LogError( _
        String.Format("Exception raised while {0} for CompanyID {1}. Client State is {2}", _
          sSQL, iCompanyID, Me.State), ex)

      ' The exception details stay in the server log; the client receives only this fixed text.
      clsPhxParam.SerializeErrorParam("Failed to retrieve Company Information.  " & _
                                      "This error has been logged on the server, please Contact Support.")
    End Try

    Return clsPhxParam

  End Function

	''' <summary>
	''' Follows the same steps as GetCompanyInformation, using sACT_frmBank_SelBankInfo. The record
	''' is keyed by its chart-of-accounts ID rather than by a bank-specific ID.
	''' </summary>
	Private Function GetBankAccountInformation(ByVal iActChartOfAcctID As Integer) As PhxLibS.CPhxParam

		Dim clsPhxParam As New PhxLibS.CPhxParam
		Dim sqlCmd As New System.Data.SqlClient.SqlCommand
		Dim rpc As New MelviVan.CRPCBag

		Dim sSQL As String = String.Empty
		Dim rsColl As New Collection
		Dim iRsTotal As Integer = 0

		Try

			With sqlCmd
				sSQL = "Building command object"
				.CommandText = "sACT_frmBank_SelBankInfo"
				.CommandType = CommandType.StoredProcedure

				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID

				.Parameters.Add("@ActChartOfAcctID", SqlDbType.Int)
				' The ID is passed through unchecked, so a zero or unknown value reaches the
				' procedure as given. Whatever comes back, even an empty result set, is still
				' converted and counted.
				.Parameters(.Parameters.Count - 1).Value = iActChartOfAcctID

			End With


			sSQL = "Executing SQL"

      Using dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

        sSQL = "Converting to ADO classic recordset"
        Do
          Dim rs As ADODB.Recordset = MelviVan.CADOConverter.DataReaderToRecordset(dr)
          rsColl.Add(rs)
          iRsTotal += 1
        Loop While dr.NextResult()

			rpc.AddInteger(iRsTotal)
			rpc.AddRsCollection(rsColl)

			clsPhxParam.SerializeRPCBag(rpc)

      End Using

		Catch ex As Exception

			' The label in this message is spelled ActChartofAcctID, so log searches must use that
			' spelling for this loader.
			mclsLog.LogError( _
			  String.Format("Exception raised while {0} for ActChartofAcctID {1}. Client State is {2}", _
				  sSQL, iActChartOfAcctID, Me.State), ex)

			clsPhxParam.SerializeErrorParam("Failed to retrieve Bank Account Information.  " & _
				"This error has been logged on the server, please Contact Support.")
		End Try

		Return clsPhxParam

	End Function

	''' <summary>
	''' Loads one employee through sACT_frmEmployee_SelEmployeeInfo, keyed by EmployeeID within the
	''' current entity. It uses the same reader-to-recordset path and the same error handling as the
	''' loaders above.
	''' </summary>
	Private Function GetEmployeeInformation(ByVal iEmployeeID As Integer) As PhxLibS.CPhxParam

		Dim clsPhxParam As New PhxLibS.CPhxParam
		Dim sqlCmd As New System.Data.SqlClient.SqlCommand
		Dim rpc As New MelviVan.CRPCBag

		Dim sSQL As String = String.Empty
		Dim rsColl As New Collection
		Dim iRsTotal As Integer = 0

		Try

			With sqlCmd
				sSQL = "Building command object"
				.CommandText = "sACT_frmEmployee_SelEmployeeInfo"
				.CommandType = CommandType.StoredProcedure

				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID

				.Parameters.Add("@EmployeeID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = iEmployeeID
			End With

			sSQL = "Executing SQL"
      ' If ExecuteReader throws, sSQL still holds "Executing SQL", and the Catch writes that text
      ' into the log.
      Using dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

        sSQL = "Converting to ADO classic recordset"
        Do
          Dim rs As ADODB.Recordset = MelviVan.CADOConverter.DataReaderToRecordset(dr)
          rsColl.Add(rs)
          iRsTotal += 1
        Loop While dr.NextResult()

			' The reply has the same layout as every loader here: first the integer count, then
			' the recordset collection.
			rpc.AddInteger(iRsTotal)
			rpc.AddRsCollection(rsColl)

			clsPhxParam.SerializeRPCBag(rpc)

      End Using

		Catch ex As Exception

			mclsLog.LogError( _
			  String.Format("Exception raised while {0} for EmployeeID {1}. Client State is {2}", _
				  sSQL, iEmployeeID, Me.State), ex)

			clsPhxParam.SerializeErrorParam("Failed to retrieve Employee Information.  " & _
				"This error has been logged on the server, please Contact Support.")
		End Try

		Return clsPhxParam

	End Function

	''' <summary>
	''' Loads one vendor through sACT_frmVendor_SelVendorInfo. Only the procedure name, the key
	''' parameter and the error texts differ from the employee loader.
	''' </summary>
	Private Function GetVendorInformation(ByVal iVendorID As Integer) As PhxLibS.CPhxParam

		Dim clsPhxParam As New PhxLibS.CPhxParam
		Dim sqlCmd As New System.Data.SqlClient.SqlCommand
		Dim rpc As New MelviVan.CRPCBag

		Dim sSQL As String = String.Empty
		Dim rsColl As New Collection
		Dim iRsTotal As Integer = 0

		Try

			With sqlCmd
				sSQL = "Building command object"
				.CommandText = "sACT_frmVendor_SelVendorInfo"
				.CommandType = CommandType.StoredProcedure

				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID

				.Parameters.Add("@VendorID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = iVendorID
			End With
			sSQL = "Executing SQL"

      Using dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

        sSQL = "Converting to ADO classic recordset"
        Do
          ' An exception thrown while converting a result set leaves sSQL at "Converting to ADO
          ' classic recordset", which separates conversion failures from database failures in the
          ' log.
          Dim rs As ADODB.Recordset = MelviVan.CADOConverter.DataReaderToRecordset(dr)
          rsColl.Add(rs)
          iRsTotal += 1
        Loop While dr.NextResult()

			rpc.AddInteger(iRsTotal)
			rpc.AddRsCollection(rsColl)

			clsPhxParam.SerializeRPCBag(rpc)

      End Using

		Catch ex As Exception

			mclsLog.LogError( _
			  String.Format("Exception raised while {0} for VendorID {1}. Client State is {2}", _
				  sSQL, iVendorID, Me.State), ex)

			clsPhxParam.SerializeErrorParam("Failed to retrieve Vendor Information.  " & _
				"This error has been logged on the server, please Contact Support.")
		End Try

		Return clsPhxParam

	End Function

	''' <summary>
	''' Loads a single client journal entry through sACT_frmCLJE_LoadClientJournalEntry, identified
	''' by ActClientJournalEntryID.
	''' </summary>
	Private Function GetClientJournalInformation(ByVal iActClientJournalEntryID As Integer) As PhxLibS.CPhxParam

		Dim clsPhxParam As New PhxLibS.CPhxParam
		Dim sqlCmd As New System.Data.SqlClient.SqlCommand
		Dim rpc As New MelviVan.CRPCBag

		Dim sSQL As String = String.Empty
		Dim rsColl As New Collection
		Dim iRsTotal As Integer = 0

		Try

			With sqlCmd
				sSQL = "Building command object"
				.CommandText = "sACT_frmCLJE_LoadClientJournalEntry"
				.CommandType = CommandType.StoredProcedure

				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID

				.Parameters.Add("@ActClientJournalEntryID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = iActClientJournalEntryID
			End With
			sSQL = "Executing SQL"

      Using dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

        sSQL = "Converting to ADO classic recordset"
        Do
          Dim rs As ADODB.Recordset = MelviVan.CADOConverter.DataReaderToRecordset(dr)
          rsColl.Add(rs)
          iRsTotal += 1
        Loop While dr.NextResult()

			rpc.AddInteger(iRsTotal)
			rpc.AddRsCollection(rsColl)

			clsPhxParam.SerializeRPCBag(rpc)

      End Using

		Catch ex As Exception

			' The log names the entry ID, so a failing entry can be found in the log by that
			' number.
			mclsLog.LogError( _
			  String.Format("Exception raised while {0} for ActClientJournalEntryID {1}. Client State is {2}", _
				  sSQL, iActClientJournalEntryID, Me.State), ex)

			clsPhxParam.SerializeErrorParam("Failed to retrieve Client Journal Entry Information.  " & _
				"This error has been logged on the server, please Contact Support.")
		End Try

		Return clsPhxParam

	End Function

	''' <summary>
	''' Uses an ActARSaleID as its key, the same key GetInvoiceInformation takes, but sends it to
	''' sACT_frmPayPlan_LoadPayPlan. The same sale ID therefore gives different result sets
	''' depending on which loader is called.
	''' </summary>
	Private Function GetPayPlanInformation(ByVal iActARSaleID As Integer) As PhxLibS.CPhxParam

		Dim clsPhxParam As New PhxLibS.CPhxParam
		Dim sqlCmd As New System.Data.SqlClient.SqlCommand
		Dim rpc As New MelviVan.CRPCBag

		Dim sSQL As String = String.Empty
		Dim rsColl As New Collection
		Dim iRsTotal As Integer = 0

		Try

			With sqlCmd
				sSQL = "Building command object"
				.CommandText = "sACT_frmPayPlan_LoadPayPlan"
				.CommandType = CommandType.StoredProcedure

				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID

				.Parameters.Add("@ActARSaleID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = iActARSaleID
			End With
			sSQL = "Executing SQL"

      Using dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

        sSQL = "Converting to ADO classic recordset"
        Do
          Dim rs As ADODB.Recordset = MelviVan.CADOConverter.DataReaderToRecordset(dr)
          rsColl.Add(rs)
          iRsTotal += 1
        Loop While dr.NextResult()

			rpc.AddInteger(iRsTotal)
			rpc.AddRsCollection(rsColl)

			clsPhxParam.SerializeRPCBag(rpc)

      End Using

		Catch ex As Exception

			mclsLog.LogError( _
			  String.Format("Exception raised while {0} for ActARSaleID {1}. Client State is {2}", _
				  sSQL, iActARSaleID, Me.State), ex)

			' Only this text distinguishes a pay plan failure from an invoice failure in what the
			' client sees, because both log messages label the ID as ActARSaleID.
			clsPhxParam.SerializeErrorParam("Failed to retrieve PayPlan Information.  " & _
				"This error has been logged on the server, please Contact Support.")
		End Try

		Return clsPhxParam

	End Function

	''' <summary>
	''' Reads the invoice for one sale through sACT_frmCLInv_SelInvoiceInfo, keyed by the same
	''' ActARSaleID as the pay plan and printing loaders.
	''' </summary>
	Private Function GetInvoiceInformation(ByVal iActARSaleID As Integer) As PhxLibS.CPhxParam

		Dim clsPhxParam As New PhxLibS.CPhxParam
		Dim sqlCmd As New System.Data.SqlClient.SqlCommand
		Dim rpc As New MelviVan.CRPCBag

		Dim sSQL As String = String.Empty
		Dim rsColl As New Collection
		Dim iRsTotal As Integer = 0

		Try

			With sqlCmd
				sSQL = "Building command object"
				.CommandText = "sACT_frmCLInv_SelInvoiceInfo"
				.CommandType = CommandType.StoredProcedure

				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID

				.Parameters.Add("@ActARSaleID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = iActARSaleID
			End With
			sSQL = "Executing SQL"

      Using dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

        sSQL = "Converting to ADO classic recordset"
        Do
          Dim rs As ADODB.Recordset = MelviVan.CADOConverter.DataReaderToRecordset(dr)
          rsColl.Add(rs)
          iRsTotal += 1
        Loop While dr.NextResult()

			rpc.AddInteger(iRsTotal)
			rpc.AddRsCollection(rsColl)

			clsPhxParam.SerializeRPCBag(rpc)

      End Using

		Catch ex As Exception

			mclsLog.LogError( _
			  String.Format("Exception raised while {0} for ActARSaleID {1}. Client State is {2}", _
				  sSQL, iActARSaleID, Me.State), ex)

			clsPhxParam.SerializeErrorParam("Failed to retrieve Invoice Information.  " & _
				"This error has been logged on the server, please Contact Support.")
		End Try

		Return clsPhxParam

	End Function

	''' <summary>
	''' Fetches invoice data for printing from the report procedure sRPT_Invoice. It differs from
	''' GetInvoiceInformation by a third input that chooses whether the agency billing address is
	''' used.
	''' </summary>
	Private Function GetInvoicePrintingInformation(ByVal iActARSaleID As Integer, ByVal bUseAgencyBillingAddress As Boolean) As PhxLibS.CPhxParam

		Dim clsPhxParam As New PhxLibS.CPhxParam
		Dim sqlCmd As New System.Data.SqlClient.SqlCommand
		Dim rpc As New MelviVan.CRPCBag

		Dim sSQL As String = String.Empty
		Dim rsColl As New Collection
		Dim iRsTotal As Integer = 0

		Try

			With sqlCmd
				sSQL = "Building command object"
				.CommandText = "sRPT_Invoice"
				.CommandType = CommandType.StoredProcedure

				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID

				.Parameters.Add("@ActARSaleID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = iActARSaleID

        ' The Boolean goes into a Bit parameter, so True is sent as 1 and False as 0.
        .Parameters.Add("@UseAgencyBillingAddress", SqlDbType.Bit)
        .Parameters(.Parameters.Count - 1).Value = bUseAgencyBillingAddress

			End With
			sSQL = "Executing SQL"

      Using dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

        sSQL = "Converting to ADO classic recordset"
        Do
          Dim rs As ADODB.Recordset = MelviVan.CADOConverter.DataReaderToRecordset(dr)
          rsColl.Add(rs)
          iRsTotal += 1
        Loop While dr.NextResult()

			rpc.AddInteger(iRsTotal)
			rpc.AddRsCollection(rsColl)

			clsPhxParam.SerializeRPCBag(rpc)

      End Using

		Catch ex As Exception

			' The log records only the sale ID, not the billing-address flag, so two failing calls
			' that differ only by the flag produce the same message.
			mclsLog.LogError( _
			  String.Format("Exception raised while {0} for ActARSaleID {1}. Client State is {2}", _
				  sSQL, iActARSaleID, Me.State), ex)

			clsPhxParam.SerializeErrorParam("Failed to retrieve Invoice Information for Printing.  " & _
				"This error has been logged on the server, please Contact Support.")
		End Try

		Return clsPhxParam

	End Function

	''' <summary>
	''' Loads balance data for one chart-of-accounts row through sACT_frmBalance_LoadBalances, keyed
	''' by ActChartOfAcctID.
	''' </summary>
	Private Function GetGLBalanceData(ByVal iActChartOfAcctID As Integer) As PhxLibS.CPhxParam

		Dim clsPhxParam As New PhxLibS.CPhxParam
		Dim sqlCmd As New System.Data.SqlClient.SqlCommand
		Dim rpc As New MelviVan.CRPCBag

		Dim sSQL As String = String.Empty
		Dim rsColl As New Collection
		Dim iRsTotal As Integer = 0

		Try

			With sqlCmd
				sSQL = "Building command object"
				.CommandText = "sACT_frmBalance_LoadBalances"
				.CommandType = CommandType.StoredProcedure

				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID

				.Parameters.Add("@ActChartOfAcctID", SqlDbType.Int)
				' No other filter is sent, so the procedure chooses which balances to return for
				' this account within the entity.
				.Parameters(.Parameters.Count - 1).Value = iActChartOfAcctID
			End With
			sSQL = "Executing SQL"

      Using dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

        sSQL = "Converting to ADO classic recordset"
        Do
          Dim rs As ADODB.Recordset = MelviVan.CADOConverter.DataReaderToRecordset(dr)
          rsColl.Add(rs)
          iRsTotal += 1
        Loop While dr.NextResult()

			rpc.AddInteger(iRsTotal)
			rpc.AddRsCollection(rsColl)

			clsPhxParam.SerializeRPCBag(rpc)

      End Using

		Catch ex As Exception

			mclsLog.LogError( _
			  String.Format("Exception raised while {0} for ActChartOfAcctID {1}. Client State is {2}", _
				  sSQL, iActChartOfAcctID, Me.State), ex)

			clsPhxParam.SerializeErrorParam("Failed to retrieve GL Balance Data.  " & _
				"This error has been logged on the server, please Contact Support.")
		End Try

		Return clsPhxParam

	End Function

	''' <summary>
	''' Loads budget figures for one account and one fiscal year through sACT_frmBudget_LoadBudget.
	''' It adds a start date to the usual entity and account parameters.
	''' </summary>
	Private Function GetGLBudgetData(ByVal iActChartOfAcctID As Integer, ByVal dtFiscalStartDt As Date) As PhxLibS.CPhxParam

		Dim clsPhxParam As New PhxLibS.CPhxParam
		Dim sqlCmd As New System.Data.SqlClient.SqlCommand
		Dim rpc As New MelviVan.CRPCBag

		Dim sSQL As String = String.Empty
		Dim rsColl As New Collection
		Dim iRsTotal As Integer = 0

		Try

			With sqlCmd
				sSQL = "Building command object"
				.CommandText = "sACT_frmBudget_LoadBudget"
				.CommandType = CommandType.StoredProcedure

				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID

				.Parameters.Add("@ActChartOfAcctID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = iActChartOfAcctID

				' The whole Date value, including any time part, goes into a DateTime parameter. A
				' caller passing a date with a time component sends that time to the procedure as
				' well.
				.Parameters.Add("@FiscalStartDt", SqlDbType.DateTime)
				.Parameters(.Parameters.Count - 1).Value = dtFiscalStartDt

			End With

			sSQL = "Executing SQL"

      Using dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

        sSQL = "Converting to ADO classic recordset"
        Do
          Dim rs As ADODB.Recordset = MelviVan.CADOConverter.DataReaderToRecordset(dr)
          rsColl.Add(rs)
          iRsTotal += 1
        Loop While dr.NextResult()

			rpc.AddInteger(iRsTotal)
			rpc.AddRsCollection(rsColl)

			clsPhxParam.SerializeRPCBag(rpc)

      End Using

		Catch ex As Exception

			mclsLog.LogError( _
			  String.Format("Exception raised while {0} for ActChartOfAcctID {1}. Client State is {2}", _
				  sSQL, iActChartOfAcctID, Me.State), ex)

			' The log message includes the account ID but not the fiscal start date.
			clsPhxParam.SerializeErrorParam("Failed to retrieve GL Budget Data.  " & _
				"This error has been logged on the server, please Contact Support.")
		End Try

		Return clsPhxParam

	End Function

	''' <summary>
	''' Loads one GL transaction through sACT_frmEntryDetail_SelTransaction, keyed by
	''' ActGLTransactionID within the entity.
	''' </summary>
	Private Function GetGLTransactionData(ByVal iActGLTransactionID As Integer) As PhxLibS.CPhxParam

		Dim clsPhxParam As New PhxLibS.CPhxParam
		Dim sqlCmd As New System.Data.SqlClient.SqlCommand
		Dim rpc As New MelviVan.CRPCBag

		Dim sSQL As String = String.Empty
		Dim rsColl As New Collection
		Dim iRsTotal As Integer = 0

		Try

			With sqlCmd
				sSQL = "Building command object"
				.CommandText = "sACT_frmEntryDetail_SelTransaction"
				.CommandType = CommandType.StoredProcedure

				.Parameters.Add("@EntityID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = miEntityID

				.Parameters.Add("@ActGLTransactionID", SqlDbType.Int)
				.Parameters(.Parameters.Count - 1).Value = iActGLTransactionID
			End With
			sSQL = "Executing SQL"

      Using dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

        sSQL = "Converting to ADO classic recordset"
        Do
          Dim rs As ADODB.Recordset = MelviVan.CADOConverter.DataReaderToRecordset(dr)
          rsColl.Add(rs)
          iRsTotal += 1
        Loop While dr.NextResult()

			' A transaction procedure that returns several result sets, for example a header and
			' its lines, arrives as several recordsets in their order of return, with the count
			' written before them.
			rpc.AddInteger(iRsTotal)
			rpc.AddRsCollection(rsColl)

			clsPhxParam.SerializeRPCBag(rpc)

      End Using

		Catch ex As Exception

			mclsLog.LogError( _
			  String.Format("Exception raised while {0} for ActGLTransactionID {1}. Client State is {2}", _
				  sSQL, iActGLTransactionID, Me.State), ex)

			clsPhxParam.SerializeErrorParam("Failed to retrieve GL Transaction Data.  " & _
				"This error has been logged on the server, please Contact Support.")
		End Try

		Return clsPhxParam

	End Function

	''' <summary>
	''' Loads an existing bank reconciliation by its own ActBankRecID through
	''' sACT_frmRecon_LoadBankReconciliation. It is keyed differently from
	''' GetBankReconciliationData, which takes an account ID.
	''' </summary>
	Private Function GetPreviousBankRecData(ByVal iActBankRecID As Integer) As PhxLibS.CPhxParam

		Dim clsPhxParam As New PhxLibS.CPhxParam
		Dim sqlCmd As New System.Data.SqlClient.SqlCommand
		Dim rpc As New MelviVan.CRPCBag

		Dim sSQL As String = String.Empty
		Dim rsColl As New Collection
		Dim iRsTotal As Integer = 0

		Try

			With sqlCmd
				sSQL = "Building command object"
				.CommandText = "sACT_frmRecon_LoadBankReconciliation"
				.CommandType = CommandType.StoredProcedure
				' Sets the command timeout to 240 seconds (four minutes) instead of SqlCommand's
				' 30-second default. Only the two reconciliation loaders in this file set a
				' timeout.
				.CommandTimeout = 240

        .Parameters.Add("@EntityID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = Me.miEntityID

        .Parameters.Add("@ActBankRecID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = iActBankRecID
      End With

			sSQL = "Executing SQL"

      Using dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

        sSQL = "Converting to ADO classic recordset"
        Do
          Dim rs As ADODB.Recordset = MelviVan.CADOConverter.DataReaderToRecordset(dr)
          rsColl.Add(rs)
          iRsTotal += 1
        Loop While dr.NextResult()

			rpc.AddInteger(iRsTotal)
			rpc.AddRsCollection(rsColl)

			clsPhxParam.SerializeRPCBag(rpc)

      End Using

		Catch ex As Exception

			' A timeout during execution is logged under the "Executing SQL" stage together with
			' the reconciliation ID.
			mclsLog.LogError( _
			  String.Format("Exception raised while {0} for ActBankRecID {1}. Client State is {2}", _
				  sSQL, iActBankRecID, Me.State), ex)

			clsPhxParam.SerializeErrorParam("Failed to retrieve Previous Bank Reconciliation Data.  " & _
				"This error has been logged on the server, please Contact Support.")
		End Try

		Return clsPhxParam

	End Function

	''' <summary>
	''' Loads reconciliation data for a bank account through sACT_frmRecon_SelBankReconciliation,
	''' keyed by ActChartOfAcctID. It uses the same extended timeout as GetPreviousBankRecData.
	''' </summary>
	Private Function GetBankReconciliationData(ByVal iActChartOfAcctID As Integer) As PhxLibS.CPhxParam

		Dim clsPhxParam As New PhxLibS.CPhxParam
		Dim sqlCmd As New System.Data.SqlClient.SqlCommand
		Dim rpc As New MelviVan.CRPCBag

		Dim sSQL As String = String.Empty
		Dim rsColl As New Collection
		Dim iRsTotal As Integer = 0

		Try

			With sqlCmd
        sSQL = "Building command object"
        .CommandText = "sACT_frmRecon_SelBankReconciliation"
        .CommandType = CommandType.StoredProcedure
        ' The timeout is raised like the one in GetPreviousBankRecData; change both together if
        ' the reconciliation procedures need a different limit.
        .CommandTimeout = 240

        .Parameters.Add("@EntityID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = Me.miEntityID

        .Parameters.Add("@ActChartOfAcctID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = iActChartOfAcctID
      End With

			sSQL = "Executing SQL"

      Using dr As System.Data.IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

        sSQL = "Converting to ADO classic recordset"
        Do
          Dim rs As ADODB.Recordset = MelviVan.CADOConverter.DataReaderToRecordset(dr)
          rsColl.Add(rs)
          iRsTotal += 1
        Loop While dr.NextResult()

			rpc.AddInteger(iRsTotal)
			rpc.AddRsCollection(rsColl)

			clsPhxParam.SerializeRPCBag(rpc)

      End Using

		Catch ex As Exception

			mclsLog.LogError( _
			  String.Format("Exception raised while {0} for ActChartOfAcctID {1}. Client State is {2}", _
				  sSQL, iActChartOfAcctID, Me.State), ex)

      ' As in every loader here, the param is returned after this assignment, so the client
      ' receives this message in place of the recordset bag.
      clsPhxParam.SerializeErrorParam("Failed to retrieve Bank Reconciliation Data.  " & _
        "This error has been logged on the server, please Contact Support.")
    End Try

    Return clsPhxParam

  End Function


#End Region

End Class
