' Serves accounting requests for one entity by calling SQL Server stored procedures and packing
' the results for the client: month-end lookups and postings, finance charge settings, direct bill
' download companies, screen lists, company reconciliation, commission and withholding copies, and
' installment edits. Every method builds a stored-procedure command whose first parameter is
' @EntityID, taken from miEntityID, and runs it through mclsAgency.DatabaseProxy. Reads convert
' the data reader into a recordset; writes add a single True to a CRPCBag once the call returns.
' Private methods serialize the bag into a CPhxParam, while the public screen methods return the
' bag itself. A local strAction string is advanced before each step, so the entry mclsLog writes
' on failure names the step that broke.
Imports System.Data.SqlClient

Partial Public Class CAccounting
    Implements PhxLibS.IPhxHandler



#Region "Month End Close"

    Private Function GetPeriodByDate(ByVal dtInputDt As Date) As PhxLibS.CPhxParam

        Dim cphParam As New PhxLibS.CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        ' The value held here when an exception occurs is the step named in the log. For example,
        ' an error raised by the procedure logs "Exception raised while Executing SQL for InputDt
        ' ...".
        Dim strAction As String = String.Empty

        Try

            ' The procedure name is passed to the constructor, so only the command type has to be
            ' set below.
            Using sqlCmd As New SqlCommand("sACT_GetPeriodByDate")

                With sqlCmd

                    strAction = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    ' Each value is written through Parameters(Count - 1), which is the parameter
                    ' just added. After @EntityID is added, Count is 1 and index 0 is set; after
                    ' @InputDt, Count is 2 and index 1 is set. Each Add must stay directly paired
                    ' with its value line.
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@InputDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtInputDt

                    .Parameters.Add("@PeriodByDt", SqlDbType.Int)
                    ' No value is sent in. The procedure fills this parameter during execution,
                    ' and it is read only after ExecuteNonQuery returns.
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                strAction = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(sqlCmd)

                ' If the procedure leaves the output NULL, the value is DBNull and CInt throws.
                ' That lands in the Catch below and surfaces as the period lookup failure.
                clsRPCBag.AddLong(CInt(sqlCmd.Parameters("@PeriodByDt").Value))

                cphParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch oExcept As Exception

            mclsLog.LogError(String.Format("Exception raised while {0} for InputDt {1}. Client State is {2}", strAction, dtInputDt, Me.State), oExcept)
            ' This method throws rather than returning an error param, so callers get an exception
            ' instead of a CPhxParam carrying an error.
            Throw New Exception("Failed to get the Period by Date.  This error has been logged on the server, please Contact Support.", oExcept)

        End Try

        Return cphParam

    End Function

    ''' <summary>
    ''' Reads the entity's finance charge settings from sACT_frmFinChg_SelFinChgSettings and returns
    ''' them as one recordset in a serialized bag. Failures do not throw: the error is logged and a
    ''' message is serialized into the same CPhxParam through SerializeErrorParam. The caller must
    ''' therefore inspect the returned param to tell success from failure.
    ''' </summary>
    Private Function GetFinanceChargeSettings() As PhxLibS.CPhxParam

        Dim cphParam As New PhxLibS.CPhxParam
        Dim sqlCmd As New SqlCommand
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim strAction As String = String.Empty

        Try

            With sqlCmd

                strAction = "Building command object"

                .CommandText = "sACT_frmFinChg_SelFinChgSettings"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

            End With

            strAction = "Executing SQL"
            ' The reader is closed when this Using block ends, so the recordset has to be built
            ' from it inside the block.
            Using reader As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

                ' Set before the conversion, so a failure while copying rows is logged separately
                ' from a failure while running the procedure.
                strAction = "Converting to ADO classic recordset"
                clsRPCBag.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(reader))

                ' Serialization happens only after the conversion succeeds. On failure, the Catch
                ' writes an error message into this same param instead.
                cphParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch oExcept As Exception

            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", strAction, miEntityID, Me.State), oExcept)
            cphParam.SerializeErrorParam("Failed to Retrieve Default Finance Charge Settings.  This error has been logged on the server, please Contact Support.")

        End Try

        ' Returned on both paths. After a failure it holds the error message rather than the
        ' recordset.
        Return cphParam

    End Function

    ''' <summary>
    ''' Posts month-end entries for dtEOMDt through sACT_MonthEndEntries_Post, passing the client's
    ''' grid contents in sGridData as one text value, together with iEmployeeID. On success the bag
    ''' holds a single True. There is no False path, because any failure is logged and rethrown with
    ''' the original exception attached.
    ''' </summary>
    Private Function PostMonthEndEntries(ByVal iEmployeeID As Integer, ByVal dtEOMDt As DateTime, ByVal sGridData As String) As PhxLibS.CPhxParam

        Dim cphParam As New PhxLibS.CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim strAction As String = String.Empty

        Try

            Using sqlCmd As New SqlCommand("sACT_MonthEndEntries_Post")

                With sqlCmd

                    strAction = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID
                    .Parameters.Add("@EOMDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtEOMDt
                    ' SqlDbType.Text with no size given, so the whole grid string is sent as one
                    ' value whatever its length.
                    .Parameters.Add("@GridData", SqlDbType.Text)
                    .Parameters(.Parameters.Count - 1).Value = sGridData

                End With

                strAction = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(sqlCmd)

                ' Reached only when ExecuteNonQuery returns without error, so True means the
                ' procedure completed.
                clsRPCBag.AddBoolean(True)
                cphParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch oExcept As Exception

            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", strAction, miEntityID, Me.State), oExcept)
            ' Passing oExcept as the inner exception keeps the database error available to the
            ' caller as well as in the log.
            Throw New Exception("Failed to Post Month End Journal Entries.  This error has been logged on the server, please Contact Support.", oExcept)

        End Try

        Return cphParam

    End Function


#End Region

#Region "BI Direct Bill Download"
    ''' <summary>
    ''' Follows the same read-and-convert pattern as GetFinanceChargeSettings, against
    ''' sACT_frmGridView_SelDBCommDLCompanies. Errors come back as a serialized error param rather
    ''' than an exception.
    ''' </summary>
    Private Function GetDirectBillCommissionDownloadCompanies() As PhxLibS.CPhxParam

        Dim cphParam As New PhxLibS.CPhxParam
        Dim sqlCmd As New SqlCommand
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim strAction As String = String.Empty

        Try

            With sqlCmd

                strAction = "Building command object"

                .CommandText = "sACT_frmGridView_SelDBCommDLCompanies"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

            End With

            ' The parameters are complete at this point, so a failure from here on is logged as a
            ' SQL or conversion problem rather than a command-building one.
            strAction = "Executing SQL"
            Using reader As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

                strAction = "Converting to ADO classic recordset"
                clsRPCBag.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(reader))

                cphParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch oExcept As Exception

            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", strAction, miEntityID, Me.State), oExcept)
            cphParam.SerializeErrorParam("Failed to Retrieve Direct Bill Download Companies.  This error has been logged on the server, please Contact Support.")

        End Try

        Return cphParam

    End Function

#End Region

#Region "Accounting Screens"

#Region "Vendor Screen"

    ''' <summary>
    ''' Returns the vendor screen recordset for iVendorID, filtered by sCode and the dtStartDt to
    ''' dtEndDt range, as a bare CRPCBag rather than a serialized param. On failure it logs the
    ''' vendor ID and throws a new exception that carries only a message. The original error is
    ''' therefore found in the server log, not in the thrown exception.
    ''' </summary>
    Public Function GetVendorScreenInformation(ByVal iVendorID As Integer, _
                                               ByVal sCode As String, _
                                               ByVal dtStartDt As Date, _
                                               ByVal dtEndDt As Date) As MelviVan.CRPCBag

        Dim cphParam As New PhxLibS.CPhxParam
        Dim sqlCmd As New SqlCommand
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim strAction As String = String.Empty

        Try

            With sqlCmd

                strAction = "Building command object"

                .CommandText = "sACT_frmVendor_SelVenScreenInfo"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@VendorID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iVendorID
                ' A fixed two-character parameter. SqlClient cuts a longer string to the parameter
                ' size, so a code of "ABC" would reach the procedure as "AB".
                .Parameters.Add("@Code", SqlDbType.Char, 2)
                .Parameters(.Parameters.Count - 1).Value = sCode
                .Parameters.Add("@StartDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtStartDt
                .Parameters.Add("@EndDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtEndDt

            End With

            strAction = "Executing SQL"
            Using reader As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

                strAction = "Converting to ADO classic recordset"
                clsRPCBag.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(reader))

            End Using

        Catch oExcept As Exception

            ' For example, VendorID 42 failing during conversion logs "Exception raised while
            ' Converting to ADO classic recordset for VendorID 42. Client State is ...", followed
            ' by Me.State.
            mclsLog.LogError(String.Format("Exception raised while {0} for VendorID {1}. Client State is {2}", strAction, iVendorID, Me.State), oExcept)
            Throw New Exception("Failed to Retrieve Vendor Screen Information.  This error has been logged on the server, please Contact Support.")

        End Try

        ' Reached only on success, with the bag holding exactly one recordset.
        Return clsRPCBag

    End Function

#End Region

#Region "Miscellaneous Screen"

    ''' <summary>
    ''' Returns the entity's miscellaneous checks between dtStartDt and dtEndDt as one recordset in
    ''' a bare bag. There is no subject ID to report, so a failure is logged with the EntityID.
    ''' </summary>
    Public Function GetMiscellaneousChecks(ByVal dtStartDt As Date, _
                                           ByVal dtEndDt As Date) As MelviVan.CRPCBag

        Dim cphParam As New PhxLibS.CPhxParam
        Dim sqlCmd As New SqlCommand
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim strAction As String = String.Empty

        Try

            With sqlCmd

                strAction = "Building command object"

                .CommandText = "sACT_frmMisc_SelMiscChecks"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@StartDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtStartDt
                .Parameters.Add("@EndDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtEndDt

            End With

            strAction = "Executing SQL"
            Using reader As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

                strAction = "Converting to ADO classic recordset"
                clsRPCBag.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(reader))

            End Using

        Catch oExcept As Exception

            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", strAction, miEntityID, Me.State), oExcept)
            ' Throws without the inner exception, so only the log records why the read failed.
            Throw New Exception("Failed to Retrieve Miscellaneous Checks.  This error has been logged on the server, please Contact Support.")

        End Try

        Return clsRPCBag

    End Function

    ''' <summary>
    ''' Mirrors GetMiscellaneousChecks for receipts, differing only in the procedure name and the
    ''' messages. A change to one usually needs the same change in the other.
    ''' </summary>
    Public Function GetMiscellaneousReceipts(ByVal dtStartDt As Date, _
                                             ByVal dtEndDt As Date) As MelviVan.CRPCBag

        Dim cphParam As New PhxLibS.CPhxParam
        Dim sqlCmd As New SqlCommand
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim strAction As String = String.Empty

        Try

            With sqlCmd

                strAction = "Building command object"

                .CommandText = "sACT_frmMisc_SelMiscReceipts"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@StartDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtStartDt
                .Parameters.Add("@EndDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtEndDt

            End With

            strAction = "Executing SQL"
            Using reader As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

                strAction = "Converting to ADO classic recordset"
                clsRPCBag.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(reader))

            End Using

        Catch oExcept As Exception

            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", strAction, miEntityID, Me.State), oExcept)
            Throw New Exception("Failed to Retrieve Miscellaneous Receipts.  This error has been logged on the server, please Contact Support.")

        End Try

        Return clsRPCBag

    End Function

#End Region

#Region "Employee Screen"

    ''' <summary>
    ''' Lists checks for iEmployeeID over the date range as one recordset. Errors are logged with
    ''' the employee ID and rethrown as a message-only exception.
    ''' </summary>
    Public Function GetEmployeeChecks(ByVal iEmployeeID As Integer, _
                                      ByVal dtStartDt As Date, _
                                      ByVal dtEndDt As Date) As MelviVan.CRPCBag

        Dim cphParam As New PhxLibS.CPhxParam
        Dim sqlCmd As New SqlCommand
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim strAction As String = String.Empty

        Try

            With sqlCmd

                strAction = "Building command object"

                .CommandText = "sACT_frmEmployee_SelEmployeeChecks"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@EmployeeID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iEmployeeID
                .Parameters.Add("@StartDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtStartDt
                .Parameters.Add("@EndDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtEndDt

            End With

            strAction = "Executing SQL"
            Using reader As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

                strAction = "Converting to ADO classic recordset"
                clsRPCBag.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(reader))

            End Using

        Catch oExcept As Exception

            mclsLog.LogError(String.Format("Exception raised while {0} for EmployeeID {1}. Client State is {2}", strAction, iEmployeeID, Me.State), oExcept)
            Throw New Exception("Failed to Retrieve Employee Checks.  This error has been logged on the server, please Contact Support.")

        End Try

        ' Holds a single recordset when returned; callers that expect more items will not find
        ' them.
        Return clsRPCBag

    End Function

#End Region

#Region "Bank Screen"

    ''' <summary>
    ''' Returns bank screen data for iBank_ActChartOfAcctID, filtered by a two-character code and a
    ''' date range, as one recordset in a bare bag.
    ''' </summary>
    Public Function GetBankScreenInformation(ByVal iBank_ActChartOfAcctID As Integer, _
                                             ByVal sCode As String, _
                                             ByVal dtStartDt As Date, _
                                             ByVal dtEndDt As Date) As MelviVan.CRPCBag

        Dim cphParam As New PhxLibS.CPhxParam
        Dim sqlCmd As New SqlCommand
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim strAction As String = String.Empty

        Try

            With sqlCmd

                strAction = "Building command object"

                .CommandText = "sACT_frmBank_SelBankScreenInfo"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@Bank_ActChartOfAcctID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iBank_ActChartOfAcctID
                ' Has the same two-character limit as the vendor screen's @Code, so longer codes
                ' are shortened before the procedure sees them.
                .Parameters.Add("@Code", SqlDbType.Char, 2)
                .Parameters(.Parameters.Count - 1).Value = sCode
                .Parameters.Add("@StartDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtStartDt
                .Parameters.Add("@EndDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtEndDt

            End With

            strAction = "Executing SQL"
            Using reader As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

                strAction = "Converting to ADO classic recordset"
                clsRPCBag.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(reader))

            End Using

        Catch oExcept As Exception

            mclsLog.LogError(String.Format("Exception raised while {0} for Bank_ActChartOfAcctID {1}. Client State is {2}", strAction, iBank_ActChartOfAcctID, Me.State), oExcept)
            Throw New Exception("Failed to Retrieve Bank Screen Information.  This error has been logged on the server, please Contact Support.")

        End Try

        ' Returned only on success, because the Catch always throws.
        Return clsRPCBag

    End Function

#End Region

#End Region

#Region "Reconciliation Screens"

#Region "Company Agency Bill"

    ''' <summary>
    ''' Reads company reconciliation rows for iCompanyID under seven filters and returns one
    ''' recordset in a bare bag. Only the two Boolean flags are converted before sending; every
    ''' other argument is passed through as given.
    ''' </summary>
    Public Function GetCompanyReconciliationData(ByVal iCompanyID As Integer, _
                                                 ByVal sBilTypeRef As String, _
                                                 ByVal bDisplayPostedInd As Boolean, _
                                                 ByVal dtShowToDt As Date, _
                                                 ByVal bShowAllInd As Boolean, _
                                                 ByVal dtStartDt As Date, _
                                                 ByVal dtEndDt As Date) As MelviVan.CRPCBag

        Dim cphParam As New PhxLibS.CPhxParam
        Dim sqlCmd As New SqlCommand
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim strAction As String = String.Empty

        Try

            With sqlCmd

                strAction = "Building command object"

                .CommandText = "sACT_frmRecon_SelCoReconciliation"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@CompanyID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iCompanyID
                .Parameters.Add("@BilTypeRef", SqlDbType.Char, 2)
                .Parameters(.Parameters.Count - 1).Value = sBilTypeRef
                .Parameters.Add("@DisplayPostedInd", SqlDbType.Bit)
                ' IIf returns Object, so a boxed 1 or 0 is stored rather than a Boolean. With
                ' bDisplayPostedInd True the procedure receives @DisplayPostedInd = 1, and with
                ' False it receives 0. The same mapping applies to @ShowAllInd below.
                .Parameters(.Parameters.Count - 1).Value = IIf(bDisplayPostedInd, 1, 0)
                .Parameters.Add("@ShowToDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtShowToDt
                .Parameters.Add("@ShowAllInd", SqlDbType.Bit)
                .Parameters(.Parameters.Count - 1).Value = IIf(bShowAllInd, 1, 0)
                .Parameters.Add("@StartDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtStartDt
                .Parameters.Add("@EndDt", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = dtEndDt

            End With

            strAction = "Executing SQL"
            Using reader As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sqlCmd)

                strAction = "Converting to ADO classic recordset"
                clsRPCBag.AddRecordSet(MelviVan.CADOConverter.DataReaderToRecordset(reader))

            End Using

        Catch oExcept As Exception

            ' Only iCompanyID is logged, so reproducing a failure needs the other six filter
            ' values from the client side.
            mclsLog.LogError(String.Format("Exception raised while {0} for CompanyID {1}. Client State is {2}", strAction, iCompanyID, Me.State), oExcept)
            Throw New Exception("Failed to Retrieve Company Reconciliation Data.  This error has been logged on the server, please Contact Support.")

        End Try

        ' Reached only when the read and the conversion both succeed.
        Return clsRPCBag

    End Function

#End Region

#Region "Render Commission Screen"

    ''' <summary>
    ''' Copies the commissions of iFromEmployeeID to the employees named in sToEmployeeIDList
    ''' through sACT_CopyEmployeeCommissions. The target list is passed as one string with no
    ''' parsing or checking here. A single True is returned on success, and failures are rethrown
    ''' with the inner exception.
    ''' </summary>
    Private Function CopyEmployeeCommissions(ByVal iFromEmployeeID As Integer, _
                                            ByVal sToEmployeeIDList As String) As PhxLibS.CPhxParam

        Dim cphParam As New PhxLibS.CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim strAction As String = String.Empty

        Try

            Using sqlCmd As New SqlCommand("sACT_CopyEmployeeCommissions")

                With sqlCmd

                    strAction = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@FromEmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iFromEmployeeID
                    ' Sized at 1000 characters. A longer list is cut to that size before it
                    ' reaches the procedure, which can lose the trailing IDs.
                    .Parameters.Add("@ToEmployeeIDList", SqlDbType.VarChar, 1000)
                    .Parameters(.Parameters.Count - 1).Value = sToEmployeeIDList

                End With

                strAction = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(sqlCmd)

                clsRPCBag.AddBoolean(True)
                cphParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch oExcept As Exception

            mclsLog.LogError(String.Format("Exception raised while {0} for FromEmployeeID {1}. Client State is {2}", strAction, iFromEmployeeID, Me.State), oExcept)
            ' Wraps oExcept, so the caller still sees the database error after it has been logged.
            Throw New Exception("Failed to Copy Employee Commissions.  This error has been logged on the server, please Contact Support.", oExcept)

        End Try

        Return cphParam

    End Function


#End Region


#Region "Copy Check Withholdings Screen"

    ''' <summary>
    ''' Has the same shape as CopyEmployeeCommissions, but the source is iFromActAEListID instead of
    ''' an employee ID, and the failure log names that source ID.
    ''' </summary>
    Private Function CopyEmployeeCheckWithholdings(ByVal iFromActAEListID As Integer, _
                                                   ByVal sToEmployeeIDList As String) As PhxLibS.CPhxParam

        Dim cphParam As New PhxLibS.CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim strAction As String = String.Empty

        Try

            Using sqlCmd As New SqlCommand("sACT_CopyEmployeeCheckWithholdings")

                With sqlCmd

                    strAction = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@FromActAEListID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iFromActAEListID
                    .Parameters.Add("@ToEmployeeIDList", SqlDbType.VarChar, 1000)
                    .Parameters(.Parameters.Count - 1).Value = sToEmployeeIDList

                End With

                strAction = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(sqlCmd)

                clsRPCBag.AddBoolean(True)
                cphParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch oExcept As Exception

            mclsLog.LogError(String.Format("Exception raised while {0} for FromActAEListID {1}. Client State is {2}", strAction, iFromActAEListID, Me.State), oExcept)
            ' The caller receives an exception rather than a param with False; success is
            ' signalled only by the True in the returned bag.
            Throw New Exception("Failed to Copy Employee Check Withholdings.  This error has been logged on the server, please Contact Support.", oExcept)

        End Try

        Return cphParam

    End Function


#End Region

#End Region
#Region "Company Screen"

    ''' <summary>
    ''' Copies commissions from iFromCompanyID to the companies in sToCompanyIDList through
    ''' sACT_CopyCompanyCommissions. It returns a serialized True on success and rethrows failures
    ''' with the original exception attached.
    ''' </summary>
    Private Function CopyCompanyCommissions(ByVal iFromCompanyID As Integer, _
                                           ByVal sToCompanyIDList As String) As PhxLibS.CPhxParam

        Dim cphParam As New PhxLibS.CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim strAction As String = String.Empty

        Try

            Using sqlCmd As New SqlCommand("sACT_CopyCompanyCommissions")

                With sqlCmd

                    strAction = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@FromCompanyID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iFromCompanyID
                    ' Allows 4000 characters, wider than the 1000 used for the employee lists, so
                    ' longer company lists pass untrimmed.
                    .Parameters.Add("@ToCompanyIDList", SqlDbType.VarChar, 4000)
                    .Parameters(.Parameters.Count - 1).Value = sToCompanyIDList

                End With

                strAction = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(sqlCmd)

                clsRPCBag.AddBoolean(True)
                cphParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch oExcept As Exception

            mclsLog.LogError(String.Format("Exception raised while {0} for FromCompanyID {1}. Client State is {2}", strAction, iFromCompanyID, Me.State), oExcept)
            ' Only the source company ID is logged. The target list is not written to the log, so
            ' it must be traced from the caller.
            Throw New Exception("Failed to Copy Company Commissions.  This error has been logged on the server, please Contact Support.", oExcept)

        End Try

        Return cphParam

    End Function


#End Region

#Region "Policy Screens"

#Region "Billing Tab"

#Region "Installment Screen"

    ''' <summary>
    ''' Applies the installment grid in sGridData to iPolTrackingID through sACT_Installment_Edit,
    ''' passing iEmployeeID as well. Like the other write methods, it returns a serialized single
    ''' True on success and throws a wrapped exception on failure.
    ''' </summary>
    Private Function EditInstallment(ByVal iPolTrackingID As Integer, _
                                     ByVal sGridData As String, _
                                     ByVal iEmployeeID As Integer) As PhxLibS.CPhxParam

        Dim cphParam As New PhxLibS.CPhxParam
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim strAction As String = String.Empty

        Try

            Using sqlCmd As New SqlCommand("sACT_Installment_Edit")

                With sqlCmd

                    strAction = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@PolTrackingID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iPolTrackingID
                    .Parameters.Add("@GridData", SqlDbType.Text)
                    ' Sent as Text, so the full grid string goes to the procedure in one value
                    ' with no size cap set here.
                    .Parameters(.Parameters.Count - 1).Value = sGridData
                    .Parameters.Add("@EmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iEmployeeID

                End With

                strAction = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(sqlCmd)

                ' The flag is added only after the procedure returns without error, so a True in
                ' the bag confirms the edit call completed.
                clsRPCBag.AddBoolean(True)
                cphParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch oExcept As Exception

            mclsLog.LogError(String.Format("Exception raised while {0} for PolTrackingID {1}. Client State is {2}", strAction, iPolTrackingID, Me.State), oExcept)
            ' The failure is logged with the PolTrackingID, and the original exception is kept as
            ' the inner exception for the caller.
            Throw New Exception("Failed to Edit Installment.  This error has been logged on the server, please Contact Support.", oExcept)

        End Try

        Return cphParam

    End Function

#End Region

#End Region


#End Region

End Class
