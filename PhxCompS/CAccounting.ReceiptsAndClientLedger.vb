' Runs the accounting stored procedures for receipts, issued checks, client ledgers and balances,
' the fiscal period and chart-of-account transactions, and packs each result into an RPC bag.
' Every method builds a SqlCommand, passes the class's entity ID as its first parameter and
' executes it through the agency's database proxy. Write calls return a bag holding a single True,
' scalar lookups return an output parameter's value, and list calls convert the data reader into a
' classic ADO recordset. The private methods serialize the bag into a CPhxParam, while the two
' public methods return the bag itself. A local stage string is updated before each step, so the
' error log shows whether building, executing or converting failed. Depending on the method, a
' failure either throws a generic wrapped exception or is written into the returned param as an
' error.
Option Strict Off
Option Explicit On

Imports PhxLibS.CPhxParam
Imports System.Data.SqlClient
Imports PhxLibS
Imports MelviVan.CADOConverter

Partial Public Class CAccounting
    Implements IPhxHandler

#Region "Data Retrieval procedures"

    ''' <summary>
    ''' Sends the whole receipt identified by iActARPaymentID to one procedure call: header fields,
    ''' the bank account, four allocation groups (MVR, Misc, DBill and OI), and two grid strings.
    ''' Each allocation group has its own chart account, amount, branch, division and department. On
    ''' success the param holds a bag with a single True. This method never returns False; a failure
    ''' is logged and thrown, so callers must treat the exception as the failure signal.
    ''' </summary>
    Private Function EditReceipt(ByVal iEmployeeID As Integer, ByVal sCheckNo As String, ByVal iTrnPartyID As Integer, ByVal sTrnPartyType As String, ByVal dtTrnDt As Date, ByVal dReceiptAmt As Decimal, ByVal dUnapplyAmt As Decimal, ByVal iBank_ActChartOfAcctID As Integer, ByVal sPayer As String, ByVal iActPayTypeListID As Integer, ByVal sAltAddress As String, ByVal iMVR_ActChartOfAcctID As Integer, ByVal dMVRAmt As Decimal, ByVal iMVR_ActBranchID As Integer, ByVal iMVR_ActDivisionID As Integer, ByVal iMVR_ActDepartmentID As Integer, ByVal iMisc_ActChartOfAcctID As Integer, ByVal dMiscAmt As Decimal, ByVal iMisc_ActBranchID As Integer, ByVal iMisc_ActDivisionID As Integer, ByVal iMisc_ActDepartmentID As Integer, ByVal iDBill_ActChartOfAcctID As Integer, ByVal dDBillAmt As Decimal, ByVal iDBill_ActBranchID As Integer, ByVal iDBill_ActDivisionID As Integer, ByVal iDBill_ActDepartmentID As Integer, ByVal iOI_ActChartOfAcctID As Integer, ByVal dOIAmt As Decimal, ByVal iOI_ActBranchID As Integer, ByVal iOI_ActDivisionID As Integer, ByVal iOI_ActDepartmentID As Integer, ByVal sNote As String, ByVal sGridData1 As String, ByVal sGridData2 As String, ByVal iActARPaymentID As Integer) As CPhxParam
        Dim clsPhxParam As New CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        ' Stage label that goes into the error log. It is set just before each step, so the log
        ' names the step that threw.
        Dim sCurrentProcedure As String = String.Empty

        Try
            ' Using disposes the command when the block exits, including when execution throws
            ' part way through.
            Using cmdExec As New SqlCommand("sACT_Receipt_Edit")
                With cmdExec
                    sCurrentProcedure = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    ' Each parameter is added and then given its value through index Count - 1,
                    ' which is the parameter just added. Every Add must therefore stay directly
                    ' before its Value line. Adding another parameter in between would assign the
                    ' value to the wrong one.
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    ' miEntityID limits each procedure in this file to the current entity. Every
                    ' method passes it as @EntityID.
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID
                    ' The declared sizes limit what is sent. For example, a check number longer
                    ' than 20 characters reaches the server as its first 20.
                    .Parameters.Add("@CheckNo", SqlDbType.VarChar, 20)
                    .Parameters(.Parameters.Count - 1).Value = sCheckNo
                    .Parameters.Add("@TrnPartyID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iTrnPartyID
                    ' The party type travels as a single fixed-length character.
                    .Parameters.Add("@TrnPartyType", SqlDbType.Char, 1)
                    .Parameters(.Parameters.Count - 1).Value = sTrnPartyType
                    .Parameters.Add("@TrnDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtTrnDt
                    ' Money parameters carry the Decimal arguments unchanged. Any rounding to the
                    ' Money scale happens at the server.
                    .Parameters.Add("@ReceiptAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dReceiptAmt
                    .Parameters.Add("@UnapplyAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dUnapplyAmt
                    ' The bank chart account is a single field. The allocation groups below are
                    ' the ones that carry branch, division and department.
                    .Parameters.Add("@Bank_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iBank_ActChartOfAcctID
                    .Parameters.Add("@Payer", SqlDbType.VarChar, 100)
                    .Parameters(.Parameters.Count - 1).Value = sPayer
                    .Parameters.Add("@ActPayTypeListID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActPayTypeListID
                    .Parameters.Add("@AltAddress", SqlDbType.VarChar, 255)
                    .Parameters(.Parameters.Count - 1).Value = sAltAddress
                    ' The four allocation groups repeat the same five-field shape. Stored
                    ' procedure parameters bind by name, so the order matters here only for the
                    ' Count - 1 pattern.
                    .Parameters.Add("@MVR_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iMVR_ActChartOfAcctID
                    .Parameters.Add("@MVRAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dMVRAmt
                    .Parameters.Add("@MVR_ActBranchID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iMVR_ActBranchID
                    .Parameters.Add("@MVR_ActDivisionID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iMVR_ActDivisionID
                    .Parameters.Add("@MVR_ActDepartmentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iMVR_ActDepartmentID
                    .Parameters.Add("@Misc_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iMisc_ActChartOfAcctID
                    .Parameters.Add("@MiscAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dMiscAmt
                    .Parameters.Add("@Misc_ActBranchID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iMisc_ActBranchID
                    .Parameters.Add("@Misc_ActDivisionID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iMisc_ActDivisionID
                    .Parameters.Add("@Misc_ActDepartmentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iMisc_ActDepartmentID
                    .Parameters.Add("@DBill_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iDBill_ActChartOfAcctID
                    .Parameters.Add("@DBillAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dDBillAmt
                    .Parameters.Add("@DBill_ActBranchID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iDBill_ActBranchID
                    .Parameters.Add("@DBill_ActDivisionID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iDBill_ActDivisionID
                    .Parameters.Add("@DBill_ActDepartmentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iDBill_ActDepartmentID
                    .Parameters.Add("@OI_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iOI_ActChartOfAcctID
                    .Parameters.Add("@OIAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dOIAmt
                    .Parameters.Add("@OI_ActBranchID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iOI_ActBranchID
                    .Parameters.Add("@OI_ActDivisionID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iOI_ActDivisionID
                    .Parameters.Add("@OI_ActDepartmentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iOI_ActDepartmentID
                    ' The note is capped at 255 characters when sent.
                    .Parameters.Add("@Note", SqlDbType.VarChar, 255)
                    .Parameters(.Parameters.Count - 1).Value = sNote
                    ' Both grid strings go as Text, so unlike the VarChar fields they have no
                    ' declared size limit. Their layout is agreed between the caller and the
                    ' procedure and is not checked here.
                    .Parameters.Add("@GridData1", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData1
                    .Parameters.Add("@GridData2", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData2
                    ' The payment ID comes last and selects which existing receipt the procedure
                    ' edits.
                    .Parameters.Add("@ActARPaymentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActARPaymentID

                    ' The stage changes before execution, so a SQL error is logged as an execution
                    ' failure and not as a command-building one.
                    sCurrentProcedure = "Executing SQL"
                    ' The command is built without a connection, so the proxy must attach one
                    ' before it executes.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdExec)
                    ' True is the only value this bag ever holds. Reaching this line means the
                    ' procedure ran without raising.
                    clsRPCBag.AddBoolean(True)
                    clsPhxParam.SerializeRPCBag(clsRPCBag)
                End With
            End Using

        Catch ex As Exception
            ' The stage, the party ID and the object's State are logged on the server only. The
            ' caller gets a generic message, with the original exception kept as InnerException.
            mclsLog.LogError(String.Format("Exception raised while {0} for TrnPartyID {1}. Client State is {2}", sCurrentProcedure, iTrnPartyID, State), ex)
            Throw New Exception("Failed to Edit Receipt.  This error has been logged on the server, please Contact Support.", ex)
        End Try

        ' Assigning to the function name sets the return value. An exception skips this line
        ' entirely.
        EditReceipt = clsPhxParam
    End Function

    ''' <summary>
    ''' Deletes the receipt with the given payment ID on behalf of the employee. It follows the same
    ''' contract as EditReceipt: a bag with True on success, an exception on failure.
    ''' </summary>
    Private Function DeleteReceipt(ByVal iActARPaymentID As Integer, ByVal iEmployeeID As Integer) As CPhxParam
        Dim clsPhxParam As New CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sCurrentProcedure As String = String.Empty

        Try
            Using cmdExec As New SqlCommand("sACT_Receipt_Del")
                With cmdExec
                    sCurrentProcedure = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ActARPaymentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActARPaymentID
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID

                    sCurrentProcedure = "Executing SQL"
                    ' No result set or output value is read back, so success is inferred only from
                    ' the call not throwing.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdExec)
                    clsRPCBag.AddBoolean(True)
                    clsPhxParam.SerializeRPCBag(clsRPCBag)
                End With
            End Using

        Catch ex As Exception
            ' Failures are logged against the payment ID, because this method has no party ID to
            ' report.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActARPaymentID {1}. Client State is {2}", sCurrentProcedure, iActARPaymentID, State), ex)
            Throw New Exception("Failed to Delete Receipt.  This error has been logged on the server, please Contact Support.", ex)
        End Try

        DeleteReceipt = clsPhxParam
    End Function

    ''' <summary>
    ''' Records an NSF against the receipt with a date and a note, then returns True or throws, like
    ''' the other write calls.
    ''' </summary>
    Private Function NSFReceipt(ByVal iActARPaymentID As Integer, ByVal iEmployeeID As Integer, ByVal sNote As String, ByVal dtNSFDt As Date) As CPhxParam
        Dim clsPhxParam As New CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sCurrentProcedure As String = String.Empty

        Try
            Using cmdExec As New SqlCommand("sACT_Receipt_NSF")
                With cmdExec
                    sCurrentProcedure = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ActARPaymentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActARPaymentID
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID
                    .Parameters.Add("@Note", SqlDbType.VarChar, 255)
                    .Parameters(.Parameters.Count - 1).Value = sNote
                    ' The date is passed as given. A Date outside the SQL DateTime range, such as
                    ' an unset Date, fails on execute and is reported through the catch.
                    .Parameters.Add("@NSFDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtNSFDt

                    sCurrentProcedure = "Executing SQL"
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdExec)
                    clsRPCBag.AddBoolean(True)
                    clsPhxParam.SerializeRPCBag(clsRPCBag)
                End With
            End Using

        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ActARPaymentID {1}. Client State is {2}", sCurrentProcedure, iActARPaymentID, State), ex)
            Throw New Exception("Failed to NSF Receipt.  This error has been logged on the server, please Contact Support.", ex)
        End Try

        NSFReceipt = clsPhxParam
    End Function

    ''' <summary>
    ''' Unlike the Private methods, this returns the RPCBag itself rather than a CPhxParam. On
    ''' failure the error is logged and thrown, and HandleCall returns it as an error param.
    ''' </summary>
    Public Function GetIssuedCheckList(ByVal iBank_ActChartOfAcctID As Integer, ByVal bOnlyChecksNeedingPrintedInd As Boolean, ByVal dtStartDt As Date, ByVal dtEndDt As Date) As MelviVan.CRPCBag
        Dim clsPhxParam As New CPhxParam
        Dim cmdExec As New SqlCommand
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim drData As IDataReader
        Dim sCurrentProcedure As String = String.Empty

        Try
            With cmdExec
                sCurrentProcedure = "Building command object"
                ' Unlike the write calls, the command text is set here and not through the
                ' constructor. The effect is the same.
                .CommandText = "sACT_frmCheckList_SelIssdChkList"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@Bank_ActChartOfAcctID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iBank_ActChartOfAcctID
                .Parameters.Add("@OnlyChecksNeedingPrintedInd", SqlDbType.Bit)
                ' IIf turns the Boolean into 1 or 0 for the Bit parameter, so a True argument is
                ' sent as 1.
                .Parameters(.Parameters.Count - 1).Value = IIf(bOnlyChecksNeedingPrintedInd, 1, 0)
                ' Both ends of the date range are passed unchanged. Whether each end is inclusive
                ' is decided by the procedure.
                .Parameters.Add("@StartDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtStartDt
                .Parameters.Add("@EndDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtEndDt

                sCurrentProcedure = "Executing SQL"
                ' ExecuteReader returns an open reader. The inner Try makes sure it is released
                ' whether or not the conversion succeeds.
                drData = mclsAgency.DatabaseProxy.ExecuteReader(cmdExec)
                Try
                    sCurrentProcedure = "Converting to ADO classic recordset"
                    ' The conversion copies the rows into a recordset that travels in the bag. The
                    ' reader is disposed right after this line, so nothing later can read from it.
                    clsRPCBag.AddRecordSet(DataReaderToRecordset(drData))
                Finally
                    ' Runs after a successful or a failed conversion, so the reader is released
                    ' before the outer catch logs anything.
                    If drData IsNot Nothing Then
                        drData.Dispose()
                    End If
                End Try

            End With

        Catch ex As Exception
            ' Only the bank account ID is identified in the log. The date range and the printing
            ' flag are not recorded.
            mclsLog.LogError(String.Format("Exception raised while {0} for Bank_ActChartOfAcctID {1}. Client State is {2}", sCurrentProcedure, iBank_ActChartOfAcctID, State), ex)
            Throw New Exception("Failed to retrieve Issued Check List.  This error has been logged on the server, please Contact Support.")
        End Try

        GetIssuedCheckList = clsRPCBag
    End Function

    ''' <summary>
    ''' Returns the client's policies as one recordset in a serialized bag. A failure does not
    ''' throw: the catch logs it and writes an error param into the same object. Callers therefore
    ''' always get a normal return and must check it for an error.
    ''' </summary>
    Private Function GetClientPolicyList(ByVal iClientID As Integer) As CPhxParam
        Dim clsPhxParam As New CPhxParam
        Dim cmdExec As New SqlCommand
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim drData As IDataReader
        Dim sCurrentProcedure As String = String.Empty

        Try
            With cmdExec
                sCurrentProcedure = "Building command object"
                .CommandText = "sACT_frmClient_LoadClientPolicies"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@ClientID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iClientID

                sCurrentProcedure = "Executing SQL"
                drData = mclsAgency.DatabaseProxy.ExecuteReader(cmdExec)
                Try
                    sCurrentProcedure = "Converting to ADO classic recordset"
                    clsRPCBag.AddRecordSet(DataReaderToRecordset(drData))
                    ' Serialization happens inside the Try, so a failure here still disposes the
                    ' reader and still reaches the error-param path.
                    clsPhxParam.SerializeRPCBag(clsRPCBag)
                Finally
                    If drData IsNot Nothing Then
                        drData.Dispose()
                    End If
                End Try
            End With

        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ClientID {1}. Client State is {2}", sCurrentProcedure, iClientID, State), ex)
            ' clsPhxParam is created before the Try, so it exists even if command building failed.
            ' The error is written into that same object, which is then returned.
            clsPhxParam.SerializeErrorParam("Failed to retrieve Client Policy List.  This error has been logged on the server, please Contact Support.")
        End Try

        GetClientPolicyList = clsPhxParam
    End Function

    ''' <summary>
    ''' Returns the recordset from the ledger-filter procedure for the current entity. No client
    ''' argument is taken, so failures are logged against miEntityID. Like the policy list, errors
    ''' come back as an error param and are not thrown.
    ''' </summary>
    Private Function GetClientLedgerFilters() As CPhxParam
        Dim clsPhxParam As New CPhxParam
        Dim cmdExec As New SqlCommand
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim drData As IDataReader
        Dim sCurrentProcedure As String = String.Empty

        Try
            With cmdExec
                sCurrentProcedure = "Building command object"
                .CommandText = "sACT_frmClient_LoadLedgerFilters"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                sCurrentProcedure = "Executing SQL"
                drData = mclsAgency.DatabaseProxy.ExecuteReader(cmdExec)
                Try
                    sCurrentProcedure = "Converting to ADO classic recordset"
                    clsRPCBag.AddRecordSet(DataReaderToRecordset(drData))
                    clsPhxParam.SerializeRPCBag(clsRPCBag)
                Finally
                    If drData IsNot Nothing Then
                        drData.Dispose()
                    End If
                End Try
            End With

        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sCurrentProcedure, miEntityID, State), ex)
            clsPhxParam.SerializeErrorParam("Failed to retrieve Client Ledger Filters List.  This error has been logged on the server, please Contact Support.")
        End Try

        GetClientLedgerFilters = clsPhxParam
    End Function

    ''' <summary>
    ''' Loads one client's ledger, filtered by four strings that are passed through unchanged. Their
    ''' format is interpreted by the procedure, not checked here. As with the policy list, a failure
    ''' is returned as an error param.
    ''' </summary>
    Private Function GetClientLedger(ByVal iClientID As Integer, ByVal sTypes As String, ByVal sPolicyNo As String, ByVal sPolicyStatus As String, ByVal sDateRange As String) As CPhxParam
        Dim clsPhxParam As New CPhxParam
        Dim cmdExec As New SqlCommand
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim drData As IDataReader
        Dim sCurrentProcedure As String = String.Empty

        Try
            With cmdExec
                sCurrentProcedure = "Building command object"
                .CommandText = "sACT_frmClient_LoadClientLedger"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@ClientID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iClientID
                ' The four filters are capped at 20, 30, 20 and 50 characters. A longer value is
                ' truncated on the way to the server, not rejected. For example, a 35-character
                ' policy number would be matched as its first 30.
                .Parameters.Add("@Types", SqlDbType.VarChar, 20)
                .Parameters(.Parameters.Count - 1).Value = sTypes
                .Parameters.Add("@PolicyNo", SqlDbType.VarChar, 30)
                .Parameters(.Parameters.Count - 1).Value = sPolicyNo
                .Parameters.Add("@PolicyStatus", SqlDbType.VarChar, 20)
                .Parameters(.Parameters.Count - 1).Value = sPolicyStatus
                .Parameters.Add("@DateRange", SqlDbType.VarChar, 50)
                .Parameters(.Parameters.Count - 1).Value = sDateRange

                sCurrentProcedure = "Executing SQL"
                drData = mclsAgency.DatabaseProxy.ExecuteReader(cmdExec)
                Try
                    sCurrentProcedure = "Converting to ADO classic recordset"
                    clsRPCBag.AddRecordSet(DataReaderToRecordset(drData))
                    clsPhxParam.SerializeRPCBag(clsRPCBag)
                Finally
                    If drData IsNot Nothing Then
                        drData.Dispose()
                    End If
                End Try
            End With

        Catch ex As Exception
            ' Only the client ID is logged. The filter strings that shaped the query are not
            ' recorded.
            mclsLog.LogError(String.Format("Exception raised while {0} for ClientID {1}. Client State is {2}", sCurrentProcedure, iClientID, State), ex)
            clsPhxParam.SerializeErrorParam("Failed to load Client Ledger.  This error has been logged on the server, please Contact Support.")
        End Try

        GetClientLedger = clsPhxParam
    End Function

    ''' <summary>
    ''' Asks the procedure whether the entity's beginning balances are posted and returns the answer
    ''' as the bag's only Boolean. A failure throws, unlike the list loaders in this file.
    ''' </summary>
    Private Function HasBeginningBalancesBeenPosted() As CPhxParam
        Dim clsPhxParam As New CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sCurrentProcedure As String = String.Empty

        Try
            Using cmdExec As New SqlCommand("sACT_HasBeginningBalancesBeenPosted")
                With cmdExec
                    sCurrentProcedure = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    ' This is an output parameter, so no Value is set. The procedure fills it, and
                    ' it is read back once execution finishes.
                    .Parameters.Add("@Result", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                    sCurrentProcedure = "Executing SQL"
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdExec)
                    ' The output is read only after ExecuteNonQuery returns. If the procedure
                    ' leaves @Result as DBNull, CBool raises, and the catch reports a failure
                    ' instead of returning False.
                    clsRPCBag.AddBoolean(CBool(.Parameters("@Result").Value))
                    clsPhxParam.SerializeRPCBag(clsRPCBag)
                End With
            End Using

        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sCurrentProcedure, miEntityID, State), ex)
            Throw New Exception("Failed to Determine whether Beginning Balances have been posted.  This error has been logged on the server, please Contact Support.", ex)
        End Try

        HasBeginningBalancesBeenPosted = clsPhxParam
    End Function

    ''' <summary>
    ''' Returns the client's balance as of the given system date, read from a Money output
    ''' parameter. A failure throws.
    ''' </summary>
    Private Function GetClientBalance(ByVal iClientID As Integer, ByVal dtCurrentSystemDt As Date) As CPhxParam
        Dim clsPhxParam As New CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sCurrentProcedure As String = String.Empty

        Try
            Using cmdExec As New SqlCommand("sACT_GetClientBalance")
                With cmdExec
                    sCurrentProcedure = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ClientID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iClientID
                    .Parameters.Add("@CurrentSystemDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtCurrentSystemDt
                    .Parameters.Add("@Balance", SqlDbType.Money)
                    ' The balance is an output parameter with no input value. Its type is Money,
                    ' so it comes back as a Decimal.
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                    sCurrentProcedure = "Executing SQL"
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdExec)
                    ' The balance crosses the RPC boundary as a string. CStr formats the Decimal
                    ' using the server's current culture, so the decimal separator depends on that
                    ' culture and the receiver must parse to match. A DBNull balance makes CStr
                    ' raise, and it is reported as a failure.
                    clsRPCBag.AddString(CStr(.Parameters("@Balance").Value))
                    clsPhxParam.SerializeRPCBag(clsRPCBag)
                End With
            End Using

        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ClientID {1}. Client State is {2}", sCurrentProcedure, iClientID, State), ex)
            Throw New Exception("Failed to Get Client Balance.  This error has been logged on the server, please Contact Support.", ex)
        End Try

        GetClientBalance = clsPhxParam
    End Function

    ''' <summary>
    ''' Returns the current fiscal period row or rows for the entity as one recordset. It uses the
    ''' same error-param contract as the policy list and does not throw.
    ''' </summary>
    Private Function GetCurrentFiscalPeriodInfo() As CPhxParam
        Dim clsPhxParam As New CPhxParam
        Dim cmdExec As New SqlCommand
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim drData As IDataReader
        Dim sCurrentProcedure As String = String.Empty

        Try
            With cmdExec
                sCurrentProcedure = "Building command object"
                .CommandText = "sACT_SelCurrentFiscalPeriodInfo"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                sCurrentProcedure = "Executing SQL"
                drData = mclsAgency.DatabaseProxy.ExecuteReader(cmdExec)
                Try
                    sCurrentProcedure = "Converting to ADO classic recordset"
                    clsRPCBag.AddRecordSet(DataReaderToRecordset(drData))

                    ' The bag holds exactly one recordset. Callers read the first item, and there
                    ' is no separate success flag.
                    clsPhxParam.SerializeRPCBag(clsRPCBag)
                Finally
                    If drData IsNot Nothing Then
                        drData.Dispose()
                    End If
                End Try
            End With

        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sCurrentProcedure, miEntityID, State), ex)
            clsPhxParam.SerializeErrorParam("Failed to Retrieve Current Fiscal Period Information.  This error has been logged on the server, please Contact Support.")
        End Try

        GetCurrentFiscalPeriodInfo = clsPhxParam
    End Function
    ''' <summary>
    ''' Like GetIssuedCheckList, this returns the bag directly and throws a failure.
    ''' </summary>
    Public Function GetChartOfAccountTransactions(ByVal iActChartOfAcctID As Integer, ByVal dtStartDt As Date, ByVal dtEndDt As Date) As MelviVan.CRPCBag
        ' Returns the transactions for one chart-of-account ID between two dates as a recordset in
        ' the bag. The bag is returned directly and is not serialized into a param.
        Dim clsPhxParam As New CPhxParam
        Dim cmdExec As New SqlCommand
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim drData As IDataReader
        Dim sCurrentProcedure As String = String.Empty

        Try
            With cmdExec
                sCurrentProcedure = "Building command object"
                .CommandText = "sACT_frmCOATrn_SelCOATrx"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@ActChartOfAcctID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActChartOfAcctID
                .Parameters.Add("@StartDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtStartDt
                .Parameters.Add("@EndDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtEndDt

                sCurrentProcedure = "Executing SQL"
                drData = mclsAgency.DatabaseProxy.ExecuteReader(cmdExec)
                Try
                    sCurrentProcedure = "Converting to ADO classic recordset"
                    ' Unlike the private loaders, nothing is serialized after the conversion. The
                    ' bag with its single recordset is the return value.
                    clsRPCBag.AddRecordSet(DataReaderToRecordset(drData))
                Finally
                    If drData IsNot Nothing Then
                        drData.Dispose()
                    End If
                End Try

            End With

        Catch ex As Exception
            ' Only the account ID is identified in the log. The start and end dates are not
            ' recorded.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActChartOfAcctID {1}. Client State is {2}", sCurrentProcedure, iActChartOfAcctID, State), ex)
            Throw New Exception("Failed to Retrieve Chart Of Account Transactions.  This error has been logged on the server, please Contact Support.")
        End Try

        GetChartOfAccountTransactions = clsRPCBag
    End Function

#End Region


End Class
