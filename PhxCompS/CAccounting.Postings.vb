' Each function here sends one accounting action to a matching stored procedure and reports back
' to the caller in a serialized RPC bag. The actions are posting and unposting miscellaneous
' transactions, journal entries and deposits, posting budgets and finance charges, marking checks
' and invoices as printed, and adding, editing or deleting client beginning balances. Every
' function follows the same path: it builds a stored-procedure SqlCommand, sends the instance's
' miEntityID first, runs the command through mclsAgency.DatabaseProxy, then puts a single value
' into a CRPCBag and serializes it into the returned CPhxParam. They share the fields miEntityID,
' mclsAgency and mclsLog and the State property, and no call order is enforced among them. On any
' exception they log the stage that failed and throw a new generic exception that wraps the
' original, so they either return a filled result or throw.
Option Strict On
Option Explicit On
Imports PhxLibS
Partial Public Class CAccounting
    Implements PhxLibS.IPhxHandler

#Region "Member Variables"
#End Region

#Region " Support Properties "
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Posts a withdrawal from the bank account in iBank_ActChartOfAcctID against the GL account in
    ''' iGL_ActChartOfAcctID, with branch, division and department IDs passed through unchanged. On
    ''' success the returned CPhxParam carries a bag holding one True. On failure nothing is
    ''' returned and the wrapping exception is thrown instead.
    ''' </summary>
    Private Function PostMiscWithdrawal(ByVal dtTrnDt As DateTime, ByVal sRefNo As String, _
                                        ByVal iBank_ActChartOfAcctID As Integer, ByVal dAmount As Decimal, _
                                        ByVal sDescription As String, ByVal iGL_ActChartOfAcctID As Integer, _
                                        ByVal iEmployeeID As Integer, ByVal iActBranchID As Integer, _
                                        ByVal iActDivisionID As Integer, ByVal iActDepartmentID As Integer) As CPhxParam

        ' The result object stays empty until the command has run, and it is returned only when
        ' the Try block finishes without an exception.
        Dim clsSerializer As New CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        ' Holds a progress marker that is only written into the error log, so the log shows
        ' whether the failure came while building the command or while running it.
        Dim sProgress As String = String.Empty

        Try
            ' Using disposes the command on both the normal path and the exception path. The Catch
            ' sits outside the Using, so the command is already disposed by the time the error is
            ' logged.
            Using cmd As New SqlClient.SqlCommand("sACT_MiscWithdrawal_Post")
                With cmd
                    sProgress = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    ' Each parameter is added first and then set through index Count - 1, which is
                    ' the entry just added. Moving an Add without moving its matching Value line
                    ' would put the value on the wrong parameter.
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@TrnDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtTrnDt
                    ' With a size of 20, ADO.NET cuts longer input strings to 20 characters before
                    ' sending them. A 25-character reference arrives as its first 20 characters.
                    .Parameters.Add("@RefNo", SqlDbType.VarChar, 20)
                    .Parameters(.Parameters.Count - 1).Value = sRefNo
                    .Parameters.Add("@Bank_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iBank_ActChartOfAcctID
                    ' The Decimal amount is sent as SQL money, which keeps four decimal places.
                    .Parameters.Add("@Amount", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dAmount
                    ' The description is also limited to 20 characters here. PostJournalEntry
                    ' allows 75 characters for its description.
                    .Parameters.Add("@Description", SqlDbType.VarChar, 20)
                    .Parameters(.Parameters.Count - 1).Value = sDescription
                    .Parameters.Add("@GL_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iGL_ActChartOfAcctID
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID
                    .Parameters.Add("@ActBranchID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActBranchID
                    .Parameters.Add("@ActDivisionID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActDivisionID
                    .Parameters.Add("@ActDepartmentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActDepartmentID

                    sProgress = "Executing SQL"
                    ' No rows or return value are read. Success is judged only by the absence of
                    ' an exception from the proxy.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
                    ' The bag always carries True on this path, because a failure jumps to the
                    ' Catch before this line. Callers therefore never receive False from this
                    ' method.
                    clsRPCBag.AddBoolean(True)
                    clsSerializer.SerializeRPCBag(clsRPCBag)
                End With
            End Using
        Catch ex As Exception
            ' The log line names the stage, the bank account ID and the class's State value, and
            ' passes the original exception along with them.
            mclsLog.LogError(String.Format("Exception raised while {0} for Bank_ActChartOfAcctID {1}. Client State is {2}", sProgress, iBank_ActChartOfAcctID, State), ex)
            ' The caller gets a generic message, while the real cause stays in InnerException and
            ' in the server log.
            Throw New Exception("Failed to Post a Miscellaneous Withdrawal.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return clsSerializer
    End Function
    ''' <summary>
    ''' Posts a transfer between two bank accounts, iFromBank_ActChartOfAcctID and
    ''' iToBank_ActChartOfAcctID. Unlike the withdrawal, it sends no branch, division or department
    ''' IDs. It returns a bag holding True on success.
    ''' </summary>
    Private Function PostMiscBankTransfer(ByVal dtTrnDt As DateTime, ByVal sRefNo As String, _
                                          ByVal iFromBank_ActChartOfAcctID As Integer, ByVal dAmount As Decimal, _
                                          ByVal sDescription As String, ByVal iToBank_ActChartOfAcctID As Integer, _
                                          ByVal iEmployeeID As Integer) As CPhxParam

        Dim clsSerializer As New CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sProgress As String = String.Empty

        Try
            Using cmd As New SqlClient.SqlCommand("sACT_MiscBankTransfer_Post")
                With cmd
                    sProgress = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@TrnDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtTrnDt
                    ' Reference and description carry the same 20-character limits as in
                    ' PostMiscWithdrawal, and longer values are cut to fit.
                    .Parameters.Add("@RefNo", SqlDbType.VarChar, 20)
                    .Parameters(.Parameters.Count - 1).Value = sRefNo
                    .Parameters.Add("@FromBank_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iFromBank_ActChartOfAcctID
                    .Parameters.Add("@Amount", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dAmount
                    .Parameters.Add("@Description", SqlDbType.VarChar, 20)
                    .Parameters(.Parameters.Count - 1).Value = sDescription
                    .Parameters.Add("@ToBank_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iToBank_ActChartOfAcctID
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID

                    sProgress = "Executing SQL"
                    ' If the procedure raises an error, the exception leaves through the Catch,
                    ' and clsRPCBag is never filled.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
                    clsRPCBag.AddBoolean(True)
                    clsSerializer.SerializeRPCBag(clsRPCBag)
                End With
            End Using
        Catch ex As Exception
            ' Only the source account ID is written to the log. To trace a failed transfer to its
            ' destination, use the parameters held by the inner exception's context.
            mclsLog.LogError(String.Format("Exception raised while {0} for FromBank_ActChartOfAcctID {1}. Client State is {2}", sProgress, iFromBank_ActChartOfAcctID, State), ex)
            Throw New Exception("Failed to Post a Miscellaneous Bank Transfer.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return clsSerializer
    End Function
    ''' <summary>
    ''' Reverses an earlier transaction identified by iOrigGLTransactionID, recording the employee
    ''' and the date given. It runs sACT_MiscTransaction_Unpost, which is a separate procedure from
    ''' the journal-entry reversal in UnPostJournalEntry.
    ''' </summary>
    Private Function UnPostMiscTransaction(ByVal iOrigGLTransactionID As Integer, ByVal iEmployeeID As Integer, _
                                           ByVal dtTrnDt As DateTime) As CPhxParam
        Dim clsSerializer As New CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sProgress As String = String.Empty

        Try
            Using cmd As New SqlClient.SqlCommand("sACT_MiscTransaction_Unpost")
                With cmd
                    sProgress = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    ' The argument order of this method, (transaction ID, employee, date), differs
                    ' from the order of the posting methods, which put the date first. Callers
                    ' have to match this signature.
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@OrigGLTransactionID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iOrigGLTransactionID
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID
                    .Parameters.Add("@TrnDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtTrnDt

                    sProgress = "Executing SQL"
                    ' A reversal that the procedure refuses comes back only as an exception. The
                    ' method has no path that returns a False result.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
                    clsRPCBag.AddBoolean(True)
                    clsSerializer.SerializeRPCBag(clsRPCBag)
                End With
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for OrigGLTransactionID {1}. Client State is {2}", sProgress, iOrigGLTransactionID, State), ex)
            Throw New Exception("Failed to UnPost a Miscellaneous Transaction.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return clsSerializer
    End Function
    ''' <summary>
    ''' Sends the budget for one chart account as a single text payload in sGridData. The layout of
    ''' that string is agreed between the caller and sACT_Budget_Post and is not parsed here.
    ''' </summary>
    Private Function PostBudget(ByVal iActChartOfAcctID As Integer, ByVal sGridData As String) As CPhxParam
        Dim clsSerializer As New CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sProgress As String = String.Empty

        Try
            Using cmd As New SqlClient.SqlCommand("sACT_Budget_Post")
                With cmd
                    sProgress = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActChartOfAcctID
                    ' SqlDbType.Text has no size cap here, so a grid of any length is sent whole
                    ' without being cut.
                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData

                    sProgress = "Executing SQL"
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
                    clsRPCBag.AddBoolean(True)
                    clsSerializer.SerializeRPCBag(clsRPCBag)
                End With
            End Using
        Catch ex As Exception
            ' The account ID is the only key written to the log, and the grid text is not logged.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActChartOfAcctID {1}. Client State is {2}", sProgress, iActChartOfAcctID, State), ex)
            Throw New Exception("Failed to Post a Budget.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return clsSerializer

    End Function
    ''' <summary>
    ''' Flags the AP payment given by iActAPPaymentID as having had its check printed. It returns a
    ''' bag holding True once the procedure completes.
    ''' </summary>
    Private Function MarkCheckAsPrinted(ByVal iActAPPaymentID As Integer) As CPhxParam
        Dim clsSerializer As New CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sProgress As String = String.Empty

        Try
            Using cmd As New SqlClient.SqlCommand("sACT_frmCheckList_MarkCheckAsPrinted")
                With cmd
                    sProgress = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ActAPPaymentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActAPPaymentID

                    sProgress = "Executing SQL"
                    ' Running the procedure more than once for the same payment is passed straight
                    ' through to the database, with no check made here.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
                    clsRPCBag.AddBoolean(True)
                    clsSerializer.SerializeRPCBag(clsRPCBag)
                End With
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ActAPPaymentID {1}. Client State is {2}", sProgress, iActAPPaymentID, State), ex)
            Throw New Exception("Failed to Mark a Check as Printed.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return clsSerializer

    End Function
    ''' <summary>
    ''' Posts the journal entry given by iActGLTransactionID, with its header values and the line
    ''' detail packed into sGridData as text. It returns a bag holding True on success.
    ''' </summary>
    Private Function PostJournalEntry(ByVal iActGLTransactionID As Integer, ByVal dtTrnDt As DateTime, _
                                      ByVal sDescription As String, ByVal sReference As String, _
                                      ByVal iEmployeeID As Integer, ByVal sGridData As String) As CPhxParam
        Dim clsSerializer As New CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sProgress As String = String.Empty

        Try
            Using cmd As New SqlClient.SqlCommand("sACT_JE_Post")
                With cmd
                    sProgress = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ActGLTransactionID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActGLTransactionID
                    .Parameters.Add("@TrnDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtTrnDt
                    ' The journal description allows 75 characters and the reference allows 50.
                    ' Longer strings are cut to those lengths when sent.
                    .Parameters.Add("@Description", SqlDbType.VarChar, 75)
                    .Parameters(.Parameters.Count - 1).Value = sDescription
                    .Parameters.Add("@Reference", SqlDbType.VarChar, 50)
                    .Parameters(.Parameters.Count - 1).Value = sReference
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID
                    ' The grid text travels as one Text parameter. An empty string is sent as-is,
                    ' and its handling is left to the procedure.
                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData

                    sProgress = "Executing SQL"
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
                    clsRPCBag.AddBoolean(True)
                    clsSerializer.SerializeRPCBag(clsRPCBag)
                End With
            End Using
        Catch ex As Exception
            ' The failure log is keyed by the journal transaction ID that was passed in.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActGLTransactionID {1}. Client State is {2}", sProgress, iActGLTransactionID, State), ex)
            Throw New Exception("Failed to Post a Journal Entry.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return clsSerializer
    End Function
    ''' <summary>
    ''' Reverses a posted journal entry through sACT_JE_UnPost. It takes the same three arguments,
    ''' in the same order, as UnPostMiscTransaction.
    ''' </summary>
    Private Function UnPostJournalEntry(ByVal iOrigGLTransactionID As Integer, ByVal iEmployeeID As Integer, _
                                       ByVal dtTrnDt As DateTime) As CPhxParam
        Dim clsSerializer As New CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sProgress As String = String.Empty

        Try
            Using cmd As New SqlClient.SqlCommand("sACT_JE_UnPost")
                With cmd
                    sProgress = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@OrigGLTransactionID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iOrigGLTransactionID
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID
                    .Parameters.Add("@TrnDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtTrnDt

                    sProgress = "Executing SQL"
                    ' A successful reversal returns the same True bag as the other methods. The
                    ' result carries nothing about the rows that were affected.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
                    clsRPCBag.AddBoolean(True)
                    clsSerializer.SerializeRPCBag(clsRPCBag)
                End With
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for OrigGLTransactionID {1}. Client State is {2}", sProgress, iOrigGLTransactionID, State), ex)
            Throw New Exception("Failed to UnPost a Journal Entry.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return clsSerializer
    End Function
    ''' <summary>
    ''' Posts month-end finance charges in one call. It passes two separate text payloads, one for
    ''' overdue balances and one for late payments, and their formats are left to the procedure.
    ''' </summary>
    Private Function PostFinanceCharges(ByVal dtMonthEndDt As DateTime, _
                                        ByVal iEmployeeID As Integer, _
                                        ByVal sOverdueBalanceData As String, _
                                        ByVal sLatePaymentsData As String) As CPhxParam
        Dim clsSerializer As New CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sProgress As String = String.Empty

        Try
            Using cmd As New SqlClient.SqlCommand("sACT_FinanceCharges_Post")
                With cmd
                    sProgress = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    ' The month-end date is passed as a full DateTime, including any time part the
                    ' caller supplies.
                    .Parameters.Add("@MonthEndDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtMonthEndDt
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID
                    ' Both payloads use the uncapped Text type, so each one is sent in full.
                    .Parameters.Add("@OverdueBalanceData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sOverdueBalanceData
                    .Parameters.Add("@LatePaymentsData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sLatePaymentsData

                    sProgress = "Executing SQL"
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
                    clsRPCBag.AddBoolean(True)
                    clsSerializer.SerializeRPCBag(clsRPCBag)
                End With
            End Using
        Catch ex As Exception
            ' The log is keyed by the month-end date. String.Format renders that date using the
            ' server's current culture.
            mclsLog.LogError(String.Format("Exception raised while {0} for MonthEndDt {1}. Client State is {2}", sProgress, dtMonthEndDt, State), ex)
            Throw New Exception("Failed to Post Finance Charges.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return clsSerializer
    End Function
    ''' <summary>
    ''' Flags the AR sale given by iActARSaleID as having had its invoice printed. It is the
    ''' receivables counterpart of MarkCheckAsPrinted.
    ''' </summary>
    Private Function MarkInvoiceAsPrinted(ByVal iActARSaleID As Integer) As CPhxParam
        Dim clsSerializer As New CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sProgress As String = String.Empty

        Try
            Using cmd As New SqlClient.SqlCommand("sACT_frmGridView_MarkInvoiceAsPrinted")
                With cmd
                    sProgress = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ActARSaleID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActARSaleID

                    sProgress = "Executing SQL"
                    ' A successful run puts True into the bag, and the procedure's outcome is not
                    ' otherwise inspected.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
                    clsRPCBag.AddBoolean(True)
                    clsSerializer.SerializeRPCBag(clsRPCBag)
                End With
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ActARSaleID {1}. Client State is {2}", sProgress, iActARSaleID, State), ex)
            Throw New Exception("Failed to Mark Invoice as Printed.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return clsSerializer

    End Function
    ''' <summary>
    ''' Posts a deposit to a bank account from grid text. It is the only method here whose result
    ''' carries data: the new bank transaction ID that the procedure returns through an output
    ''' parameter.
    ''' </summary>
    Private Function PostDeposit(ByVal iBank_ActChartOfAcctID As Integer, ByVal dtTrnDt As DateTime, _
                                        ByVal sGridData As String) As CPhxParam
        Dim clsSerializer As New CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sProgress As String = String.Empty

        Try
            Using cmd As New SqlClient.SqlCommand("sACT_Deposit_Post")
                With cmd
                    sProgress = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@Bank_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iBank_ActChartOfAcctID
                    .Parameters.Add("@TrnDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtTrnDt
                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData
                    ' This parameter is output-only and gets no input value. The procedure is
                    ' expected to set it before the command returns.
                    .Parameters.Add("@ActBankTransactionID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                    sProgress = "Executing SQL"
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
                    ' The output value is read only after execution. For example, if the procedure
                    ' sets it to 512, the bag carries 512, which is the kind of value
                    ' UnPostDeposit sends under the same @ActBankTransactionID name. If the value
                    ' comes back as DBNull, CInt throws, and the error is logged under the
                    ' "Executing SQL" stage.
                    clsRPCBag.AddLong(CInt(.Parameters("@ActBankTransactionID").Value))
                    clsSerializer.SerializeRPCBag(clsRPCBag)
                End With
            End Using
        Catch ex As Exception
            ' A failure is logged against the bank account, because a new transaction ID may not
            ' exist when the error occurs.
            mclsLog.LogError(String.Format("Exception raised while {0} for Bank_ActChartOfAcctID {1}. Client State is {2}", sProgress, iBank_ActChartOfAcctID, State), ex)
            Throw New Exception("Failed to Post Deposit.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return clsSerializer

    End Function
    ''' <summary>
    ''' Reverses a deposit identified by iActBankTransactionID. Unlike the other reversal methods,
    ''' it sends no employee ID and no date.
    ''' </summary>
    Private Function UnPostDeposit(ByVal iActBankTransactionID As Integer) As CPhxParam
        Dim clsSerializer As New CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sProgress As String = String.Empty

        Try
            Using cmd As New SqlClient.SqlCommand("sACT_Deposit_UnPost")
                With cmd
                    sProgress = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ActBankTransactionID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActBankTransactionID

                    sProgress = "Executing SQL"
                    ' As with the other methods, the procedure's refusal to reverse a deposit
                    ' reaches the caller only as the wrapped exception.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
                    clsRPCBag.AddBoolean(True)
                    clsSerializer.SerializeRPCBag(clsRPCBag)
                End With
            End Using
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ActBankTransactionID {1}. Client State is {2}", sProgress, iActBankTransactionID, State), ex)
            Throw New Exception("Failed to UnPost Deposit.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return clsSerializer

    End Function
    ''' <summary>
    ''' Creates opening receivable balances for one client from grid text and records the employee
    ''' who made the change. It returns a bag holding True on success.
    ''' </summary>
    Private Function AddClientBeginningBalance(ByVal iClientID As Integer, _
                                               ByVal sGridData As String, _
                                               ByVal iEmployeeID As Integer) As CPhxParam
        Dim clsSerializer As New CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sProgress As String = String.Empty
        Try
            Using cmd As New SqlClient.SqlCommand("sACT_ClientBegBalance_Add")
                With cmd
                    sProgress = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ClientID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iClientID
                    ' The grid is sent whole as uncapped text, with its layout set by the caller
                    ' and sACT_ClientBegBalance_Add.
                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID

                    sProgress = "Executing SQL"
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
                    clsRPCBag.AddBoolean(True)
                    clsSerializer.SerializeRPCBag(clsRPCBag)
                End With
            End Using
        Catch ex As Exception
            ' The log is keyed by client ID, because no AR open-item ID exists yet at this point.
            mclsLog.LogError(String.Format("Exception raised while {0} for ClientID {1}. Client State is {2}", sProgress, iClientID, State), ex)
            Throw New Exception("Failed to Add a Client Beginning Balance.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return clsSerializer
    End Function
    ''' <summary>
    ''' Replaces an existing beginning-balance record, keyed by iActAROpenID rather than by client
    ''' ID, using new grid text. It follows the same build, run and serialize steps as the add
    ''' method.
    ''' </summary>
    Private Function EditClientBeginningBalance(ByVal iActAROpenID As Integer, _
                                          ByVal sGridData As String, _
                                          ByVal iEmployeeID As Integer) As CPhxParam
        Dim clsSerializer As New CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sProgress As String = String.Empty
        Try
            Using cmd As New SqlClient.SqlCommand("sACT_ClientBegBalance_Edit")
                With cmd
                    sProgress = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    ' Edit and delete both identify the record by iActAROpenID, so a caller has to
                    ' hold that ID from an earlier read rather than just the client.
                    .Parameters.Add("@ActAROpenID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActAROpenID
                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID

                    sProgress = "Executing SQL"
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
                    clsRPCBag.AddBoolean(True)
                    clsSerializer.SerializeRPCBag(clsRPCBag)
                End With
            End Using
        Catch ex As Exception
            ' The failure log is keyed by the open-item ID being edited.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActAROpenID {1}. Client State is {2}", sProgress, iActAROpenID, State), ex)
            Throw New Exception("Failed to Edit a Client Beginning Balance.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return clsSerializer
    End Function

    ''' <summary>
    ''' Removes a beginning-balance record by iActAROpenID and passes the employee ID with the
    ''' request. No grid data is needed for a delete.
    ''' </summary>
    Private Function DeleteClientBeginningBalance(ByVal iActAROpenID As Integer, ByVal iEmployeeID As Integer) As CPhxParam
        Dim clsSerializer As New CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sProgress As String = String.Empty
        Try
            Using cmd As New SqlClient.SqlCommand("sACT_ClientBegBalance_Del")
                With cmd
                    sProgress = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ActAROpenID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActAROpenID
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID

                    sProgress = "Executing SQL"
                    ' A delete for an ID that matches no row is not detected here, because the
                    ' affected-row count is not read, so the method still returns True.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
                    clsRPCBag.AddBoolean(True)
                    clsSerializer.SerializeRPCBag(clsRPCBag)
                End With
            End Using
        Catch ex As Exception
            ' The failure log is keyed by the open-item ID that was being deleted.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActAROpenID {1}. Client State is {2}", sProgress, iActAROpenID, State), ex)
            Throw New Exception("Failed to Delete a Client Beginning Balance.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        Return clsSerializer
    End Function

#End Region
End Class
