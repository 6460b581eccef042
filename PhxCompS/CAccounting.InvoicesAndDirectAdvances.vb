' Posting and lookup operations for the accounting handler. They cover direct advances,
' check-number checks, invoice add, edit and delete, transfer credits and direct bills, and each
' one runs a single stored procedure. Every method follows the same path: build a stored-procedure
' SqlCommand with the entity ID from miEntityID first, run it through
' mclsAgency.DatabaseProxy.ExecuteNonQuery, copy output values or a success flag into an RPC bag,
' and serialize that bag into the CPhxParam it returns. sProcedureDescription records the current
' stage so that mclsLog can report where a failure happened. Every failure is logged and rethrown
' as a generic exception that wraps the original.
Option Strict On
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient
Imports PhxLibS
Imports System.Environment

Partial Public Class CAccounting
    Implements IPhxHandler
#Region " Private Vars / Properties "
#End Region

#Region " Methods & Functions "

#Region " Posting "
#Region " Receipts & Checks "
    ''' <summary>
    ''' Posts a direct advance for a client and returns two IDs that the procedure produces, payment
    ''' ID first and then sale ID. The receipt fields and the check fields are all sent on every
    ''' call. The two Boolean flags are passed to the procedure as bits, so any branching between
    ''' receiving a payment and issuing a check happens on the server.
    ''' </summary>
    Private Function PostDirectAdvance(ByVal iClientID As Integer, ByVal iPolTrackingID As Integer, ByVal iEmployeeID As Integer, ByVal dtTrnDt As DateTime, ByVal dAmount As Decimal, ByVal dFee As Decimal, ByVal sNote As String, ByVal bPymtNotReceivedInd As Boolean, ByVal sRcptDocID As String, ByVal iActPayTypeListID As Integer, ByVal iDeposit_ActChartOfAcctID As Integer, ByVal iActInvMessageListID As Integer, ByVal bIssueCheckInd As Boolean, ByVal sChkDocID As String, ByVal sPymtClassRef As String, ByVal iBank_ActChartOfAcctID As Integer, ByVal sMemo As String) As CPhxParam
        'Declarations
        Dim oLoadedParam As New CPhxParam
        ' Holds the values handed back to the caller, in the order they are added. A caller must
        ' read them back in that same order.
        Dim oLoadedRpc As New MelviVan.CRPCBag
        ' Updated before each stage so the catch block can say whether the failure came while
        ' building the command or while executing it.
        Dim sProcedureDescription As String = String.Empty
        Try
            'Instantiations (behind the scenes of the using)
            '---Create the command object
            Using oSqlCommand As New SqlCommand("sACT_DirectAdvance_Post")
                ' Each parameter is added and then set through index Count - 1, which is the
                ' parameter just added. Every value assignment must therefore directly follow its
                ' own Add, or it will land on the wrong parameter.
                With oSqlCommand
                    sProcedureDescription = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    ' The entity ID comes from class state rather than from the arguments, so it
                    ' must be set before any of these methods is called.
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ClientID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iClientID
                    .Parameters.Add("@PolTrackingID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iPolTrackingID
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID
                    .Parameters.Add("@TrnDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtTrnDt
                    .Parameters.Add("@Amount", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dAmount
                    .Parameters.Add("@Fee", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dFee
                    ' For variable-length types, the Size caps how much of the string SqlClient
                    ' sends. A note longer than 50 characters reaches the procedure cut to 50.
                    .Parameters.Add("@Note", SqlDbType.VarChar, 50)
                    .Parameters(.Parameters.Count - 1).Value = sNote
                    .Parameters.Add("@PymtNotReceivedInd", SqlDbType.Bit)
                    ' IIf returns Object, and the Bit parameter receives 1 or 0. For example, True
                    ' becomes 1.
                    .Parameters(.Parameters.Count - 1).Value = IIf(bPymtNotReceivedInd = True, 1, 0)
                    .Parameters.Add("@RcptDocID", SqlDbType.VarChar, 20)
                    .Parameters(.Parameters.Count - 1).Value = sRcptDocID
                    .Parameters.Add("@ActPayTypeListID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActPayTypeListID
                    .Parameters.Add("@Deposit_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iDeposit_ActChartOfAcctID
                    .Parameters.Add("@ActInvMessageListID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActInvMessageListID
                    .Parameters.Add("@IssueCheckInd", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Value = IIf(bIssueCheckInd = True, 1, 0)
                    .Parameters.Add("@ChkDocID", SqlDbType.VarChar, 20)
                    .Parameters(.Parameters.Count - 1).Value = sChkDocID
                    ' Fixed-length two-character code. A string argument of Nothing is passed as
                    ' is, not as DBNull.Value, and SqlClient treats such a parameter as not
                    ' supplied.
                    .Parameters.Add("@PymtClassRef", SqlDbType.Char, 2)
                    .Parameters(.Parameters.Count - 1).Value = sPymtClassRef
                    .Parameters.Add("@Bank_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iBank_ActChartOfAcctID
                    .Parameters.Add("@Memo", SqlDbType.VarChar, 100)
                    .Parameters(.Parameters.Count - 1).Value = sMemo
                    ' These two output parameters are filled by the procedure and read back only
                    ' after ExecuteNonQuery returns.
                    .Parameters.Add("@ActARSaleID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
                    .Parameters.Add("@ActARPaymentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
                End With
                ' Any exception from here on is logged as "Executing SQL" rather than "Building
                ' command object".
                sProcedureDescription = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oSqlCommand)

                ' The payment ID may come back as DBNull, and IIf maps that to 0. For example,
                ' DBNull gives 0 and 517 gives 517. The payment ID is added first even though its
                ' parameter was declared second.
                oLoadedRpc.AddLong(CInt(IIf(IsDBNull(oSqlCommand.Parameters("@ActARPaymentID").Value), 0, oSqlCommand.Parameters("@ActARPaymentID").Value)))
                ' The sale ID has no DBNull guard. If the procedure leaves it null, CInt throws,
                ' and the catch block logs the failure and rewraps it.
                oLoadedRpc.AddLong(CInt(oSqlCommand.Parameters("@ActARSaleID").Value))
                ' Output values are read inside the Using block, before the command is disposed.
                oLoadedParam.SerializeRPCBag(oLoadedRpc)
            End Using

        Catch ex As Exception
            ' Produces a message such as "Exception raised while Executing SQL for ClientID 42.
            ' Client State is ...", with the original exception attached.
            mclsLog.LogError(String.Format("Exception raised while {0} for ClientID {1}. Client State is {2}", sProcedureDescription, iClientID, Me.State), ex)
            ' The caller receives only this generic message, and the real cause is kept as the
            ' inner exception. The Return below is never reached on failure.
            Throw New Exception("Failed to Post a Direct Advance.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        'Reutrn the object
        Return oLoadedParam
    End Function

    Private Function HasCheckNumberAlreadyBeenUsed(ByVal iBank_ActChartOfAcctID As Integer, ByVal sCheckNo As String) As CPhxParam
        'Declarations
        Dim oLoadedParam As New CPhxParam
        Dim oLoadedRpc As New MelviVan.CRPCBag
        Dim sProcedureDescription As String = String.Empty
        Try
            'Instantiations (behind the scenes of the using)
            '---Create the command object
            Using oSqlCommand As New SqlCommand("sACT_HasCheckNumberAlreadyBeenUsed")
                With oSqlCommand
                    sProcedureDescription = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@Bank_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iBank_ActChartOfAcctID
                    .Parameters.Add("@CheckNo", SqlDbType.VarChar, 20)
                    .Parameters(.Parameters.Count - 1).Value = sCheckNo
                    ' The Bit output parameter carries the answer back. No input value is set on
                    ' it.
                    .Parameters.Add("@Result", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
                End With
                sProcedureDescription = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oSqlCommand)
                ' CBool converts the returned bit, where 1 gives True. A DBNull result would make
                ' the conversion throw, and that exception goes to the catch block.
                oLoadedRpc.AddBoolean(CBool(oSqlCommand.Parameters("@Result").Value))
                oLoadedParam.SerializeRPCBag(oLoadedRpc)
            End Using
        Catch ex As Exception
            ' Logs the check number instead of a client ID, because no client is involved in this
            ' lookup.
            mclsLog.LogError(String.Format("Exception raised while {0} for CheckNo {1}. Client State is {2}", sProcedureDescription, sCheckNo, Me.State), ex)
            Throw New Exception("Failed to Determine whether the CheckNo has been used.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        'Reutrn the object
        Return oLoadedParam
    End Function
#End Region
#Region " Invoices "
    ''' <summary>
    ''' Adds an invoice and returns the open-item ID followed by the sale ID, both taken from the
    ''' procedure's output parameters. The line detail travels as one string in sGridData, whose
    ''' format is defined by the caller and the procedure, not here.
    ''' </summary>
    Private Function AddInvoice(ByVal dtTrnDt As DateTime, ByVal dtDueDt As DateTime, ByVal sInvNo As String, ByVal dtPostDt As DateTime, ByVal iInstallmentGrp As Integer, ByVal dAmount As Decimal, ByVal iClientID As Integer, ByVal iEmployeeID As Integer, ByVal iProducerID As Integer, ByVal sInvTypeRef As String, ByVal sBillTo As String, ByVal iInvMessageListID As Integer, ByVal iInvMessageListID_Campaign As Integer, ByVal sSpecialCd As String, ByVal sInvDescription As String, ByVal sNote As String, ByVal sGridData As String) As CPhxParam
        'Declarations
        Dim oLoadedParam As New CPhxParam
        Dim oLoadedRpc As New MelviVan.CRPCBag
        Dim sProcedureDescription As String = String.Empty
        Try
            'Instantiations (behind the scenes of the using)
            '---Create the command object
            Using oSqlCommand As New SqlCommand("sACT_Invoice_Add")
                With oSqlCommand
                    sProcedureDescription = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@TrnDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtTrnDt
                    .Parameters.Add("@DueDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtDueDt
                    ' The invoice number is limited to 10 characters. Anything longer is cut
                    ' before it reaches the procedure.
                    .Parameters.Add("@InvNo", SqlDbType.VarChar, 10)
                    .Parameters(.Parameters.Count - 1).Value = sInvNo
                    .Parameters.Add("@PostDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtPostDt
                    .Parameters.Add("@InstallmentGrp", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iInstallmentGrp
                    .Parameters.Add("@Amount", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dAmount
                    .Parameters.Add("@ClientID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iClientID
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID
                    .Parameters.Add("@ProducerID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iProducerID
                    .Parameters.Add("@InvTypeRef", SqlDbType.Char, 2)
                    .Parameters(.Parameters.Count - 1).Value = sInvTypeRef
                    .Parameters.Add("@BillTo", SqlDbType.VarChar, 500)
                    .Parameters(.Parameters.Count - 1).Value = sBillTo
                    .Parameters.Add("@InvMessageListID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iInvMessageListID
                    .Parameters.Add("@InvMessageListID_Campaign", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iInvMessageListID_Campaign
                    .Parameters.Add("@SpecialCd", SqlDbType.VarChar, 10)
                    .Parameters(.Parameters.Count - 1).Value = sSpecialCd
                    .Parameters.Add("@InvDescription", SqlDbType.VarChar, 255)
                    .Parameters(.Parameters.Count - 1).Value = sInvDescription
                    .Parameters.Add("@Note", SqlDbType.VarChar, 500)
                    .Parameters(.Parameters.Count - 1).Value = sNote
                    ' Text has no declared size here, so the whole grid string is sent regardless
                    ' of length.
                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData
                    ' The bag's order is fixed by the order of the AddLong calls below: open ID
                    ' first, then sale ID.
                    .Parameters.Add("@ActAROpenID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
                    .Parameters.Add("@ActARSaleID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
                End With
                sProcedureDescription = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oSqlCommand)
                ' Neither ID is guarded against DBNull. A null output makes CInt throw, and the
                ' failure is logged as an invoice-add error.
                oLoadedRpc.AddLong(CInt(oSqlCommand.Parameters("@ActAROpenID").Value))
                oLoadedRpc.AddLong(CInt(oSqlCommand.Parameters("@ActARSaleID").Value))
                oLoadedParam.SerializeRPCBag(oLoadedRpc)
            End Using

        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ClientID {1}. Client State is {2}", sProcedureDescription, iClientID, Me.State), ex)
            Throw New Exception("Failed to Add an Invoice.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        'Reutrn the object
        Return oLoadedParam
    End Function

    Private Function EditInvoice(ByVal dtTrnDt As DateTime, ByVal dtDueDt As DateTime, ByVal sInvNo As String, ByVal dtPostDt As DateTime, ByVal iInstallmentGrp As Integer, ByVal dAmount As Decimal, ByVal iCurrentActARSaleID As Integer, ByVal iClientID As Integer, ByVal iEmployeeID As Integer, ByVal iProducerID As Integer, ByVal sInvTypeRef As String, ByVal sBillTo As String, ByVal iInvMessageListID As Integer, ByVal iInvMessageListID_Campaign As Integer, ByVal sSpecialCd As String, ByVal sInvDescription As String, ByVal sNote As String, ByVal sGridData As String) As CPhxParam
        'Declarations
        Dim oLoadedParam As New CPhxParam
        Dim oLoadedRpc As New MelviVan.CRPCBag
        Dim sProcedureDescription As String = String.Empty
        Try
            'Instantiations (behind the scenes of the using)
            '---Create the command object
            Using oSqlCommand As New SqlCommand("sACT_Invoice_Edit")
                With oSqlCommand
                    sProcedureDescription = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@TrnDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtTrnDt
                    .Parameters.Add("@DueDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtDueDt
                    .Parameters.Add("@InvNo", SqlDbType.VarChar, 10)
                    .Parameters(.Parameters.Count - 1).Value = sInvNo
                    .Parameters.Add("@PostDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtPostDt
                    .Parameters.Add("@InstallmentGrp", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iInstallmentGrp
                    .Parameters.Add("@Amount", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dAmount
                    ' The invoice being edited is sent as an input. The sale ID returned below
                    ' comes from a separate output parameter.
                    .Parameters.Add("@CurrentActARSaleID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iCurrentActARSaleID
                    .Parameters.Add("@ClientID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iClientID
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID
                    .Parameters.Add("@ProducerID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iProducerID
                    .Parameters.Add("@InvTypeRef", SqlDbType.Char, 2)
                    .Parameters(.Parameters.Count - 1).Value = sInvTypeRef
                    .Parameters.Add("@BillTo", SqlDbType.VarChar, 500)
                    .Parameters(.Parameters.Count - 1).Value = sBillTo
                    .Parameters.Add("@InvMessageListID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iInvMessageListID
                    .Parameters.Add("@InvMessageListID_Campaign", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iInvMessageListID_Campaign
                    .Parameters.Add("@SpecialCd", SqlDbType.VarChar, 10)
                    .Parameters(.Parameters.Count - 1).Value = sSpecialCd
                    .Parameters.Add("@InvDescription", SqlDbType.VarChar, 255)
                    .Parameters(.Parameters.Count - 1).Value = sInvDescription
                    .Parameters.Add("@Note", SqlDbType.VarChar, 500)
                    .Parameters(.Parameters.Count - 1).Value = sNote
                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData
                    .Parameters.Add("@ActAROpenID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
                    .Parameters.Add("@ActARSaleID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
                End With
                sProcedureDescription = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oSqlCommand)
                ' Whatever values the procedure outputs are returned, and nothing here compares
                ' them with iCurrentActARSaleID.
                oLoadedRpc.AddLong(CInt(oSqlCommand.Parameters("@ActAROpenID").Value))
                oLoadedRpc.AddLong(CInt(oSqlCommand.Parameters("@ActARSaleID").Value))
                oLoadedParam.SerializeRPCBag(oLoadedRpc)
            End Using
        Catch ex As Exception
            ' Failures are keyed by the sale ID being edited, because that is the value needed to
            ' find the invoice in the log.
            mclsLog.LogError(String.Format("Exception raised while {0} for CurrentActARSaleID {1}. Client State is {2}", sProcedureDescription, iCurrentActARSaleID, Me.State), ex)
            Throw New Exception("Failed to Edit an Invoice.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        'Reutrn the object
        Return oLoadedParam
    End Function

    ''' <summary>
    ''' Deletes an invoice by sale ID and records the employee who did it. Success is signalled by a
    ''' bag containing True.
    ''' </summary>
    Private Function DeleteInvoice(ByVal iActARSaleID As Integer, ByVal iEmployeeID As Integer) As CPhxParam
        'Declarations
        Dim oLoadedParam As New CPhxParam
        Dim oLoadedRpc As New MelviVan.CRPCBag
        Dim sProcedureDescription As String = String.Empty
        Try
            'Instantiations (behind the scenes of the using)
            '---Create the command object
            Using oSqlCommand As New SqlCommand("sACT_Invoice_Del")
                With oSqlCommand
                    sProcedureDescription = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ActARSaleID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActARSaleID
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID
                End With
                sProcedureDescription = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oSqlCommand)
                ' True is added unconditionally once ExecuteNonQuery returns. A failed delete
                ' arrives as an exception, never as False.
                oLoadedRpc.AddBoolean(True)
                oLoadedParam.SerializeRPCBag(oLoadedRpc)
            End Using

        Catch ex As Exception
            ' The log entry carries the sale ID, since no client ID is passed to this method.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActARSaleID {1}. Client State is {2}", sProcedureDescription, iActARSaleID, Me.State), ex)
            Throw New Exception("Failed to Delete an Invoice.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        'Reutrn the object
        Return oLoadedParam
    End Function
#End Region
#Region " Debit Memos "
    ''' <summary>
    ''' Posts a transfer credit that applies an existing payment for a client, with the distribution
    ''' supplied in sGridData. It returns a bag holding True when the procedure completes.
    ''' </summary>
    Private Function PostTransferCredit(ByVal iClientID As Integer, ByVal iActARPaymentID As Integer, ByVal sGridData As String) As CPhxParam
        'Declarations
        Dim oLoadedParam As New CPhxParam
        Dim oLoadedRpc As New MelviVan.CRPCBag
        Dim sProcedureDescription As String = String.Empty
        Try
            'Instantiations (behind the scenes of the using)
            '---Create the command object
            Using oSqlCommand As New SqlCommand("sACT_TransferCredit_Post")
                With oSqlCommand
                    sProcedureDescription = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ClientID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iClientID
                    .Parameters.Add("@ActARPaymentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActARPaymentID
                    ' The distribution grid is sent as unbounded Text, the same way the invoice
                    ' methods send theirs.
                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData
                End With
                sProcedureDescription = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oSqlCommand)
                ' As with the delete, True only means no exception was raised. Nothing from the
                ' database is read back.
                oLoadedRpc.AddBoolean(True)
                oLoadedParam.SerializeRPCBag(oLoadedRpc)
            End Using

        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ClientID {1}. Client State is {2}", sProcedureDescription, iClientID, Me.State), ex)
            Throw New Exception("Failed to Post a Transfer Credit.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        'Reutrn the object
        Return oLoadedParam
    End Function
#End Region
#Region " Direct Bill "
    ''' <summary>
    ''' Adds a direct-bill entry with premium, total commission, up to five producer splits and bulk
    ''' branch, division and department IDs. It returns a bag holding True on success, and no
    ''' generated IDs are read back.
    ''' </summary>
    Private Function AddDirectBill(ByVal dtTrnDt As Date, ByVal iSalesPersonID As Integer, ByVal iClientID As Integer, ByVal iCompanyID As Integer, ByVal iEmployeeID As Integer, ByVal iActTransactionListID As Integer, ByVal iActTrnSubTypeListID As Integer, ByVal dDBPremiumAmt As Decimal, ByVal iPolTrackingID As Integer, ByVal sNote As String, ByVal iActInvMessageListID As Integer, ByVal dTotalCommAmt As Decimal, ByVal iProducerID1 As Integer, ByVal dProducerAmt1 As Decimal, ByVal iProducerID2 As Integer, ByVal dProducerAmt2 As Decimal, ByVal iProducerID3 As Integer, ByVal dProducerAmt3 As Decimal, ByVal iProducerID4 As Integer, ByVal dProducerAmt4 As Decimal, ByVal iProducerID5 As Integer, ByVal dProducerAmt5 As Decimal, ByVal iPolLOBID As Integer, ByVal sCoProduct As String, ByVal iPolDBillLineItemID As Integer, ByVal iBulkDB_ActBranchID As Integer, ByVal iBulkDB_ActDivisionID As Integer, ByVal iBulkDB_ActDepartmentID As Integer, ByVal sTermType As String) As CPhxParam
        'Declarations 
        Dim oLoadedParam As New CPhxParam
        Dim oLoadedRpc As New MelviVan.CRPCBag
        Dim sProcedureDescription As String = String.Empty
        Try
            'Instantiations (behind the scenes of the using) 
            '---Create the command object
            Using oSqlCommand As New SqlCommand("sACT_DirectBill_Add")
                With oSqlCommand
                    sProcedureDescription = "Building command object"
                    ' No output parameters are declared, so the procedure returns nothing to this
                    ' method beyond success or failure.
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@TrnDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtTrnDt
                    .Parameters.Add("@SalesPersonID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iSalesPersonID
                    .Parameters.Add("@ClientID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iClientID
                    .Parameters.Add("@CompanyID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iCompanyID
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID
                    .Parameters.Add("@ActTransactionListID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActTransactionListID
                    .Parameters.Add("@ActTrnSubTypeListID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActTrnSubTypeListID
                    .Parameters.Add("@DBPremiumAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dDBPremiumAmt
                    .Parameters.Add("@PolTrackingID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iPolTrackingID
                    .Parameters.Add("@Note", SqlDbType.VarChar, 500)
                    .Parameters(.Parameters.Count - 1).Value = sNote
                    .Parameters.Add("@ActInvMessageListID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActInvMessageListID
                    .Parameters.Add("@TotalCommAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dTotalCommAmt
                    ' Producer slots one to five are always sent as ID and amount pairs. Nothing
                    ' here checks that the five amounts add up to dTotalCommAmt.
                    .Parameters.Add("@ProducerID1", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iProducerID1
                    .Parameters.Add("@ProducerAmt1", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dProducerAmt1
                    .Parameters.Add("@ProducerID2", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iProducerID2
                    .Parameters.Add("@ProducerAmt2", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dProducerAmt2
                    .Parameters.Add("@ProducerID3", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iProducerID3
                    .Parameters.Add("@ProducerAmt3", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dProducerAmt3
                    .Parameters.Add("@ProducerID4", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iProducerID4
                    .Parameters.Add("@ProducerAmt4", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dProducerAmt4
                    .Parameters.Add("@ProducerID5", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iProducerID5
                    .Parameters.Add("@ProducerAmt5", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dProducerAmt5
                    ' The Integer argument goes into a SmallInt parameter. A value outside -32768
                    ' to 32767 cannot be converted, and the resulting error is logged as a
                    ' direct-bill failure.
                    .Parameters.Add("@PolLOBID", SqlDbType.SmallInt)
                    .Parameters(.Parameters.Count - 1).Value = iPolLOBID
                    ' At most four characters are sent, so a longer product code arrives cut to
                    ' four.
                    .Parameters.Add("@CoProduct", SqlDbType.VarChar, 4)
                    .Parameters(.Parameters.Count - 1).Value = sCoProduct
                    .Parameters.Add("@PolDBillLineItemID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iPolDBillLineItemID
                    .Parameters.Add("@BulkDB_ActBranchID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iBulkDB_ActBranchID
                    .Parameters.Add("@BulkDB_ActDivisionID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iBulkDB_ActDivisionID
                    .Parameters.Add("@BulkDB_ActDepartmentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iBulkDB_ActDepartmentID
                    ' Single fixed-length character. The values it accepts are decided by the
                    ' procedure.
                    .Parameters.Add("@TermType", SqlDbType.Char, 1)
                    .Parameters(.Parameters.Count - 1).Value = sTermType
                End With
                sProcedureDescription = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(oSqlCommand)
                ' As in the other non-returning methods, the flag is always True when the method
                ' returns normally.
                oLoadedRpc.AddBoolean(True)
                oLoadedParam.SerializeRPCBag(oLoadedRpc)
            End Using
        Catch ex As Exception
            ' The client ID is the only identifier logged for this call, even though the policy
            ' tracking ID and line item ID are also available.
            mclsLog.LogError(String.Format("Exception raised while {0} for ClientID {1}. Client State is {2}", sProcedureDescription, iClientID, Me.State), ex)
            Throw New Exception("Failed to Add a Direct Bill.  This error has been logged on the server, please Contact Support.", ex)
        End Try
        'Reutrn the object 
        Return oLoadedParam
    End Function
#End Region
#End Region

#End Region

End Class
