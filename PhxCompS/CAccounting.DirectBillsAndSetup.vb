' Sends accounting requests to named SQL Server stored procedures and reports success back as an
' RPC reply. Every method follows the same path. It creates a stored-procedure command and adds
' the class's miEntityID as @EntityID, followed by its own arguments. It runs the command once
' through mclsAgency.DatabaseProxy.ExecuteNonQuery, then puts a single True into a CRPCBag and
' serializes that bag into the returned CPhxParam. No rows or output values are read back, so
' callers learn only whether the call succeeded or threw. A failure is logged with the step held
' in sCallingFunction, one identifying value and the client State, then rethrown as a new
' Exception that wraps the original; no method calls another.
Imports PhxLibS
Imports MelviVan

Partial Public Class CAccounting
	Implements IPhxHandler
#Region " Declarations "

#End Region

#Region " Properties "


#End Region


#Region " Direct Bill "

	''' <summary>
	''' Sends a direct bill edit to sACT_DirectBill_Edit. The premium, the total commission, up to
	''' five producer id and amount pairs, the line of business and the bulk branch, division and
	''' department ids all pass straight through. Nothing here checks, totals or compares the
	''' amounts, so any rule such as producer amounts summing to the commission is left to the
	''' procedure. iActARSaleID identifies the sale and is also the value written to the error log.
	''' </summary>
	Private Function EditDirectBill(ByVal dtTrnDt As Date, _
							  ByVal iSalesPersonID As Integer, _
							  ByVal iClientID As Integer, _
							  ByVal iCompanyID As Integer, _
							  ByVal iEmployeeID As Integer, _
							  ByVal iActTransactionListID As Integer, _
							  ByVal iActTrnSubTypeListID As Integer, _
							  ByVal dDBPremiumAmt As Decimal, _
							  ByVal iPolTrackingID As Integer, _
							  ByVal sNote As String, _
							  ByVal iActInvMessageListID As Integer, _
							  ByVal dTotalCommAmt As Decimal, _
							  ByVal iProducerID1 As Integer, _
							  ByVal dProducerAmt1 As Decimal, _
							  ByVal iProducerID2 As Integer, _
							  ByVal dProducerAmt2 As Decimal, _
							  ByVal iProducerID3 As Integer, _
							  ByVal dProducerAmt3 As Decimal, _
							  ByVal iProducerID4 As Integer, _
							  ByVal dProducerAmt4 As Decimal, _
							  ByVal iProducerID5 As Integer, _
							  ByVal dProducerAmt5 As Decimal, _
							  ByVal iPolLOBID As Integer, _
							  ByVal sCoProduct As String, _
							  ByVal iActARSaleID As Integer, _
							  ByVal iBulkDB_ActBranchID As Integer, _
							  ByVal iBulkDB_ActDivisionID As Integer, _
							  ByVal iBulkDB_ActDepartmentID As Integer, _
							  ByVal sTermType As String) As CPhxParam
		' Notes: sACT_DirectBill_Edit

		' Declarations
		Dim rcppOutput As New CPhxParam
		' The bag is filled only after the procedure has returned, so a failed call never yields a
		' partial reply.
		Dim rcbReply As New CRPCBag
		' Records the step in progress so the log can separate a failure while adding parameters
		' from one while executing; it is still empty if the command constructor itself throws.
		Dim sCallingFunction As String = String.Empty

		' Anything thrown while building, executing or serializing is caught below. It is logged,
		' then rethrown inside a new Exception with a fixed support message, so callers see that
		' text while InnerException keeps the real cause.
		Try
			' The Using block disposes the command whether the body finishes or throws; the
			' command gets only the procedure name here and no connection of its own.
			Using clsCmd As New SqlClient.SqlCommand("sACT_DirectBill_Edit")
				With clsCmd

					sCallingFunction = "Building command object"
					' With StoredProcedure the command text is taken as a procedure name, and the
					' parameters are matched to the procedure by their @ names.
					.CommandType = CommandType.StoredProcedure
					' The entity id comes from the class field, not from the caller, so each call
					' is scoped to the entity this instance holds.
					.Parameters.Add("@EntityID", SqlDbType.Int).Value = miEntityID
					.Parameters.Add("@TrnDt", SqlDbType.DateTime).Value = dtTrnDt
					.Parameters.Add("@SalesPersonID", SqlDbType.Int).Value = iSalesPersonID
					.Parameters.Add("@ClientID", SqlDbType.Int).Value = iClientID
					.Parameters.Add("@CompanyID", SqlDbType.Int).Value = iCompanyID
					.Parameters.Add("@EmployeeID", SqlDbType.Int).Value = iEmployeeID
					.Parameters.Add("@ActTransactionListID", SqlDbType.Int).Value = iActTransactionListID
					.Parameters.Add("@ActTrnSubTypeListID", SqlDbType.Int).Value = iActTrnSubTypeListID
					' Decimal amounts are sent as Money, which keeps four decimal places and a
					' range far wider than any premium.
					.Parameters.Add("@DBPremiumAmt", SqlDbType.Money).Value = dDBPremiumAmt
					.Parameters.Add("@PolTrackingID", SqlDbType.Int).Value = iPolTrackingID
					' @Note is sized at 500 characters; a longer note is cut to its first 500
					' characters when sent.
					.Parameters.Add("@Note", SqlDbType.VarChar, 500).Value = sNote
					.Parameters.Add("@ActInvMessageListID", SqlDbType.Int).Value = iActInvMessageListID
					.Parameters.Add("@TotalCommAmt", SqlDbType.Money).Value = dTotalCommAmt
					' Five fixed producer slots are always sent, including slots the caller leaves
					' unused, exactly as their Integer and Decimal values stand.
					.Parameters.Add("@ProducerID1", SqlDbType.Int).Value = iProducerID1
					.Parameters.Add("@ProducerAmt1", SqlDbType.Money).Value = dProducerAmt1
					.Parameters.Add("@ProducerID2", SqlDbType.Int).Value = iProducerID2
					.Parameters.Add("@ProducerAmt2", SqlDbType.Money).Value = dProducerAmt2
					.Parameters.Add("@ProducerID3", SqlDbType.Int).Value = iProducerID3
					.Parameters.Add("@ProducerAmt3", SqlDbType.Money).Value = dProducerAmt3
					.Parameters.Add("@ProducerID4", SqlDbType.Int).Value = iProducerID4
					.Parameters.Add("@ProducerAmt4", SqlDbType.Money).Value = dProducerAmt4
					.Parameters.Add("@ProducerID5", SqlDbType.Int).Value = iProducerID5
					.Parameters.Add("@ProducerAmt5", SqlDbType.Money).Value = dProducerAmt5
					' @PolLOBID is SmallInt although the argument is Integer, so the value must
					' lie between -32768 and 32767; 40000, for example, fails when the command
					' runs and ends in the logged exception.
					.Parameters.Add("@PolLOBID", SqlDbType.SmallInt).Value = iPolLOBID
					' @CoProduct holds at most 4 characters, so "ABCDE" would arrive as "ABCD".
					.Parameters.Add("@CoProduct", SqlDbType.VarChar, 4).Value = sCoProduct
					.Parameters.Add("@ActARSaleID", SqlDbType.Int).Value = iActARSaleID
					' The three bulk ids travel together as branch, division and department;
					' nothing here requires them to be set as a group.
					.Parameters.Add("@BulkDB_ActBranchID", SqlDbType.Int).Value = iBulkDB_ActBranchID
					.Parameters.Add("@BulkDB_ActDivisionID", SqlDbType.Int).Value = iBulkDB_ActDivisionID
					.Parameters.Add("@BulkDB_ActDepartmentID", SqlDbType.Int).Value = iBulkDB_ActDepartmentID
					' @TermType is a fixed single character, so only the first character of
					' sTermType is sent; "AB" arrives as "A".
					.Parameters.Add("@TermType", SqlDbType.Char, 1).Value = sTermType

					' Execute the query
					sCallingFunction = "Executing SQL"
					' This is the only database round trip. The affected-row count it returns is
					' not inspected, so a call that changes no rows still counts as success.
					mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCmd)

				End With

				' Set the reply 
				rcbReply.AddBoolean(True)
				' The reply carries one Boolean, and it is True on every path that reaches this
				' line, because reaching it means the procedure returned without raising.
				rcppOutput.SerializeRPCBag(rcbReply)

			End Using

		Catch exThrown As Exception
			' Log the error 
			mclsLog.LogError(String.Format("Exception raised while {0} for ActARSaleID {1}. Client State is {2}", sCallingFunction, iActARSaleID, State), exThrown)

			' Public the reply 
			Throw New Exception("Failed to Edit a Direct Bill.  This error has been logged on the server, please Contact Support.", exThrown)

		End Try

		' Reached only when nothing was thrown, so the CPhxParam returned always holds the
		' serialized True; the failure path throws instead of returning.
		Return rcppOutput

	End Function

	''' <summary>
	''' Removes a direct bill through sACT_DirectBill_Del, keyed by iActARSaleID, with iEmployeeID
	''' passed alongside it. The reply does not say whether any row matched the id.
	''' </summary>
	Private Function DeleteDirectBill(ByVal iActARSaleID As Integer, _
									  ByVal iEmployeeID As Integer) As CPhxParam
		' Notes: sACT_DirectBill_Del

		' Declarations
		Dim rcppOutput As New CPhxParam
		Dim rcbReply As New CRPCBag
		Dim sCallingFunction As String = String.Empty

		' On failure the log names iActARSaleID and the step reached, and the caller receives the
		' wrapped delete message.
		Try
			Using clsCmd As New SqlClient.SqlCommand("sACT_DirectBill_Del")
				With clsCmd

					sCallingFunction = "Building command object"
					.CommandType = CommandType.StoredProcedure
					.Parameters.Add("@EntityID", SqlDbType.Int).Value = miEntityID
					' Only the sale id and employee id are sent; the entity id added above scopes
					' the delete to this instance's entity.
					.Parameters.Add("@ActARSaleID", SqlDbType.Int).Value = iActARSaleID
					.Parameters.Add("@EmployeeID", SqlDbType.Int).Value = iEmployeeID

					' Execute the query
					sCallingFunction = "Executing SQL"
					' As with the edit, a delete that matches nothing returns normally and still
					' produces a True reply.
					mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCmd)

				End With

				' Set the reply 
				rcbReply.AddBoolean(True)
				' The same single-True reply shape as the edit, so callers can handle both replies
				' alike.
				rcppOutput.SerializeRPCBag(rcbReply)

			End Using

		Catch exThrown As Exception
			' Log the error 
			mclsLog.LogError(String.Format("Exception raised while {0} for ActARSaleID {1}. Client State is {2}", sCallingFunction, iActARSaleID, State), exThrown)

			' Public the reply 
			Throw New Exception("Failed to Delete a Direct Bill.  This error has been logged on the server, please Contact Support.", exThrown)

		End Try

		Return rcppOutput

	End Function
#End Region

    

    

#Region " Accounting Setup "

    ''' <summary>
    ''' Posts check withholding setup for one employee to sACT_EmployeeCheckWithholdings_Post. The
    ''' grid is sent as one opaque string whose layout only the procedure interprets; nothing here
    ''' parses or validates it. iChkWHEmployeeID is the value logged on failure.
    ''' </summary>
    Private Function PostEmployeeCheckWithholdings(ByVal iChkWHEmployeeID As Integer, _
                                              ByVal iActAEListID As Integer, _
                                              ByVal sDescription As String, _
                                              ByVal sGridData As String) As CPhxParam
        ' Notes: sACT_EmployeeCheckWithholdings_Post

        ' Declarations
        Dim rcppOutput As New CPhxParam
        Dim rcbReply As New CRPCBag
        Dim sCallingFunction As String = String.Empty

        ' Failures are logged against iChkWHEmployeeID, not against the list id or the
        ' description.
        Try
            Using clsCmd As New SqlClient.SqlCommand("sACT_EmployeeCheckWithholdings_Post")
                With clsCmd

                    sCallingFunction = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = miEntityID
                    .Parameters.Add("@ChkWHEmployeeID", SqlDbType.Int).Value = iChkWHEmployeeID
                    .Parameters.Add("@ActAEListID", SqlDbType.Int).Value = iActAEListID
                    ' @Description holds at most 50 characters; longer text is cut to its first
                    ' 50.
                    .Parameters.Add("@Description", SqlDbType.VarChar, 50).Value = sDescription
                    ' @GridData is Text, which sets no length limit on the parameter, so the whole
                    ' grid string goes over in one value whatever its size.
                    .Parameters.Add("@GridData", SqlDbType.Text).Value = sGridData

                    ' Execute the query
                    sCallingFunction = "Executing SQL"
                    ' The withholdings post makes one call; with no transaction opened here, any
                    ' atomicity across grid rows rests with the procedure.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCmd)

                End With

                ' Set the reply 
                rcbReply.AddBoolean(True)
                rcppOutput.SerializeRPCBag(rcbReply)

            End Using

        Catch exThrown As Exception
            ' Log the error 
            mclsLog.LogError(String.Format("Exception raised while {0} for ChkWHEmployeeID {1}. Client State is {2}", sCallingFunction, iChkWHEmployeeID, State), exThrown)

            ' Public the reply 
            Throw New Exception("Failed to Post Employee Check Withholdings.  This error has been logged on the server, please Contact Support.", exThrown)

        End Try

        Return rcppOutput

    End Function

    ''' <summary>
    ''' Deletes check withholdings through sACT_EmployeeCheckWithholdings_Del, keyed only by
    ''' iActAEListID with no employee argument. That same id is the one written to the error log.
    ''' </summary>
    Private Function DeleteEmployeeCheckWithholdings(ByVal iActAEListID As Integer) As CPhxParam

        ' Notes: sACT_EmployeeCheckWithholdings_Del

        ' Declarations
        Dim rcppOutput As New CPhxParam
        Dim rcbReply As New CRPCBag
        Dim sCallingFunction As String = String.Empty

        ' A failed delete is logged against iActAEListID and rethrown with the delete message.
        Try
            Using clsCmd As New SqlClient.SqlCommand("sACT_EmployeeCheckWithholdings_Del")
                With clsCmd

                    sCallingFunction = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = miEntityID
                    ' Only the entity id and the list id are sent, so the procedure alone decides
                    ' which rows the id covers.
                    .Parameters.Add("@ActAEListID", SqlDbType.Int).Value = iActAEListID
                    
                    ' Execute the query
                    sCallingFunction = "Executing SQL"
                    ' No row count is checked, so deleting an id with no rows still returns the
                    ' True reply.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCmd)

                End With

                ' Set the reply 
                rcbReply.AddBoolean(True)
                rcppOutput.SerializeRPCBag(rcbReply)

            End Using

        Catch exThrown As Exception
            ' Log the error 
            mclsLog.LogError(String.Format("Exception raised while {0} for ActAEListID {1}. Client State is {2}", sCallingFunction, iActAEListID, State), exThrown)

            ' Public the reply 
            Throw New Exception("Failed to Delete Employee Check Withholdings.  This error has been logged on the server, please Contact Support.", exThrown)

        End Try

        Return rcppOutput

    End Function

    ''' <summary>
    ''' Posts one employee's commission defaults grid to sACT_EmployeeCommDefaultsSetup_Post, keyed
    ''' by iCommDfltEmployeeID, which is also the logged value on failure.
    ''' </summary>
    Private Function PostEmployeeCommissionDefaults(ByVal iCommDfltEmployeeID As Integer, _
                                                ByVal sGridData As String) As CPhxParam
        ' Notes: sACT_EmployeeCommDefaultsSetup_Post

        ' Declarations
        Dim rcppOutput As New CPhxParam
        Dim rcbReply As New CRPCBag
        Dim sCallingFunction As String = String.Empty

        ' Failures are logged against iCommDfltEmployeeID with the step name and State.
        Try
            Using clsCmd As New SqlClient.SqlCommand("sACT_EmployeeCommDefaultsSetup_Post")
                With clsCmd

                    sCallingFunction = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = miEntityID
                    .Parameters.Add("@CommDfltEmployeeID", SqlDbType.Int).Value = iCommDfltEmployeeID
                    ' The grid string is passed unchanged as Text; its row and column format is
                    ' defined by the procedure, not here.
                    .Parameters.Add("@GridData", SqlDbType.Text).Value = sGridData

                    ' Execute the query
                    sCallingFunction = "Executing SQL"
                    ' One procedure call carries the whole grid, so the defaults for this employee
                    ' are sent in a single step rather than row by row.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCmd)

                End With

                ' Set the reply 
                rcbReply.AddBoolean(True)
                rcppOutput.SerializeRPCBag(rcbReply)

            End Using

        Catch exThrown As Exception
            ' Log the error 
            mclsLog.LogError(String.Format("Exception raised while {0} for CommDfltEmployeeID {1}. Client State is {2}", sCallingFunction, iCommDfltEmployeeID, State), exThrown)

            ' Public the reply 
            Throw New Exception("Failed to Post Employee Commission Defaults.  This error has been logged on the server, please Contact Support.", exThrown)

        End Try

        Return rcppOutput

    End Function

    ''' <summary>
    ''' Posts a vendor's payment term, account number and grid data to sACT_VendorAcctSetup_Post.
    ''' iVendorID keys the call and is the value logged on failure.
    ''' </summary>
    Private Function PostVendorAcctSetup(ByVal iVendorID As Integer, _
                                                ByVal iActPymtTermListID As Integer, _
                                                ByVal sAccountNo As String, _
                                                ByVal sGridData As String) As CPhxParam
        ' Notes: sACT_VendorAcctSetup_Post

        ' Declarations
        Dim rcppOutput As New CPhxParam
        Dim rcbReply As New CRPCBag
        Dim sCallingFunction As String = String.Empty

        ' A failure here is logged against iVendorID only; the account number and grid are not
        ' written to the log.
        Try
            Using clsCmd As New SqlClient.SqlCommand("sACT_VendorAcctSetup_Post")
                With clsCmd

                    sCallingFunction = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = miEntityID
                    .Parameters.Add("@VendorID", SqlDbType.Int).Value = iVendorID
                    .Parameters.Add("@ActPymtTermListID", SqlDbType.Int).Value = iActPymtTermListID
                    ' @AccountNo holds at most 30 characters; a longer account number is cut to
                    ' its first 30.
                    .Parameters.Add("@AccountNo", SqlDbType.VarChar, 30).Value = sAccountNo
                    ' The vendor grid goes as Text with no length cap, in one value.
                    .Parameters.Add("@GridData", SqlDbType.Text).Value = sGridData

                    ' Execute the query
                    sCallingFunction = "Executing SQL"
                    ' Single call with no result read back, so the reply cannot confirm which grid
                    ' rows were applied.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCmd)

                End With

                ' Set the reply 
                rcbReply.AddBoolean(True)
                rcppOutput.SerializeRPCBag(rcbReply)

            End Using

        Catch exThrown As Exception
            ' Log the error 
            mclsLog.LogError(String.Format("Exception raised while {0} for VendorID {1}. Client State is {2}", sCallingFunction, iVendorID, State), exThrown)

            ' Public the reply 
            Throw New Exception("Failed to Post Vendor Acct Setup.  This error has been logged on the server, please Contact Support.", exThrown)

        End Try

        Return rcppOutput

    End Function

    ''' <summary>
    ''' Posts a bank account's grid data to sACT_BankAcctSetup_Post. The bank is identified by its
    ''' chart-of-accounts id, which is also the value logged on failure.
    ''' </summary>
    Private Function PostBankAcctSetup(ByVal iBank_ActChartOfAcctID As Integer, _
                                                ByVal sGridData As String) As CPhxParam
        ' Notes: sACT_BankAcctSetup_Post

        ' Declarations
        Dim rcppOutput As New CPhxParam
        Dim rcbReply As New CRPCBag
        Dim sCallingFunction As String = String.Empty

        ' Failures are logged against iBank_ActChartOfAcctID with the step name and State.
        Try
            Using clsCmd As New SqlClient.SqlCommand("sACT_BankAcctSetup_Post")
                With clsCmd

                    sCallingFunction = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = miEntityID
                    .Parameters.Add("@Bank_ActChartOfAcctID", SqlDbType.Int).Value = iBank_ActChartOfAcctID
                    ' The bank grid is forwarded unparsed as Text.
                    .Parameters.Add("@GridData", SqlDbType.Text).Value = sGridData

                    ' Execute the query
                    sCallingFunction = "Executing SQL"
                    ' One call per bank account id; the reply is True once it returns.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCmd)

                End With

                ' Set the reply 
                rcbReply.AddBoolean(True)
                rcppOutput.SerializeRPCBag(rcbReply)

            End Using

        Catch exThrown As Exception
            ' Log the error 
            mclsLog.LogError(String.Format("Exception raised while {0} for Bank_ActChartOfAcctID {1}. Client State is {2}", sCallingFunction, iBank_ActChartOfAcctID, State), exThrown)

            ' Public the reply 
            Throw New Exception("Failed to Post Bank Acct Setup.  This error has been logged on the server, please Contact Support.", exThrown)

        End Try

        Return rcppOutput

    End Function

    ''' <summary>
    ''' Sets a company's life and health general-ledger account through
    ''' sACT_CompanyGLAcctDefaultsSetup_Post. Unlike the other company setup, it takes a single
    ''' account id and no grid; iCompanyID is the value logged.
    ''' </summary>
    Private Function PostCompanyGLAcctDefaults(ByVal iCompanyID As Integer, _
                                                ByVal iLifeAndHealth_ActChartOfAcctID As Integer) As CPhxParam
        ' Notes: sACT_CompanyGLAcctDefaultsSetup_Post

        ' Declarations
        Dim rcppOutput As New CPhxParam
        Dim rcbReply As New CRPCBag
        Dim sCallingFunction As String = String.Empty

        ' Failures are logged against iCompanyID, the same key the company commission setup uses.
        Try
            Using clsCmd As New SqlClient.SqlCommand("sACT_CompanyGLAcctDefaultsSetup_Post")
                With clsCmd

                    sCallingFunction = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = miEntityID
                    .Parameters.Add("@CompanyID", SqlDbType.Int).Value = iCompanyID
                    ' Only the one account id is sent, so no other account default for the company
                    ' is changed by this call.
                    .Parameters.Add("@LifeAndHealth_ActChartOfAcctID", SqlDbType.Int).Value = iLifeAndHealth_ActChartOfAcctID

                    ' Execute the query
                    sCallingFunction = "Executing SQL"
                    ' Executes once; any check that the account id exists in the chart of accounts
                    ' is left to the procedure.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCmd)

                End With

                ' Set the reply 
                rcbReply.AddBoolean(True)
                rcppOutput.SerializeRPCBag(rcbReply)

            End Using

        Catch exThrown As Exception
            ' Log the error 
            mclsLog.LogError(String.Format("Exception raised while {0} for CompanyID {1}. Client State is {2}", sCallingFunction, iCompanyID, State), exThrown)

            ' Public the reply 
            Throw New Exception("Failed to Post Company GL Acct Defaults.  This error has been logged on the server, please Contact Support.", exThrown)

        End Try

        Return rcppOutput

    End Function

    ''' <summary>
    ''' Posts a company's commission defaults grid to sACT_CompanyCommDefaultsSetup_Post, keyed by
    ''' iCompanyID, which is also the value logged on failure.
    ''' </summary>
    Private Function PostCompanyCommissionDefaults(ByVal iCompanyID As Integer, _
                                                    ByVal sGridData As String) As CPhxParam
        ' Notes: sACT_CompanyCommDefaultsSetup_Post

        ' Declarations
        Dim rcppOutput As New CPhxParam
        Dim rcbReply As New CRPCBag
        Dim sCallingFunction As String = String.Empty

        ' Failures are logged against iCompanyID, so the log cannot tell this call from the GL
        ' default call except by the message text.
        Try
            Using clsCmd As New SqlClient.SqlCommand("sACT_CompanyCommDefaultsSetup_Post")
                With clsCmd

                    sCallingFunction = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = miEntityID
                    .Parameters.Add("@CompanyID", SqlDbType.Int).Value = iCompanyID
                    ' The commission grid travels as Text in one value, with its format owned by
                    ' the procedure.
                    .Parameters.Add("@GridData", SqlDbType.Text).Value = sGridData

                    ' Execute the query
                    sCallingFunction = "Executing SQL"
                    ' Single call; the True reply confirms only that the procedure returned.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCmd)

                End With

                ' Set the reply 
                rcbReply.AddBoolean(True)
                rcppOutput.SerializeRPCBag(rcbReply)

            End Using

        Catch exThrown As Exception
            ' Log the error 
            mclsLog.LogError(String.Format("Exception raised while {0} for CompanyID {1}. Client State is {2}", sCallingFunction, iCompanyID, State), exThrown)

            ' Public the reply 
            Throw New Exception("Failed to Post Company Commission Defaults.  This error has been logged on the server, please Contact Support.", exThrown)

        End Try

        Return rcppOutput

    End Function

    ''' <summary>
    ''' Saves the accounting periods grid to sACT_AccountingPeriods_Save. It has no key of its own
    ''' beyond the entity, so the log falls back to miEntityID.
    ''' </summary>
    Private Function SaveAccountingPeriods(ByVal sGridData As String) As CPhxParam

        ' Notes: sACT_AccountingPeriods_Save

        ' Declarations
        Dim rcppOutput As New CPhxParam
        Dim rcbReply As New CRPCBag
        Dim sCallingFunction As String = String.Empty

        ' With no caller id, failures are logged against miEntityID.
        Try
            Using clsCmd As New SqlClient.SqlCommand("sACT_AccountingPeriods_Save")
                With clsCmd

                    sCallingFunction = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = miEntityID
                    ' The whole periods grid is one Text value tied only to the entity id.
                    .Parameters.Add("@GridData", SqlDbType.Text).Value = sGridData

                    ' Execute the query
                    sCallingFunction = "Executing SQL"
                    ' One call saves every period in the grid; whether a partial save can occur is
                    ' up to the procedure.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCmd)

                End With

                ' Set the reply 
                rcbReply.AddBoolean(True)
                rcppOutput.SerializeRPCBag(rcbReply)

            End Using

        Catch exThrown As Exception
            ' Log the error 
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sCallingFunction, miEntityID, State), exThrown)

            ' Public the reply 
            Throw New Exception("Failed to Save Accounting Periods.  This error has been logged on the server, please Contact Support.", exThrown)

        End Try

        Return rcppOutput

    End Function

    ''' <summary>
    ''' Saves the general defaults grid to sACT_GeneralDefaults_Save, scoped only by the entity id,
    ''' which is also the logged value.
    ''' </summary>
    Private Function SaveGeneralDefaults(ByVal sGridData As String) As CPhxParam

        ' Notes: sACT_GeneralDefaults_Save

        ' Declarations
        Dim rcppOutput As New CPhxParam
        Dim rcbReply As New CRPCBag
        Dim sCallingFunction As String = String.Empty

        ' Failures are logged against miEntityID, as in the other entity-wide saves.
        Try
            Using clsCmd As New SqlClient.SqlCommand("sACT_GeneralDefaults_Save")
                With clsCmd

                    sCallingFunction = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = miEntityID
                    ' The defaults grid is sent unparsed as Text.
                    .Parameters.Add("@GridData", SqlDbType.Text).Value = sGridData

                    ' Execute the query
                    sCallingFunction = "Executing SQL"
                    ' Single call with no row count checked.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCmd)

                End With

                ' Set the reply 
                rcbReply.AddBoolean(True)
                rcppOutput.SerializeRPCBag(rcbReply)

            End Using

        Catch exThrown As Exception
            ' Log the error 
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sCallingFunction, miEntityID, State), exThrown)

            ' Public the reply 
            Throw New Exception("Failed to Save General Defaults.  This error has been logged on the server, please Contact Support.", exThrown)

        End Try

        Return rcppOutput

    End Function


    ''' <summary>
    ''' Saves the sales defaults grid to sACT_SalesDefaults_Save, scoped only by the entity id,
    ''' following the same pattern as the general defaults save.
    ''' </summary>
    Private Function SaveSalesDefaults(ByVal sGridData As String) As CPhxParam

        ' Notes: sACT_SalesDefaults_Save

        ' Declarations
        Dim rcppOutput As New CPhxParam
        Dim rcbReply As New CRPCBag
        Dim sCallingFunction As String = String.Empty

        ' Failures are logged against miEntityID.
        Try
            Using clsCmd As New SqlClient.SqlCommand("sACT_SalesDefaults_Save")
                With clsCmd

                    sCallingFunction = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = miEntityID
                    ' The sales defaults grid goes over whole as one Text value.
                    .Parameters.Add("@GridData", SqlDbType.Text).Value = sGridData

                    ' Execute the query
                    sCallingFunction = "Executing SQL"
                    ' One call; its True reply means only that the procedure completed.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCmd)

                End With

                ' Set the reply 
                rcbReply.AddBoolean(True)
                rcppOutput.SerializeRPCBag(rcbReply)

            End Using

        Catch exThrown As Exception
            ' Log the error 
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sCallingFunction, miEntityID, State), exThrown)

            ' Public the reply 
            Throw New Exception("Failed to Save Sales Defaults.  This error has been logged on the server, please Contact Support.", exThrown)

        End Try

        Return rcppOutput

    End Function


    ''' <summary>
    ''' Saves financial posting settings to sACT_Financials_Save. It takes five Integer settings and
    ''' two Boolean reconciliation flags instead of a grid, and logs against miEntityID on failure.
    ''' </summary>
    Private Function SaveFinancials(ByVal iDirectBillPost As Integer, _
                                    ByVal iDirectBillProducer As Integer, _
                                    ByVal iAgencyBillPost As Integer, _
                                    ByVal iAgencyBillProducer As Integer, _
                                    ByVal iPayablePost As Integer, _
                                    ByVal bReconDBill As Boolean, _
                                    ByVal bReconProd As Boolean) As CPhxParam

        ' Notes: sACT_Financials_Save

        ' Declarations
        Dim rcppOutput As New CPhxParam
        Dim rcbReply As New CRPCBag
        Dim sCallingFunction As String = String.Empty

        ' Failures are logged against the entity id, since this save has no id of its own.
        Try
            Using clsCmd As New SqlClient.SqlCommand("sACT_Financials_Save")
                With clsCmd

                    sCallingFunction = "Building command object"
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add("@EntityID", SqlDbType.Int).Value = miEntityID
                    ' These five settings are Integer arguments sent as SmallInt, so each must lie
                    ' between -32768 and 32767 or execution fails and the error is logged.
                    .Parameters.Add("@DirectBillPost", SqlDbType.SmallInt).Value = iDirectBillPost
                    .Parameters.Add("@DirectBillProducer", SqlDbType.SmallInt).Value = iDirectBillProducer
                    .Parameters.Add("@AgencyBillPost", SqlDbType.SmallInt).Value = iAgencyBillPost
                    .Parameters.Add("@AgencyBillProducer", SqlDbType.SmallInt).Value = iAgencyBillProducer
                    .Parameters.Add("@PayablePost", SqlDbType.SmallInt).Value = iPayablePost
                    ' The Boolean is mapped to 1 or 0 for the Bit parameter, so True is sent as 1
                    ' and False as 0; the same mapping is used for @ReconProd below.
                    .Parameters.Add("@ReconDBill", SqlDbType.Bit).Value = IIf(bReconDBill = True, 1, 0)
                    .Parameters.Add("@ReconProd", SqlDbType.Bit).Value = IIf(bReconProd = True, 1, 0)

                    ' Execute the query
                    sCallingFunction = "Executing SQL"
                    ' One call writes all seven settings together for the entity.
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCmd)

                End With

                ' Set the reply 
                rcbReply.AddBoolean(True)
                rcppOutput.SerializeRPCBag(rcbReply)

            End Using

        Catch exThrown As Exception
            ' Log the error 
            mclsLog.LogError(String.Format("Exception raised while {0} for EntityID {1}. Client State is {2}", sCallingFunction, miEntityID, State), exThrown)

            ' Public the reply 
            Throw New Exception("Failed to Save Financials.  This error has been logged on the server, please Contact Support.", exThrown)

        End Try

        Return rcppOutput

    End Function

#End Region


End Class
