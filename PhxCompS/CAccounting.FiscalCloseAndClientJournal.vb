' Wraps a set of accounting stored procedures for one entity: fiscal-year and month-end close
' steps, GL beginning balances, bank account lookups, direct bill line items and client journal
' entries. Each private method builds a stored-procedure SqlCommand keyed by Me.miEntityID and
' runs it through mclsAgency.DatabaseProxy. It then packs the result into a CRPCBag, which is a
' True flag, an output value or a recordset, and serializes that bag into the returned CPhxParam.
' On failure, every method logs the stage held in sState through mclsLog. All of them then throw a
' support-facing exception, except the company list lookup, which returns an error param instead.
' No method calls another, and nothing here enforces an order between the close steps, so
' sequencing is left to the caller.
Imports System.Data.SqlClient


Partial Public Class CAccounting
    Implements PhxLibS.IPhxHandler


#Region "Accounting - Mark Accounts Inactive"
    ''' <summary>
    ''' Runs sACT_MarkAccountsInactive_Post with only the entity ID, so the procedure alone decides
    ''' which accounts are affected. The returned param holds a single Boolean that can only be
    ''' True, because any failure throws instead of returning.
    ''' </summary>
    Private Function MarkAccountsInactive() As PhxLibS.CPhxParam
        Dim param As New PhxLibS.CPhxParam
        Dim rpc As New MelviVan.CRPCBag
        ' sState records the last stage reached so the log can name it. If it is still empty when
        ' the error is logged, the failure happened while constructing the SqlCommand, before the
        ' With block started.
        Dim sState As String = String.Empty
        Try
            Using oCmd As New SqlClient.SqlCommand("sACT_MarkAccountsInactive_Post")
                With oCmd
                    sState = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = Me.miEntityID
                End With
                sState = "Executing SQL"
                ' The affected-row count from ExecuteNonQuery is discarded, and success is judged
                ' only by the absence of an exception.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oCmd)
                ' True is added only after the proxy call returns. A caller therefore never
                ' receives False and must catch the exception to detect failure.
                rpc.AddBoolean(True)
                param.SerializeRPCBag(rpc)
            End Using
        Catch ex As Exception
            ' The log entry combines the stage, the entity and the client's current State, so a
            ' failure can be traced back to a specific client session.
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sState, Me.miEntityID, Me.State), ex)
            ' The original exception is kept as InnerException for server-side diagnosis, while
            ' the caller sees only the generic support message.
            Throw New Exception("Failed to Mark Accounts as Inactive.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return param
    End Function
#End Region

#Region "Accounting - Advance Fiscal Year"
    ''' <summary>
    ''' Runs sACT_AdvanceFiscalYear_Post for the current entity, using the same build, execute,
    ''' True-flag and log-and-rethrow pattern as MarkAccountsInactive.
    ''' </summary>
    Private Function AdvanceFiscalYear() As PhxLibS.CPhxParam
        Dim param As New PhxLibS.CPhxParam
        Dim rpc As New MelviVan.CRPCBag
        Dim sState As String = String.Empty
        Try
            Using oCmd As New SqlClient.SqlCommand("sACT_AdvanceFiscalYear_Post")
                With oCmd
                    sState = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = Me.miEntityID
                End With
                sState = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oCmd)
                rpc.AddBoolean(True)
                param.SerializeRPCBag(rpc)
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sState, Me.miEntityID, Me.State), ex)
            Throw New Exception("Failed to Advance the Fiscal Year.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return param
    End Function
#End Region

#Region "Accounting - Post Retained Earnings"
    ''' <summary>
    ''' Runs sACT_RetainedEarnings_Post, passing the caller-supplied employee ID alongside the
    ''' entity ID. The result is a True flag, or an exception on failure.
    ''' </summary>
    Private Function PostRetainedEarnings(ByVal iEmployeeID As Integer) As PhxLibS.CPhxParam
        Dim param As New PhxLibS.CPhxParam
        Dim rpc As New MelviVan.CRPCBag
        Dim sState As String = String.Empty
        Try
            Using oCmd As New SqlClient.SqlCommand("sACT_RetainedEarnings_Post")
                With oCmd
                    sState = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = Me.miEntityID
                    ' The employee ID is forwarded as given, with no check here, so 0 or an
                    ' unknown ID reaches the procedure unchanged.
                    .Parameters.Add("@EmployeeID", SqlDbType.Int).Value = iEmployeeID
                End With
                sState = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oCmd)
                rpc.AddBoolean(True)
                param.SerializeRPCBag(rpc)
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sState, Me.miEntityID, Me.State), ex)
            Throw New Exception("Failed to Post the Retained Earnings.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return param
    End Function
#End Region

#Region "Accounting - Close Month"
    ''' <summary>
    ''' Closes one period by running sACT_MonthEnd_Close. iPeriodToClose is passed through as an Int
    ''' with no range check in this method, so whatever validation exists happens in the procedure.
    ''' </summary>
    Private Function CloseMonth(ByVal iPeriodToClose As Integer) As PhxLibS.CPhxParam
        Dim param As New PhxLibS.CPhxParam
        Dim rpc As New MelviVan.CRPCBag
        Dim sState As String = String.Empty
        Try
            Using oCmd As New SqlClient.SqlCommand("sACT_MonthEnd_Close")
                With oCmd
                    sState = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = Me.miEntityID
                    .Parameters.Add("@PeriodToClose", SqlDbType.Int).Value = iPeriodToClose
                End With
                sState = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oCmd)
                rpc.AddBoolean(True)
                param.SerializeRPCBag(rpc)
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sState, Me.miEntityID, Me.State), ex)
            Throw New Exception("Failed to Close the Month.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return param
    End Function
#End Region

#Region "Accounting - Update Month End Reports"
    ''' <summary>
    ''' Runs sACT_UpdateMonthEndReportsFlag for the entity and takes no other input. Like the other
    ''' write operations, it reports success as a True flag and failure as an exception.
    ''' </summary>
    Private Function UpdateMonthEndReportsFlag() As PhxLibS.CPhxParam
        Dim param As New PhxLibS.CPhxParam
        Dim rpc As New MelviVan.CRPCBag
        Dim sState As String = String.Empty
        Try
            Using oCmd As New SqlClient.SqlCommand("sACT_UpdateMonthEndReportsFlag")
                With oCmd
                    sState = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = Me.miEntityID
                End With
                sState = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oCmd)
                rpc.AddBoolean(True)
                param.SerializeRPCBag(rpc)
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sState, Me.miEntityID, Me.State), ex)
            Throw New Exception("Failed to Update the Month End Reports Flag.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return param
    End Function
#End Region

#Region "Accounting - Close Periods On Next Fiscal Year"
    ''' <summary>
    ''' Runs sACT_ClosePeriodsOnNextFiscalYear for the entity, with the same single-parameter,
    ''' True-or-throw contract as AdvanceFiscalYear.
    ''' </summary>
    Private Function ClosePeriodsOnNextFiscalYear() As PhxLibS.CPhxParam
        Dim param As New PhxLibS.CPhxParam
        Dim rpc As New MelviVan.CRPCBag
        Dim sState As String = String.Empty
        Try
            Using oCmd As New SqlClient.SqlCommand("sACT_ClosePeriodsOnNextFiscalYear")
                With oCmd
                    sState = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = Me.miEntityID
                End With
                sState = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oCmd)
                rpc.AddBoolean(True)
                param.SerializeRPCBag(rpc)
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sState, Me.miEntityID, Me.State), ex)
            Throw New Exception("Failed to Close Periods when moving to the Next Fiscal Year.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return param
    End Function
#End Region

#Region "Accounting - Post GL Beginning Balances"
    ''' <summary>
    ''' Posts GL beginning balances in one call. The employee, transaction date and a serialized
    ''' grid string all go to sACT_GLBegBalances_Post, and the layout of that string is agreed
    ''' between the caller and the procedure, not checked here.
    ''' </summary>
    Private Function PostGLBegBalances(ByVal iEmployeeID As Integer, ByVal dtTrnDt As Date, ByVal sGridData As String) As PhxLibS.CPhxParam
        Dim param As New PhxLibS.CPhxParam
        Dim rpc As New MelviVan.CRPCBag
        Dim sState As String = String.Empty
        Try
            Using oCmd As New SqlClient.SqlCommand("sACT_GLBegBalances_Post")
                With oCmd
                    sState = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = Me.miEntityID
                    .Parameters.Add("@EmployeeID", SqlDbType.Int).Value = iEmployeeID
                    ' dtTrnDt is sent as DateTime, so any time-of-day part the caller includes is
                    ' passed along rather than stripped.
                    .Parameters.Add("@TrnDt", SqlDbType.DateTime).Value = dtTrnDt
                    ' SqlDbType.Text is added without a size, so the whole grid string is sent
                    ' however long it is.
                    .Parameters.Add("@GridData", SqlDbType.Text).Value = sGridData
                End With
                sState = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oCmd)
                rpc.AddBoolean(True)
                param.SerializeRPCBag(rpc)
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sState, Me.miEntityID, Me.State), ex)
            Throw New Exception("Failed to Post the GL Beginning Balances.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return param
    End Function
#End Region

#Region "Accounting - Save Default Bank Account Log"
    ''' <summary>
    ''' Saves the default bank account for a named process through sACT_DefaultBankAcct_Save,
    ''' passing the entity, bank account ID and process name.
    ''' </summary>
    Private Function SaveDefaultBankAcct(ByVal iEmployeeID As Integer, ByVal iBankAcctID As Integer, ByVal sBankAcctProcess As String) As PhxLibS.CPhxParam
        Dim param As New PhxLibS.CPhxParam
        Dim rpc As New MelviVan.CRPCBag
        Dim sState As String = String.Empty
        Try
            Using oCmd As New SqlClient.SqlCommand("sACT_DefaultBankAcct_Save")
                With oCmd
                    sState = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = Me.miEntityID
                    .Parameters.Add("@BankAcctID", SqlDbType.Int).Value = iBankAcctID
                    ' The parameter is sized to 15 characters, and ADO.NET truncates longer input
                    ' strings to that size. For example, a 20-character process name arrives at
                    ' the procedure as its first 15 characters.
                    .Parameters.Add("@BankAcctProcess", SqlDbType.VarChar, 15).Value = sBankAcctProcess
                End With
                sState = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oCmd)
                rpc.AddBoolean(True)
                param.SerializeRPCBag(rpc)
            End Using
        Catch ex As Exception
            ' This log entry names the process string rather than the entity ID, because that
            ' string is the value that identifies which default was being saved.
            mclsLog.LogError(String.Format("Exception raised while {0} for BankAcctProcess {1}. Client State is {2}", sState, sBankAcctProcess, Me.State), ex)
            Throw New Exception("Failed to Save the Default Bank Account.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return param
    End Function
#End Region

#Region "Accounting - Get Pending Depositing Amount"
    ''' <summary>
    ''' Reads one money value from sACT_GetPendingDepositAmount through an output parameter and
    ''' returns it to the caller as a string, not as a number.
    ''' </summary>
    Private Function GetPendingDepositAmount(ByVal iBankAcctID As Integer) As PhxLibS.CPhxParam
        Dim param As New PhxLibS.CPhxParam
        Dim rpc As New MelviVan.CRPCBag
        Dim sState As String = String.Empty
        Try
            Using oCmd As New SqlClient.SqlCommand("sACT_GetPendingDepositAmount")
                With oCmd
                    sState = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = Me.miEntityID
                    .Parameters.Add("@BankAcctID", SqlDbType.Int).Value = iBankAcctID
                    ' Output parameters are filled by ADO.NET only after execution, so @Amount can
                    ' be read only once ExecuteNonQuery has returned.
                    .Parameters.Add("@Amount", SqlDbType.Money).Direction = ParameterDirection.Output
                End With
                sState = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oCmd)
                ' CStr formats the Money value (a Decimal) using the current culture. Under an
                ' en-US culture, 1234.5 becomes "1234.5", so the client must parse it back with
                ' matching rules.
                rpc.AddString(CStr(oCmd.Parameters("@Amount").Value))
                param.SerializeRPCBag(rpc)
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for BankAcctID {1}. Client State is {2}", sState, iBankAcctID, Me.State), ex)
            Throw New Exception("Failed to Get the Pending Depositing Amount.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return param
    End Function
#End Region

#Region "Accounting - GetRepeatingBillID"
    ''' <summary>
    ''' Looks up the repeating bill ID linked to an AP open item through an output parameter of
    ''' sACT_GetRepeatingBillID.
    ''' </summary>
    Private Function GetRepeatingBillID(ByVal iActAPOpenID As Integer) As PhxLibS.CPhxParam
        Dim param As New PhxLibS.CPhxParam
        Dim rpc As New MelviVan.CRPCBag
        Dim sState As String = String.Empty
        Try
            Using oCmd As New SqlClient.SqlCommand("sACT_GetRepeatingBillID")
                With oCmd
                    sState = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = Me.miEntityID
                    .Parameters.Add("@ActAPOpenID", SqlDbType.Int).Value = iActAPOpenID
                    .Parameters.Add("@ActRepeatingBillID", SqlDbType.Int).Direction = ParameterDirection.Output
                End With
                sState = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oCmd)
                ' A NULL output is mapped to 0, so the caller receives 0 whenever the procedure
                ' returns no ID. Both IIf branches are evaluated, but each is a plain value read,
                ' so nothing extra runs. The result is narrowed with CInt before AddLong stores
                ' it.
                rpc.AddLong(CInt(IIf(IsDBNull(oCmd.Parameters("@ActRepeatingBillID").Value), 0, oCmd.Parameters("@ActRepeatingBillID").Value)))
                param.SerializeRPCBag(rpc)
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ActAPOpenID {1}. Client State is {2}", sState, iActAPOpenID, Me.State), ex)
            Throw New Exception("Failed to Get the Repeating Bill ID.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return param
    End Function
#End Region

#Region "Accounting - GetNextInstallmentGroup"
    ''' <summary>
    ''' Fetches the next installment group number for the entity from sACT_GetNextInstallmentGroup's
    ''' output parameter.
    ''' </summary>
    Private Function GetNextInstallmentGroup() As PhxLibS.CPhxParam
        Dim param As New PhxLibS.CPhxParam
        Dim rpc As New MelviVan.CRPCBag
        Dim sState As String = String.Empty
        Try
            Using oCmd As New SqlClient.SqlCommand("sACT_GetNextInstallmentGroup")
                With oCmd
                    sState = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = Me.miEntityID
                    .Parameters.Add("@NextInstallmentGroup", SqlDbType.Int).Direction = ParameterDirection.Output
                End With
                sState = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oCmd)
                ' Unlike GetRepeatingBillID, a NULL output here becomes 1 instead of 0. For
                ' example, if the procedure leaves the value NULL, the caller receives 1; if it
                ' returns 7, the caller receives 7.
                rpc.AddLong(CInt(IIf(IsDBNull(oCmd.Parameters("@NextInstallmentGroup").Value), 1, oCmd.Parameters("@NextInstallmentGroup").Value)))
                param.SerializeRPCBag(rpc)
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sState, Me.miEntityID, Me.State), ex)
            Throw New Exception("Failed to Get the Next Installment Group.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return param
    End Function
#End Region

#Region "Accounting - Mark DB Comm Items as Procesed"
    ''' <summary>
    ''' Marks a single direct bill line item, identified by its PolDBillLineItemID, through
    ''' sACT_MarkDBCommItemsAsProcessed and reports True on success.
    ''' </summary>
    Private Function MarkDBCommItemsAsProcessed(ByVal iPolDBillLineItemID As Integer) As PhxLibS.CPhxParam
        Dim param As New PhxLibS.CPhxParam
        Dim rpc As New MelviVan.CRPCBag
        Dim sState As String = String.Empty
        Try
            Using oCmd As New SqlClient.SqlCommand("sACT_MarkDBCommItemsAsProcessed")
                With oCmd
                    sState = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = Me.miEntityID
                    .Parameters.Add("@PolDBillLineItemID", SqlDbType.Int).Value = iPolDBillLineItemID
                End With
                sState = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oCmd)
                rpc.AddBoolean(True)
                param.SerializeRPCBag(rpc)
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for PolDBillLineItemID {1}. Client State is {2}", sState, iPolDBillLineItemID, Me.State), ex)
            Throw New Exception("Failed to Mark the DB Comm Item as Processed.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return param
    End Function
#End Region

#Region "Accounting - Assign DBill Line Item"
    ''' <summary>
    ''' Assigns a direct bill line item to a company through sACT_AssignDBillLineItem, passing both
    ''' IDs along with the entity ID.
    ''' </summary>
    Private Function AssignDBillLineItem(ByVal iPolDBillLineItemID As Integer, ByVal iCompanyID As Integer) As PhxLibS.CPhxParam
        Dim param As New PhxLibS.CPhxParam
        Dim rpc As New MelviVan.CRPCBag
        Dim sState As String = String.Empty
        Try
            Using oCmd As New SqlClient.SqlCommand("sACT_AssignDBillLineItem")
                With oCmd
                    sState = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = Me.miEntityID
                    .Parameters.Add("@PolDBillLineItemID", SqlDbType.Int).Value = iPolDBillLineItemID
                    .Parameters.Add("@CompanyID", SqlDbType.Int).Value = iCompanyID
                End With
                sState = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oCmd)
                rpc.AddBoolean(True)
                param.SerializeRPCBag(rpc)
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for PolDBillLineItemID {1}. Client State is {2}", sState, iPolDBillLineItemID, Me.State), ex)
            Throw New Exception("Failed to Assign the DBill Line Item.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return param
    End Function
#End Region

#Region "Accounting - Get Company List for DBill Assignment"
    ''' <summary>
    ''' Returns the companies available for direct bill assignment as a classic ADO recordset. This
    ''' is the only method here that reads rows, and the only one that reports failure through the
    ''' returned param rather than by throwing.
    ''' </summary>
    Private Function GetCompanyListForDBAssignment(ByVal iCompanyList_EntityID As Integer) As PhxLibS.CPhxParam
        Dim param As New PhxLibS.CPhxParam
        ' The command is created outside any Using block, and CommandText is set below instead of
        ' in the constructor, unlike the other methods.
        Dim oCmd As New SqlClient.SqlCommand
        Dim rpc As New MelviVan.CRPCBag
        Dim sState As String = String.Empty
        Try
            With oCmd
                sState = "Building command object"
                .CommandText = "sACT_GetCompanyListForDBAssignment"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int).Value = Me.miEntityID
                ' Two separate entity IDs are sent: this object's own miEntityID, and the
                ' caller-chosen entity whose company list is wanted.
                .Parameters.Add("@CompanyList_EntityID", SqlDbType.Int).Value = iCompanyList_EntityID
            End With
            sState = "Executing SQL"
            ' The reader lives only inside this Using block, so the conversion and serialization
            ' must both finish before it is disposed.
            Using oDR As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(oCmd)
                ' A separate stage name lets the log distinguish a query failure from a failure
                ' while converting rows to a recordset.
                sState = "Converting to ADO classic recordset"
                ' DataReaderToRecordset consumes the open reader and turns its rows into a
                ' recordset that the client side can read.
                rpc.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(oDR))
                param.SerializeRPCBag(rpc)
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for CompanyList_EntityID {1}. Client State is {2}", sState, iCompanyList_EntityID, Me.State), ex)
            ' No exception leaves this method. The caller gets a param carrying this message, so
            ' it must inspect the param for an error rather than rely on a Catch.
            param.SerializeErrorParam("Failed to Retrieve the Company List for DBill Assignment.  This error has been logged on the server, please Contact Support.")
        End Try
        Return param
    End Function
#End Region

#Region "Accounting - Delete Client Journal Entry"
    ''' <summary>
    ''' Deletes one client journal entry through sACT_ClientJournalEntry_Del, passing the employee
    ''' ID with it, and reports True or throws.
    ''' </summary>
    Private Function DeleteClientJournalEntry(ByVal iActClientJournalEntryID As Integer, ByVal iEmployeeID As Integer) As PhxLibS.CPhxParam
        Dim param As New PhxLibS.CPhxParam
        Dim rpc As New MelviVan.CRPCBag
        Dim sState As String = String.Empty
        Try
            Using oCmd As New SqlClient.SqlCommand("sACT_ClientJournalEntry_Del")
                With oCmd
                    sState = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = Me.miEntityID
                    .Parameters.Add("@ActClientJournalEntryID", SqlDbType.Int).Value = iActClientJournalEntryID
                    .Parameters.Add("@EmployeeID", SqlDbType.Int).Value = iEmployeeID
                End With
                sState = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oCmd)
                rpc.AddBoolean(True)
                param.SerializeRPCBag(rpc)
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ActClientJournalEntryID {1}. Client State is {2}", sState, iActClientJournalEntryID, Me.State), ex)
            Throw New Exception("Failed to Delete the Client Journal Entry.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return param
    End Function
#End Region

#Region "Accounting - Post Client Journal Entry Batch"
    ''' <summary>
    ''' Posts a client journal entry through sACT_ClientJournalEntry_Post. It sends the source
    ''' (client, type reference, ID), the destination (type reference, ID), the amount, description,
    ''' post date, employee and a serialized grid string in a single call.
    ''' </summary>
    Private Function PostClientJournalEntry(ByVal iCurrentClientJournalEntryID As Integer,
                                            ByVal iFromClientID As Integer, ByVal sFromTypeRef As String, ByVal iFromID As Integer,
                                            ByVal sToTypeRef As String, ByVal iToTypeID As Integer,
                                            ByVal dAmount As Decimal, ByVal sDescription As String,
                                            ByVal dtPostDt As Date, ByVal iEmployeeID As Integer, ByVal sGridData As String) As PhxLibS.CPhxParam
        Dim param As New PhxLibS.CPhxParam
        Dim rpc As New MelviVan.CRPCBag
        Dim sState As String = String.Empty
        Try
            Using oCmd As New SqlClient.SqlCommand("sACT_ClientJournalEntry_Post")
                With oCmd
                    sState = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = Me.miEntityID
                    .Parameters.Add("@CurrentClientJournalEntryID", SqlDbType.Int).Value = iCurrentClientJournalEntryID
                    .Parameters.Add("@FromClientID", SqlDbType.Int).Value = iFromClientID
                    ' Both type references are fixed at two characters, so ADO.NET truncates
                    ' longer input. For example, "ABC" would be sent as "AB".
                    .Parameters.Add("@FromTypeRef", SqlDbType.Char, 2).Value = sFromTypeRef
                    .Parameters.Add("@FromID", SqlDbType.Int).Value = iFromID
                    .Parameters.Add("@ToTypeRef", SqlDbType.Char, 2).Value = sToTypeRef
                    .Parameters.Add("@ToTypeID", SqlDbType.Int).Value = iToTypeID
                    ' The Decimal amount is sent as SQL Money; its sign and value are passed as
                    ' given, and no positive-amount check is made here.
                    .Parameters.Add("@Amount", SqlDbType.Money).Value = dAmount
                    ' Descriptions longer than 255 characters are truncated to 255 before they
                    ' reach the procedure.
                    .Parameters.Add("@Description", SqlDbType.VarChar, 255).Value = sDescription
                    .Parameters.Add("@PostDt", SqlDbType.DateTime).Value = dtPostDt
                    .Parameters.Add("@EmployeeID", SqlDbType.Int).Value = iEmployeeID
                    ' The grid string is sent as unsized Text, like the one in PostGLBegBalances,
                    ' so its full length goes to the procedure.
                    .Parameters.Add("@GridData", SqlDbType.Text).Value = sGridData
                End With
                sState = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oCmd)
                rpc.AddBoolean(True)
                param.SerializeRPCBag(rpc)
            End Using
        Catch ex As Exception
            ' Failures are logged against the current journal entry ID, the first argument the
            ' caller passed.
            mclsLog.LogError(String.Format("Exception raised while {0} for CurrentClientJournalEntryID {1}. Client State is {2}", sState, iCurrentClientJournalEntryID, Me.State), ex)
            Throw New Exception("Failed to Post the Client Journal Entry.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return param
    End Function
#End Region

End Class
