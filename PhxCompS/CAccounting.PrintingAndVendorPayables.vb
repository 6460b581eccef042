' Serves accounting requests for vendor bills, check, deposit and receipt printing, the daily
' processing counts and farm vendor notes payable, each method running exactly one stored
' procedure with the class field miEntityID sent first as @EntityID. The five read methods pull
' every result set from a data reader, convert each one to an ADO classic recordset, and pack a
' Short table count followed by the recordset collection into a CRPCBag that is serialized into
' the returned CPhxParam. On failure the readers log and hand back an error param instead of
' throwing. The four write methods run ExecuteNonQuery and reply with True, or with the new
' ActAPOpenID in AddVendorBill's case, and on failure they log and throw a wrapping exception.
' Every method records its current phase in sStep so the log entry names where it failed.
Option Strict On
Option Explicit On

Imports System.Data.SqlClient
Imports PhxLibS
Imports MelviVan

Partial Public Class CAccounting
    Implements PhxLibS.IPhxHandler


#Region "Vendor Bill Information"

    ''' <summary>
    ''' Returns every result set of sACT_frmVenBill_SelVenBillInfo for one open payable item, whose
    ''' ID is the value AddVendorBill hands back. The reply bag holds a Short table count and then
    ''' the recordset collection, in the order the procedure emits them. Errors do not propagate
    ''' from here; they come back inside the returned CPhxParam.
    ''' </summary>
    Private Function GetVendorBillInformation(ByVal iActAPOpenID As Integer) As PhxLibS.CPhxParam
        Dim pphxerParam As New PhxLibS.CPhxParam
        Dim prpcb As CRPCBag
        Dim pcolRS As Collection
        Dim iTableCount As Integer
        Dim rsTemp As ADODB.Recordset
        Dim dr As IDataReader
        ' This method sets only the command's text, type and parameters, with no connection or
        ' timeout, before passing it to mclsAgency.DatabaseProxy.
        Dim cmd As New SqlCommand
        Dim sStep As String

        prpcb = New CRPCBag
        ' sStep is updated before each phase so the Catch block can report how far the method got.
        sStep = String.Empty
        pcolRS = New Collection
        iTableCount = 0

        Try

            With cmd
                sStep = "Building command object"
                .CommandText = "sACT_frmVenBill_SelVenBillInfo"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                ' Parameters(.Parameters.Count - 1) addresses the parameter that was just added,
                ' so each Add must come directly before its Value assignment; reordering the pairs
                ' would put values on the wrong parameter.
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@ActAPOpenID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActAPOpenID
            End With

            sStep = "Executing SQL"
            ' Any exception from building or executing the command lands in the Catch below with
            ' sStep naming the phase.
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)

            ' Using disposes the reader after all result sets are read, and also when conversion
            ' throws, because the exception leaves through End Using before it reaches Catch.
            Using dr

                sStep = "Converting to ADO classic recordset"

                ' The loop is post-tested: it converts the current result set before calling
                ' NextResult, so the first result set is taken without a NextResult call and the
                ' count is at least 1 whenever the reader comes back. Example: a procedure with
                ' three SELECTs yields three recordsets and iTableCount 3, stored in procedure
                ' order.
                Do
                    rsTemp = CADOConverter.DataReaderToRecordset(dr)
                    ' Collection.Add with no key, before or after appends at the end, and VB
                    ' collections are 1-based, so item 1 is the first result set.
                    pcolRS.Add(rsTemp, Nothing, Nothing, Nothing)
                    iTableCount = iTableCount + 1

                Loop While dr.NextResult()

                ' The count goes in before the recordsets so the receiver knows how many follow.
                ' CType to Short is checked: a count above 32767 would raise OverflowException,
                ' which the Catch turns into the error param.
                prpcb.AddInteger(CType(iTableCount, Short))
                prpcb.AddRsCollection(pcolRS)
                ' sStep still reads the conversion step here, so a failure while filling or
                ' serializing the bag is logged under that name.
                pphxerParam.SerializeRPCBag(prpcb)

            End Using


        Catch ex As Exception
            ' The log receives the failing step, the key value and State; the caller receives only
            ' the generic text below.
            mclsLog.LogError( _
                String.Format( _
                    "Exception raised while {0} for ActAPOpenID {1}. Client State is {2}", _
                    sStep, iActAPOpenID, State), _
                ex)
            ' Unlike the note payable and bill write methods, which rethrow, readers report
            ' failure inside the returned CPhxParam, so callers must inspect it for an error
            ' rather than catch one.
            pphxerParam.SerializeErrorParam("Failed to retrieve Vendor Bill Information.  This error has been logged on the server, please Contact Support.")
        End Try

        Return pphxerParam

    End Function

#End Region
#Region "Check Printing Information"

    ''' <summary>
    ''' Same reader-to-recordset flow as GetVendorBillInformation, run against sRPT_Check for one AP
    ''' payment. The three iUserPref values pass straight through as integers; this method neither
    ''' inspects nor validates them.
    ''' </summary>
    Private Function GetCheckPrintingInformation( _
                                            ByVal iActAPPaymentID As Integer, _
                                            ByVal iUserPref1 As Integer, _
                                            ByVal iUserPref2 As Integer, _
                                            ByVal iUserPref3 As Integer) As PhxLibS.CPhxParam

        Dim pphxerParam As New PhxLibS.CPhxParam
        Dim prpcb As CRPCBag
        Dim pcolRS As Collection
        Dim iTableCount As Integer
        Dim rsTemp As ADODB.Recordset
        Dim dr As IDataReader
        Dim cmd As New SqlCommand
        Dim sStep As String

        prpcb = New CRPCBag
        sStep = String.Empty
        pcolRS = New Collection
        iTableCount = 0

        Try

            With cmd
                sStep = "Building command object"
                .CommandText = "sRPT_Check"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@ActAPPaymentID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActAPPaymentID
                ' For a stored procedure call SqlClient binds parameters by name, so each name
                ' must match the procedure's declaration exactly; the order here simply follows
                ' the method signature.
                .Parameters.Add("@UserPref1", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iUserPref1
                .Parameters.Add("@UserPref2", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iUserPref2
                .Parameters.Add("@UserPref3", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iUserPref3
            End With

            sStep = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)

            Using dr

                sStep = "Converting to ADO classic recordset"

                ' Recordset positions in the collection follow the result-set order of sRPT_Check,
                ' so adding or reordering SELECTs in the procedure shifts every later index the
                ' receiver sees.
                Do
                    rsTemp = CADOConverter.DataReaderToRecordset(dr)
                    pcolRS.Add(rsTemp, Nothing, Nothing, Nothing)
                    iTableCount = iTableCount + 1

                Loop While dr.NextResult()

                prpcb.AddInteger(CType(iTableCount, Short))
                prpcb.AddRsCollection(pcolRS)
                pphxerParam.SerializeRPCBag(prpcb)

            End Using


        Catch ex As Exception
            ' The payment ID is logged because it is the only key identifying this print request.
            mclsLog.LogError( _
                String.Format( _
                    "Exception raised while {0} for ActAPPaymentID {1}. Client State is {2}", _
                    sStep, iActAPPaymentID, State), _
                ex)
            ' A failed check lookup still returns normally, carrying this message as its error
            ' param.
            pphxerParam.SerializeErrorParam("Failed to retrieve Check Information for Printing.  This error has been logged on the server, please Contact Support.")
        End Try

        Return pphxerParam

    End Function

#End Region
#Region "Deposit Printing Information"

    ''' <summary>
    ''' Returns the sRPT_BankDeposit results for one bank transaction, packaged like the other
    ''' readers as a Short count followed by the recordsets, with the same log-and-return-error
    ''' handling.
    ''' </summary>
    Private Function GetDepositPrintingInformation( _
                                            ByVal iActBankTransactionID As Integer) As PhxLibS.CPhxParam

        Dim pphxerParam As New PhxLibS.CPhxParam
        Dim prpcb As CRPCBag
        Dim pcolRS As Collection
        Dim iTableCount As Integer
        Dim rsTemp As ADODB.Recordset
        Dim dr As IDataReader
        Dim cmd As New SqlCommand
        Dim sStep As String

        prpcb = New CRPCBag
        sStep = String.Empty
        pcolRS = New Collection
        iTableCount = 0

        Try

            With cmd
                sStep = "Building command object"
                .CommandText = "sRPT_BankDeposit"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@ActBankTransactionID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActBankTransactionID
            End With

            sStep = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)

            ' The reader is closed when this block ends, whether conversion finishes or throws.
            Using dr

                sStep = "Converting to ADO classic recordset"

                Do
                    rsTemp = CADOConverter.DataReaderToRecordset(dr)
                    pcolRS.Add(rsTemp, Nothing, Nothing, Nothing)
                    iTableCount = iTableCount + 1

                Loop While dr.NextResult()

                ' With a single result set the bag holds 1 and then a one-item collection.
                prpcb.AddInteger(CType(iTableCount, Short))
                prpcb.AddRsCollection(pcolRS)
                pphxerParam.SerializeRPCBag(prpcb)

            End Using


        Catch ex As Exception
            mclsLog.LogError( _
                String.Format( _
                    "Exception raised while {0} for ActBankTransactionID {1}. Client State is {2}", _
                    sStep, iActBankTransactionID, State), _
                ex)
            ' The deposit ID appears only in the server log; the client sees this fixed text.
            pphxerParam.SerializeErrorParam("Failed to retrieve Deposit Information for Printing.  This error has been logged on the server, please Contact Support.")
        End Try

        Return pphxerParam

    End Function

#End Region
#Region "Receipt Printing Information"

    ''' <summary>
    ''' Returns the sRPT_Receipt results for one AR payment, using the same count-plus-recordsets
    ''' reply and the same log-and-return-error handling as the other readers.
    ''' </summary>
    Private Function GetReceiptPrintingInformation( _
                                            ByVal iActARPaymentID As Integer) As PhxLibS.CPhxParam

        Dim pphxerParam As New PhxLibS.CPhxParam
        Dim prpcb As CRPCBag
        Dim pcolRS As Collection
        Dim iTableCount As Integer
        Dim rsTemp As ADODB.Recordset
        Dim dr As IDataReader
        Dim cmd As New SqlCommand
        Dim sStep As String

        prpcb = New CRPCBag
        sStep = String.Empty
        pcolRS = New Collection
        iTableCount = 0

        Try

            With cmd
                sStep = "Building command object"
                .CommandText = "sRPT_Receipt"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@ActARPaymentID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActARPaymentID
            End With

            sStep = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)

            Using dr

                sStep = "Converting to ADO classic recordset"

                ' Each pass copies one result set into a recordset before moving on, so all data
                ' is held in pcolRS once the reader is exhausted.
                Do
                    rsTemp = CADOConverter.DataReaderToRecordset(dr)
                    pcolRS.Add(rsTemp, Nothing, Nothing, Nothing)
                    iTableCount = iTableCount + 1

                Loop While dr.NextResult()

                prpcb.AddInteger(CType(iTableCount, Short))
                prpcb.AddRsCollection(pcolRS)
                pphxerParam.SerializeRPCBag(prpcb)

            End Using


        Catch ex As Exception
            mclsLog.LogError( _
                String.Format( _
                    "Exception raised while {0} for ActARPaymentID {1}. Client State is {2}", _
                    sStep, iActARPaymentID, State), _
                ex)
            ' As with the other readers, this message travels back in the param instead of as an
            ' exception.
            pphxerParam.SerializeErrorParam("Failed to retrieve Receipt Information for Printing.  This error has been logged on the server, please Contact Support.")
        End Try

        Return pphxerParam

    End Function

#End Region
#Region "Daily Processing Screen  Methods"

    ''' <summary>
    ''' Fetches the daily processing counts for the date the caller supplies, not the server clock,
    ''' so the counts follow whatever system date the client is working under.
    ''' </summary>
    Private Function GetDailyProcessingCounts(ByVal dtCurrentSystemDt As Date) As PhxLibS.CPhxParam

        Dim pphxerParam As New PhxLibS.CPhxParam
        Dim prpcb As CRPCBag
        Dim pcolRS As Collection
        Dim iTableCount As Integer
        Dim rsTemp As ADODB.Recordset
        Dim dr As IDataReader
        Dim cmd As New SqlCommand
        Dim sStep As String

        prpcb = New CRPCBag
        sStep = String.Empty
        pcolRS = New Collection
        iTableCount = 0

        Try

            With cmd
                sStep = "Building command object"
                .CommandText = "sACT_frmMain_SelDailyProcessingCounts"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                ' SqlDbType.DateTime accepts only dates from 1753 onward; an unassigned Date
                ' (Date.MinValue) would fail when the command executes, and that failure would
                ' come back as the error param.
                .Parameters.Add("@CurrentSystemDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtCurrentSystemDt
            End With

            sStep = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)

            Using dr

                sStep = "Converting to ADO classic recordset"

                Do
                    rsTemp = CADOConverter.DataReaderToRecordset(dr)
                    pcolRS.Add(rsTemp, Nothing, Nothing, Nothing)
                    iTableCount = iTableCount + 1

                Loop While dr.NextResult()

                prpcb.AddInteger(CType(iTableCount, Short))
                prpcb.AddRsCollection(pcolRS)
                pphxerParam.SerializeRPCBag(prpcb)

            End Using


        Catch ex As Exception
            ' The date itself goes into the log because this request carries no record ID to
            ' identify it.
            mclsLog.LogError( _
                String.Format( _
                    "Exception raised while {0} for CurrentSystemDt {1}. Client State is {2}", _
                    sStep, dtCurrentSystemDt, State), _
                ex)
            pphxerParam.SerializeErrorParam("Failed to retrieve Daily Processing Screen Information.  This error has been logged on the server, please Contact Support.")
        End Try

        Return pphxerParam

    End Function

#End Region
#Region "Farm Vendor Notes Payable Methods"


    ''' <summary>
    ''' Ends one note payable by running sACT_NotePayable_End with the acting employee and the
    ''' caller's system date. The reply bag holds True only on success; a failure never yields False
    ''' but a thrown exception that wraps the original.
    ''' </summary>
    Private Function EndVendorNotePayable( _
                            ByVal iActNotePayableID As Integer, _
                            ByVal iEmployeeID As Integer, _
                            ByVal dtCurrentSystemDt As Date) As PhxLibS.CPhxParam


        Dim pphxerParam As New PhxLibS.CPhxParam
        Dim prpcb As CRPCBag
        Dim sStep As String

        prpcb = New CRPCBag
        sStep = String.Empty

        Try
            ' The command is built in a Using block with its text passed to the constructor, so it
            ' is disposed after the call; CommandType must still be set to StoredProcedure below.
            Using cmd As New System.Data.SqlClient.SqlCommand("sACT_NotePayable_End")

                With cmd
                    sStep = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ActNotePayableID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActNotePayableID
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID
                    .Parameters.Add("@CurrentSystemDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtCurrentSystemDt

                End With

                sStep = "Executing SQL"
                ' The row count from ExecuteNonQuery is discarded; success is judged only by the
                ' absence of an exception.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
                prpcb.AddBoolean(True)
                pphxerParam.SerializeRPCBag(prpcb)

            End Using

        Catch ex As Exception
            ' Logging before throwing records the failure on the server even if the caller
            ' swallows the exception.
            mclsLog.LogError( _
                String.Format( _
                    "Exception raised while {0} for ActNotePayableID {1}. Client State is {2}", _
                    sStep, iActNotePayableID, State), _
                ex)
            ' The original exception travels as InnerException while the message stays generic.
            Throw New Exception("Failed to End Vendor Note Payable.  This error has been logged on the server, please Contact Support.", ex)
        End Try

        ' Reached only on success, since the Catch always throws.
        Return pphxerParam

    End Function


    ''' <summary>
    ''' Creates a note payable through sACT_NotePayable_Add from sixteen caller values plus
    ''' miEntityID. No new ID comes back; the reply is True on success, and a failure is logged with
    ''' the vendor ID, because no note ID exists yet, and then rethrown.
    ''' </summary>
    Private Function AddVendorNotePayable( _
                        ByVal iVendorID As Integer, _
                        ByVal iNonCurrentAssetAcctID As Integer, _
                        ByVal iLongTermLiabilityAcctID As Integer, _
                        ByVal sDescription As String, _
                        ByVal dNoteAmt As Decimal, _
                        ByVal dPaymentAmt As Decimal, _
                        ByVal sNoteNo As String, _
                        ByVal iPayPlanID As Integer, _
                        ByVal dtNextDueDt As Date, _
                        ByVal sRemarks As String, _
                        ByVal bAutoPayInd As Boolean, _
                        ByVal dtCurrentSystemDt As Date, _
                        ByVal iBankAcctID As Integer, _
                        ByVal iPymtClassID As Integer, _
                        ByVal sChkMemo As String, _
                        ByVal iEmployeeID As Integer) As PhxLibS.CPhxParam


        Dim pphxerParam As New PhxLibS.CPhxParam
        Dim prpcb As CRPCBag
        Dim sStep As String

        prpcb = New CRPCBag
        sStep = String.Empty

        Try
            Using cmd As New System.Data.SqlClient.SqlCommand("sACT_NotePayable_Add")

                With cmd
                    sStep = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    ' FARM Parameters.
                    .Parameters.Add("@VendorID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iVendorID
                    .Parameters.Add("@NCAssetAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iNonCurrentAssetAcctID
                    .Parameters.Add("@LTLiabilityAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iLongTermLiabilityAcctID
                    ' With an explicit size, SqlClient sends at most 30 characters, so a longer
                    ' description is cut; a 40-character text arrives as its first 30.
                    .Parameters.Add("@Description", SqlDbType.VarChar, 30)
                    .Parameters(.Parameters.Count - 1).Value = sDescription
                    .Parameters.Add("@NoteAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dNoteAmt
                    .Parameters.Add("@PaymentAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dPaymentAmt
                    .Parameters.Add("@NoteNo", SqlDbType.VarChar, 20)
                    ' Strings are assigned as given; a Nothing string is not converted to
                    ' DBNull.Value here. The note number is capped at 20 characters the same way
                    ' the description is.
                    .Parameters(.Parameters.Count - 1).Value = sNoteNo
                    .Parameters.Add("@PayPlanID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iPayPlanID
                    .Parameters.Add("@NextDueDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtNextDueDt
                    ' Remarks are limited to 255 characters when sent.
                    .Parameters.Add("@Remarks", SqlDbType.VarChar, 255)
                    .Parameters(.Parameters.Count - 1).Value = sRemarks
                    .Parameters.Add("@AutoPayInd", SqlDbType.Bit)
                    ' IIf turns the Boolean into 1 or 0 for the Bit parameter, so True sends 1 and
                    ' False sends 0. IIf evaluates both branches and returns Object, which Value
                    ' accepts under Option Strict.
                    .Parameters(.Parameters.Count - 1).Value = _
                            IIf(bAutoPayInd = True, 1, 0)
                    .Parameters.Add("@CurrentSystemDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtCurrentSystemDt
                    .Parameters.Add("@BankAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iBankAcctID
                    .Parameters.Add("@PymtClassID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iPymtClassID
                    ' The check memo is capped at 100 characters; the bank account, payment class
                    ' and memo are sent in the same call as the note itself.
                    .Parameters.Add("@ChkMemo", SqlDbType.VarChar, 100)
                    .Parameters(.Parameters.Count - 1).Value = sChkMemo
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID
                End With

                sStep = "Executing SQL"
                ' Only an exception signals failure; the affected row count is not checked.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
                prpcb.AddBoolean(True)
                pphxerParam.SerializeRPCBag(prpcb)

            End Using

        Catch ex As Exception
            mclsLog.LogError( _
                String.Format( _
                    "Exception raised while {0} for VendorID {1}. Client State is {2}", _
                    sStep, iVendorID, State), _
                ex)
            ' Wraps the original exception so the caller gets a fixed message with the detail kept
            ' as InnerException.
            Throw New Exception("Failed to Add Vendor Note Payable.  This error has been logged on the server, please Contact Support.", ex)
        End Try

        Return pphxerParam

    End Function


    Private Function EditVendorNotePayable( _
                        ByVal iActNotePayableID As Integer, _
                        ByVal iVendorID As Integer, _
                        ByVal iNonCurrentAssetAcctID As Integer, _
                        ByVal iLongTermLiabilityAcctID As Integer, _
                        ByVal sDescription As String, _
                        ByVal dNoteAmt As Decimal, _
                        ByVal dPaymentAmt As Decimal, _
                        ByVal sNoteNo As String, _
                        ByVal iPayPlanID As Integer, _
                        ByVal dtNextDueDt As Date, _
                        ByVal sRemarks As String, _
                        ByVal bAutoPayInd As Boolean, _
                        ByVal dtCurrentSystemDt As Date, _
                        ByVal iBankAcctID As Integer, _
                        ByVal iPymtClassID As Integer, _
                        ByVal sChkMemo As String, _
                        ByVal iEmployeeID As Integer) As PhxLibS.CPhxParam


        Dim pphxerParam As New PhxLibS.CPhxParam
        Dim prpcb As CRPCBag
        Dim sStep As String

        prpcb = New CRPCBag
        sStep = String.Empty

        Try
            Using cmd As New System.Data.SqlClient.SqlCommand("sACT_NotePayable_Edit")

                With cmd
                    sStep = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    ' The note ID selects the row to change, and every other field is sent on each
                    ' edit, not only the ones the user altered.
                    .Parameters.Add("@ActNotePayableID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActNotePayableID
                    .Parameters.Add("@VendorID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iVendorID
                    ' FARM Parameters.
                    .Parameters.Add("@NCAssetAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iNonCurrentAssetAcctID
                    .Parameters.Add("@LTLiabilityAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iLongTermLiabilityAcctID
                    .Parameters.Add("@Description", SqlDbType.VarChar, 30)
                    .Parameters(.Parameters.Count - 1).Value = sDescription
                    .Parameters.Add("@NoteAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dNoteAmt
                    .Parameters.Add("@PaymentAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dPaymentAmt
                    .Parameters.Add("@NoteNo", SqlDbType.VarChar, 20)
                    .Parameters(.Parameters.Count - 1).Value = sNoteNo
                    .Parameters.Add("@PayPlanID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iPayPlanID
                    .Parameters.Add("@NextDueDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtNextDueDt
                    .Parameters.Add("@Remarks", SqlDbType.VarChar, 255)
                    .Parameters(.Parameters.Count - 1).Value = sRemarks
                    .Parameters.Add("@AutoPayInd", SqlDbType.Bit)
                    ' Same Boolean-to-Bit conversion as in AddVendorNotePayable: True sends 1,
                    ' False sends 0.
                    .Parameters(.Parameters.Count - 1).Value = _
                            IIf(bAutoPayInd = True, 1, 0)
                    .Parameters.Add("@CurrentSystemDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtCurrentSystemDt
                    .Parameters.Add("@BankAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iBankAcctID
                    .Parameters.Add("@PymtClassID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iPymtClassID
                    .Parameters.Add("@ChkMemo", SqlDbType.VarChar, 100)
                    .Parameters(.Parameters.Count - 1).Value = sChkMemo
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID
                End With

                sStep = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
                prpcb.AddBoolean(True)
                pphxerParam.SerializeRPCBag(prpcb)

            End Using

        Catch ex As Exception
            ' Failures are logged by the note ID, unlike the add path, which has only the vendor
            ' ID to report.
            mclsLog.LogError( _
                String.Format( _
                    "Exception raised while {0} for ActNotePayableID {1}. Client State is {2}", _
                    sStep, iActNotePayableID, State), _
                ex)
            ' As with the other write methods, the caller must catch this; no error param is
            ' returned.
            Throw New Exception("Failed to Edit Vendor Note Payable.  This error has been logged on the server, please Contact Support.", ex)
        End Try

        Return pphxerParam

    End Function

#End Region
#Region "Vendor Bill"


    ''' <summary>
    ''' Creates a vendor bill through sACT_Bill_Add and replies with the new bill's ActAPOpenID, the
    ''' same key GetVendorBillInformation takes, so a caller can save a bill and then reload it. The
    ''' bill lines arrive as one string, sGridData, which this method passes through without parsing
    ''' or checking it.
    ''' </summary>
    Private Function AddVendorBill( _
                        ByVal dtTrnDt As Date, _
                        ByVal dtDueDt As Date, _
                        ByVal iVendorID As Integer, _
                        ByVal sInvNo As String, _
                        ByVal sDescription As String, _
                        ByVal sNote As String, _
                        ByVal iActPymtTermListID As Integer, _
                        ByVal dBillAmt As Decimal, _
                        ByVal iEmployeeID As Integer, _
                        ByVal sGridData As String) As PhxLibS.CPhxParam


        Dim pphxerParam As New PhxLibS.CPhxParam
        Dim prpcb As CRPCBag
        Dim sStep As String

        prpcb = New CRPCBag
        sStep = String.Empty

        Try
            Using cmd As New System.Data.SqlClient.SqlCommand("sACT_Bill_Add")

                With cmd
                    sStep = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@TrnDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtTrnDt
                    .Parameters.Add("@DueDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtDueDt
                    .Parameters.Add("@VendorID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iVendorID
                    ' Invoice number, description and note are capped at 50, 255 and 500
                    ' characters when sent.
                    .Parameters.Add("@InvNo", SqlDbType.VarChar, 50)
                    .Parameters(.Parameters.Count - 1).Value = sInvNo
                    .Parameters.Add("@Description", SqlDbType.VarChar, 255)
                    .Parameters(.Parameters.Count - 1).Value = sDescription
                    .Parameters.Add("@Note", SqlDbType.VarChar, 500)
                    .Parameters(.Parameters.Count - 1).Value = sNote
                    .Parameters.Add("@ActPymtTermListID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActPymtTermListID
                    .Parameters.Add("@BillAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dBillAmt
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID
                    ' No size is given for the Text parameter, so the whole grid string is sent
                    ' whatever its length.
                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData
                    ' This output parameter gets no value; it must be added before execution so
                    ' the procedure can fill it, and it is read back from the same command
                    ' afterwards.
                    .Parameters.Add("@ActAPOpenID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
                End With

                sStep = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)
                ' Read after ExecuteNonQuery returns. If the procedure leaves it NULL, Value is
                ' DBNull and CInt throws InvalidCastException, which is logged under the Executing
                ' SQL step and rethrown wrapped. The Integer is placed in the bag through AddLong.
                prpcb.AddLong(CInt(cmd.Parameters("@ActAPOpenID").Value))
                pphxerParam.SerializeRPCBag(prpcb)

            End Using

        Catch ex As Exception
            ' The vendor ID is logged because the bill's own ID is not known until the procedure
            ' succeeds.
            mclsLog.LogError( _
                String.Format( _
                    "Exception raised while {0} for VendorID {1}. Client State is {2}", _
                    sStep, iVendorID, State), _
                ex)
            Throw New Exception("Failed to Add Vendor Bill.  This error has been logged on the server, please Contact Support.", ex)
        End Try

        ' Returned only when the insert and the ID read both succeeded.
        Return pphxerParam

    End Function
#End Region

End Class
