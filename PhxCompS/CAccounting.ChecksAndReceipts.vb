' Sends check edits, check deletes, check voids and new receipts to the database through stored
' procedures, for the entity this CAccounting instance holds in miEntityID. Each private function
' follows the same path: it creates a SqlCommand named after a procedure, appends input parameters
' one at a time, and hands the command to mclsAgency.DatabaseProxy to run. It then puts a result
' into a CRPCBag and serializes that bag into the returned CPhxParam. The three check functions
' always reply with a constant True, while AddReceipt replies with the new id read back from an
' output parameter. On any failure, each function logs the step it had reached along with the
' client State, then rethrows a wrapped exception instead of returning.
Imports PhxLibS
Imports PhxPolEnv
Imports System.Data.SqlClient
Imports MelviVan


Partial Public Class CAccounting
    Implements IPhxHandler


#Region "Checks"

    '************************************************************************************************
    '''<summary>Edit Check</summary> 
    '''<remarks>
    '''</remarks> 
    '''<returns>CPhxParam</returns>
    '''<param name="iEmployeeID">Int32</param> 
    '''<param name="sCheckNo">String</param> 
    '''<param name="iTrnPartyID">Int32</param> 
    '''<param name="sTrnPartyType">String</param> 
    '''<param name="dtTrnDt">Date</param> 
    '''<param name="dCheckAmt">Decimal</param> 
    '''<param name="iBank_ActChartOfAcctID">Int32</param>
    '''<param name="iPymtClassRefID">Int32</param>
    '''<param name="iMVR_ActChartOfAcctID">Int32</param> 
    '''<param name="dMVRAmt">Decimal</param> 
    '''<param name="iMVR_ActBranchID">Int32</param> 
    '''<param name="iMVR_ActDivisionID">Int32</param> 
    '''<param name="iMVR_ActDepartmentID">Int32</param> 
    '''<param name="iMisc_ActChartOfAcctID">Int32</param> 
    '''<param name="dMiscAmt">Decimal</param> 
    '''<param name="iMisc_ActBranchID">Int32</param> 
    '''<param name="iMisc_ActDivisionID">Int32</param> 
    '''<param name="iMisc_ActDepartmentID">Int32</param> 
    '''<param name="sPayee">String</param> 
    '''<param name="sAltAddress">String</param> 
    '''<param name="sMemo">String</param> 
    '''<param name="sNote">String</param> 
    '''<param name="sBillMethodRef">String</param> 
    '''<param name="iDBill_ActChartOfAcctID">Int32</param> 
    '''<param name="dDBillAmt">Decimal</param> 
    '''<param name="iDBill_ActBranchID">Int32</param>
    '''<param name="iDBill_ActDivisionID">Int32</param> 
    '''<param name="iDBill_ActDepartmentID">Int32</param> 
    '''<param name="iOI_ActChartOfAcctID">Int32</param> 
    '''<param name="dOIAmt">Decimal</param> 
    '''<param name="iOI_ActBranchID">Int32</param> 
    '''<param name="iOI_ActDivisionID">Int32</param> 
    '''<param name="iOI_ActDepartmentID">Int32</param> 
    '''<param name="sGridData1">String</param> 
    '''<param name="sGridData2">String</param> 
    '''<param name="iActAPPaymentID">Int32</param> 
    '''************************************************************************************************
    Private Function EditCheck(ByVal iEmployeeID As Int32,
                               ByVal sCheckNo As String,
                               ByVal iTrnPartyID As Int32,
                               ByVal sTrnPartyType As String,
                               ByVal dtTrnDt As Date,
                               ByVal dCheckAmt As Decimal,
                               ByVal iBank_ActChartOfAcctID As Int32,
                               ByVal iPymtClassRefID As Int32,
                               ByVal iMVR_ActChartOfAcctID As Int32,
                               ByVal dMVRAmt As Decimal,
                               ByVal iMVR_ActBranchID As Int32,
                               ByVal iMVR_ActDivisionID As Int32,
                               ByVal iMVR_ActDepartmentID As Int32,
                               ByVal iMisc_ActChartOfAcctID As Int32,
                               ByVal dMiscAmt As Decimal,
                               ByVal iMisc_ActBranchID As Int32,
                               ByVal iMisc_ActDivisionID As Int32,
                               ByVal iMisc_ActDepartmentID As Int32,
                               ByVal sPayee As String,
                               ByVal sAltAddress As String,
                               ByVal sMemo As String,
                               ByVal sNote As String,
                               ByVal sBillMethodRef As String,
                               ByVal iDBill_ActChartOfAcctID As Int32,
                               ByVal dDBillAmt As Decimal,
                               ByVal iDBill_ActBranchID As Int32,
                               ByVal iDBill_ActDivisionID As Int32,
                               ByVal iDBill_ActDepartmentID As Int32,
                               ByVal iOI_ActChartOfAcctID As Int32,
                               ByVal dOIAmt As Decimal,
                               ByVal iOI_ActBranchID As Int32,
                               ByVal iOI_ActDivisionID As Int32,
                               ByVal iOI_ActDepartmentID As Int32,
                               ByVal sGridData1 As String,
                               ByVal sGridData2 As String,
                               ByVal iActAPPaymentID As Int32
                               ) As CPhxParam

        ' The result object is filled only after the procedure has run. On any exception the catch
        ' block rethrows, so the Return below is never reached with an empty clsRet.
        Dim clsRet As CPhxParam = New CPhxParam
        ' The bag collects the reply values. Here it gets a single Boolean before being serialized
        ' into clsRet.
        Dim bag As New CRPCBag
        ' Breadcrumb for the log message. It is set before each phase, so a logged error says
        ' whether it arose while the parameters were being built or while the procedure ran.
        Dim sLastMethod As String = String.Empty

        Try

            ' The Using block disposes the command on every exit, including when an exception
            ' escapes to the catch. No connection is attached here; the command is handed as a
            ' whole to the database proxy, which runs it.
            Using command = New SqlCommand("sACT_Check_Edit")

                sLastMethod = "Building command object"

                '************************************************************************************************
                '   Assign the command parameters
                '************************************************************************************************
                With command
                    ' Marks the command text as a procedure name, so the parameters below are
                    ' bound to the procedure's parameters by name. The order in which they are
                    ' added therefore does not matter to the server.
                    .CommandType = CommandType.StoredProcedure

                    ' Every parameter uses the same two-line pattern: Add appends it, then index
                    ' Count - 1 picks up that just-added parameter to set its Value. Each Value
                    ' line must stay directly after its own Add; another Add placed between them
                    ' would put the value on the wrong parameter.
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    ' The entity comes from the class field, not from the caller, so every call
                    ' here is scoped to the entity this instance was set up with.
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID

                    ' With an explicit size, SqlClient sends at most that many characters of a
                    ' longer string, so a 25-character check number would reach the procedure as
                    ' its first 20. A Nothing string is not turned into DBNull here; SqlClient
                    ' then treats the parameter as not supplied, so the procedure's default
                    ' applies, or the call fails if it has none.
                    .Parameters.Add("@CheckNo", SqlDbType.VarChar, 20)
                    .Parameters(.Parameters.Count - 1).Value = sCheckNo

                    .Parameters.Add("@TrnPartyID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iTrnPartyID

                    ' A one-character code. Char is fixed length, so only the first character of a
                    ' longer string is sent.
                    .Parameters.Add("@TrnPartyType", SqlDbType.Char, 1)
                    .Parameters(.Parameters.Count - 1).Value = sTrnPartyType

                    ' SQL DateTime cannot hold dates before 1753. An unset Date (year 1) is
                    ' therefore rejected when the command executes, not here, and is logged under
                    ' Executing SQL.
                    .Parameters.Add("@TrnDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtTrnDt

                    ' Money keeps four decimal places, so the Decimal amount is stored at that
                    ' precision.
                    .Parameters.Add("@CheckAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dCheckAmt

                    .Parameters.Add("@Bank_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iBank_ActChartOfAcctID

                    .Parameters.Add("@PymtClassRefID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iPymtClassRefID

                    ' The MVR, Misc, DBill and OI groups each carry the same five fields: account
                    ' id, amount, branch, division and department. Adding another group means five
                    ' more Add/Value pairs whose names match the procedure's parameters exactly.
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

                    ' Payee is capped at 100 characters, the alternate address at 255, the memo at
                    ' 100 and the note at 500. Longer text is cut to those lengths before it is
                    ' sent.
                    .Parameters.Add("@Payee", SqlDbType.VarChar, 100)
                    .Parameters(.Parameters.Count - 1).Value = sPayee

                    .Parameters.Add("@AltAddress", SqlDbType.VarChar, 255)
                    .Parameters(.Parameters.Count - 1).Value = sAltAddress

                    .Parameters.Add("@Memo", SqlDbType.VarChar, 100)
                    .Parameters(.Parameters.Count - 1).Value = sMemo

                    .Parameters.Add("@Note", SqlDbType.VarChar, 500)
                    .Parameters(.Parameters.Count - 1).Value = sNote

                    ' Sent as a fixed two-character value; a longer string keeps only its first
                    ' two characters.
                    .Parameters.Add("@BillMethodRef", SqlDbType.Char, 2)
                    .Parameters(.Parameters.Count - 1).Value = sBillMethodRef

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

                    ' Text is given no length limit, so the whole string is sent unchanged. Its
                    ' content is read by the procedure, not by this code.
                    .Parameters.Add("@GridData1", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData1

                    .Parameters.Add("@GridData2", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData2

                    ' Identifies the existing payment record the edit applies to. Because binding
                    ' is by name, this parameter can sit last in the list.
                    .Parameters.Add("@ActAPPaymentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActAPPaymentID

                End With

                ' From here on, any failure, including an error raised inside the procedure
                ' itself, is logged as having happened while executing.
                sLastMethod = "Executing SQL"

                ' The returned row count is ignored. Success means only that no exception was
                ' thrown.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(command)

                ' The reply is a constant True. A failed edit never yields False, because it
                ' throws instead.
                bag.AddBoolean(True)

                'serialize the bag
                clsRet.SerializeRPCBag(bag)

            End Using

        Catch ex As Exception

            ' The log line carries the step reached, the party id and the client State, and passes
            ' the original exception so the server log keeps its details.
            mclsLog.LogError(String.Format("Exception raised while {0} for TrnPartyID {1}. Client State is {2}", sLastMethod, iTrnPartyID, State), ex)

            ' The caller sees only a generic message. The original exception is kept as
            ' InnerException, so nothing is lost for whoever handles it further up.
            Throw New Exception("Failed to Edit Check.  This error has been logged on the server, please Contact Support.", ex)

        End Try

        Return clsRet

    End Function

    '************************************************************************************************
    '''<summary>Delete Check</summary> 
    '''<remarks>
    '''</remarks> 
    '''<returns>CPhxParam</returns>
    '''<param name="iActAPPaymentID">Int32</param> 
    '''<param name="iEmployeeID">Int32</param> 
    '''************************************************************************************************
    Private Function DeleteCheck(ByVal iActAPPaymentID As Int32,
                                 ByVal iEmployeeID As Int32
                                 ) As CPhxParam

        ' Same reply shape as EditCheck: a serialized bag holding one Boolean.
        Dim clsRet As CPhxParam = New CPhxParam
        Dim bag As New CRPCBag
        Dim sLastMethod As String = String.Empty

        Try

            ' Only three values are needed: the entity, the payment record to remove, and the
            ' employee making the change.
            Using command = New SqlCommand("sACT_Check_Del")

                sLastMethod = "Building command object"

                '************************************************************************************************
                '   Assign the command parameters
                '************************************************************************************************
                With command
                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    ' The payment id alone picks the check. The entity parameter above keeps the
                    ' call within this instance's entity.
                    .Parameters.Add("@ActAPPaymentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActAPPaymentID

                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID

                End With

                sLastMethod = "Executing SQL"

                ' Whether a matching record existed is not checked here. An id that matches
                ' nothing still returns True unless the procedure raises an error.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(command)

                ' As in EditCheck, True is fixed. A caller can treat any returned reply as
                ' success, since failures arrive as exceptions.
                bag.AddBoolean(True)

                'serialize the bag
                clsRet.SerializeRPCBag(bag)

            End Using

        Catch ex As Exception

            ' Logged by payment id, since that is the only record key this call has.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActAPPaymentID {1}. Client State is {2}", sLastMethod, iActAPPaymentID, State), ex)

            ' The wrapped message names the delete, so callers can tell it apart from the edit and
            ' void failures, which share the same wording otherwise.
            Throw New Exception("Failed to Delete Check.  This error has been logged on the server, please Contact Support.", ex)

        End Try

        Return clsRet

    End Function

    '************************************************************************************************
    '''<summary>Void Check</summary> 
    '''<remarks>
    '''</remarks> 
    '''<returns>CPhxParam</returns>
    '''<param name="iActAPPaymentID">Int32</param> 
    '''<param name="iEmployeeID">Int32</param> 
    '''<param name="dtVoidDt">Date</param> 
    '''************************************************************************************************
    Private Function VoidCheck(ByVal iActAPPaymentID As Int32,
                               ByVal iEmployeeID As Int32,
                               ByVal dtVoidDt As Date
                               ) As CPhxParam

        ' Same reply shape as the other check functions: one Boolean, always True when a reply
        ' comes back.
        Dim clsRet As CPhxParam = New CPhxParam
        Dim bag As New CRPCBag
        Dim sLastMethod As String = String.Empty

        Try

            ' Void takes the same keys as delete, plus a date; the payment id again selects the
            ' record.
            Using command = New SqlCommand("sACT_Check_Void")

                sLastMethod = "Building command object"

                '************************************************************************************************
                '   Assign the command parameters
                '************************************************************************************************
                With command
                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@ActAPPaymentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActAPPaymentID

                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID

                    ' The void date comes from the caller. As with the other DateTime parameters,
                    ' a date before 1753 is rejected when the command executes.
                    .Parameters.Add("@VoidDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtVoidDt

                End With

                sLastMethod = "Executing SQL"

                ' As with the other calls, the affected row count is not read, so a void that
                ' touches no row still reports success.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(command)

                bag.AddBoolean(True)

                'serialize the bag
                clsRet.SerializeRPCBag(bag)

            End Using

        Catch ex As Exception

            ' Logged by payment id, the same way as in DeleteCheck.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActAPPaymentID {1}. Client State is {2}", sLastMethod, iActAPPaymentID, State), ex)

            Throw New Exception("Failed to Void Check.  This error has been logged on the server, please Contact Support.", ex)

        End Try

        Return clsRet

    End Function

    '************************************************************************************************
    '''<summary>Add Receipt</summary> 
    '''<remarks>
    '''</remarks> 
    '''<returns>CPhxParam</returns>
    '''<param name="iEmployeeID">Int32</param> 
    '''<param name="sCheckNo">String</param> 
    '''<param name="iTrnPartyID">Int32</param> 
    '''<param name="sTrnPartyType">String</param> 
    '''<param name="dtTrnDt">Date</param> 
    '''<param name="dReceiptAmt">Decimal</param> 
    '''<param name="dUnapplyAmt">Decimal</param>
    '''<param name="iBank_ActChartOfAcctID">Int32</param>
    '''<param name="sPayer">String</param>
    '''<param name="iActPayTypeListID">Int32</param> 
    '''<param name="sAltAddress">String</param> 
    '''<param name="iMVR_ActChartOfAcctID">Int32</param> 
    '''<param name="dMVRAmt">Decimal</param> 
    '''<param name="iMVR_ActBranchID">Int32</param> 
    '''<param name="iMVR_ActDivisionID">Int32</param> 
    '''<param name="iMVR_ActDepartmentID">Int32</param> 
    '''<param name="iMisc_ActChartOfAcctID">Int32</param> 
    '''<param name="dMiscAmt">Decimal</param> 
    '''<param name="iMisc_ActBranchID">Int32</param> 
    '''<param name="iMisc_ActDivisionID">Int32</param> 
    '''<param name="iMisc_ActDepartmentID">Int32</param> 
    '''<param name="iDBill_ActChartOfAcctID">Int32</param> 
    '''<param name="dDBillAmt">Decimal</param> 
    '''<param name="iDBill_ActBranchID">Int32</param>
    '''<param name="iDBill_ActDivisionID">Int32</param> 
    '''<param name="iDBill_ActDepartmentID">Int32</param> 
    '''<param name="iOI_ActChartOfAcctID">Int32</param> 
    '''<param name="dOIAmt">Decimal</param> 
    '''<param name="iOI_ActBranchID">Int32</param> 
    '''<param name="iOI_ActDivisionID">Int32</param> 
    '''<param name="iOI_ActDepartmentID">Int32</param> 
    '''<param name="sNote">String</param> 
    '''<param name="sGridData1">String</param> 
    '''<param name="sGridData2">String</param> 
    '''************************************************************************************************
    Private Function AddReceipt(ByVal iEmployeeID As Int32,
                                ByVal sCheckNo As String,
                                ByVal iTrnPartyID As Int32,
                                ByVal sTrnPartyType As String,
                                ByVal dtTrnDt As Date,
                                ByVal dReceiptAmt As Decimal,
                                ByVal dUnapplyAmt As Decimal,
                                ByVal iBank_ActChartOfAcctID As Int32,
                                ByVal sPayer As String,
                                ByVal iActPayTypeListID As Int32,
                                ByVal sAltAddress As String,
                                ByVal iMVR_ActChartOfAcctID As Int32,
                                ByVal dMVRAmt As Decimal,
                                ByVal iMVR_ActBranchID As Int32,
                                ByVal iMVR_ActDivisionID As Int32,
                                ByVal iMVR_ActDepartmentID As Int32,
                                ByVal iMisc_ActChartOfAcctID As Int32,
                                ByVal dMiscAmt As Decimal,
                                ByVal iMisc_ActBranchID As Int32,
                                ByVal iMisc_ActDivisionID As Int32,
                                ByVal iMisc_ActDepartmentID As Int32,
                                ByVal iDBill_ActChartOfAcctID As Int32,
                                ByVal dDBillAmt As Decimal,
                                ByVal iDBill_ActBranchID As Int32,
                                ByVal iDBill_ActDivisionID As Int32,
                                ByVal iDBill_ActDepartmentID As Int32,
                                ByVal iOI_ActChartOfAcctID As Int32,
                                ByVal dOIAmt As Decimal,
                                ByVal iOI_ActBranchID As Int32,
                                ByVal iOI_ActDivisionID As Int32,
                                ByVal iOI_ActDepartmentID As Int32,
                                ByVal sNote As String,
                                ByVal sGridData1 As String,
                                ByVal sGridData2 As String
                                ) As CPhxParam

        ' Unlike the check functions, the reply here is the id of the new payment record rather
        ' than a flag.
        Dim clsRet As CPhxParam = New CPhxParam
        Dim bag As New CRPCBag
        Dim sLastMethod As String = String.Empty

        Try

            ' The receipt is inserted by one procedure call that receives the header values, the
            ' four distribution groups and both grid strings together.
            Using command = New SqlCommand("sACT_Receipt_Add")

                sLastMethod = "Building command object"

                '************************************************************************************************
                '   Assign the command parameters
                '************************************************************************************************
                With command
                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID

                    .Parameters.Add("@CheckNo", SqlDbType.VarChar, 20)
                    .Parameters(.Parameters.Count - 1).Value = sCheckNo

                    .Parameters.Add("@TrnPartyID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iTrnPartyID

                    .Parameters.Add("@TrnPartyType", SqlDbType.Char, 1)
                    .Parameters(.Parameters.Count - 1).Value = sTrnPartyType

                    .Parameters.Add("@TrnDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtTrnDt

                    ' Both the receipt total and the unapplied portion are passed. No relation
                    ' between the two amounts is checked in this code.
                    .Parameters.Add("@ReceiptAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dReceiptAmt

                    .Parameters.Add("@UnapplyAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dUnapplyAmt

                    .Parameters.Add("@Bank_ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iBank_ActChartOfAcctID

                    ' The payer name is capped at 100 characters and the alternate address at 255;
                    ' longer text is cut before sending.
                    .Parameters.Add("@Payer", SqlDbType.VarChar, 100)
                    .Parameters(.Parameters.Count - 1).Value = sPayer

                    .Parameters.Add("@ActPayTypeListID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActPayTypeListID

                    .Parameters.Add("@AltAddress", SqlDbType.VarChar, 255)
                    .Parameters(.Parameters.Count - 1).Value = sAltAddress

                    ' The MVR, Misc, DBill and OI groups repeat the five-field layout used by
                    ' EditCheck, with the same parameter names.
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

                    ' The note is capped at 255 characters here, against 500 in EditCheck. A
                    ' 300-character note is therefore sent whole on edit but cut to 255 characters
                    ' when adding.
                    .Parameters.Add("@Note", SqlDbType.VarChar, 255)
                    .Parameters(.Parameters.Count - 1).Value = sNote

                    ' Sent whole, as in EditCheck; the procedure is left to read both strings.
                    .Parameters.Add("@GridData1", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData1

                    .Parameters.Add("@GridData2", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData2

                    'output parameter
                    .Parameters.Add("@ActARPaymentID", SqlDbType.Int)
                    ' Output parameter with no input value. The procedure fills it with the new
                    ' record's id, which can be read only after execution.
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                sLastMethod = "Executing SQL"

                ' The output value is in place only once this call returns, which is why the read
                ' below must follow it.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(command)

                ' Reads the id the procedure wrote. If it comes back NULL, Value is DBNull and
                ' CInt throws; the catch then logs that under Executing SQL and rethrows it as a
                ' failed add. The converted Integer is passed to AddLong.
                bag.AddLong(CInt(command.Parameters("@ActARPaymentID").Value))

                'serialize the bag
                clsRet.SerializeRPCBag(bag)

            End Using

        Catch ex As Exception

            ' Logged by party id, because no payment id exists yet when an insert fails.
            mclsLog.LogError(String.Format("Exception raised while {0} for TrnPartyID {1}. Client State is {2}", sLastMethod, iTrnPartyID, State), ex)

            ' The original exception stays as InnerException beneath the generic message.
            Throw New Exception("Failed to Add Receipt.  This error has been logged on the server, please Contact Support.", ex)

        End Try

        Return clsRet

    End Function


#End Region

End Class
