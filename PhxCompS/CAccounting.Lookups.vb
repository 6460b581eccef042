' Provides single-value and single-recordset lookups for the accounting handler, each scoped to
' the current entity through miEntityID. Every function follows the same path: it builds a
' stored-procedure SqlCommand, runs it through mclsAgency.DatabaseProxy, copies the output
' parameter or result set into a CRPCBag, and serializes that bag into the PhxLibS.CPhxParam it
' returns. A local sCurrentProcessing string records which step is running, so a failure log shows
' whether building or executing the command broke. Failures are logged together with State.
' GetClientInformation writes an error param into its result, while the other functions rethrow a
' new exception that wraps the original.
Imports System.Data.SqlClient
Imports MelviVan
Imports PhxPolEnv
Imports ObvaNex


Partial Public Class CAccounting
    Implements PhxLibS.IPhxHandler

#Region "Class Level Declarations"
#End Region

#Region "Private Methods"

    ' Name: DoesReceiptHaveACJEAttached
    ' Abstract: Function will determine if Specific Receipt Has A Client Journal Entry Attached
    '   Returns True/False
    Private Function DoesReceiptHaveACJEAttached(ByVal iActARPaymentID As Int32) As PhxLibS.CPhxParam

        ' The result object is created before the Try, but on the success path it is only filled
        ' by SerializeRPCBag. Any failure rethrows from the catch block, so a caller never
        ' receives a half-built result from this function.
        Dim clsResult As New PhxLibS.CPhxParam
        Dim clsRPCBag As New CRPCBag
        ' Each function updates this step label before every stage. The catch block reads it to
        ' report how far the work got, for example "Building command object" versus "Executing
        ' SQL".
        Dim sCurrentProcessing As String = String.Empty

        Try

            ' Create the command object for sActDoesReceiptHaveACJEAttached
            Using cmd As New SqlCommand("sACT_DoesReceiptHaveACJEAttached")
                ' Every Add below is followed by a line that indexes Parameters(Count - 1), which
                ' always reaches the parameter just added. Each Add must therefore stay directly
                ' above its value or direction line, or the settings will land on the wrong
                ' parameter.
                With cmd

                    sCurrentProcessing = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    ' @EntityID is always the first parameter in this file and always comes from
                    ' miEntityID, so every lookup is limited to the entity this handler instance
                    ' serves.
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ActARPaymentID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActARPaymentID

                    ' Setup parameters for Result
                    .Parameters.Add("@Result", SqlDbType.Bit)
                    ' No value is assigned because the procedure fills this Bit. Marking it Output
                    ' is what makes the value readable from cmd.Parameters after execution.
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                sCurrentProcessing = "Executing SQL"

                ' ExecuteNonQuery is enough because only the output parameter is read, and its
                ' value is available once the call returns. If the procedure leaves @Result as
                ' DBNull, the Boolean conversion that follows throws and lands in the catch block,
                ' so the client sees a failure rather than False.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

                ' Get the results
                clsRPCBag.AddBoolean(CType(cmd.Parameters("@Result").Value, Boolean))

                ' Return the data
                clsResult.SerializeRPCBag(clsRPCBag)
            End Using

        Catch ex As Exception

            ' The log keeps the full detail: the step, the payment id and State. The exception
            ' thrown next carries ex as its inner exception, so the original cause is kept
            ' alongside the generic client message.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActARPaymentID {1}. Client State is {2}", sCurrentProcessing, iActARPaymentID, State), ex)
            ' Throw a new error to the client
            Throw New Exception("Failed to Determine if the Receipt has a Client Journal Entry Attached.  This error has been logged on the server, please Contact Support.", ex)

        End Try

        ' This line is reached only when the lookup succeeded, because the catch block always
        ' throws.
        Return clsResult

    End Function

    ' Name: HasARefundBeenIssued
    ' Abstract: Function and will determine if a refund has been issued
    '   Returns True/False
    Private Function HasARefundBeenIssued(ByVal iLookupID As Int32, ByVal sSourceType As String) As PhxLibS.CPhxParam

        Dim clsResult As New PhxLibS.CPhxParam
        Dim clsRPCBag As New CRPCBag
        Dim sCurrentProcessing As String = String.Empty

        Try

            ' Create the command object for sActHasARefundBeenIssued
            Using cmd As New SqlCommand("sACT_HasARefundBeenIssued")
                With cmd

                    sCurrentProcessing = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@LookupID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iLookupID
                    ' @SourceType is fixed at two characters. A longer argument is cut to the
                    ' declared size of 2 when sent, and a one-character value is padded by SQL
                    ' char semantics.
                    .Parameters.Add("@SourceType", SqlDbType.Char, 2)
                    .Parameters(.Parameters.Count - 1).Value = sSourceType

                    ' Setup parameters for Result
                    .Parameters.Add("@Result", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                sCurrentProcessing = "Executing SQL"

                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

                ' Get the results
                clsRPCBag.AddBoolean(CType(cmd.Parameters("@Result").Value, Boolean))

                ' Return the data
                clsResult.SerializeRPCBag(clsRPCBag)
            End Using

        Catch ex As Exception

            ' Only LookupID goes into the log, not SourceType, so two failed calls that differ
            ' only by source type produce the same log text apart from State.
            mclsLog.LogError(String.Format("Exception raised while {0} for LookupID {1}. Client State is {2}", sCurrentProcessing, iLookupID, State), ex)
            ' Throw a new error to the client
            Throw New Exception("Failed to Determine if a Refund has been Issued.  This error has been logged on the server, please Contact Support.", ex)

        End Try

        Return clsResult

    End Function

    ' Name: GetRefDescription
    ' Abstract: Function will return the description of a ref_opt item
    Private Function GetRefDescription(ByVal sCatCode As String, ByVal sRefKey As String) As PhxLibS.CPhxParam

        Dim clsResult As New PhxLibS.CPhxParam
        Dim clsRPCBag As New CRPCBag
        Dim sCurrentProcessing As String = String.Empty

        Try

            ' Create the command object for sActGetRefDescription
            Using cmd As New SqlCommand("sACT_GetRefDescription")
                With cmd

                    sCurrentProcessing = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    ' @CatCode accepts up to 25 characters and @RefKey exactly 2. Together they
                    ' identify the item whose description the procedure returns.
                    .Parameters.Add("@CatCode", SqlDbType.VarChar, 25)
                    .Parameters(.Parameters.Count - 1).Value = sCatCode
                    .Parameters.Add("@RefKey", SqlDbType.Char, 2)
                    .Parameters(.Parameters.Count - 1).Value = sRefKey

                    ' Setup parameters for Result
                    .Parameters.Add("@RefDescription", SqlDbType.VarChar, 255)
                    ' Output string parameters need an explicit Size for ADO.NET to allocate the
                    ' returned value. Here the description comes back capped at 255 characters.
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                sCurrentProcessing = "Executing SQL"

                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

                ' Get the results
                clsRPCBag.AddString(CType(cmd.Parameters("@RefDescription").Value, String))

                ' Return the data
                clsResult.SerializeRPCBag(clsRPCBag)
            End Using

        Catch ex As Exception

            ' The log names the CatCode but not the RefKey, so use the step and State to tell
            ' which key was being read.
            mclsLog.LogError(String.Format("Exception raised while {0} for CatCode {1}. Client State is {2}", sCurrentProcessing, sCatCode, State), ex)
            ' Throw a new error to the client
            Throw New Exception("Failed to Get the Ref Description.  This error has been logged on the server, please Contact Support.", ex)

        End Try

        Return clsResult

    End Function

    ' Name: GetVendorAccountNumber
    ' Abstract: Function will return the account number of a vendor
    Private Function GetVendorAccountNumber(ByVal iVendorID As Int32) As PhxLibS.CPhxParam

        Dim clsResult As New PhxLibS.CPhxParam
        Dim clsRPCBag As New CRPCBag
        Dim sCurrentProcessing As String = String.Empty

        Try

            ' Create the command object for sActGetVendorAccountNumber
            Using cmd As New SqlCommand("sACT_GetVendorAccountNumber")
                With cmd

                    sCurrentProcessing = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@VendorID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iVendorID

                    ' Setup parameters for Result
                    .Parameters.Add("@VendorAccountNumber", SqlDbType.VarChar, 30)
                    ' The account number can be up to 30 characters. A vendor with no account
                    ' number can come back as DBNull, which is handled after execution.
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                sCurrentProcessing = "Executing SQL"

                ' After this call, IIf maps a DBNull output to String.Empty, so the client always
                ' gets a string. For example, a vendor with no number yields "". IIf evaluates
                ' both branches, which is harmless here because both only read the same parameter.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

                ' Get the results
                clsRPCBag.AddString(IIf(IsDBNull(cmd.Parameters("@VendorAccountNumber").Value), String.Empty, cmd.Parameters("@VendorAccountNumber").Value))

                ' Return the data
                clsResult.SerializeRPCBag(clsRPCBag)
            End Using

        Catch ex As Exception

            mclsLog.LogError(String.Format("Exception raised while {0} for VendorID {1}. Client State is {2}", sCurrentProcessing, iVendorID, State), ex)
            ' Throw a new error to the client
            Throw New Exception("Failed to Get the Vendor Account Number.  This error has been logged on the server, please Contact Support.", ex)

        End Try

        Return clsResult

    End Function

    ' Name: GetDefaultBankAcctID
    ' Abstract: Function will return the default bank acct id
    Private Function GetDefaultBankAcctID(ByVal sProcess As String) As PhxLibS.CPhxParam

        Dim clsResult As New PhxLibS.CPhxParam
        Dim clsRPCBag As New CRPCBag
        Dim sCurrentProcessing As String = String.Empty

        Try

            ' Create the command object for sActGetDefaultBankAcctID
            Using cmd As New SqlCommand("sACT_GetDefaultBankAcctID")
                With cmd

                    sCurrentProcessing = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    ' @Process is a name of up to 20 characters. The procedure uses it to pick
                    ' which default bank account to return.
                    .Parameters.Add("@Process", SqlDbType.VarChar, 20)
                    .Parameters(.Parameters.Count - 1).Value = sProcess

                    ' Setup parameters for Result
                    .Parameters.Add("@BankAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                sCurrentProcessing = "Executing SQL"

                ' The Int output is converted with CType to Integer and stored with AddLong, which
                ' widens it into the bag's long slot. A DBNull output would make the conversion
                ' throw and send control to the catch block.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

                ' Get the results
                clsRPCBag.AddLong(CType(cmd.Parameters("@BankAcctID").Value, Integer))

                ' Return the data
                clsResult.SerializeRPCBag(clsRPCBag)
            End Using

        Catch ex As Exception

            mclsLog.LogError(String.Format("Exception raised while {0} for Process {1}. Client State is {2}", sCurrentProcessing, sProcess, State), ex)
            ' Throw a new error to the client
            Throw New Exception("Failed to Get the Default Bank Acct ID.  This error has been logged on the server, please Contact Support.", ex)

        End Try

        Return clsResult

    End Function

    ' Name: GetClientInformation
    ' Abstract: Returns client information based on client id
    Private Function GetClientInformation(ByVal iClientID As Int32) As PhxLibS.CPhxParam

        Dim clsResult As New PhxLibS.CPhxParam
        ' This command is not wrapped in Using, unlike the other functions, so it is created
        ' before the Try and its text is set inside the With block instead of through the
        ' constructor.
        Dim cmd As New SqlCommand
        Dim clsRPCBag As New CRPCBag
        Dim sCurrentProcessing As String = String.Empty

        Try

            With cmd

                ' Build command object
                sCurrentProcessing = "Building command object"
                ' The command text is assigned here because the command was created without one.
                ' CommandType must also be StoredProcedure so that the name is executed as a
                ' procedure call.
                .CommandText = "sACT_GetClientInformation"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID
                .Parameters.Add("@ClientID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iClientID

            End With

            ' Execute SP
            sCurrentProcessing = "Executing SQL"
            ' This lookup returns rows rather than output parameters, so ExecuteReader is used.
            ' The Using closes the reader once the rows have been converted.
            Using data As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(cmd)

                ' Convert result recordset to ADO classic recordset to send back to the client
                sCurrentProcessing = "Converting to ADO classic recordset"
                ' The rows are converted to an ADO classic recordset while the reader is still
                ' open. The conversion must finish inside the Using, because the reader is
                ' unusable after disposal.
                clsRPCBag.AddRecordSet(CADOConverter.DataReaderToRecordset(data))
                clsResult.SerializeRPCBag(clsRPCBag)

            End Using

        Catch ex As Exception

            mclsLog.LogError(String.Format("Exception raised while {0} for ClientID {1}. Client State is {2}", sCurrentProcessing, iClientID, State), ex)
            ' Unlike the other lookups, this one does not rethrow. It writes the error message
            ' into the result and returns it normally, so callers must inspect the returned param
            ' for an error instead of relying on an exception.
            clsResult.SerializeErrorParam("Failed to Retrieve the Client Information.  This error has been logged on the server, please Contact Support.")

        End Try

        Return clsResult

    End Function

    ' Name: HaveAllPeriodsBeenClosed
    ' Abstract: Function will determine if all Periods have been Closed
    '   Returns True/False
    Private Function HaveAllPeriodsBeenClosed() As PhxLibS.CPhxParam

        Dim clsResult As New PhxLibS.CPhxParam
        Dim clsRPCBag As New CRPCBag
        Dim sCurrentProcessing As String = String.Empty

        Try

            ' Create the command object
            Using cmd As New SqlCommand("sACT_HaveAllPeriodsBeenClosed")
                With cmd

                    sCurrentProcessing = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    ' Only the entity id is sent, so the answer covers all of the entity's periods
                    ' rather than any one range.
                    .Parameters(.Parameters.Count - 1).Value = miEntityID

                    ' Setup parameters for Result
                    .Parameters.Add("@Result", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                sCurrentProcessing = "Executing SQL"

                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

                ' Get the results
                clsRPCBag.AddBoolean(CType(cmd.Parameters("@Result").Value, Boolean))

                ' Return the data
                clsResult.SerializeRPCBag(clsRPCBag)
            End Using

        Catch ex As Exception

            ' With no other input to report, the log records miEntityID to identify which entity's
            ' periods were being checked.
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sCurrentProcessing, miEntityID, State), ex)
            ' Throw a new error to the client
            Throw New Exception("Failed to Determine whether all Periods have been Closed.  This error has been logged on the server, please Contact Support.", ex)

        End Try

        Return clsResult

    End Function

    ' Name: GetChartOfAcctBalance
    ' Abstract: Get the balance for a given Chart of Account
    Private Function GetChartOfAcctBalance(ByVal iActChartOfAcctID As Int32, ByVal dtStartDt As DateTime, ByVal dtEndDt As DateTime, ByVal bIncludeYEInd As Boolean) As PhxLibS.CPhxParam

        Dim clsResult As New PhxLibS.CPhxParam
        Dim clsRPCBag As New CRPCBag
        Dim sCurrentProcessing As String = String.Empty

        Try

            ' Create the command object 
            Using cmd As New SqlCommand("sACT_GetChartOfAcctBalance")
                With cmd

                    sCurrentProcessing = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActChartOfAcctID
                    ' The start and end dates are passed through unchanged as DateTime. How the
                    ' bounds are applied is decided inside the procedure.
                    .Parameters.Add("@StartDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtStartDt
                    .Parameters.Add("@EndDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtEndDt
                    .Parameters.Add("@IncludeYEInd", SqlDbType.Bit)
                    ' IIf turns the Boolean into the integer the Bit parameter expects. For
                    ' example, True sends 1 and False sends 0.
                    .Parameters(.Parameters.Count - 1).Value = IIf(bIncludeYEInd, 1, 0)


                    ' Setup parameters for Result
                    .Parameters.Add("@Balance", SqlDbType.Money)
                    ' The balance comes back as a Money output, which ADO.NET surfaces as a
                    ' Decimal. After execution it is converted with CType to a string and sent as
                    ' text, so the client must parse it back to a number.
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                sCurrentProcessing = "Executing SQL"

                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

                ' Get the results
                clsRPCBag.AddString(CType(cmd.Parameters("@Balance").Value, String))

                ' Return the data
                clsResult.SerializeRPCBag(clsRPCBag)
            End Using

        Catch ex As Exception

            ' Only the account id is logged, not the date range or the year-end flag.
            mclsLog.LogError(String.Format("Exception raised while {0} for ActChartOfAcctID {1}. Client State is {2}", sCurrentProcessing, iActChartOfAcctID, State), ex)
            ' Throw a new error to the client
            Throw New Exception("Failed to Get Chart Of Acct Balance.  This error has been logged on the server, please Contact Support.", ex)

        End Try

        Return clsResult

    End Function

    ' Name: GetChartOfAcctNo
    ' Abstract: Returns the chart of acct no
    Private Function GetChartOfAcctNo(ByVal iActChartOfAcctID As Int32) As PhxLibS.CPhxParam

        Dim clsResult As New PhxLibS.CPhxParam
        Dim clsRPCBag As New CRPCBag
        Dim sCurrentProcessing As String = String.Empty

        Try

            ' Create the command object for sActGetChartOfAcctNo
            Using cmd As New SqlCommand("sACT_GetChartOfAcctNo")
                With cmd

                    sCurrentProcessing = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ActChartOfAcctID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iActChartOfAcctID

                    ' Setup parameters for Result
                    .Parameters.Add("@ChartOfAcctNo", SqlDbType.VarChar, 9)
                    ' The account number is limited to 9 characters, the same size
                    ' DoesChartOfAcctNoExist uses for its input. Widening one without the other
                    ' would let numbers stop matching between the two lookups.
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                sCurrentProcessing = "Executing SQL"

                ' After this call a DBNull output is mapped to String.Empty, so an account with no
                ' number returns "" rather than failing.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

                ' Get the results
                clsRPCBag.AddString(IIf(IsDBNull(cmd.Parameters("@ChartOfAcctNo").Value), String.Empty, cmd.Parameters("@ChartOfAcctNo").Value))

                ' Return the data
                clsResult.SerializeRPCBag(clsRPCBag)
            End Using

        Catch ex As Exception

            mclsLog.LogError(String.Format("Exception raised while {0} for ActChartOfAcctID {1}. Client State is {2}", sCurrentProcessing, iActChartOfAcctID, State), ex)
            ' Throw a new error to the client
            Throw New Exception("Failed to Get Chart Of Acct No.  This error has been logged on the server, please Contact Support.", ex)

        End Try

        Return clsResult

    End Function

    ' Name: AnyGLEntriesInFiscalYear
    ' Abstract: Function will determine if any GL entries have been posted in the Fiscal Year
    '   Returns True/False
    Private Function AnyGLEntriesInFiscalYear(ByVal dtFiscalStartDt As Date, ByVal dtFiscalEndDt As Date) As PhxLibS.CPhxParam

        Dim clsResult As New PhxLibS.CPhxParam
        Dim clsRPCBag As New CRPCBag
        Dim sCurrentProcessing As String = String.Empty

        Try

            ' Create the command object 
            Using cmd As New SqlCommand("sACT_AnyGLEntriesInFiscalYear")
                With cmd

                    sCurrentProcessing = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@FiscalStartDt", SqlDbType.DateTime)
                    ' Both fiscal dates are sent as DateTime even though they arrive as Date. Any
                    ' time portion they carry is passed along as well.
                    .Parameters(.Parameters.Count - 1).Value = dtFiscalStartDt
                    .Parameters.Add("@FiscalEndDt", SqlDbType.DateTime)
                    .Parameters(.Parameters.Count - 1).Value = dtFiscalEndDt

                    ' Setup parameters for Result
                    .Parameters.Add("@Result", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                sCurrentProcessing = "Executing SQL"

                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

                ' Get the results
                clsRPCBag.AddBoolean(CType(cmd.Parameters("@Result").Value, Boolean))

                ' Return the data
                clsResult.SerializeRPCBag(clsRPCBag)
            End Using

        Catch ex As Exception

            ' Only the fiscal start date appears in the log. The end date of the failing call is
            ' not recorded.
            mclsLog.LogError(String.Format("Exception raised while {0} for FiscalStartDt {1}. Client State is {2}", sCurrentProcessing, dtFiscalStartDt, State), ex)
            ' Throw a new error to the client
            Throw New Exception("Failed to Determine if there are any GL Entries in the Fiscal Year.  This error has been logged on the server, please Contact Support.", ex)

        End Try

        Return clsResult

    End Function

    ' Name: DoesChartOfAcctNoExist
    ' Abstract: Function will determine if the ChartOfAcctNo entered already exists
    '   Returns True/False
    Private Function DoesChartOfAcctNoExist(ByVal sChartOfAcctNo As String) As PhxLibS.CPhxParam

        Dim clsResult As New PhxLibS.CPhxParam
        Dim clsRPCBag As New CRPCBag
        Dim sCurrentProcessing As String = String.Empty

        Try

            ' Create the command object 
            Using cmd As New SqlCommand("sACT_DoesChartOfAcctNoExist")
                With cmd

                    sCurrentProcessing = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ChartOfAcctNo", SqlDbType.VarChar, 9)
                    ' The candidate number is sent at the same 9-character size that
                    ' GetChartOfAcctNo returns, so a returned number can be checked directly. A
                    ' longer value is cut to 9 characters when sent.
                    .Parameters(.Parameters.Count - 1).Value = sChartOfAcctNo

                    ' Setup parameters for Result
                    .Parameters.Add("@Result", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                sCurrentProcessing = "Executing SQL"

                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

                ' Get the results
                clsRPCBag.AddBoolean(CType(cmd.Parameters("@Result").Value, Boolean))

                ' Return the data
                clsResult.SerializeRPCBag(clsRPCBag)
            End Using

        Catch ex As Exception

            mclsLog.LogError(String.Format("Exception raised while {0} for ChartOfAcctNo {1}. Client State is {2}", sCurrentProcessing, sChartOfAcctNo, State), ex)
            ' Throw a new error to the client
            Throw New Exception("Failed to Determine if the Chart Of Account Number Exists.  This error has been logged on the server, please Contact Support.", ex)

        End Try

        Return clsResult

    End Function

    ' Name: IsAcctUsedAsADefaultAcct
    ' Abstract: Function will determine if the Account has been set up as a Default
    '   Returns True/False
    Private Function IsAcctUsedAsADefaultAcct(ByVal iActChartOfAcctID As Int32) As PhxLibS.CPhxParam

        Dim clsResult As New PhxLibS.CPhxParam
        Dim clsRPCBag As New CRPCBag
        Dim sCurrentProcessing As String = String.Empty

        Try

            ' Create the command object 
            Using cmd As New SqlCommand("sACT_IsAcctUsedAsADefaultAcct")
                With cmd

                    sCurrentProcessing = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ActChartOfAcctID", SqlDbType.Int)
                    ' The check is made by account id, not by number, so it refers to the exact
                    ' account row regardless of how the account is numbered.
                    .Parameters(.Parameters.Count - 1).Value = iActChartOfAcctID

                    ' Setup parameters for Result
                    .Parameters.Add("@Result", SqlDbType.Bit)
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                sCurrentProcessing = "Executing SQL"

                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

                ' Get the results
                clsRPCBag.AddBoolean(CType(cmd.Parameters("@Result").Value, Boolean))

                ' Return the data
                clsResult.SerializeRPCBag(clsRPCBag)
            End Using

        Catch ex As Exception

            mclsLog.LogError(String.Format("Exception raised while {0} for ActChartOfAcctID {1}. Client State is {2}", sCurrentProcessing, iActChartOfAcctID, State), ex)
            ' Throw a new error to the client
            Throw New Exception("Failed to Determine if the Account is used as a Default Account.  This error has been logged on the server, please Contact Support.", ex)

        End Try

        Return clsResult

    End Function

    ' Name: GetCompanyAcctInfo
    ' Abstract: Function will return information about the Company Account
    Private Function GetCompanyAcctInfo(ByVal iCompanyID As Int32, ByVal sAcctType As String, ByVal iInfoWanted As Int32) As PhxLibS.CPhxParam

        Dim clsResult As New PhxLibS.CPhxParam
        Dim clsRPCBag As New CRPCBag
        Dim sCurrentProcessing As String = String.Empty

        Try

            ' Create the command object 
            Using cmd As New SqlCommand("sACT_GetCompanyAcctInfo")
                With cmd

                    sCurrentProcessing = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@CompanyID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iCompanyID
                    .Parameters.Add("@AcctType", SqlDbType.Char, 2)
                    .Parameters(.Parameters.Count - 1).Value = sAcctType
                    .Parameters.Add("@InfoWanted", SqlDbType.Int)
                    ' @InfoWanted is passed through untouched, and the procedure decides which
                    ' piece of company account information to return. No value is checked here.
                    .Parameters(.Parameters.Count - 1).Value = iInfoWanted

                    ' Setup parameters for Result
                    .Parameters.Add("@Result", SqlDbType.VarChar, 70)
                    ' Whatever information is requested, it comes back in a single string output
                    ' of up to 70 characters. Callers must convert it themselves if they expect a
                    ' number.
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                sCurrentProcessing = "Executing SQL"

                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

                ' Get the results
                clsRPCBag.AddString(CType(cmd.Parameters("@Result").Value, String))

                ' Return the data
                clsResult.SerializeRPCBag(clsRPCBag)
            End Using

        Catch ex As Exception

            mclsLog.LogError(String.Format("Exception raised while {0} for CompanyID {1}. Client State is {2}", sCurrentProcessing, iCompanyID, State), ex)
            ' Throw a new error to the client
            Throw New Exception("Failed to Retrieve the Company Account Information.  This error has been logged on the server, please Contact Support.", ex)

        End Try

        Return clsResult

    End Function

    ''' <summary>
    ''' Returns a profile's full name for the current entity as a string in the serialized bag. It
    ''' gives an empty string when the procedure returns no name.
    ''' </summary>
    Private Function GetProfileFullName(ByVal iProfileID As Int32) As PhxLibS.CPhxParam

        Dim clsResult As New PhxLibS.CPhxParam
        Dim clsRPCBag As New CRPCBag
        Dim sCurrentProcessing As String = String.Empty

        Try

            ' Create the command object for sActGetProfileFullName
            Using cmd As New SqlCommand("sACT_GetProfileFullName")
                With cmd

                    sCurrentProcessing = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = miEntityID
                    .Parameters.Add("@ProfileID", SqlDbType.Int)
                    .Parameters(.Parameters.Count - 1).Value = iProfileID
                    ' Setup parameters for Result
                    .Parameters.Add("@FullName", SqlDbType.VarChar, 120)
                    ' The full name is capped at 120 characters. Output strings need this Size, or
                    ' ADO.NET cannot hold the returned value.
                    .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output

                End With

                sCurrentProcessing = "Executing SQL"

                ' After this call a DBNull name is turned into String.Empty, so a profile without
                ' a stored name returns "" instead of raising an error.
                mclsAgency.DatabaseProxy.ExecuteNonQuery(cmd)

                ' Get the results

                clsRPCBag.AddString(IIf(IsDBNull(cmd.Parameters("@FullName").Value), String.Empty, cmd.Parameters("@FullName").Value))

                ' Return the data
                clsResult.SerializeRPCBag(clsRPCBag)
            End Using

        Catch ex As Exception

            ' The log includes the profile id and State. The exception that follows wraps ex so
            ' the underlying cause stays available to the client.
            mclsLog.LogError(String.Format("Exception raised while {0} for ProfileID {1}. Client State is {2}", sCurrentProcessing, iProfileID, State), ex)
            ' Throw a new error to the client
            Throw New Exception("Failed to Get Profile Full Name.  This error has been logged on the server, please Contact Support.", ex)

        End Try

        Return clsResult

    End Function

#End Region

End Class
