Imports System.Data.SqlClient
Imports MelviVan.CDatabase

Partial Public Class CAccounting
   Implements PhxLibS.IPhxHandler



   ''' <summary>
   ''' In this file State is read only when logging failures, to record the client's state next to
   ''' the error.
   ''' </summary>

#Region "PROCESS MANAGER METHODS"

   ''' <summary>
   ''' Uses the Phx Process Manager (PM) Component to Create a Request and Handle the Caching of the Recordset.  
   ''' This method is executed on the Client.  The PM COM is instantiated within the calling Client therefore
   ''' additional layers of .NET are not used.
   ''' </summary>
   ''' <returns>CPhxParam Containing Serialized Data to be passed back to the client process via RPC.</returns>
   ''' <remarks>GetIssuedCheckList replaces GetChecksNeedingPrinted</remarks>
   Private Function GetIssuedCheckListUsingPM(ByVal iBank_ActChartOfAcctID As Integer, ByVal bOnlyChecksNeedingPrintedInd As Boolean, ByVal dtStartDt As Date, ByVal dtEndDt As Date) As PhxLibS.CPhxParam
      Dim clsPhxResult As New PhxLibS.CPhxParam
      Dim clsResults As New MelviVan.CRPCBag
      Dim clsRequest As ObvaNex.CRequest
      Dim sContext As String = ""

      Try
         sContext = "Creating Accounting Process Manager Request"
         ' Arguments follow the builder's fixed order: agency, 0, employee, entity, then the
         ' filters. Employee and entity come from this instance, not from the caller.
         clsRequest = ObvaNex.CRequestBuilder.CreateIssuedCheckListRequest(mclsAgency.ID, 0, miEmployeeID, miEntityID, iBank_ActChartOfAcctID, bOnlyChecksNeedingPrintedInd, dtStartDt, dtEndDt)

         sContext = "Returning ProcessID through Request"
         ' The client receives only the identifier returned by AddRequest, stored as a Long. The
         ' listing itself is produced by the Process Manager, not by this call.
         clsResults.AddLong(mclsAgency.ProcessManager.AddRequest(clsRequest))

         clsPhxResult.SerializeRPCBag(clsResults)
      Catch ex As Exception
         ' sContext names the step that was running when the failure happened. The log can then
         ' tell a failure building the request apart from one queuing it.
         Dim sMsg As String = String.Format("Exception raised while {0} in Getting the Issued Check List for Bank_ActChartOfAcctID {1}", sContext, iBank_ActChartOfAcctID)
         mclsLog.LogError(sMsg, ex)
         ' The original exception is folded into the message text with ex.ToString and is not
         ' attached as the inner exception. Callers get its stack only as text.
         Throw New Exception("CAccounting.GetIssuedCheckListUsingPM: " & sMsg & Environment.NewLine & ex.ToString)
      End Try

      ' Reached only when no exception was raised, so clsPhxResult always holds the serialized
      ' process ID at this point.
      Return clsPhxResult

   End Function

   ''' <summary>
   ''' Uses the Phx Process Manager (PM) Component to Create a Request and Handle the Caching of the Recordset.  
   ''' This method is executed on the Client.  The PM COM is instantiated within the calling Client therefore
   ''' additional layers of .NET are not used.
   ''' </summary>
   ''' <returns>CPhxParam Containing Serialized Data to be passed back to the client process via RPC.</returns>
   ''' <remarks>GetReceiptList replaces GetReceiptsNeedingDeposited</remarks>
   Private Function GetReceiptListUsingPM(ByVal iBankAcctID As Integer, ByVal bOnlyNeedingDepositedInd As Boolean, ByVal dtStartDt As Date, ByVal dtEndDt As Date) As PhxLibS.CPhxParam
      Dim clsPhxResult As New PhxLibS.CPhxParam
      Dim clsResults As New MelviVan.CRPCBag
      Dim clsRequest As ObvaNex.CRequest
      Dim sContext As String = ""

      Try
         sContext = "Creating Accounting Process Manager Request"
         ' The date range and the deposit flag go to the builder unchanged. No check is made here
         ' that dtStartDt precedes dtEndDt.
         clsRequest = ObvaNex.CRequestBuilder.CreateReceiptListRequest(mclsAgency.ID, 0, miEmployeeID, miEntityID, iBankAcctID, bOnlyNeedingDepositedInd, dtStartDt, dtEndDt)

      sContext = "Returning ProcessID through Request"
      clsResults.AddLong(mclsAgency.ProcessManager.AddRequest(clsRequest))

      clsPhxResult.SerializeRPCBag(clsResults)
      Catch ex As Exception
         Dim sMsg As String = String.Format("Exception raised while {0} in Getting the Receipt List for BankAcctID {1}", sContext, iBankAcctID)
         mclsLog.LogError(sMsg, ex)

      Throw New Exception("CAccounting.GetReceiptListUsingPM: " & sMsg & Environment.NewLine & ex.ToString)
      End Try

      ' Reached only when no exception was raised, so clsPhxResult always holds the serialized
      ' process ID at this point.
      Return clsPhxResult

   End Function

   ''' <summary>
   ''' Uses the Phx Process Manager (PM) Component to Create a Request and Handle the Caching of the Recordset.  This method is executed on the Client.  
   ''' The PM COM is instantiated within the calling Client therefore additional layers of .NET are not used.
   ''' </summary>
   ''' <returns>CPhxParam Containing Serialized Data to be passed back to the client process via RPC.</returns>
   Private Function GetProducerReconciliationDataUsingPM(ByVal iProducerID As Integer, ByVal bDisplayPostedInd As Boolean, ByVal bDisplayAllOpenInd As Boolean, ByVal iRecProdDB As Integer, ByVal iRecProdAB As Integer, ByVal dtStartDt As Date, ByVal dtEndDt As Date) As PhxLibS.CPhxParam

      Dim clsPhxResult As New PhxLibS.CPhxParam
      Dim clsResults As New MelviVan.CRPCBag
      Dim clsRequest As ObvaNex.CRequest
      Dim sContext As String = ""

      Try
         sContext = "Creating Accounting Process Manager Request"
         ' The two Integer filters are passed through unchanged, between the display flags and the
         ' date range, in the builder's order.
         clsRequest = ObvaNex.CRequestBuilder.CreateProducerReconciliationDataRequest(mclsAgency.ID, 0, miEmployeeID, miEntityID, iProducerID, bDisplayPostedInd, bDisplayAllOpenInd, iRecProdDB, iRecProdAB, dtStartDt, dtEndDt)

         sContext = "Returning ProcessID through Request"
         clsResults.AddLong(mclsAgency.ProcessManager.AddRequest(clsRequest))

         clsPhxResult.SerializeRPCBag(clsResults)
      Catch ex As Exception
         Dim sMsg As String = String.Format("Exception raised while {0} in Getting the Producer Reconciliation Data for ProducerID {1}", sContext, iProducerID)
         mclsLog.LogError(sMsg, ex)
         Throw New Exception("CAccounting.GetProducerReconciliationDataUsingPM: " & sMsg & Environment.NewLine & ex.ToString)
      End Try

      Return clsPhxResult

   End Function

   ''' <summary>
   ''' Uses the Phx Process Manager (PM) Component to Create a Request and Handle the Caching of the Recordset.  This method is executed on the Client.  
   ''' The PM COM is instantiated within the calling Client therefore additional layers of .NET are not used.
   ''' </summary>
   ''' <returns>CPhxParam Containing Serialized Data to be passed back to the client process via RPC.</returns>
   ''' <remarks>This Name, GetCompanyReconciliationData, Relates to the Process Manager (PM) Function Called on the Client.  It returns a 
   ''' Serialized CPhxParam for Additional Processing by the Client.
   '''</remarks>
   Private Function GetCompanyReconciliationDataUsingPM(ByVal iCompanyID As Integer, ByVal sBilTypeRef As String, ByVal bDisplayPostedInd As Boolean, ByVal dtShowToDt As Date, ByVal bShowAllInd As Boolean, ByVal dtStartDt As Date, ByVal dtEndDt As Date) As PhxLibS.CPhxParam

      Dim clsPhxResult As New PhxLibS.CPhxParam
      Dim clsResults As New MelviVan.CRPCBag
      Dim clsRequest As ObvaNex.CRequest
      Dim sContext As String = ""

      Try
         sContext = "Creating Accounting Process Manager Request"
         ' dtShowToDt and the start and end dates are separate arguments. The builder receives all
         ' three unchanged.
         clsRequest = ObvaNex.CRequestBuilder.CreateCompanyReconciliationDataRequest(mclsAgency.ID, 0, miEmployeeID, miEntityID, iCompanyID, sBilTypeRef, bDisplayPostedInd, dtShowToDt, bShowAllInd, dtStartDt, dtEndDt)

         sContext = "Returning ProcessID through Request"
         clsResults.AddLong(mclsAgency.ProcessManager.AddRequest(clsRequest))

         clsPhxResult.SerializeRPCBag(clsResults)
      Catch ex As Exception
         Dim sMsg As String = String.Format("Exception raised while {0} in Getting the Company Reconciliation Data for CompanyID {1}", sContext, iCompanyID)
         mclsLog.LogError(sMsg, ex)
         Throw New Exception("CAccounting.GetCompanyReconciliationDataUsingPM: " & sMsg & Environment.NewLine & ex.ToString)
      End Try

      Return clsPhxResult

   End Function

   ''' <summary>
   ''' Uses the Phx Process Manager (PM) Component to Create a Request and Handle the Caching of the Recordset.  This method is executed on the Client.  
   ''' The PM COM is instantiated within the calling Client therefore additional layers of .NET are not used.
   ''' </summary>
   ''' <returns>CPhxParam Containing Serialized Data to be passed back to the client process via RPC.</returns>
   ''' <remarks>This Name, GetChartOfAccountTransactions, Relates to the Process Manager (PM) Function Called on the Client.  It returns a 
   ''' Serialized CPhxParam for Additional Processing by the Client.
   '''</remarks>
   Private Function GetChartOfAccountTransactionsUsingPM(ByVal iActChartOfAcctID As Integer, ByVal dtStartDt As Date, _
                                      ByVal dtEndDt As Date) As PhxLibS.CPhxParam

      Dim clsPhxResult As New PhxLibS.CPhxParam
      Dim clsResults As New MelviVan.CRPCBag
      Dim clsRequest As ObvaNex.CRequest
      Dim sContext As String = ""

      Try
         sContext = "Creating Accounting Process Manager Request"
         ' The date range is passed through unchanged. No check is made here that dtStartDt
         ' precedes dtEndDt.
         clsRequest = ObvaNex.CRequestBuilder.CreateChartOfAccountTransactionsRequest(mclsAgency.ID, 0, miEmployeeID, miEntityID, iActChartOfAcctID, dtStartDt, dtEndDt)

         sContext = "Returning ProcessID through Request"
         clsResults.AddLong(mclsAgency.ProcessManager.AddRequest(clsRequest))

         clsPhxResult.SerializeRPCBag(clsResults)
      Catch ex As Exception
         Dim sMsg As String = String.Format("Exception raised while {0} in Getting the Chart Of Account Transactions for ActChartOfAcctID {1}", sContext, iActChartOfAcctID)
         mclsLog.LogError(sMsg, ex)
         Throw New Exception("CAccounting.GetChartOfAccountTransactionsUsingPM: " & sMsg & Environment.NewLine & ex.ToString)
      End Try

      Return clsPhxResult

   End Function

#End Region

#Region "VENDOR ALLOCATIONS"

   ''' <summary>
   ''' Deletes the Vendor Allocation Details for an existing bank account entity relationship.
   ''' </summary>
   ''' <returns>boolean indicating success or failure</returns>
   Private Function DeleteVendorAllocationDetails(ByVal iActAEListID As Integer) As PhxLibS.CPhxParam

      Dim clsPhxResult As New PhxLibS.CPhxParam
      Dim clsResults As New MelviVan.CRPCBag
      Dim sContext As String = String.Empty

      Try
         ' The Using block disposes the command on success and on failure. The command carries no
         ' connection of its own; DatabaseProxy executes it.
         Using cmd As New SqlCommand("sACT_VendorAllocationDetails_Del")
            With cmd
               sContext = "Building command object"

               .CommandType = CommandType.StoredProcedure
               .Parameters.Add("@EntityID", SqlDbType.Int)
               ' Each value is assigned through Parameters(Count - 1), which is the parameter
               ' added on the line before. An Add and its Value assignment must stay next to each
               ' other, or the value lands on the wrong parameter.
               .Parameters(.Parameters.Count - 1).Value = miEntityID
               .Parameters.Add("@ActAEListID", SqlDbType.Int)
               .Parameters(.Parameters.Count - 1).Value = iActAEListID

            End With

            ' sContext moves to "Executing SQL" only after every parameter is added. The log then
            ' shows whether a failure came from building the command or from the database call.
            sContext = "Executing SQL"
            mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

            ' True is added only after ExecuteNonQuery returns. Any failure leaves through the
            ' Catch as an exception, so the bag never carries False.
            clsResults.AddBoolean(True)
            clsPhxResult.SerializeRPCBag(clsResults)
         End Using
      Catch ex As Exception
         mclsLog.LogError(String.Format("Exception raised while {0} for ActAEListID {1}. Client State is {2}", sContext, iActAEListID, State), ex)
         ' The client sees only a generic message. The detail with sContext and State goes to the
         ' server log, and the original exception travels as the inner exception.
         Throw New Exception("Failed to Delete Vendor Allocation Details.  This error has been logged on the server, please Contact Support.", ex)
      End Try

      Return clsPhxResult

   End Function


   ''' <summary>
   ''' Posts the Vendor Allocation Details for an existing Vendor.
   ''' </summary>
   ''' <returns>boolean indicating success or failure</returns>
   Private Function PostVendorAllocationDetails(ByVal iVendorID As Integer, ByVal iActPymtTermListID As Integer, ByVal sAccountNo As String, _
                                   ByVal iActAEListID As Integer, ByVal sDescription As String, ByVal sGridData As String) As PhxLibS.CPhxParam

      Dim clsPhxResult As New PhxLibS.CPhxParam
      Dim clsResults As New MelviVan.CRPCBag
      Dim sContext As String = String.Empty

      Try
         Using cmd As New SqlCommand("sACT_VendorAllocationDetails_Post")
            With cmd
               sContext = "Building command object"

               .CommandType = CommandType.StoredProcedure
               .Parameters.Add("@EntityID", SqlDbType.Int)
               .Parameters(.Parameters.Count - 1).Value = miEntityID
               .Parameters.Add("@VendorID", SqlDbType.Int)
               .Parameters(.Parameters.Count - 1).Value = iVendorID
               .Parameters.Add("@ActPymtTermListID", SqlDbType.Int)
               .Parameters(.Parameters.Count - 1).Value = iActPymtTermListID
               ' SqlClient sends at most 30 characters for this parameter and 50 for @Description
               ' below. Longer input is cut to that length without an error.
               .Parameters.Add("@AccountNo", SqlDbType.VarChar, 30)
               ' String values here must not be Nothing. SqlClient treats a Nothing value as a
               ' parameter that was not supplied, and the procedure call fails.
               .Parameters(.Parameters.Count - 1).Value = sAccountNo
               .Parameters.Add("@ActAEListID", SqlDbType.Int)
               .Parameters(.Parameters.Count - 1).Value = iActAEListID
               .Parameters.Add("@Description", SqlDbType.VarChar, 50)
               .Parameters(.Parameters.Count - 1).Value = sDescription
               ' Text has no fixed length, so the grid data is not cut the way AccountNo and
               ' Description are.
               .Parameters.Add("@GridData", SqlDbType.Text)
               .Parameters(.Parameters.Count - 1).Value = sGridData

            End With

            sContext = "Executing SQL"
            mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

            clsResults.AddBoolean(True)
            clsPhxResult.SerializeRPCBag(clsResults)
         End Using
      Catch ex As Exception
         mclsLog.LogError(String.Format("Exception raised while {0} for ChkWHEmployeeID {1}. Client State is {2}", sContext, iVendorID, State), ex)
         Throw New Exception("Failed to Post Vendor Allocation Details.  This error has been logged on the server, please Contact Support.", ex)
      End Try

      Return clsPhxResult

   End Function

   ''' <summary>
   ''' Gets the configured Billing Vendor Allocations for the Agency and Vendor.
   ''' </summary>
   ''' <returns>CPhxParam containing the Vendor Billing Information.</returns>
   Private Function GetVendorBillingAllocations(ByVal iVendorID As Integer) As PhxLibS.CPhxParam

      Dim clsPhxResult As New PhxLibS.CPhxParam
      Dim cmd As New SqlCommand
      Dim clsResults As New MelviVan.CRPCBag
      ' The Nothing check in the Finally covers a proxy that returns no reader. If ExecuteReader
      ' throws, the inner Try is never entered.
      Dim idrData As IDataReader
      Dim sContext As String = String.Empty

      Try
         With cmd
            sContext = "Building command object"

            .CommandText = "sACT_GetVendorBillingAllocations"
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@EntityID", SqlDbType.Int)
            .Parameters(.Parameters.Count - 1).Value = miEntityID
            .Parameters.Add("@VendorID", SqlDbType.Int)
            .Parameters(.Parameters.Count - 1).Value = iVendorID
         End With

         sContext = "Executing SQL"
         idrData = mclsAgency.DatabaseProxy.ExecuteReader(cmd)

         Try
            sContext = "Converting to ADO classic recordset"

            ' The client receives a classic ADO recordset built from the reader, not the .NET
            ' reader itself.
            clsResults.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(idrData))
            clsPhxResult.SerializeRPCBag(clsResults)
         Finally
            ' Disposing in Finally closes the reader even when the conversion or serialization
            ' throws, and before the outer Catch logs the error.
            If idrData IsNot Nothing Then idrData.Dispose()
         End Try
      Catch ex As Exception
         mclsLog.LogError(String.Format("Exception raised while {0} for VendorID {1}. Client State is {2}", sContext, iVendorID, State), ex)
         ' Unlike the other methods in this class, a failure here is not rethrown. The caller
         ' receives a CPhxParam carrying an error message instead of a recordset, so it has to
         ' check for that case.
         clsPhxResult.SerializeErrorParam("Failed to Retrieve the Vendor Billing Allocations.  This error has been logged on the server, please Contact Support.")
      End Try

      ' After a failure this returns the error param set in the Catch, not an empty bag.
      Return clsPhxResult

   End Function

#End Region

#Region "CHECK TEMPLATES"

   ''' <summary>
   ''' Gets the default check template to use for the Check Maintenance object.
   ''' </summary>
   ''' <returns>CPhxParam which returns the default check template RPX name as type string.</returns>
   Private Function GetDefaultCheckTemplateRPXName(ByVal iActCheckTemplateID As Integer) As PhxLibS.CPhxParam

      Dim clsPhxResult As New PhxLibS.CPhxParam
      Dim clsResults As New MelviVan.CRPCBag
      Dim sContext As String = String.Empty

      Try
         Using cmd As New SqlCommand("sACT_GetDefaultCheckTemplateRPXName")
            With cmd
               sContext = "Building command object"

               .CommandType = CommandType.StoredProcedure
               .Parameters.Add("@EntityID", SqlDbType.Int)
               .Parameters(.Parameters.Count - 1).Value = miEntityID
               .Parameters.Add("@ActCheckTemplateID", SqlDbType.Int)
               .Parameters(.Parameters.Count - 1).Value = iActCheckTemplateID
               ' An output VarChar parameter needs an explicit size. Without the 50, SqlClient
               ' rejects the command before it reaches the server.
               .Parameters.Add("@RPXName", SqlDbType.VarChar, 50)
               .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

            End With

            sContext = "Executing SQL"
            mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

            ' CStr throws InvalidCastException when the procedure leaves @RPXName as DBNull. That
            ' surfaces as the "Failed to Get the Default Check Template RPX Name" exception, not
            ' as an empty name.
            clsResults.AddString(CStr(cmd.Parameters("@RPXName").Value))
            clsPhxResult.SerializeRPCBag(clsResults)
         End Using
      Catch ex As Exception
         mclsLog.LogError(String.Format("Exception raised while {0} for ActCheckTemplateID {1}. Client State is {2}", sContext, iActCheckTemplateID, State), ex)
         Throw New Exception("Failed to Get the Default Check Template RPX Name.  This error has been logged on the server, please Contact Support.", ex)
      End Try

      Return clsPhxResult

   End Function

#End Region

#Region "BILLING ASSIGNMENTS"

   ''' <summary>
   ''' Unassigns the DBill Line Item
   ''' </summary>
   ''' <returns>boolean indicating success or failure</returns>
   Private Function UnassignDBillLineItem(ByVal iPolDBillLineItemID As Integer) As PhxLibS.CPhxParam

      Dim clsPhxResult As New PhxLibS.CPhxParam
      Dim clsResults As New MelviVan.CRPCBag
      Dim sContext As String = String.Empty

      Try
         Using cmd As New SqlCommand("sACT_UnassignDBillLineItem")
            With cmd
               sContext = "Building command object"

               .CommandType = CommandType.StoredProcedure
               .Parameters.Add("@EntityID", SqlDbType.Int)
               .Parameters(.Parameters.Count - 1).Value = miEntityID
               .Parameters.Add("@PolDBillLineItemID", SqlDbType.Int)
               .Parameters(.Parameters.Count - 1).Value = iPolDBillLineItemID
            End With

            sContext = "Executing SQL"
            mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

            clsResults.AddBoolean(True)
            clsPhxResult.SerializeRPCBag(clsResults)
         End Using
      Catch ex As Exception
         mclsLog.LogError(String.Format("Exception raised while {0} for PolDBillLineItemID {1}. Client State is {2}", sContext, iPolDBillLineItemID, State), ex)
         Throw New Exception("Failed to Unassign the DBill Line Item.  This error has been logged on the server, please Contact Support.", ex)
      End Try

      Return clsPhxResult

   End Function

#End Region

#Region "JOURNAL ENTRY"

   ''' <summary>
   ''' Determines if the Journal Entry has been Reconciled
   ''' </summary>
   ''' <returns>boolean indicating success or failure</returns>
   Private Function HasJournalEntryBeenReconciled(ByVal iActGLTransactionID As Integer) As PhxLibS.CPhxParam

      Dim clsPhxResult As New PhxLibS.CPhxParam
      Dim clsResults As New MelviVan.CRPCBag
      Dim sContext As String = String.Empty

      Try
         Using cmd As New SqlCommand("sACT_HasJournalEntryBeenReconciled")
            With cmd
               sContext = "Building command object"

               .CommandType = CommandType.StoredProcedure
               .Parameters.Add("@EntityID", SqlDbType.Int)
               .Parameters(.Parameters.Count - 1).Value = miEntityID
               .Parameters.Add("@ActGLTransactionID", SqlDbType.Int)
               .Parameters(.Parameters.Count - 1).Value = iActGLTransactionID
               .Parameters.Add("@Result", SqlDbType.Bit)
               .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

            End With

            sContext = "Executing SQL"
            mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

            ' CBool on a DBNull output value throws InvalidCastException. A procedure that leaves
            ' @Result unset therefore ends in the exception below, not in False.
            clsResults.AddBoolean(CBool(cmd.Parameters("@Result").Value))
            clsPhxResult.SerializeRPCBag(clsResults)

         End Using
      Catch ex As Exception
         mclsLog.LogError(String.Format("Exception raised while {0} for ActGLTransactionID {1}. Client State is {2}", sContext, iActGLTransactionID, State), ex)
         Throw New Exception("Failed to Determine if the Journal Entry has been Reconciled.  This error has been logged on the server, please Contact Support.", ex)
      End Try

      Return clsPhxResult

   End Function

#End Region

#Region "PRODUCER RECONCILIATION"

   ''' <summary>
   ''' Determines if the Producer has been Reconciled
   ''' </summary>
   ''' <returns>boolean indicating success or failure</returns>
   Private Function HasProducerBeenReconciled(ByVal iActARSaleID As Integer) As PhxLibS.CPhxParam

      Dim clsPhxResult As New PhxLibS.CPhxParam
      Dim clsResults As New MelviVan.CRPCBag
      Dim sContext As String = String.Empty

      Try
         Using cmd As New SqlCommand("sACT_HasProducerBeenReconciled")
            With cmd
               sContext = "Building command object"

               .CommandType = CommandType.StoredProcedure
               .Parameters.Add("@EntityID", SqlDbType.Int)
               .Parameters(.Parameters.Count - 1).Value = miEntityID
               .Parameters.Add("@ActARSaleID", SqlDbType.Int)
               .Parameters(.Parameters.Count - 1).Value = iActARSaleID
               .Parameters.Add("@Result", SqlDbType.Bit)
               .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

            End With

            sContext = "Executing SQL"
            mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

            ' As with the journal entry check, a DBNull @Result raises an exception here instead
            ' of reading as False.
            clsResults.AddBoolean(CBool(cmd.Parameters("@Result").Value))
            clsPhxResult.SerializeRPCBag(clsResults)

         End Using
      Catch ex As Exception
         mclsLog.LogError(String.Format("Exception raised while {0} for ActARSaleID {1}. Client State is {2}", sContext, iActARSaleID, State), ex)
         Throw New Exception("Failed to Determine if the Producer has been Reconciled.  This error has been logged on the server, please Contact Support.", ex)
      End Try

      Return clsPhxResult

   End Function

#End Region

#Region "BANK RECONCILIATION"

   ''' <summary>
   ''' Determines if the Bank Reconciliation can be Unreconciled.
   ''' </summary>
   ''' <returns>boolean indicating success or failure</returns>
   Private Function CanBankRecBeUnreconciled(ByVal iBank_ActChartOfAcctID As Integer, ByVal iActBankRecID As Integer) As PhxLibS.CPhxParam

      Dim clsPhxResult As New PhxLibS.CPhxParam
      Dim clsResults As New MelviVan.CRPCBag
      Dim sContext As String = String.Empty

      Try
         Using cmd As New SqlCommand("sACT_CanBankRecBeUnreconciled")
            With cmd
               sContext = "Building command object"

               .CommandType = CommandType.StoredProcedure
               .Parameters.Add("@EntityID", SqlDbType.Int)
               .Parameters(.Parameters.Count - 1).Value = miEntityID
               .Parameters.Add("@Bank_ActChartOfAcctID", SqlDbType.Int)
               .Parameters(.Parameters.Count - 1).Value = iBank_ActChartOfAcctID
               .Parameters.Add("@ActBankRecID", SqlDbType.Int)
               .Parameters(.Parameters.Count - 1).Value = iActBankRecID
               .Parameters.Add("@Result", SqlDbType.Bit)
               .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

            End With

            sContext = "Executing SQL"
            mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

            ' A DBNull @Result raises an exception here instead of reading as False.
            clsResults.AddBoolean(CBool(cmd.Parameters("@Result").Value))
            clsPhxResult.SerializeRPCBag(clsResults)

         End Using
      Catch ex As Exception
         mclsLog.LogError(String.Format("Exception raised while {0} for Bank_ActChartOfAcctID {1}. Client State is {2}", sContext, iBank_ActChartOfAcctID, State), ex)
         Throw New Exception("Failed to Determine if the Bank Reconciliation could be Unreconciled.  This error has been logged on the server, please Contact Support.", ex)
      End Try

      Return clsPhxResult

   End Function

   ''' <summary>
   ''' Unposts a Bank Reconciliation.
   ''' </summary>
   ''' <returns>boolean indicating success or failure</returns>
   Private Function UnpostBankReconciliation(ByVal iBank_ActChartOfAcctID As Integer, ByVal iActBankRecID As Integer) As PhxLibS.CPhxParam

      Dim clsPhxResult As New PhxLibS.CPhxParam
      Dim clsResults As New MelviVan.CRPCBag
      Dim sContext As String = String.Empty

      Try
         ' This method does not call CanBankRecBeUnreconciled itself. Any such check is made by
         ' the caller before this runs.
         Using cmd As New SqlCommand("sACT_BankReconciliation_Unpost")
            With cmd
               sContext = "Building command object"

               .CommandType = CommandType.StoredProcedure
               .Parameters.Add("@EntityID", SqlDbType.Int)
               .Parameters(.Parameters.Count - 1).Value = miEntityID
               .Parameters.Add("@Bank_ActChartOfAcctID", SqlDbType.Int)
               .Parameters(.Parameters.Count - 1).Value = iBank_ActChartOfAcctID
               .Parameters.Add("@ActBankRecID", SqlDbType.Int)
               .Parameters(.Parameters.Count - 1).Value = iActBankRecID
            End With

            sContext = "Executing SQL"
            mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

            clsResults.AddBoolean(True)
            clsPhxResult.SerializeRPCBag(clsResults)
         End Using
      Catch ex As Exception
         mclsLog.LogError(String.Format("Exception raised while {0} for Bank_ActChartOfAcctID {1}. Client State is {2}", sContext, iBank_ActChartOfAcctID, State), ex)
         Throw New Exception("Failed to Unpost Bank Reconciliation.  This error has been logged on the server, please Contact Support.", ex)
      End Try

      Return clsPhxResult

   End Function

#End Region

   Private Function InactivateAccount(ByVal iActChartOfAcctID As Integer) As PhxLibS.CPhxParam
      Dim clsPhxResult As New PhxLibS.CPhxParam
      Dim clsResults As New MelviVan.CRPCBag
      Dim sContext As String = String.Empty

      Try
         Using cmd As New SqlCommand("sACT_InactivateAccount")
            With cmd
               sContext = "Building command object"
               .CommandType = CommandType.StoredProcedure
               .Parameters.Add("@ActChartOfAcctID", SqlDbType.Int)
               .Parameters(.Parameters.Count - 1).Value = iActChartOfAcctID
            End With

            sContext = "Executing SQL"
            mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

            clsResults.AddBoolean(True)
            clsPhxResult.SerializeRPCBag(clsResults)
         End Using
      Catch ex As Exception
         mclsLog.LogError(String.Format("Exception raised while {0} for ActChartOfAcctID {1}. Client State is {2}", sContext, iActChartOfAcctID, State), ex)
         Throw New Exception("Failed to Inactivate Account.  This error has been logged on the server, please Contact Support.", ex)
      End Try

      Return clsPhxResult
   End Function

End Class
