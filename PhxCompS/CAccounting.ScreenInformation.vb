' Fetches the data behind several accounting screens by running stored procedures and packaging
' every result set they return as a classic ADO recordset. Each method builds a SqlCommand whose
' first parameter is always @EntityID from miEntityID. It runs the command through
' mclsAgency.DatabaseProxy.ExecuteReader and converts each result set with
' CADOConverter.DataReaderToRecordset. It then puts the result-set count, followed by the
' recordset collection, into a CRPCBag. Ten methods serialize that bag into a CPhxParam and return
' an error param on failure; GetCompanyScreenInformation returns the bag itself and throws
' instead. sCurrentAction is updated before each stage so a logged failure names the stage that
' broke.
Option Strict Off
Option Explicit On
Imports PhxLibS
Imports MelviVan
Imports System.Data.SqlClient
Imports System.Data

Partial Public Class CAccounting
    Implements IPhxHandler



    Private Function GetAccountingToolsInformation(ByVal sKey As String, Optional ByVal iActAEListID As Integer = 0) As CPhxParam
        ' Holds the name of the stage in progress. If a step throws, the Catch block logs this
        ' text, so it must be set before each stage starts.
        Dim sCurrentAction As String = String.Empty
        ' No connection is assigned to the command here; mclsAgency.DatabaseProxy is given the
        ' bare command and runs it.
        Dim cmdSQL As New SqlClient.SqlCommand

        Dim objBag As New CRPCBag
        Dim colRs As New Collection
        ' Reused on each loop pass. Every new recordset reference is added to colRs before the
        ' next one replaces it.
        Dim rs As ADODB.Recordset
        ' Starts at 0 and counts converted result sets. It is sent ahead of the collection so the
        ' receiver knows how many recordsets follow.
        Dim iNumResultSets As Integer
        ' Typed as the IDataReader interface so the Finally block can dispose whatever reader the
        ' proxy returns.
        Dim dr As IDataReader

        ' Returned on both success and failure. Callers must check it for an error param rather
        ' than rely on an exception.
        Dim rc As New CPhxParam

        Try
            With cmdSQL
                sCurrentAction = "Building command object"
                .CommandText = "sACT_frmTool_SelSetupInfo"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                ' Parameters(Count - 1) refers to the parameter added just above, so each Add must
                ' be directly followed by its value assignment.
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@Tab", SqlDbType.VarChar, 10)
                .Parameters(.Parameters.Count - 1).Value = sKey

                .Parameters.Add("@ActAEListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActAEListID
            End With

            sCurrentAction = "Executing SQL"
            ' This is the only database round trip. Every result set the procedure produces is
            ' read from this one reader.
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmdSQL)

            Try
                sCurrentAction = "Converting to ADO classic recordset"
                ' Do...Loop While converts the current result set before asking NextResult, so the
                ' first set is always converted even if it has no rows. For a procedure with three
                ' SELECTs: pass one converts set 1, NextResult is True; pass two converts set 2,
                ' True; pass three converts set 3, False. iNumResultSets ends at 3.
                Do
                    rs = CADOConverter.DataReaderToRecordset(dr)
                    colRs.Add(rs)
                    iNumResultSets = iNumResultSets + 1
                Loop While dr.NextResult
                ' The count goes into the bag before the collection. The receiving side depends on
                ' this order to unpack it.
                objBag.AddInteger(iNumResultSets)
                objBag.AddRsCollection(colRs)
                ' Serializing only happens after every result set has been read. A failure part
                ' way through therefore skips this line, and the Catch sets the error param
                ' instead.
                rc.SerializeRPCBag(objBag)
            Finally
                ' Runs whether the conversion loop succeeds or throws, so the reader is always
                ' released before any exception reaches the outer Catch. The inner Try starts
                ' after ExecuteReader, so this block does not run if execution itself fails.
                If Not dr Is Nothing Then dr.Dispose()
            End Try
        Catch ex As Exception
            ' Logs the failed stage, the tab key and the client State together with the exception,
            ' so the server log carries the detail the client never sees.
            mclsLog.LogError(String.Format("Exception raised while {0} for Key {1}. Client State is {2}", sCurrentAction, sKey, State), ex)
            ' The client gets only this fixed message in the returned CPhxParam. The exception is
            ' not rethrown.
            rc.SerializeErrorParam("Failed to retrieve Accounting Tools Information.  This error has been logged on the server, please Contact Support.")
        End Try

        Return rc
    End Function

    ''' <summary>
    ''' Returns the result sets of the finance charge procedure for one date. It follows the same
    ''' build, execute, convert and serialize path as the other loaders, with the date bound as a
    ''' DateTime parameter.
    ''' </summary>
    Private Function GetFinanceChargeInformation(ByVal dtFinChargeDt As Date) As CPhxParam
        Dim sCurrentAction As String = String.Empty
        Dim cmdSQL As New SqlClient.SqlCommand

        Dim objBag As New CRPCBag
        Dim colRs As New Collection
        Dim rs As ADODB.Recordset
        Dim iNumResultSets As Integer
        Dim dr As IDataReader

        Dim rc As New CPhxParam

        Try
            With cmdSQL
                sCurrentAction = "Building command object"
                .CommandText = "sACT_FinanceCharges_Calculate"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@FinChargeDt", SqlDbType.DateTime)
                ' The Date is assigned directly to a SqlDbType.DateTime parameter, which carries
                ' its full time part as well.
                .Parameters(.Parameters.Count - 1).Value = dtFinChargeDt
            End With

            sCurrentAction = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmdSQL)

            Try
                sCurrentAction = "Converting to ADO classic recordset"
                Do
                    rs = CADOConverter.DataReaderToRecordset(dr)
                    colRs.Add(rs)
                    iNumResultSets = iNumResultSets + 1
                Loop While dr.NextResult
                objBag.AddInteger(iNumResultSets)
                objBag.AddRsCollection(colRs)
                rc.SerializeRPCBag(objBag)
            Finally
                If Not dr Is Nothing Then dr.Dispose()
            End Try
        Catch ex As Exception
            ' String.Format writes the date using the server's current culture, so the logged text
            ' depends on server settings.
            mclsLog.LogError(String.Format("Exception raised while {0} for FinChargeDt {1}. Client State is {2}", sCurrentAction, dtFinChargeDt, State), ex)
            rc.SerializeErrorParam("Failed to retrieve Finance Charge Information.  This error has been logged on the server, please Contact Support.")
        End Try

        Return rc
    End Function

    ''' <summary>
    ''' The one Public loader here, and the only one that returns the CRPCBag itself rather than a
    ''' serialized CPhxParam. On failure it throws instead of returning an error value, so callers
    ''' need their own exception handling.
    ''' </summary>
    Public Function GetCompanyScreenInformation(ByVal iCompanyID As Integer, ByVal sCode As String, ByVal dtStartDt As Date, ByVal dtEndDt As Date) As CRPCBag
        Dim sCurrentAction As String = String.Empty
        Dim cmdSQL As New SqlClient.SqlCommand

        Dim objBag As New CRPCBag
        Dim colRs As New Collection
        Dim rs As ADODB.Recordset
        Dim iNumResultSets As Integer
        Dim dr As IDataReader

        Dim rc As New CPhxParam

        Try
            With cmdSQL
                sCurrentAction = "Building command object"
                .CommandText = "sACT_frmCompany_SelCoScreenInfo"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@TrnPartyID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iCompanyID

                ' Char(2) is fixed length: a one-character sCode is padded with a trailing space
                ' when it reaches the procedure.
                .Parameters.Add("@Code", SqlDbType.Char, 2)
                .Parameters(.Parameters.Count - 1).Value = sCode

                ' @StartDt and @EndDt are passed through unchanged. Nothing here checks that the
                ' start comes before the end.
                .Parameters.Add("@StartDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtStartDt

                .Parameters.Add("@EndDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtEndDt
            End With

            sCurrentAction = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmdSQL)

            Try
                sCurrentAction = "Converting to ADO classic recordset"
                Do
                    rs = CADOConverter.DataReaderToRecordset(dr)
                    colRs.Add(rs)
                    iNumResultSets = iNumResultSets + 1
                Loop While dr.NextResult
                ' No SerializeRPCBag call follows in this method. The bag filled here is returned
                ' as is at the end.
                objBag.AddInteger(iNumResultSets)
                objBag.AddRsCollection(colRs)
            Finally
                If Not dr Is Nothing Then dr.Dispose()
            End Try
        Catch ex As Exception
            ' The log is keyed by iCompanyID, which is the value bound to @TrnPartyID.
            mclsLog.LogError(String.Format("Exception raised while {0} for CompanyID {1}. Client State is {2}", sCurrentAction, iCompanyID, State), ex)
            ' The caller sees only this message. The original exception and its stack appear only
            ' in the log written on the line above.
            Throw New Exception("Failed to retrieve Company Screen Information.  This error has been logged on the server, please Contact Support.")
        End Try

        Return objBag
    End Function

    ''' <summary>
    ''' Loads setup data for one load ID and party type. sTrnPartyType is bound as Char(1) and
    ''' sExtraParameter as VarChar(3), so values longer than those sizes do not reach the procedure
    ''' whole.
    ''' </summary>
    Private Function GetSetupDataInformation(ByVal iLoadID As Integer, ByVal sTrnPartyType As String, ByVal sExtraParameter As String) As CPhxParam
        Dim sCurrentAction As String = String.Empty
        Dim cmdSQL As New SqlClient.SqlCommand

        Dim objBag As New CRPCBag
        Dim colRs As New Collection
        Dim rs As ADODB.Recordset
        Dim iNumResultSets As Integer
        Dim dr As IDataReader

        Dim rc As New CPhxParam

        Try
            With cmdSQL
                sCurrentAction = "Building command object"
                .CommandText = "sACT_frmAcctSetup_LoadSetupData"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@LoadID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iLoadID

                .Parameters.Add("@TrnPartyType", SqlDbType.Char, 1)
                .Parameters(.Parameters.Count - 1).Value = sTrnPartyType

                .Parameters.Add("@ExtraParameter", SqlDbType.VarChar, 3)
                .Parameters(.Parameters.Count - 1).Value = sExtraParameter
            End With

            sCurrentAction = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmdSQL)

            Try
                sCurrentAction = "Converting to ADO classic recordset"
                Do
                    rs = CADOConverter.DataReaderToRecordset(dr)
                    colRs.Add(rs)
                    iNumResultSets = iNumResultSets + 1
                Loop While dr.NextResult
                objBag.AddInteger(iNumResultSets)
                objBag.AddRsCollection(colRs)
                rc.SerializeRPCBag(objBag)
            Finally
                If Not dr Is Nothing Then dr.Dispose()
            End Try
        Catch ex As Exception
            ' Only iLoadID is written to the log; the party type and extra parameter are not
            ' recorded when this call fails.
            mclsLog.LogError(String.Format("Exception raised while {0} for LoadID {1}. Client State is {2}", sCurrentAction, iLoadID, State), ex)
            rc.SerializeErrorParam("Failed to retrieve Setup Data Information.  This error has been logged on the server, please Contact Support.")
        End Try

        Return rc
    End Function

    Private Function GetNewCheckInformation( _
    ByVal sChkPartyType As String, _
    ByVal iTrnPartyID As Integer, _
    ByVal sCompanyCheckType As String, _
    ByVal dEmployeeGrossAmt As Decimal, _
    ByVal iEmpChkTemplateID As Integer, _
    ByVal sRecList As String, _
    ByVal bFromReconciliation As Boolean, _
    ByVal dFromRecAmount As Decimal) As CPhxParam
        Dim sCurrentAction As String = String.Empty
        Dim cmdSQL As New SqlClient.SqlCommand


        Dim objBag As New CRPCBag
        Dim colRs As New Collection
        Dim rs As ADODB.Recordset
        Dim iNumResultSets As Integer
        Dim dr As IDataReader

        Dim rc As New CPhxParam

        Try
            With cmdSQL
                sCurrentAction = "Building command object"
                .CommandText = "sACT_frmCheck_NewCheckDetails"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@TrnPartyType", SqlDbType.Char, 1)
                .Parameters(.Parameters.Count - 1).Value = sChkPartyType

                .Parameters.Add("@TrnPartyID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iTrnPartyID

                .Parameters.Add("@CompanyType", SqlDbType.VarChar, 2)
                .Parameters(.Parameters.Count - 1).Value = sCompanyCheckType

                ' The Decimal amount is sent as SQL Money, which keeps four decimal places.
                .Parameters.Add("@EmployeeGrossAmt", SqlDbType.Money)
                .Parameters(.Parameters.Count - 1).Value = dEmployeeGrossAmt

                .Parameters.Add("@ActAEListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iEmpChkTemplateID

                ' @RecData has no declared size, so SqlClient sizes it from the string actually
                ' passed. A long reconciliation list is therefore not cut to a fixed width.
                .Parameters.Add("@RecData", SqlDbType.VarChar)
                .Parameters(.Parameters.Count - 1).Value = sRecList

                .Parameters.Add("@FromReconciliation", SqlDbType.Bit)
                ' IIf turns the Boolean into 1 or 0 for the Bit parameter. IIf evaluates both
                ' branches, which is harmless here because both are constants.
                .Parameters(.Parameters.Count - 1).Value = IIf(bFromReconciliation, 1, 0)

                .Parameters.Add("@FromRecAmount", SqlDbType.Money)
                ' Passed whether or not bFromReconciliation is set. The procedure receives the
                ' amount either way and decides whether to use it.
                .Parameters(.Parameters.Count - 1).Value = dFromRecAmount
            End With

            sCurrentAction = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmdSQL)

            Try
                sCurrentAction = "Converting to ADO classic recordset"
                Do
                    rs = CADOConverter.DataReaderToRecordset(dr)
                    colRs.Add(rs)
                    iNumResultSets = iNumResultSets + 1
                Loop While dr.NextResult
                objBag.AddInteger(iNumResultSets)
                objBag.AddRsCollection(colRs)
                rc.SerializeRPCBag(objBag)
            Finally
                If Not dr Is Nothing Then dr.Dispose()
            End Try
        Catch ex As Exception
            ' The log is keyed by iTrnPartyID, so failures for the same party but different
            ' templates look alike in the log.
            mclsLog.LogError(String.Format("Exception raised while {0} for TrnPartyID {1}. Client State is {2}", sCurrentAction, iTrnPartyID, State), ex)
            rc.SerializeErrorParam("Failed to retrieve New Check Information.  This error has been logged on the server, please Contact Support.")
        End Try

        Return rc
    End Function

    Private Function GetCheckDetails(ByVal sChkPartyType As String, ByVal iTrnPartyID As Integer, ByVal iActAPPaymentID As Integer, ByVal iActGLTransactionID As Integer, ByVal sCompanyCheckType As String) As CPhxParam
        Dim sCurrentAction As String = String.Empty
        Dim cmdSQL As New SqlClient.SqlCommand


        Dim objBag As New CRPCBag
        Dim colRs As New Collection
        Dim rs As ADODB.Recordset
        Dim iNumResultSets As Integer
        Dim dr As IDataReader

        Dim rc As New CPhxParam

        Try
            With cmdSQL
                sCurrentAction = "Building command object"
                .CommandText = "sACT_frmCheck_LoadCheckDetails"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@TrnPartyType", SqlDbType.Char, 1)
                .Parameters(.Parameters.Count - 1).Value = sChkPartyType

                .Parameters.Add("@TrnPartyID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iTrnPartyID

                .Parameters.Add("@ActAPPaymentID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActAPPaymentID

                .Parameters.Add("@ActGLTransactionID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActGLTransactionID

                .Parameters.Add("@BilMethodRef", SqlDbType.VarChar, 2)
                ' VarChar(2) here, matching the size used for the company check type in
                ' GetNewCheckInformation.
                .Parameters(.Parameters.Count - 1).Value = sCompanyCheckType
            End With

            sCurrentAction = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmdSQL)

            Try
                sCurrentAction = "Converting to ADO classic recordset"
                Do
                    rs = CADOConverter.DataReaderToRecordset(dr)
                    colRs.Add(rs)
                    iNumResultSets = iNumResultSets + 1
                Loop While dr.NextResult
                objBag.AddInteger(iNumResultSets)
                objBag.AddRsCollection(colRs)
                rc.SerializeRPCBag(objBag)
            Finally
                If Not dr Is Nothing Then dr.Dispose()
            End Try
        Catch ex As Exception
            ' The log is keyed by iActAPPaymentID, the main identifier of the check being loaded.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActAPPaymentID {1}. Client State is {2}", sCurrentAction, iActAPPaymentID, State), ex)
            rc.SerializeErrorParam("Failed to Retrieve Check Details.  This error has been logged on the server, please Contact Support.")
        End Try

        Return rc
    End Function

    Private Function GetNewReceiptInformation(ByVal sReceiptPartyType As String, ByVal iTrnPartyID As Integer, ByVal sRecList As String) As CPhxParam
        Dim sCurrentAction As String = String.Empty
        Dim cmdSQL As New SqlClient.SqlCommand


        Dim objBag As New CRPCBag
        Dim colRs As New Collection
        Dim rs As ADODB.Recordset
        Dim iNumResultSets As Integer
        Dim dr As IDataReader

        Dim rc As New CPhxParam

        Try
            With cmdSQL
                sCurrentAction = "Building command object"
                .CommandText = "sACT_frmReceipt_NewReceiptDetails"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@TrnPartyType", SqlDbType.Char, 1)
                .Parameters(.Parameters.Count - 1).Value = sReceiptPartyType

                .Parameters.Add("@TrnPartyID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iTrnPartyID

                .Parameters.Add("@RecData", SqlDbType.VarChar)
                ' sRecList is sent as given. An empty string reaches the procedure as an empty
                ' VarChar, not as NULL.
                .Parameters(.Parameters.Count - 1).Value = sRecList
            End With

            sCurrentAction = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmdSQL)

            Try
                sCurrentAction = "Converting to ADO classic recordset"
                Do
                    rs = CADOConverter.DataReaderToRecordset(dr)
                    colRs.Add(rs)
                    iNumResultSets = iNumResultSets + 1
                Loop While dr.NextResult
                objBag.AddInteger(iNumResultSets)
                objBag.AddRsCollection(colRs)
                rc.SerializeRPCBag(objBag)
            Finally
                If Not dr Is Nothing Then dr.Dispose()
            End Try
        Catch ex As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for TrnPartyID {1}. Client State is {2}", sCurrentAction, iTrnPartyID, State), ex)
            rc.SerializeErrorParam("Failed to retrieve New Receipt Information.  This error has been logged on the server, please Contact Support.")
        End Try

        Return rc
    End Function

    Private Function GetNewInvoiceInformation(ByVal iPolTrackingID As Integer, ByVal iClientID As Integer, ByVal sInvTypeRef As String, ByVal iUserPref1 As Integer, ByVal iUserPref2 As Integer, ByVal iUserPref3 As Integer) As CPhxParam
        Dim sCurrentAction As String = String.Empty
        Dim cmdSQL As New SqlClient.SqlCommand


        Dim objBag As New CRPCBag
        Dim colRs As New Collection
        Dim rs As ADODB.Recordset
        Dim iNumResultSets As Integer
        Dim dr As IDataReader

        Dim rc As New CPhxParam

        Try
            With cmdSQL
                sCurrentAction = "Building command object"
                .CommandText = "sACT_frmCLInv_NewInvoiceDefaults"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@PolTrackingID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iPolTrackingID

                .Parameters.Add("@ClientID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iClientID

                ' Char(2), so a single-character invoice type arrives padded with a space.
                .Parameters.Add("@InvTypeRef", SqlDbType.Char, 2)
                .Parameters(.Parameters.Count - 1).Value = sInvTypeRef

                .Parameters.Add("@UserPref1", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iUserPref1

                .Parameters.Add("@UserPref2", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iUserPref2

                .Parameters.Add("@UserPref3", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iUserPref3
            End With

            sCurrentAction = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmdSQL)

            Try
                sCurrentAction = "Converting to ADO classic recordset"
                Do
                    rs = CADOConverter.DataReaderToRecordset(dr)
                    colRs.Add(rs)
                    iNumResultSets = iNumResultSets + 1
                Loop While dr.NextResult
                objBag.AddInteger(iNumResultSets)
                objBag.AddRsCollection(colRs)
                rc.SerializeRPCBag(objBag)
            Finally
                If Not dr Is Nothing Then dr.Dispose()
            End Try
        Catch ex As Exception
            ' Only iPolTrackingID is logged; the client ID and invoice type are not recorded when
            ' this call fails.
            mclsLog.LogError(String.Format("Exception raised while {0} for PolTrackingID {1}. Client State is {2}", sCurrentAction, iPolTrackingID, State), ex)
            rc.SerializeErrorParam("Failed to retrieve New Invoice Information.  This error has been logged on the server, please Contact Support.")
        End Try

        Return rc
    End Function

    ''' <summary>
    ''' Loads an existing receipt by party, AR payment ID and GL transaction ID. It mirrors
    ''' GetCheckDetails but has no billing-method parameter.
    ''' </summary>
    Private Function GetReceiptDetails(ByVal sReceiptPartyType As String, ByVal iTrnPartyID As Integer, ByVal iActARPaymentID As Integer, ByVal iActGLTransactionID As Integer) As CPhxParam
        Dim sCurrentAction As String = String.Empty
        Dim cmdSQL As New SqlClient.SqlCommand


        Dim objBag As New CRPCBag
        Dim colRs As New Collection
        Dim rs As ADODB.Recordset
        Dim iNumResultSets As Integer
        Dim dr As IDataReader

        Dim rc As New CPhxParam

        Try
            With cmdSQL
                sCurrentAction = "Building command object"
                .CommandText = "sACT_frmReceipt_LoadReceiptDetails"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@TrnPartyType", SqlDbType.Char, 1)
                .Parameters(.Parameters.Count - 1).Value = sReceiptPartyType

                .Parameters.Add("@TrnPartyID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iTrnPartyID

                .Parameters.Add("@ActARPaymentID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActARPaymentID

                .Parameters.Add("@ActGLTransactionID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActGLTransactionID
            End With

            sCurrentAction = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmdSQL)

            Try
                sCurrentAction = "Converting to ADO classic recordset"
                Do
                    rs = CADOConverter.DataReaderToRecordset(dr)
                    colRs.Add(rs)
                    iNumResultSets = iNumResultSets + 1
                Loop While dr.NextResult
                objBag.AddInteger(iNumResultSets)
                objBag.AddRsCollection(colRs)
                rc.SerializeRPCBag(objBag)
            Finally
                If Not dr Is Nothing Then dr.Dispose()
            End Try
        Catch ex As Exception
            ' The log is keyed by iActARPaymentID, the main identifier of the receipt being
            ' loaded.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActARPaymentID {1}. Client State is {2}", sCurrentAction, iActARPaymentID, State), ex)
            rc.SerializeErrorParam("Failed to Retrieve Receipt Details.  This error has been logged on the server, please Contact Support.")
        End Try

        Return rc
    End Function

    ''' <summary>
    ''' Loads one direct bill entry, identified only by the entity and iActARSaleID.
    ''' </summary>
    Private Function GetDirectBillEntryInformation(ByVal iActARSaleID As Integer) As CPhxParam
        Dim sCurrentAction As String = String.Empty
        Dim cmdSQL As New SqlClient.SqlCommand

        Dim objBag As New CRPCBag
        Dim colRs As New Collection
        Dim rs As ADODB.Recordset
        Dim iNumResultSets As Integer
        Dim dr As IDataReader

        Dim rc As New CPhxParam

        Try
            With cmdSQL
                sCurrentAction = "Building command object"
                .CommandText = "sACT_frmCoDBEntry_SelDBEntryInfo"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ActARSaleID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActARSaleID
            End With

            sCurrentAction = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmdSQL)

            Try
                sCurrentAction = "Converting to ADO classic recordset"
                Do
                    rs = CADOConverter.DataReaderToRecordset(dr)
                    colRs.Add(rs)
                    iNumResultSets = iNumResultSets + 1
                Loop While dr.NextResult
                objBag.AddInteger(iNumResultSets)
                objBag.AddRsCollection(colRs)
                rc.SerializeRPCBag(objBag)
            Finally
                If Not dr Is Nothing Then dr.Dispose()
            End Try
        Catch ex As Exception
            ' The single sale ID is logged, which is enough to rerun the same call when
            ' investigating.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActARSaleID {1}. Client State is {2}", sCurrentAction, iActARSaleID, State), ex)
            rc.SerializeErrorParam("Failed to retrieve Direct Bill Entry Information.  This error has been logged on the server, please Contact Support.")
        End Try

        Return rc
    End Function

    ''' <summary>
    ''' Loads transfer-credit data from one client journal entry for a target client given by
    ''' iToClientID.
    ''' </summary>
    Private Function GetTransferCreditInformation(ByVal iActClientJournalEntryID As Integer, ByVal iToClientID As Integer) As CPhxParam
        Dim sCurrentAction As String = String.Empty
        Dim cmdSQL As New SqlClient.SqlCommand


        Dim objBag As New CRPCBag
        Dim colRs As New Collection
        Dim rs As ADODB.Recordset
        Dim iNumResultSets As Integer
        Dim dr As IDataReader

        Dim rc As New CPhxParam

        Try
            With cmdSQL
                sCurrentAction = "Building command object"
                .CommandText = "sACT_frmTransferCredit_Load"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@ActClientJournalEntryID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActClientJournalEntryID

                .Parameters.Add("@ToClientID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iToClientID
            End With

            sCurrentAction = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmdSQL)

            Try
                sCurrentAction = "Converting to ADO classic recordset"
                Do
                    rs = CADOConverter.DataReaderToRecordset(dr)
                    colRs.Add(rs)
                    iNumResultSets = iNumResultSets + 1
                Loop While dr.NextResult
                objBag.AddInteger(iNumResultSets)
                objBag.AddRsCollection(colRs)
                rc.SerializeRPCBag(objBag)
            Finally
                If Not dr Is Nothing Then dr.Dispose()
            End Try
        Catch ex As Exception
            ' Only the journal entry ID is logged; the target client ID is not recorded when this
            ' call fails.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActClientJournalEntryID {1}. Client State is {2}", sCurrentAction, iActClientJournalEntryID, State), ex)
            rc.SerializeErrorParam("Failed to retrieve Transfer Credit Information.  This error has been logged on the server, please Contact Support.")
        End Try

        Return rc
    End Function

End Class
