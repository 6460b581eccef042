' Server-side handlers for accounting client calls: each one either runs a single stored procedure
' or adds a request to the agency's process manager, and returns the outcome as a serialized
' CPhxParam. The stored-procedure handlers share one path: build a SqlCommand whose first
' parameter, @EntityID, comes from miEntityID; run it through mclsAgency.DatabaseProxy; put a
' recordset, Boolean or string into a CRPCBag; and serialize that bag into the returned parameter.
' The process-manager handlers build an ObvaNex.CRequest from the agency ID, miEmployeeID,
' miEntityID and the call's filters, and return only the process ID that AddRequest yields. Every
' handler updates a sCurrentProcess label before each step, so a logged error names the step that
' failed. GetTransactionDefaults and GetTransactionListRecord report failures inside the returned
' parameter, while every other handler throws a new exception.
Imports System.Data.SqlClient
Imports PhxLibS
Imports MelviVan.CADOConverter
Imports ObvaNex

Partial Public Class CAccounting : Implements PhxLibS.IPhxHandler


#Region "Get Profile Information"

    ''' <summary>
    ''' Gets the address information for a profile
    ''' </summary>
    ''' <param name="iProfileID">ProfileID of the profile</param>
    ''' <param name="iAddressTypeID">AddressTypeID</param>
    ''' <returns>Serialized ADO disconnected recordsets</returns>
    ''' <remarks>Called from the client module: CAddress.GetProfileAddress()</remarks>
    Private Function GetProfileAddress(ByVal iProfileID As Integer, ByVal iAddressTypeID As Integer) As PhxLibS.CPhxParam

        ' ** variable declaration
        Dim clsPhxParam As New PhxLibS.CPhxParam
        ' Collects the single recordset this call produces; it is serialized into clsPhxParam only
        ' after the reader has been converted.
        Dim clsRPCBag As New MelviVan.CRPCBag
        ' Names the step in progress so the catch block can log whether building, executing or
        ' converting failed.
        Dim sCurrentProcess As String = String.Empty

        ' Any failure is logged with the profile ID and client State and then rethrown, so the
        ' caller never receives a partly filled parameter.
        Try

            ' ** build sql command object
            Using cmdGet As New System.Data.SqlClient.SqlCommand("sSYS_SelProfileAddress")

                ' Parameters are added in the order the procedure declares them; each Value is set
                ' through Parameters(Count - 1), which is always the parameter just added.
                With cmdGet

                    sCurrentProcess = "Building command object"

                    ' Without StoredProcedure, the name would run as a plain text batch and the
                    ' parameters would not reach the procedure's arguments.
                    .CommandType = CommandType.StoredProcedure

                    ' The entity comes from the instance field miEntityID, not from the caller, so
                    ' the lookup is scoped to the entity held by this instance.
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@ProfileID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iProfileID

                    .Parameters.Add("@AddressTypeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iAddressTypeID

                End With

                sCurrentProcess = "Executing SQL"
                ' The command carries no connection of its own; execution is handed to the
                ' agency's database proxy, and the Using block closes the reader after conversion.
                Using drAddress As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdGet)

                    sCurrentProcess = "Converting to ADO classic recordset"
                    ' DataReaderToRecordset must read the rows while the reader is still open, so
                    ' it runs inside this Using block; the client receives the rows as a
                    ' disconnected ADO classic recordset.
                    clsRPCBag.AddRecordSet(DataReaderToRecordset(drAddress))
                    clsPhxParam.SerializeRPCBag(clsRPCBag)

                End Using

            End Using

        Catch clsEx As Exception
            ' The log line joins the step, the profile ID and State; for example, a timeout during
            ' execution for profile 42 logs "Exception raised while Executing SQL for ProfileID
            ' 42. Client State is ...".
            mclsLog.LogError(String.Format("Exception raised while {0} for ProfileID {1}. Client State is {2}", sCurrentProcess,
                             iProfileID, State), clsEx)
            ' The client sees only this generic text; the original exception is kept as
            ' InnerException for server-side diagnosis.
            Throw New Exception("Failed to Get Profile Address.  This error has been logged on the server, please Contact Support.", clsEx)
        End Try

        ' Reached only when the Try block completes, because the catch block always throws.
        Return clsPhxParam

    End Function

#End Region

#Region "AR"

    ''' <summary>
    ''' Determines if a Payment has been applied to the Invoice.
    ''' </summary>
    ''' <param name="iActARSaleID">ActARSaleID of the Invoice.</param>
    ''' <returns>Serialized output of the Result.</returns>
    ''' <remarks>Called from the client module: CAccounting.HasAPaymentBeenApplied()</remarks>
    Private Function HasAPaymentBeenApplied(ByVal iActARSaleID As Integer) As PhxLibS.CPhxParam

        ' ** variable declaration
        Dim clsPhxParam As New PhxLibS.CPhxParam
        ' Carries one Boolean, taken from the procedure's @Result output parameter.
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sCurrentProcess As String = String.Empty

        ' Failures are logged with the invoice's ActARSaleID and rethrown as a new exception
        ' wrapping the original.
        Try

            ' ** build sql command object
            Using cmdGet As New SqlCommand("sACT_HasAPaymentBeenApplied")

                With cmdGet

                    sCurrentProcess = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@ActARSaleID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActARSaleID

                    ' An output Bit with no input value; the procedure sets it, and it can only be
                    ' read after ExecuteNonQuery returns.
                    .Parameters.Add("@Result", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                sCurrentProcess = "Executing SQL"
                ' A non-query call is enough because the answer comes back through @Result, not as
                ' rows.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdGet)

                ' The Bit is handed to AddBoolean as returned, so 1 reaches the client as True and
                ' 0 as False.
                clsRPCBag.AddBoolean(cmdGet.Parameters("@Result").Value)

                clsPhxParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch clsEx As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ActARSaleID {1}. Client State is {2}", sCurrentProcess, iActARSaleID, State), clsEx)
            ' Hides the original exception behind a generic message but keeps it as
            ' InnerException.
            Throw New Exception("Failed to Determine if a Payment has been Applied.  This error has been logged on the server, please Contact Support.", clsEx)
        End Try

        Return clsPhxParam

    End Function

#End Region 'AR

#Region "AP"

    ''' <summary>
    ''' Gets the Employee Check Prompt AcctName field for the ACT_AE_List record
    ''' </summary>
    ''' <param name="iActAEListID">ActAEListID of the ACT_AE_List record.</param>
    ''' <returns>Serialized output of the AcctName field.</returns>
    ''' <remarks>Called from the client module: CAccounting.GetEmployeeCheckPromptAcctName()</remarks>
    Private Function GetEmployeeCheckPromptAcctName(ByVal iActAEListID As Integer) As PhxLibS.CPhxParam

        ' ** variable declaration
        Dim clsPhxParam As New PhxLibS.CPhxParam
        ' Carries one string: the account name read from @AcctName.
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sCurrentProcess As String = String.Empty

        Try

            ' ** build sql command object
            Using cmdGet As New SqlCommand("sACT_GetEmployeeCheckPromptAcctName")

                With cmdGet

                    sCurrentProcess = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@ActAEListID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActAEListID

                    ' A variable-length output parameter needs an explicit size for SqlClient to
                    ' return it; at 30, the name read back holds at most 30 characters.
                    .Parameters.Add("@AcctName", SqlDbType.VarChar, 30)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                sCurrentProcess = "Executing SQL"
                ' Run as a non-query because the name is returned through @AcctName rather than a
                ' result set.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdGet)

                ' A NULL name is sent as String.Empty, so the client always receives a string and
                ' never DBNull.
                clsRPCBag.AddString(IIf(IsDBNull(cmdGet.Parameters("@AcctName").Value), String.Empty, cmdGet.Parameters("@AcctName").Value))

                clsPhxParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch clsEx As Exception
            ' The log names the ActAEListID; the caller gets a new exception wrapping the
            ' original.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActAEListID {1}. Client State is {2}", sCurrentProcess, iActAEListID, State), clsEx)
            Throw New Exception("Failed to Get Employee Check Prompt Account Name.  This error has been logged on the server, please Contact Support.", clsEx)
        End Try

        Return clsPhxParam

    End Function

#End Region 'AP

#Region "AE"

#Region "Bank"

    '''*********************************************************************
    '''* Summary: GetTransactionDefaults Method that will return the 
    '''*          ACT_Transaction_List recordset for all relevant records.
    ''' *
    '''* Params: I Int iActTransactionListID - ActTransactionListID
    ''' *
    '''* Returns: Serialized ADO disconnected recordsets
    ''' *
    ''' * Called From: CAccounting.GetTransactionDefaults
    ''' *
    ''' ********************************************************************
    Private Function GetTransactionDefaults(ByVal iActTransactionListID As Integer) As PhxLibS.CPhxParam

        ' ** variable declaration
        Dim clsPhxParam As New PhxLibS.CPhxParam
        ' Created empty; the procedure name is assigned through CommandText below instead of the
        ' constructor.
        Dim cmdGet As New SqlCommand
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sCurrentProcess As String = String.Empty

        ' Unlike the handlers above, a failure here is not rethrown: it is logged, and an error
        ' message is serialized into the same CPhxParam, which is still returned.
        Try

            With cmdGet

                sCurrentProcess = "Building command object"

                .CommandText = "sACT_SelTransactionDefaults"
                .CommandType = CommandType.StoredProcedure

                ' Only two inputs are sent: the instance's entity and the caller's transaction
                ' list ID.
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@ActTransactionListID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iActTransactionListID

            End With

            sCurrentProcess = "Executing SQL"
            ' The reader is converted before the Using block closes it; the client receives the
            ' rows as an ADO classic recordset.
            Using drGet As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdGet)

                sCurrentProcess = "Converting to ADO classic recordset"
                clsRPCBag.AddRecordSet(DataReaderToRecordset(drGet))
                clsPhxParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch clsEx As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ActTransactionListID {1}. Client State is {2}", sCurrentProcess, iActTransactionListID, State), clsEx)
            ' The client learns of the failure only through this fixed text from
            ' SerializeErrorParam; the exception itself stays in the server log.
            clsPhxParam.SerializeErrorParam("Failed to Retrieve the Transaction Defaults.  This error has been logged on the server, please Contact Support.")
        End Try

        ' Returned on both paths: holding the recordset after success, or the error text after a
        ' logged failure.
        Return clsPhxParam

    End Function

    ''' <summary>
    ''' Gets the transaction list record for the given transaction type.
    ''' </summary>
    ''' <param name="sTrnType">String containing the Transaction type to search by.</param>
    ''' <returns>Serialized ADO disconnected recordsets of the Transaction List Record.</returns>
    ''' <remarks>Called from the client module: CTransactions.vb/GetTransactionListRecord()</remarks>
    Private Function GetTransactionListRecord(ByVal sTrnType As String) As PhxLibS.CPhxParam

        ' ** variable declaration
        Dim clsPhxParam As New PhxLibS.CPhxParam
        ' Like GetTransactionDefaults, this handler reports errors through the returned parameter
        ' rather than throwing.
        Dim cmdGet As New SqlCommand
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sCurrentProcess As String = String.Empty

        Try
            With cmdGet

                sCurrentProcess = "Building command object"

                .CommandText = "sACT_SelTransactionListRecord"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                ' Sized at three characters, and SqlClient sends at most Size characters for a
                ' variable-length input; a longer sTrnType such as "ABCD" is looked up as "ABC".
                .Parameters.Add("@TrnType", SqlDbType.VarChar, 3)
                .Parameters(.Parameters.Count - 1).Value = sTrnType

            End With

            sCurrentProcess = "Executing SQL"
            ' The reader returned by the proxy is converted inside the Using block, then closed.
            Using drGet As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmdGet)
                sCurrentProcess = "Converting to ADO classic recordset"

                clsRPCBag.AddRecordSet(DataReaderToRecordset(drGet))
                clsPhxParam.SerializeRPCBag(clsRPCBag)
            End Using
        Catch clsEx As Exception
            ' The transaction type, not an ID, identifies the failed lookup in the log.
            mclsLog.LogError(String.Format("Exception raised while {0} for TrnType {1}. Client State is {2}", sCurrentProcess, sTrnType, State), clsEx)
            clsPhxParam.SerializeErrorParam("Failed to Retrieve the Transaction List Record.  This error has been logged on the server, please Contact Support.")
        End Try

        ' Carries either the recordset or the serialized error text; the caller has to check which
        ' one it received.
        Return clsPhxParam
    End Function 'GetTransactionListRecord


#End Region 'Bank

#Region "GL"

    ''' <summary>
    ''' Determines if ChartOfAcctNo is in an Alterable Range of ACT_Range.
    ''' </summary>
    ''' <param name="iChartOfAcctNo">ChartOfAcctNo of the Chart of Account being checked.</param>
    ''' <returns>Serialized output of the Result.</returns>
    ''' <remarks>Called from the client module: CChartOfAcct.IsAcctNoInAnAlterableRange()</remarks>
    Private Function IsAcctNoInAnAlterableRange(ByVal iChartOfAcctNo As Integer) As PhxLibS.CPhxParam

        ' ** variable declaration
        Dim clsPhxParam As New PhxLibS.CPhxParam
        ' Carries one Boolean from the procedure's @Result output.
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sCurrentProcess As String = String.Empty

        ' Errors are logged with the chart-of-account number and rethrown with the original as
        ' InnerException.
        Try

            ' ** build sql command object
            Using cmdGet As New SqlCommand("sACT_IsAcctNoInAnAlterableRange")

                With cmdGet

                    sCurrentProcess = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@ChartOfAcctNo", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iChartOfAcctNo

                    ' The procedure writes this Bit; it is read only after the call returns.
                    .Parameters.Add("@Result", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                sCurrentProcess = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdGet)

                ' The Bit is forwarded as the procedure set it, so the client receives True or
                ' False.
                clsRPCBag.AddBoolean(cmdGet.Parameters("@Result").Value)

                clsPhxParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch clsEx As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for ChartOfAcctNo {1}. Client State is {2}", sCurrentProcess, iChartOfAcctNo, State), clsEx)
            Throw New Exception("Failed to Determine if the Account Number is in an Alterable Range.  This error has been logged on the server, please Contact Support.", clsEx)
        End Try

        Return clsPhxParam

    End Function

#End Region 'GL

#Region "Market"

    ''' <summary>
    ''' Gets the EMP Market Information Commission Value for an employee
    ''' </summary>
    ''' <param name="iCommEmployeeID">CommEmployeeID</param>
    ''' <returns>Serialized Commission Amount.</returns>
    ''' <remarks>Called from the client module: CMarket.GetDefaultEmployeeCommission()</remarks>
    Private Function GetDefaultEmployeeCommission(ByVal iCommEmployeeID As Integer, ByVal iCompany_ProfileID As Integer, ByVal sActTransactionListID As String, ByVal sTermType As String,
                                                  ByVal sPolLOBID As String, ByVal dPremiumAmt As Decimal, ByVal dCommissionAmt As Decimal) As PhxLibS.CPhxParam

        ' ** variable declaration
        Dim clsPhxParam As New PhxLibS.CPhxParam
        ' Carries the employee commission amount, added to the bag through AddString rather than
        ' as a number.
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sCurrentProcess As String = String.Empty

        ' The error log names only CommEmployeeID, although seven caller values reach the
        ' procedure.
        Try

            ' ** build sql command object
            Using cmdGet As New SqlCommand("sACT_GetDefaultEmployeeCommission")

                With cmdGet

                    sCurrentProcess = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@CommEmployeeID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iCommEmployeeID

                    .Parameters.Add("@Company_ProfileID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iCompany_ProfileID

                    .Parameters.Add("@ActTransactionListID", SqlDbType.Int)
                    ' "0", an empty string and Nothing (which VB's string "=" treats as equal to
                    ' String.Empty) all become DBNull, so the procedure gets NULL instead of 0.
                    ' Other text, for example "15", is sent as-is, and SqlClient converts it to
                    ' Int when the command runs.
                    .Parameters(.Parameters.Count - 1).Value = IIf(sActTransactionListID = "0" Or sActTransactionListID = String.Empty, DBNull.Value, sActTransactionListID)

                    ' A single-character term type; SqlClient sends at most one character.
                    .Parameters.Add("@TermType", SqlDbType.Char, 1)
                    .Parameters(.Parameters.Count - 1).Value = sTermType

                    .Parameters.Add("@PolLOBID", SqlDbType.SmallInt)
                    ' The same "0"-or-empty-to-NULL rule applies. Any other text must convert to a
                    ' SmallInt (-32768 to 32767), or the command fails during the "Executing SQL"
                    ' step.
                    .Parameters(.Parameters.Count - 1).Value = IIf(sPolLOBID = "0" Or sPolLOBID = String.Empty, DBNull.Value, sPolLOBID)

                    ' The Decimal amounts are sent as Money parameters without rounding in this
                    ' code.
                    .Parameters.Add("@PremiumAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dPremiumAmt

                    .Parameters.Add("@CommissionAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dCommissionAmt

                    ' Output only: the procedure writes the computed employee commission here.
                    .Parameters.Add("@EmpCommissionAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                sCurrentProcess = "Executing SQL"
                ' A non-query call, because the amount comes back through @EmpCommissionAmt.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdGet)

                ' A NULL commission is reported as 0; any other Money value is passed on as the
                ' procedure returned it.
                clsRPCBag.AddString(IIf(IsDBNull(cmdGet.Parameters("@EmpCommissionAmt").Value), 0, cmdGet.Parameters("@EmpCommissionAmt").Value))

                clsPhxParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch clsEx As Exception
            ' Logged under CommEmployeeID and rethrown with the original as InnerException.
            mclsLog.LogError(String.Format("Exception raised while {0} for CommEmployeeID {1}. Client State is {2}", sCurrentProcess, iCommEmployeeID, State), clsEx)
            Throw New Exception("Failed to Get Default Employee Commission.  This error has been logged on the server, please Contact Support.", clsEx)
        End Try

        Return clsPhxParam

    End Function

    ''' <summary>
    ''' Gets the XACT_Calculation record(s) for the Agency where ActTransactionListID = @iActTransactionListID for a specific company and the ActTrnSubTypeListID matches and/or is NULL.
    ''' </summary>
    ''' <param name="iCompanyID">iCompanyID of the company whose information you're getting.</param>
    ''' <param name="sActTransactionListID">iActTransactionListID of the transaction.</param>
    ''' <param name="sActTrnSubTypeListID">iActTrnSubTypeListID of the transaction.</param>
    ''' <param name="sPolLOBID">Policy LOB ID.</param>
    ''' <param name="sBillType">Billing Type.</param>
    ''' <param name="sCompanyProduct">Company Product.</param>
    ''' <param name="dAmount">Premium Amount.</param>
    ''' <returns>Serialized Agency Commission Amount.</returns>
    ''' <remarks>Called from the client module: CMarket.GetDefaultAgencyCommission()</remarks>
    ''' <history>
    '''     Accounting Changes, added Amount
    ''' </history>
    Private Function GetDefaultAgencyCommission(ByVal iCompanyID As Integer, ByVal sActTransactionListID As String, ByVal sActTrnSubTypeListID As String, ByVal sPolLOBID As String,
                                                ByVal sBillType As String, ByVal sCompanyProduct As String, ByVal dAmount As Decimal) As PhxLibS.CPhxParam

        ' ** variable declaration
        Dim clsPhxParam As New PhxLibS.CPhxParam
        ' Carries the agency commission amount from @AgencyCommissionAmt.
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sCurrentProcess As String = String.Empty

        ' Failures are logged under the CompanyID and rethrown behind a generic message.
        Try

            ' ** build sql command object
            Using cmdGet As New SqlCommand("sACT_GetDefaultAgencyCommission")

                With cmdGet

                    sCurrentProcess = "Building command object"

                    .CommandType = CommandType.StoredProcedure

                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    .Parameters.Add("@CompanyID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iCompanyID

                    .Parameters.Add("@ActTransactionListID", SqlDbType.Int)
                    ' "0", "" or Nothing becomes NULL; for example, "7" is sent as text and
                    ' converted to Int by SqlClient.
                    .Parameters(.Parameters.Count - 1).Value = IIf(sActTransactionListID = "0" Or sActTransactionListID = String.Empty, DBNull.Value, sActTransactionListID)

                    .Parameters.Add("@ActTrnSubTypeListID", SqlDbType.Int)
                    ' The sub-type follows the same rule, so a caller passing "0" and one passing
                    ' "" produce the same NULL argument.
                    .Parameters(.Parameters.Count - 1).Value = IIf(sActTrnSubTypeListID = "0" Or sActTrnSubTypeListID = String.Empty, DBNull.Value, sActTrnSubTypeListID)

                    .Parameters.Add("@PolLOBID", SqlDbType.SmallInt)
                    ' A numeric line-of-business text must fit SmallInt; "0" or empty becomes
                    ' NULL.
                    .Parameters(.Parameters.Count - 1).Value = IIf(sPolLOBID = "0" Or sPolLOBID = String.Empty, DBNull.Value, sPolLOBID)

                    ' Fixed-width bill type; at most two characters are sent.
                    .Parameters.Add("@BillType", SqlDbType.Char, 2)
                    .Parameters(.Parameters.Count - 1).Value = sBillType

                    ' At most 20 characters of the company product are sent.
                    .Parameters.Add("@CompanyProduct", SqlDbType.VarChar, 20)
                    .Parameters(.Parameters.Count - 1).Value = sCompanyProduct

                    ' The amount passed to the procedure with the other matching criteria.
                    .Parameters.Add("@Amount", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Value = dAmount

                    ' Output only: the procedure writes the agency commission here.
                    .Parameters.Add("@AgencyCommissionAmt", SqlDbType.Money)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                sCurrentProcess = "Executing SQL"
                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdGet)

                ' A NULL agency commission is sent to the client as 0, so the caller never
                ' receives DBNull.
                clsRPCBag.AddString(IIf(IsDBNull(cmdGet.Parameters("@AgencyCommissionAmt").Value), 0, cmdGet.Parameters("@AgencyCommissionAmt").Value))

                clsPhxParam.SerializeRPCBag(clsRPCBag)

            End Using

        Catch clsEx As Exception
            mclsLog.LogError(String.Format("Exception raised while {0} for CompanyID {1}. Client State is {2}", sCurrentProcess, iCompanyID, State), clsEx)
            Throw New Exception("Failed to Get Default Agency Commission.  This error has been logged on the server, please Contact Support.", clsEx)
        End Try

        Return clsPhxParam

    End Function

#End Region 'Market


#End Region 'AE

#Region "HelperFunctionsForUsingProcessManager"

#Region "Client"

    '''*********************************************************************
    '''* Summary: GetBankScreenInformationUsingPM Method that will find the Bank Screen Information
    ''' ********************************************************************
    Private Function GetBankScreenInformationUsingPM(ByVal iBank_ActChartOfAcctID As Integer, ByVal sCode As String, ByVal dtStartDt As Date, ByVal dtEndDt As Date) As PhxLibS.CPhxParam

        ' ** variable declaration
        Dim clsPhxParam As New PhxLibS.CPhxParam
        ' Carries only the Long process ID from AddRequest; this call returns no screen data.
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sCurrentProcess As String = ""

        ' Failures are logged and rethrown with the method name as a prefix; the original
        ' exception travels only as text through ToString, not as InnerException.
        Try
            Dim lngProcessID As Long
            Dim clsRequest As ObvaNex.CRequest

            ' ** Create a Request for the Server Process Manager
            sCurrentProcess = "Creating Accounting Process Manager Request"
            ' The request combines the agency ID, a literal 0, this instance's employee and entity
            ' fields, and the caller's bank account ID, code and date range.
            clsRequest = ObvaNex.CRequestBuilder.CreateBankScreenInformationRequest(mclsAgency.ID, 0, miEmployeeID,
                         miEntityID, iBank_ActChartOfAcctID, sCode, dtStartDt, dtEndDt)

            ' ** Adding the Request to the Server Process Manager
            sCurrentProcess = "Returning ProcessID through Request"
            ' The label is set before AddRequest, so a failure while adding or serializing is
            ' logged as "Returning ProcessID through Request".
            lngProcessID = mclsAgency.ProcessManager.AddRequest(clsRequest)
            ' The process ID is the only value the client gets back from this call.
            clsRPCBag.AddLong(lngProcessID)

            clsPhxParam.SerializeRPCBag(clsRPCBag)

        Catch clsEx As Exception
            ' The message names the failed step and the bank account ID; the same text is logged
            ' and rethrown.
            Dim sMsg As String = String.Format("Exception raised while {0} in Getting the Bank Screen Information for Bank_ActChartOfAcctID {1}", sCurrentProcess, iBank_ActChartOfAcctID)
            mclsLog.LogError(sMsg, clsEx)
            ' The thrown text also includes the original exception's full ToString output,
            ' including its stack trace.
            Throw New Exception("CAccounting.GetBankScreenInformationUsingPM: " & sMsg & System.Environment.NewLine & clsEx.ToString)
        End Try

        ' Reached only on success, holding just the process ID.
        Return clsPhxParam

    End Function

    '''*********************************************************************
    '''* Summary: GetVendorScreenInformationUsingPM Method that will find the Vendor Screen Information
    ''' ********************************************************************
    Public Function GetVendorScreenInformationUsingPM(ByVal iVendorID As Integer, ByVal sCode As String, ByVal dtStartDt As Date, ByVal dtEndDt As Date) As PhxLibS.CPhxParam

        ' ** variable declaration
        Dim clsPhxParam As New PhxLibS.CPhxParam
        ' Public, unlike its siblings, so it can be called from outside the class; otherwise it
        ' follows the same request path.
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sCurrentProcess As String = ""

        Try
            Dim lngProcessID As Long
            Dim clsRequest As ObvaNex.CRequest

            ' ** Create a Request for the Server Process Manager
            sCurrentProcess = "Creating Accounting Process Manager Request"
            ' The vendor ID takes the place of the bank account ID; the code and date range pass
            ' through unchanged.
            clsRequest = ObvaNex.CRequestBuilder.CreateVendorScreenInformationRequest(mclsAgency.ID, 0, miEmployeeID, miEntityID, iVendorID, sCode, dtStartDt, dtEndDt)

            ' ** Adding the Request to the Server Process Manager
            sCurrentProcess = "Returning ProcessID through Request"
            ' AddRequest yields the Long ID that is packed into the bag below.
            lngProcessID = mclsAgency.ProcessManager.AddRequest(clsRequest)
            clsRPCBag.AddLong(lngProcessID)

            clsPhxParam.SerializeRPCBag(clsRPCBag)

        Catch clsEx As Exception
            ' Logged under the VendorID, then rethrown with the method-name prefix.
            Dim sMsg As String = String.Format("Exception raised while {0} in Getting the Vendor Screen Information for VendorID {1}", sCurrentProcess, iVendorID)
            mclsLog.LogError(sMsg, clsEx)
            Throw New Exception("CAccounting.GetVendorScreenInformationUsingPM: " & sMsg & System.Environment.NewLine & clsEx.ToString)
        End Try

        Return clsPhxParam

    End Function

    '''*********************************************************************
    '''* Summary: GetCompanyScreenInformationUsingPM Method that will find the Company Screen Information
    ''' ********************************************************************
    Private Function GetCompanyScreenInformationUsingPM(ByVal iCompanyID As Integer, ByVal sCode As String, ByVal dtStartDt As Date, ByVal dtEndDt As Date) As PhxLibS.CPhxParam

        ' ** variable declaration
        Dim clsPhxParam As New PhxLibS.CPhxParam
        ' Carries only the process ID of the company request.
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sCurrentProcess As String = ""

        Try
            Dim lngProcessID As Long
            Dim clsRequest As ObvaNex.CRequest

            ' ** Create a Request for the Server Process Manager
            sCurrentProcess = "Creating Accounting Process Manager Request"
            ' The same request shape as the vendor and bank handlers, keyed by the company ID.
            clsRequest = ObvaNex.CRequestBuilder.CreateCompanyScreenInformationRequest(mclsAgency.ID, 0, miEmployeeID, miEntityID, iCompanyID, sCode, dtStartDt, dtEndDt)

            ' ** Adding the Request to the Server Process Manager
            sCurrentProcess = "Returning ProcessID through Request"
            ' The process ID returned here is serialized for the client.
            lngProcessID = mclsAgency.ProcessManager.AddRequest(clsRequest)
            clsRPCBag.AddLong(lngProcessID)

            clsPhxParam.SerializeRPCBag(clsRPCBag)

        Catch clsEx As Exception
            ' The CompanyID identifies the failed request in the log.
            Dim sMsg As String = String.Format("Exception raised while {0} in Getting the Company Screen Information for CompanyID {1}", sCurrentProcess, iCompanyID)
            mclsLog.LogError(sMsg, clsEx)
            Throw New Exception("CAccounting.GetCompanyScreenInformationUsingPM: " & sMsg & System.Environment.NewLine & clsEx.ToString)
        End Try

        Return clsPhxParam

    End Function

    '''*********************************************************************
    '''* Summary: GetEmployeeChecksUsingPM Method that will find the Employee Checks
    ''' ********************************************************************
    Private Function GetEmployeeChecksUsingPM(ByVal iChkEmployeeID As Integer, ByVal dtStartDt As Date, ByVal dtEndDt As Date) As PhxLibS.CPhxParam

        ' ** variable declaration
        Dim clsPhxParam As New PhxLibS.CPhxParam
        ' Carries only the process ID of the employee check request.
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sCurrentProcess As String = ""

        Try
            Dim lngProcessID As Long
            Dim clsRequest As ObvaNex.CRequest

            ' ** Create a Request for the Server Process Manager
            sCurrentProcess = "Creating Accounting Process Manager Request"
            ' There is no code argument here, only the check employee ID and the date range.
            clsRequest = ObvaNex.CRequestBuilder.CreateEmployeeChecksRequest(mclsAgency.ID, 0, miEmployeeID, miEntityID, iChkEmployeeID, dtStartDt, dtEndDt)

            ' ** Adding the Request to the Server Process Manager
            sCurrentProcess = "Returning ProcessID through Request"
            ' The ID from AddRequest is the only result returned.
            lngProcessID = mclsAgency.ProcessManager.AddRequest(clsRequest)
            clsRPCBag.AddLong(lngProcessID)

            clsPhxParam.SerializeRPCBag(clsRPCBag)

        Catch clsEx As Exception
            ' The log names ChkEmployeeID, which is separate from the miEmployeeID placed in the
            ' request.
            Dim sMsg As String = String.Format("Exception raised while {0} in Getting the Employee Checks for ChkEmployeeID {1}", sCurrentProcess, iChkEmployeeID)
            mclsLog.LogError(sMsg, clsEx)
            Throw New Exception("CAccounting.GetEmployeeChecksUsingPM: " & sMsg & System.Environment.NewLine & clsEx.ToString)
        End Try

        Return clsPhxParam

    End Function

    '''*********************************************************************
    '''* Summary: GetMiscellaneousChecksUsingPM Method that will find the Miscellaneous Checks
    ''' ********************************************************************
    Private Function GetMiscellaneousChecksUsingPM(ByVal dtStartDt As Date, ByVal dtEndDt As Date) As PhxLibS.CPhxParam

        ' ** variable declaration
        Dim clsPhxParam As New PhxLibS.CPhxParam
        ' Carries only the process ID of the miscellaneous check request.
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sCurrentProcess As String = ""

        Try
            Dim lngProcessID As Long
            Dim clsRequest As ObvaNex.CRequest

            ' ** Create a Request for the Server Process Manager
            sCurrentProcess = "Creating Accounting Process Manager Request"
            ' Only the date range narrows this request, beyond the agency, employee and entity
            ' fields.
            clsRequest = ObvaNex.CRequestBuilder.CreateMiscellaneousChecksRequest(mclsAgency.ID, 0, miEmployeeID, miEntityID, dtStartDt, dtEndDt)

            ' ** Adding the Request to the Server Process Manager
            sCurrentProcess = "Returning ProcessID through Request"
            ' AddRequest returns the ID that the client receives.
            lngProcessID = mclsAgency.ProcessManager.AddRequest(clsRequest)
            clsRPCBag.AddLong(lngProcessID)

            clsPhxParam.SerializeRPCBag(clsRPCBag)

        Catch clsEx As Exception
            ' With no key parameter of its own, the log uses the instance's miEntityID.
            Dim sMsg As String = String.Format("Exception raised while {0} in Getting the Miscellaneous Checks for EntityID {1}", sCurrentProcess, miEntityID)
            mclsLog.LogError(sMsg, clsEx)
            Throw New Exception("CAccounting.GetMiscellaneousChecksUsingPM: " & sMsg & System.Environment.NewLine & clsEx.ToString)
        End Try

        Return clsPhxParam

    End Function

    '''*********************************************************************
    '''* Summary: GetMiscellaneousReceiptsUsingPM Method that will find the Journal Entries for Misc Receipts
    ''' ********************************************************************
    Private Function GetMiscellaneousReceiptsUsingPM(ByVal dtStartDt As Date, ByVal dtEndDt As Date) As PhxLibS.CPhxParam

        ' ** variable declaration
        Dim clsPhxParam As New PhxLibS.CPhxParam
        ' Carries only the process ID of the miscellaneous receipts request.
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sCurrentProcess As String = ""

        Try
            Dim lngProcessID As Long
            Dim clsRequest As ObvaNex.CRequest

            ' ** Create a Request for the Server Process Manager
            sCurrentProcess = "Creating Accounting Process Manager Request"
            ' Filtered by the date range alone, besides the instance fields.
            clsRequest = ObvaNex.CRequestBuilder.CreateMiscellaneousReceiptsRequest(mclsAgency.ID, 0, miEmployeeID, miEntityID, dtStartDt, dtEndDt)

            ' ** Adding the Request to the Server Process Manager
            sCurrentProcess = "Returning ProcessID through Request"
            ' The returned ID is packed into the bag as a Long.
            lngProcessID = mclsAgency.ProcessManager.AddRequest(clsRequest)
            clsRPCBag.AddLong(lngProcessID)

            clsPhxParam.SerializeRPCBag(clsRPCBag)

        Catch clsEx As Exception
            ' Logged under miEntityID, because this call has no other identifying input.
            Dim sMsg As String = String.Format("Exception raised while {0} in Getting the Miscellaneous Receipts for EntityID {1}", sCurrentProcess, miEntityID)
            mclsLog.LogError(sMsg, clsEx)
            Throw New Exception("CAccounting.GetMiscellaneousReceiptsUsingPM: " & sMsg & System.Environment.NewLine & clsEx.ToString)
        End Try

        Return clsPhxParam

    End Function

    '''*********************************************************************
    '''* Summary: GetGeneralJournalEntriesUsingPM Method that will find the General Journal Entries
    ''' ********************************************************************
    Private Function GetGeneralJournalEntriesUsingPM(ByVal dtStartDt As Date, ByVal dtEndDt As Date) As PhxLibS.CPhxParam

        ' ** variable declaration
        Dim clsPhxParam As New PhxLibS.CPhxParam
        ' Carries only the process ID of the general journal request.
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sCurrentProcess As String = ""

        Try
            Dim lngProcessID As Long
            Dim clsRequest As ObvaNex.CRequest

            ' ** Create a Request for the Server Process Manager
            sCurrentProcess = "Creating Accounting Process Manager Request"
            ' Like the miscellaneous handlers, the date range is the only caller filter.
            clsRequest = ObvaNex.CRequestBuilder.CreateGeneralJournalEntriesRequest(mclsAgency.ID, 0, miEmployeeID, miEntityID, dtStartDt, dtEndDt)

            ' ** Adding the Request to the Server Process Manager
            sCurrentProcess = "Returning ProcessID through Request"
            ' The ID from AddRequest goes back to the client.
            lngProcessID = mclsAgency.ProcessManager.AddRequest(clsRequest)
            clsRPCBag.AddLong(lngProcessID)

            clsPhxParam.SerializeRPCBag(clsRPCBag)

        Catch clsEx As Exception
            ' The log identifies the call by miEntityID.
            Dim sMsg As String = String.Format("Exception raised while {0} in Getting the General Journal Entries for EntityID {1}", sCurrentProcess, miEntityID)
            mclsLog.LogError(sMsg, clsEx)
            Throw New Exception("CAccounting.GetGeneralJournalEntriesUsingPM: " & sMsg & System.Environment.NewLine & clsEx.ToString)
        End Try

        Return clsPhxParam

    End Function

    '''*********************************************************************
    '''* Summary: GetJournalEntriesUsingPM Method that will find the Journal Entries of the specified type (Types is a concatenation of several JE Types)
    ''' ********************************************************************
    Private Function GetJournalEntriesUsingPM(ByVal sTypes As String, ByVal dtStartDt As Date, ByVal dtEndDt As Date) As PhxLibS.CPhxParam

        ' ** variable declaration
        Dim clsPhxParam As New PhxLibS.CPhxParam
        ' Carries only the process ID of the journal entry request.
        Dim clsRPCBag As New MelviVan.CRPCBag
        Dim sCurrentProcess As String = ""

        Try
            Dim lngProcessID As Long
            Dim clsRequest As ObvaNex.CRequest

            ' ** Create a Request for the Server Process Manager
            sCurrentProcess = "Creating Accounting Process Manager Request"
            ' sTypes is passed to the builder unchanged as one string, with no splitting or
            ' checking in this method.
            clsRequest = ObvaNex.CRequestBuilder.CreateJournalEntriesRequest(mclsAgency.ID, 0, miEmployeeID, miEntityID, sTypes, dtStartDt, dtEndDt)

            ' ** Adding the Request to the Server Process Manager
            sCurrentProcess = "Returning ProcessID through Request"
            ' AddRequest yields the process ID returned to the client.
            lngProcessID = mclsAgency.ProcessManager.AddRequest(clsRequest)
            clsRPCBag.AddLong(lngProcessID)

            clsPhxParam.SerializeRPCBag(clsRPCBag)

        Catch clsEx As Exception
            ' The whole sTypes string is logged, so the failed combination of types can be seen.
            Dim sMsg As String = String.Format("Exception raised while {0} in Getting the Journal Entries for Types {1}", sCurrentProcess, sTypes)
            mclsLog.LogError(sMsg, clsEx)
            Throw New Exception("CAccounting.GetJournalEntriesUsingPM: " & sMsg & System.Environment.NewLine & clsEx.ToString)
        End Try

        ' Reached only on success, holding just the process ID.
        Return clsPhxParam

    End Function

#End Region

#End Region

End Class
