' Fetches accounting data for screens by running one stored procedure per function, scoped to the
' current entity through miEntityID, and handing the rows back to the caller. Each function builds
' a SqlCommand with @EntityID first and then its own parameters, and runs it through
' mclsAgency.DatabaseProxy. The reader is converted into a classic ADO recordset with
' CADOConverter, placed in a CRPCBag, and the bag is serialized into a CPhxParam. A local status
' string records the current step, so that on failure the entry written through mclsLog names
' where the work stopped, along with the key ID and State. Most functions turn a failure into an
' error message inside the returned CPhxParam, while GetProducerReconciliationData and
' OkToEditOrDeleteClientJournalEntry throw a new exception instead.
Imports PhxLibS
Imports MelviVan
Imports System.Data.SqlClient

Partial Public Class CAccounting
    Implements PhxLibS.IPhxHandler


#Region "Public Functions"

    ''' <summary>
    ''' Get Employee Check Templates
    ''' </summary>
    ''' <param name="iChkEmployeeID">Employee ID</param>
    ''' <returns>CPhxParam</returns>
    Private Function GetEmployeeCheckTemplates(iChkEmployeeID As Integer) As CPhxParam
#Region "Procedure Setup"
        'Local Declarations
        Dim clsParam As CPhxParam = New CPhxParam
        ' The command gets no connection here; only its text, type and parameters are set before
        ' it is passed to DatabaseProxy to run.
        Dim cmdLocal As SqlCommand = New SqlCommand
        ' The bag is the payload sent back to the client; in this function it carries exactly one
        ' recordset.
        Dim clsRPCBag = New CRPCBag
        ' Updated before each step, so its last value is the step the error log reports as the
        ' point of failure.
        Dim sStatus As String = String.Empty

#End Region

        ' The whole sequence of build, execute, convert and serialize is inside one Try, so an
        ' exception at any of these steps is handled by the same Catch.
        Try

            sStatus = "Building command object"
            With cmdLocal
                .CommandText = "sACT_frmCheck_SelEmpChkTemplates"
                .CommandType = CommandType.StoredProcedure
                'Add the sql parameters here
                .Parameters.Add("@EntityID", SqlDbType.Int)
                ' Item(Count - 1) is the parameter just added. After @EntityID, Count is 1, so
                ' index 0 receives miEntityID. After @ChkEmployeeID, Count is 2, so index 1
                ' receives the employee ID. Each Add must therefore be followed by its own
                ' assignment before the next Add.
                .Parameters.Item(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@ChkEmployeeID", SqlDbType.Int)
                .Parameters.Item(.Parameters.Count - 1).Value = iChkEmployeeID

            End With

            sStatus = "Executing SQL"

            ' The Using disposes the reader when the block ends, including when conversion or
            ' serialization throws, and this happens before control reaches the Catch.
            Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdLocal)
                ' Set only after ExecuteReader returns. A failure inside the call itself is logged
                ' as "Executing SQL", while a failure in conversion or serialization is logged as
                ' this step.
                sStatus = "Converting to ADO classic recordset"
                ' The conversion runs while the reader is still open inside the Using, and its
                ' result becomes the single recordset in the bag.
                clsRPCBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))

                ' On success the serialized bag is the result. On failure the Catch writes an
                ' error message into this same param, so callers get a CPhxParam either way and
                ' must check which it holds.
                clsParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch e As Exception
            ' Produces, for example, "Exception raised while Executing SQL for ChkEmployeeID 42.
            ' Client State is ..." with the exception attached for its details.
            mclsLog.LogError(String.Format("Exception raised while {0} for ChkEmployeeID {1}. Client State is {2}", sStatus, iChkEmployeeID, State), e)
            ' The exception is not rethrown. The client sees only this generic text, and the cause
            ' is kept in the server log.
            clsParam.SerializeErrorParam("Failed to Retrieve the Employee Check Templates.  This error has been logged on the server, please Contact Support.")
        End Try
        ' Returned whether it carries the recordset or the error message.
        Return clsParam


    End Function

    ''' <summary>
    ''' Get Invoice Policy List
    ''' </summary>
    ''' <param name="iClientID">Client ID</param>
    ''' <returns>CPhxParam</returns>
    Private Function GetInvoicePolicyList(iClientID As Integer) As CPhxParam
#Region "Procedure Setup"
        'Local Declarations
        Dim clsParam As CPhxParam = New CPhxParam
        ' Built the same way as in GetEmployeeCheckTemplates: a bare command that is filled in
        ' below and run through the proxy.
        Dim cmdLocal As SqlCommand = New SqlCommand
        Dim clsRPCBag = New CRPCBag
        Dim sStatus As String = String.Empty

#End Region

        Try

            sStatus = "Building command object"
            With cmdLocal
                .CommandText = "sACT_frmCLInv_LoadPolicyList"
                .CommandType = CommandType.StoredProcedure
                'Add the sql parameters here
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters.Item(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@ClientID", SqlDbType.Int)
                ' @ClientID is added second, so Count - 1 is index 1. miEntityID sits at index 0,
                ' as @EntityID comes first in every command in this class.
                .Parameters.Item(.Parameters.Count - 1).Value = iClientID

            End With

            sStatus = "Executing SQL"

            ' The reader lives only inside this block; the recordset must be built before End
            ' Using closes it.
            Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdLocal)
                sStatus = "Converting to ADO classic recordset"
                clsRPCBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))

                ' Serialized inside the Using, right after the conversion, so the param holds the
                ' bag only when both steps succeed.
                clsParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch e As Exception
            ' The client ID is the only argument recorded in the message, next to the step and
            ' State.
            mclsLog.LogError(String.Format("Exception raised while {0} for ClientID {1}. Client State is {2}", sStatus, iClientID, State), e)
            ' Failure is reported through the returned param, not by throwing.
            clsParam.SerializeErrorParam("Failed to Retrieve the Invoice Policy List.  This error has been logged on the server, please Contact Support.")
        End Try
        Return clsParam


    End Function


    ''' <summary>
    ''' Get Vendor Repeating Bill
    ''' </summary>
    ''' <param name="iActRepeatingBillID">Act Repeating Bill ID</param>
    ''' <returns>CPhxParam</returns>
    Private Function GetVendorRepeatingBill(iActRepeatingBillID As Integer) As CPhxParam
#Region "Procedure Setup"
        'Local Declarations
        Dim clsParam As CPhxParam = New CPhxParam
        Dim cmdLocal As SqlCommand = New SqlCommand
        Dim clsRPCBag = New CRPCBag
        Dim sStatus As String = String.Empty

#End Region

        Try

            sStatus = "Building command object"
            With cmdLocal
                ' Runs sACT_frmVenRepeatBill_SelVenRepeatBill with the entity and the repeating
                ' bill ID as its only inputs.
                .CommandText = "sACT_frmVenRepeatBill_SelVenRepeatBill"
                .CommandType = CommandType.StoredProcedure
                'Add the sql parameters here
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters.Item(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@ActRepeatingBillID", SqlDbType.Int)
                ' The bill ID is the second parameter and so lands at index 1, directly after
                ' @EntityID.
                .Parameters.Item(.Parameters.Count - 1).Value = iActRepeatingBillID

            End With

            sStatus = "Executing SQL"

            Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdLocal)
                sStatus = "Converting to ADO classic recordset"
                ' One recordset built from the whole reader goes into the bag.
                clsRPCBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))

                clsParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch e As Exception
            ' Logs the repeating bill ID as the key, so a failed lookup can be matched to the
            ' record requested.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActRepeatingBillID {1}. Client State is {2}", sStatus, iActRepeatingBillID, State), e)
            ' The error text goes into the same param the success path would have filled.
            clsParam.SerializeErrorParam("Failed to Retrieve the Vendor Repeating Bill.  This error has been logged on the server, please Contact Support.")
        End Try
        Return clsParam


    End Function

    ''' <summary>
    ''' Get Producer Reconciliation Data
    ''' </summary>
    ''' <param name="iProducerID">Producer ID</param>
    ''' <param name="bDisplayPostedInd">Display Posted</param>
    ''' <param name="bDisplayAllOpenInd">Display All Open</param>
    ''' <param name="iRecProdDB">Rec Prod DB</param>
    ''' <param name="iRecProdAB">Rec Prod AB</param>
    ''' <param name="dtStartDt">Starting Date</param>
    ''' <param name="dtEndDt">Ending Date</param>
    ''' <returns>CRPCBag</returns>
    Public Function GetProducerReconciliationData(ByVal iProducerID As Integer,
                                                  ByVal bDisplayPostedInd As Boolean,
                                                  ByVal bDisplayAllOpenInd As Boolean,
                                                  ByVal iRecProdDB As Integer,
                                                  ByVal iRecProdAB As Integer,
                                                  ByVal dtStartDt As Date,
                                                  ByVal dtEndDt As Date) As CRPCBag
#Region "Procedure Setup"
        'Local Declarations
        Dim clsParam As CPhxParam = New CPhxParam
        Dim cmdLocal As SqlCommand = New SqlCommand
        ' This function is Public and returns the bag itself rather than a serialized CPhxParam,
        ' so the caller receives the recordset directly.
        Dim clsRPCBag = New CRPCBag
        Dim sStatus As String = String.Empty

#End Region

        Try

            sStatus = "Building command object"
            With cmdLocal
                ' Takes eight parameters, the most of any command here; their order follows the
                ' Add calls, and each value is set right after its Add.
                .CommandText = "sACT_frmRecon_SelProdReconciliation"
                .CommandType = CommandType.StoredProcedure
                'Add the sql parameters here
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters.Item(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@ProducerID", SqlDbType.Int)
                .Parameters.Item(.Parameters.Count - 1).Value = iProducerID
                .Parameters.Add("@DisplayPostedInd", SqlDbType.Bit)
                ' IIf returns an Object: 1 when the flag is True and 0 when it is False. For
                ' example, bDisplayPostedInd = True sends 1 for this Bit parameter.
                .Parameters.Item(.Parameters.Count - 1).Value = IIf(bDisplayPostedInd, 1, 0)
                .Parameters.Add("@DisplayAllOpenInd", SqlDbType.Int)
                ' The same True-to-1, False-to-0 mapping is applied to the all-open flag, which is
                ' declared as an Int parameter.
                .Parameters.Item(.Parameters.Count - 1).Value = IIf(bDisplayAllOpenInd, 1, 0)
                .Parameters.Add("@RecProdDB", SqlDbType.Int)
                ' iRecProdDB and iRecProdAB are passed through unchanged as integers; no range
                ' check is made here.
                .Parameters.Item(.Parameters.Count - 1).Value = iRecProdDB
                .Parameters.Add("@RecProdAB", SqlDbType.Int)
                .Parameters.Item(.Parameters.Count - 1).Value = iRecProdAB
                .Parameters.Add("@StartDt", SqlDbType.DateTime)
                ' The dates are sent exactly as given. Nothing here checks that dtStartDt falls
                ' before dtEndDt, so the procedure receives whatever range the caller built.
                .Parameters.Item(.Parameters.Count - 1).Value = dtStartDt
                .Parameters.Add("@EndDt", SqlDbType.DateTime)
                .Parameters.Item(.Parameters.Count - 1).Value = dtEndDt

            End With

            sStatus = "Executing SQL"

            Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdLocal)
                sStatus = "Converting to ADO classic recordset"
                ' There is no SerializeRPCBag call; the bag holding this one recordset is what
                ' Return hands back after the Using closes the reader.
                clsRPCBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))
            End Using

        Catch e As Exception
            ' Only ProducerID is written to the log. The flags, the two integer codes and the
            ' dates are not recorded.
            mclsLog.LogError(String.Format("Exception raised while {0} for ProducerID {1}. Client State is {2}", sStatus, iProducerID, State), e)
            ' Unlike most functions here, the failure surfaces as a new exception carrying only
            ' the generic message. No bag is returned on this path, so the caller must catch it.
            Throw New Exception("Failed to Retrieve the Producer Reconciliation Data.  This error has been logged on the server, please Contact Support.")
        End Try
        ' Reached only when execution and conversion both succeeded.
        Return clsRPCBag

    End Function

    ''' <summary>
    ''' Get Vendor Note Payable
    ''' </summary>
    ''' <param name="iActNotePayableID">Act Note Payable ID</param>
    ''' <returns>CPhxParam</returns>
    Private Function GetVendorNotePayable(iActNotePayableID As Integer) As CPhxParam
#Region "Procedure Setup"
        'Local Declarations
        Dim clsParam As CPhxParam = New CPhxParam
        Dim cmdLocal As SqlCommand = New SqlCommand
        Dim clsRPCBag = New CRPCBag
        Dim sStatus As String = String.Empty

#End Region

        Try

            sStatus = "Building command object"
            With cmdLocal
                ' Runs sACT_frmVenNotePybl_SelVenNotePybl for one note payable within the current
                ' entity.
                .CommandText = "sACT_frmVenNotePybl_SelVenNotePybl"
                .CommandType = CommandType.StoredProcedure
                'Add the sql parameters here
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters.Item(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@ActNotePayableID", SqlDbType.Int)
                ' The note payable ID lands at index 1, after @EntityID at index 0.
                .Parameters.Item(.Parameters.Count - 1).Value = iActNotePayableID

            End With

            sStatus = "Executing SQL"

            Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdLocal)
                sStatus = "Converting to ADO classic recordset"
                ' The reader is converted before End Using disposes it; converting it afterwards
                ' would mean reading a closed reader.
                clsRPCBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))

                clsParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch e As Exception
            ' The note payable ID is the key recorded with the failing step.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActNotePayableID {1}. Client State is {2}", sStatus, iActNotePayableID, State), e)
            ' The caller gets the message in the param instead of an exception.
            clsParam.SerializeErrorParam("Failed to Retrieve the Vendor Note Payable.  This error has been logged on the server, please Contact Support.")
        End Try
        Return clsParam


    End Function

    ''' <summary>
    ''' Get DB Entry Client Policies
    ''' </summary>
    Private Function GetDBEntryClientPolicies(ByVal iClientID As Integer, ByVal iPolTrackingID As Integer) As CPhxParam

#Region "Procedure Set Up"

        'Local Declarations
        Dim clsParam As CPhxParam = New CPhxParam
        Dim cmdLocal As SqlCommand = New SqlCommand
        Dim clsRPCBag = New CRPCBag
        Dim sStatus As String = String.Empty

#End Region

        Try

            sStatus = "Building command object"
            With cmdLocal
                ' sACT_UCDBEntry_LoadClientPolicies takes three inputs: entity, client and policy
                ' tracking ID, in that order.
                .CommandText = "sACT_UCDBEntry_LoadClientPolicies"
                .CommandType = CommandType.StoredProcedure
                'Add the sql parameters here
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters.Item(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@ClientID", SqlDbType.Int)
                .Parameters.Item(.Parameters.Count - 1).Value = iClientID
                .Parameters.Add("@PolTrackingID", SqlDbType.Int)
                ' PolTrackingID is the third parameter, so Count - 1 is 2 at this point.
                .Parameters.Item(.Parameters.Count - 1).Value = iPolTrackingID


            End With

            sStatus = "Executing SQL"

            Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdLocal)
                sStatus = "Converting to ADO classic recordset"
                clsRPCBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))

                ' The bag with its one recordset is serialized only after the conversion succeeds.
                clsParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch e As Exception
            ' Only ClientID is logged, although PolTrackingID is also sent to the procedure.
            mclsLog.LogError(String.Format("Exception raised while {0} for ClientID {1}. Client State is {2}", sStatus, iClientID, State), e)
            ' As in the other private readers, the failure becomes a message in the returned
            ' param.
            clsParam.SerializeErrorParam("Failed to Retrieve the Client Policies for the DB Entry.  This error has been logged on the server, please Contact Support.")
        End Try
        Return clsParam


    End Function

    ''' <summary>
    ''' Get DB Entry Policy Info
    ''' </summary>
    Private Function GetDBEntryPolicyInfo(ByVal iPolTrackingID As Integer) As CPhxParam

#Region "Procedure Set Up"

        'Local Declarations
        Dim clsParam As CPhxParam = New CPhxParam
        Dim cmdLocal As SqlCommand = New SqlCommand
        Dim clsRPCBag = New CRPCBag
        Dim sStatus As String = String.Empty

#End Region

        Try

            sStatus = "Building command object"
            With cmdLocal
                ' Unlike GetDBEntryClientPolicies, this lookup is keyed by the tracking ID alone,
                ' with no client ID.
                .CommandText = "sACT_frmCoDBEntry_SelPolicyInfo"
                .CommandType = CommandType.StoredProcedure
                'Add the sql parameters here
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters.Item(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@PolTrackingID", SqlDbType.Int)
                ' The tracking ID sits at index 1, after @EntityID.
                .Parameters.Item(.Parameters.Count - 1).Value = iPolTrackingID


            End With

            sStatus = "Executing SQL"

            Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdLocal)
                sStatus = "Converting to ADO classic recordset"
                clsRPCBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))

                clsParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch e As Exception
            ' PolTrackingID is the only argument, and it is the key written to the log.
            mclsLog.LogError(String.Format("Exception raised while {0} for PolTrackingID {1}. Client State is {2}", sStatus, iPolTrackingID, State), e)
            clsParam.SerializeErrorParam("Failed to Retrieve the Policy Info for the DB Entry.  This error has been logged on the server, please Contact Support.")
        End Try
        Return clsParam


    End Function

    ''' <summary>
    ''' Determines whether the Client Journal Entry may be edited or deleted
    ''' </summary>
    ''' <returns></returns>
    Private Function OkToEditOrDeleteClientJournalEntry(ByVal iActClientJournalEntryID As Integer) As CPhxParam

#Region "Procedure Set Up"

        'Local Dclarations
        Dim clsParam As New CPhxParam
        ' The bag carries a single Boolean here instead of a recordset.
        Dim clsBag As New CRPCBag
        Dim sStatus As String = String.Empty

#End Region

        Try

            ' Here the procedure name is given to the constructor, and the command is wrapped in a
            ' Using, so it is disposed when the block ends, even on error.
            Using cmdLocal As SqlCommand = New SqlCommand("sACT_frmCLJE_OkToEditOrDelete")
                ' The status is set inside the Using, so a failure in the constructor itself would
                ' be logged with the empty initial status.
                sStatus = "Building command object"
                With cmdLocal
                    .CommandType = CommandType.StoredProcedure

                    'Add the sql parameters here
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters.Item(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ActClientJournalEntryID", SqlDbType.Int)
                    .Parameters.Item(.Parameters.Count - 1).Value = iActClientJournalEntryID
                    .Parameters.Add("@Result", SqlDbType.Bit)
                    ' @Result is output only: no value is assigned before the call, and the
                    ' procedure's value is read back from the same collection once ExecuteNonQuery
                    ' returns.
                    .Parameters.Item(.Parameters.Count - 1).Direction = ParameterDirection.Output
                End With

                sStatus = "Executing SQL"
                ' ExecuteNonQuery is used because no rows are read; the only result is the output
                ' parameter.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdLocal)

                ' CBool turns the returned bit into True or False. If @Result comes back as
                ' DBNull, CBool throws, and the Catch logs it with the status still "Executing
                ' SQL", since the status is not updated after the call.
                clsBag.AddBoolean(CBool(cmdLocal.Parameters("@Result").Value))
                ' The Boolean is serialized into the param only after it has been read
                ' successfully.
                clsParam.SerializeRPCBag(clsBag)
            End Using

        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ActClientJournalEntryID {1}. Client State is {2}", sStatus, iActClientJournalEntryID, State), ex)
            ' The new exception carries the original as its inner exception, so callers see both
            ' the generic message and the cause.
            Throw New Exception("Failed to determine whether the Client Journal Entry could be Edited or Deleted.  This error has been logged on the server, please Contact Support.", ex)
        End Try

        ' Reached only when the check succeeded; its bag holds the single True or False value.
        Return clsParam

    End Function

    ''' <summary>
    ''' Get Client Journal Entry Invoices With Balances 
    ''' </summary>
    ''' <param name="iFromID">From ID</param>
    ''' <param name="iClientID">Client ID</param>
    ''' <returns>CPhxParam</returns>
    Private Function GetClientJournalEntryInvoicesWithBalances(ByVal iFromID As Integer, ByVal iClientID As Integer) As CPhxParam

#Region "Procedure Set Up"
        'Local Declarations
        Dim clsParam As CPhxParam = New CPhxParam
        Dim cmdLocal As SqlCommand = New SqlCommand
        Dim clsRPCBag = New CRPCBag
        Dim sStatus As String = String.Empty

#End Region

        Try

            sStatus = "Building command object"
            With cmdLocal
                ' Sends the entity, a from-ID and a client ID, and reads back the one result set
                ' as a recordset.
                .CommandText = "sACT_frmCLJE_LoadInvoicesWithBalances"
                .CommandType = CommandType.StoredProcedure
                'Add the sql parameters here
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters.Item(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@FromID", SqlDbType.Int)
                ' @FromID is the second parameter (index 1), and @ClientID follows it at index 2.
                .Parameters.Item(.Parameters.Count - 1).Value = iFromID
                .Parameters.Add("@ClientID", SqlDbType.Int)
                .Parameters.Item(.Parameters.Count - 1).Value = iClientID

            End With

            sStatus = "Executing SQL"

            Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdLocal)
                sStatus = "Converting to ADO classic recordset"
                clsRPCBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))

                ' The serialized bag holds just this one recordset.
                clsParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch e As Exception
            ' The log records ClientID but not iFromID, so the from-ID of a failed call cannot be
            ' found in the message.
            mclsLog.LogError(String.Format("Exception raised while {0} for ClientID {1}. Client State is {2}", sStatus, iClientID, State), e)
            ' Failure is reported through the param, the same way as in the other private readers.
            clsParam.SerializeErrorParam("Failed to Retrieve the Invoices With Balances for the Client Journal Entry.  This error has been logged on the server, please Contact Support.")
        End Try
        Return clsParam


    End Function

    ''' <summary>
    ''' Get The Beginning Balance Data Via sACT_frmBegBalance_LoadBegBalance
    ''' </summary>
    ''' <param name="iActAROpenID">Act AR Open ID</param>
    ''' <returns>CPhxParam</returns>
    Private Function GetBeginningBalanceData(ByVal iActAROpenID As Integer) As CPhxParam

#Region "Procedure Set Up"
        'Local Declarations
        Dim param As CPhxParam = New CPhxParam
        ' Named param rather than clsParam, but it plays the same role: it holds either the
        ' serialized bag or the error message.
        Dim cmdLocal As SqlCommand = New SqlCommand
        Dim clsRPCBag = New CRPCBag
        Dim sStatus As String = String.Empty

#End Region

        Try

            sStatus = "Building command object"
            With cmdLocal
                .CommandText = "sACT_frmBegBalance_LoadBegBalance"
                .CommandType = CommandType.StoredProcedure
                'Add the sql parameters here
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters.Item(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@ActAROpenID", SqlDbType.Int)
                ' The AR open ID is the only input besides the entity and lands at index 1.
                .Parameters.Item(.Parameters.Count - 1).Value = iActAROpenID

            End With

            sStatus = "Executing SQL"

            Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdLocal)
                sStatus = "Converting to ADO classic recordset"
                clsRPCBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))

                ' Serialized while the reader is still open, in the same order as the other
                ' readers: convert, add to the bag, then serialize.
                param.SerializeRPCBag(clsRPCBag)

            End Using

        Catch e As Exception
            ' The AR open ID is the key recorded with the failing step.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActAROpenID {1}. Client State is {2}", sStatus, iActAROpenID, State), e)
            param.SerializeErrorParam("Failed to Retrieve the Beginning Balance Data.  This error has been logged on the server, please Contact Support.")
        End Try
        Return param


    End Function

    ''' <summary>
    ''' Get Month End Reports List
    ''' </summary>
    ''' <returns>CPhxParam</returns>
    Private Function GetMonthEndReportsList() As CPhxParam

#Region "Procedure Set Up"

        'Local Declarations
        Dim param As CPhxParam = New CPhxParam
        Dim cmdLocal As SqlCommand = New SqlCommand
        Dim clsRPCBag = New CRPCBag
        Dim sStatus As String = String.Empty

#End Region

        Try

            sStatus = "Building command object"
            With cmdLocal
                ' This procedure takes no argument beyond the entity, so the list returned depends
                ' only on miEntityID.
                .CommandText = "sACT_SelMonthEndReports"
                .CommandType = CommandType.StoredProcedure
                'Add the sql parameters here
                .Parameters.Add("@EntityID", SqlDbType.Int)
                ' With only one parameter, Count - 1 is 0.
                .Parameters.Item(.Parameters.Count - 1).Value = miEntityID


            End With

            sStatus = "Executing SQL"

            Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdLocal)
                sStatus = "Converting to ADO classic recordset"
                clsRPCBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))

                ' The list arrives at the client as the single recordset in the serialized bag.
                param.SerializeRPCBag(clsRPCBag)

            End Using

        Catch e As Exception
            ' With no caller argument, the log uses miEntityID as the key instead.
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sStatus, miEntityID, State), e)
            ' The generic message replaces the result, and the exception stays in the server log.
            param.SerializeErrorParam("Failed to Retrieve the Month End Reports List.  This error has been logged on the server, please Contact Support.")
        End Try
        Return param


    End Function

    ''' <summary>
    ''' Get MVR Account Info
    ''' </summary>
    ''' <returns>CPhxParam</returns>
    Private Function GetMVRAcctInfo() As CPhxParam

#Region "Procedure Set Up"

        'Local Declarations
        Dim param As CPhxParam = New CPhxParam
        Dim cmdLocal As SqlCommand = New SqlCommand
        Dim clsRPCBag = New CRPCBag
        Dim sStatus As String = String.Empty

#End Region

        Try

            sStatus = "Building command object"
            With cmdLocal
                ' Like GetMonthEndReportsList, this is entity-scoped only, with @EntityID as its
                ' sole parameter.
                .CommandText = "sACT_SelMVRAcctInfo"
                .CommandType = CommandType.StoredProcedure
                'Add the sql parameters here
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters.Item(.Parameters.Count - 1).Value = miEntityID


            End With

            sStatus = "Executing SQL"

            Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdLocal)
                sStatus = "Converting to ADO classic recordset"
                clsRPCBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))

                ' Serialized into param only after the recordset conversion succeeds.
                param.SerializeRPCBag(clsRPCBag)

            End Using

        Catch e As Exception
            ' Logs miEntityID as the key, because the function takes no arguments.
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sStatus, miEntityID, State), e)
            param.SerializeErrorParam("Failed to Retrieve the MVR Account Info.  This error has been logged on the server, please Contact Support.")
        End Try
        Return param


    End Function

    ''' <summary>
    ''' Get Misc Expense Account Info
    ''' </summary>
    ''' <returns>CPhxParam</returns>
    Private Function GetMiscExpenseAcctInfo() As CPhxParam

#Region "Procedure Set Up"
        'Local Declarations
        Dim param As CPhxParam = New CPhxParam
        Dim cmdLocal As SqlCommand = New SqlCommand
        Dim clsRPCBag = New CRPCBag
        Dim sStatus As String = String.Empty

#End Region

        Try

            sStatus = "Building command object"
            With cmdLocal
                ' Also entity-scoped only, and built the same way as GetMVRAcctInfo.
                .CommandText = "sACT_SelMiscExpenseAcctInfo"
                .CommandType = CommandType.StoredProcedure
                'Add the sql parameters here
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters.Item(.Parameters.Count - 1).Value = miEntityID

            End With

            sStatus = "Executing SQL"

            Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdLocal)
                sStatus = "Converting to ADO classic recordset"
                clsRPCBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))

                ' The serialized bag carries a single recordset.
                param.SerializeRPCBag(clsRPCBag)

            End Using

        Catch e As Exception
            ' The entity ID is the logged key here as well.
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sStatus, miEntityID, State), e)
            param.SerializeErrorParam("Failed to Retrieve the Misc Expense Account Info.  This error has been logged on the server, please Contact Support.")
        End Try
        Return param


    End Function

    ''' <summary>
    ''' Get the Vendor Bill Default Expense Accounts
    ''' </summary>
    ''' <param name="iVendorID">Vendor ID</param>
    ''' <param name="iActAEListID">Act AE List ID</param>
    ''' <param name="dBillAmt">Bill Amount</param>
    ''' <returns>CPhxParam</returns>
    Private Function GetVendorBillDefaultExpenseAccounts(iVendorID As Integer, iActAEListID As Integer, dBillAmt As Decimal) As CPhxParam

#Region "Procedure Set Up"

        'Local Declarations
        Dim param As CPhxParam = New CPhxParam
        Dim cmdLocal As SqlCommand = New SqlCommand
        Dim clsRPCBag = New CRPCBag
        Dim sStatus As String = String.Empty

#End Region

        Try

            sStatus = "Building command object"
            With cmdLocal
                ' Takes the vendor, the AE list ID and the bill amount along with the entity.
                .CommandText = "sACT_frmVenBill_SelDefaultExpenseAccts"
                .CommandType = CommandType.StoredProcedure
                'Add the sql parameters here
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters.Item(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@VendorID", SqlDbType.Int)
                .Parameters.Item(.Parameters.Count - 1).Value = iVendorID
                .Parameters.Add("@ActAEListID", SqlDbType.Int)
                .Parameters.Item(.Parameters.Count - 1).Value = iActAEListID
                .Parameters.Add("@BillAmt", SqlDbType.Money)
                ' The Decimal amount is sent as a Money parameter, for example 1250.50, without
                ' rounding or a range check here.
                .Parameters.Item(.Parameters.Count - 1).Value = dBillAmt
            End With

            sStatus = "Executing SQL"

            Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdLocal)
                sStatus = "Converting to ADO classic recordset"
                clsRPCBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))

                ' The recordset returned for these inputs is serialized as the only entry in the
                ' bag.
                param.SerializeRPCBag(clsRPCBag)

            End Using

        Catch e As Exception
            ' Only VendorID is logged; the list ID and the amount are not in the message.
            mclsLog.LogError(String.Format("Exception raised while {0} for VendorID {1}. Client State is {2}", sStatus, iVendorID, State), e)
            ' As elsewhere, the failure is turned into a message in the returned param instead of
            ' an exception.
            param.SerializeErrorParam("Failed to Retrieve the Vendor Default Expense Accounts.  This error has been logged on the server, please Contact Support.")
        End Try
        Return param


    End Function

    ''' <summary>
    ''' Get Period Dates via sACT_GetPeriodDates
    ''' </summary>
    ''' <returns>CPhxParam</returns>
    Private Function GetPeriodDates() As CPhxParam

#Region "Procedure Set Up"

        'Local Declarations
        Dim param As CPhxParam = New CPhxParam
        Dim cmdLocal As SqlCommand = New SqlCommand
        Dim clsRPCBag = New CRPCBag
        Dim sStatus As String = String.Empty

#End Region

        Try

            sStatus = "Building command object"
            With cmdLocal
                ' Runs sACT_GetPeriodDates for the current entity; there are no other inputs.
                .CommandText = "sACT_GetPeriodDates"
                .CommandType = CommandType.StoredProcedure
                'Add the sql parameters here
                .Parameters.Add("@EntityID", SqlDbType.Int)
                ' @EntityID is the sole parameter, at index 0.
                .Parameters.Item(.Parameters.Count - 1).Value = miEntityID


            End With

            sStatus = "Executing SQL"

            Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdLocal)
                sStatus = "Converting to ADO classic recordset"
                clsRPCBag.AddRecordSet(CADOConverter.DataReaderToRecordset(dr))

                ' The result reaches the client as one serialized recordset.
                param.SerializeRPCBag(clsRPCBag)

            End Using

        Catch e As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sStatus, miEntityID, State), e)
            ' Logged with miEntityID as the key, since no other argument exists.
            param.SerializeErrorParam("Failed to Retrieve the Period Dates.  This error has been logged on the server, please Contact Support.")
        End Try
        ' Returned in both cases; the caller checks it for the error message before reading the
        ' period dates.
        Return param


    End Function

#End Region

End Class
