' Records accounting changes for the entity held in miEntityID (vendor bills, repeating bills,
' Acord transaction links, chart-of-account rows and miscellaneous deposits) by calling one stored
' procedure per operation. Every method follows the same path: build a stored-procedure SqlCommand
' one parameter at a time, run it through mclsAgency.DatabaseProxy.ExecuteNonQuery, then pack the
' result into a CRPCBag that is serialized into the returned CPhxParam. The sStatus string records
' which step was reached, so the error log can tell a parameter-building failure from a database
' failure before the exception is rethrown under a generic message. Callers get a populated
' CPhxParam only on success, because any failure leaves through the rethrow. AddChartOfAccount is
' the only method that returns the new row ID; the others return True.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports PhxLibS
Imports PhxLibS.CPhxParam
Imports MelviVan
Imports MelviVan.CRPCBag

Partial Public Class CAccounting
  Implements IPhxHandler

#Region "Declarations"


#End Region

#Region "Vendor Bill Methods"

  'Method to edit Vendor Bill
  Private Function EditVendorBill(ByVal dtTrnDt As Date, ByVal dtDueDt As Date, ByVal iVendorID As Integer, ByVal sInvNo As String,
                                  ByVal sDescription As String, ByVal sNote As String, ByVal iActPymtTermListID As Integer,
                                  ByVal dBillAmt As Decimal, ByVal iEmployeeID As Integer, ByVal sGridData As String, ByVal iActAPOpenID As Integer) As CPhxParam
    ' Sends the bill's header fields and the grid text to sACT_Bill_Edit, which finds the bill
    ' through iActAPOpenID. The result is built in clsParam and clsBag, and sStatus names the
    ' current step for the error log.
    Dim clsParam As New CPhxParam
    Dim clsBag As New CRPCBag
    ' sStatus starts empty, so a failure before the With block logs an empty step name.
    Dim sStatus As String = String.Empty

    Try
      'Use the Databases PROC to Post to SQL
      ' Get SQL Command object.
      Using cmdData As New SqlCommand("sACT_Bill_Edit")
        With cmdData
          ' sStatus is set before any parameter is added, so a failure while building the command
          ' is logged as "Building command object".
          sStatus = "Building command object"
          .CommandType = CommandType.StoredProcedure
          .Parameters.Add("@EntityID", SqlDbType.Int)
          ' Each parameter is added and then reached as the last item through Count - 1, so every
          ' Value line must follow its own Add line. Moving an Add or Value line out of order
          ' would put a value on the wrong parameter.
          .Parameters(.Parameters.Count - 1).Value = miEntityID
          .Parameters.Add("@TrnDt", SqlDbType.DateTime)
          .Parameters(.Parameters.Count - 1).Value = dtTrnDt
          .Parameters.Add("@DueDt", SqlDbType.DateTime)
          .Parameters(.Parameters.Count - 1).Value = dtDueDt
          .Parameters.Add("@VendorID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iVendorID
          .Parameters.Add("@InvNo", SqlDbType.VarChar, 50)
          ' VarChar parameters have a declared size, and longer strings are cut to that size when
          ' sent. For example, a 60-character invoice number reaches the procedure as its first 50
          ' characters.
          .Parameters(.Parameters.Count - 1).Value = sInvNo
          .Parameters.Add("@Description", SqlDbType.VarChar, 255)
          .Parameters(.Parameters.Count - 1).Value = sDescription
          .Parameters.Add("@Note", SqlDbType.VarChar, 500)
          .Parameters(.Parameters.Count - 1).Value = sNote
          .Parameters.Add("@ActPymtTermListID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iActPymtTermListID
          .Parameters.Add("@BillAmt", SqlDbType.Money)
          ' The Decimal amount is sent as SQL money.
          .Parameters(.Parameters.Count - 1).Value = dBillAmt
          .Parameters.Add("@EmployeeID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iEmployeeID
          .Parameters.Add("@GridData", SqlDbType.Text)
          ' The grid data is sent as Text with no size, so it is not cut to a fixed length like
          ' the VarChar fields.
          .Parameters(.Parameters.Count - 1).Value = sGridData
          .Parameters.Add("@ActAPOpenID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iActAPOpenID
        End With

        ' sStatus is changed just before execution, so the log shows whether the command was built
        ' and the database call itself failed.
        sStatus = "Executing SQL"
        'Execute the SQL command.
        mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdData)

        ' The bag holds only True. A failure never sets False; it is reported by the exception
        ' thrown from the Catch block.
        clsBag.AddBoolean(True)
        ' The bag is serialized into clsParam inside the Using block, before the command is
        ' disposed.
        clsParam.SerializeRPCBag(clsBag)
      End Using
    Catch ex As Exception   ' Log the error.
      ' The log line combines the failed step, the bill's ID and Me.State, so the server log can
      ' be matched to the client's state at the time.
      mclsLog.LogError(String.Format("Exception raised while {0} for ActAPOpenID {1}. Client State is {2}", _
          sStatus, iActAPOpenID, Me.State), ex)
      ' The original exception is kept as the InnerException, while the caller sees a fixed
      ' message that points to the server log.
      Throw New Exception("Failed to Edit Vendor Bill.  This error has been logged on the server, please Contact Support.", ex)
    End Try

    ' This line is reached only on success, because every failure path throws inside the Catch
    ' block.
    Return clsParam
  End Function

  'Method to delete Vendor Bill
  Private Function DeleteVendorBill(ByVal iActAPOpenID As Integer) As CPhxParam
    ' Removes the bill identified by iActAPOpenID within the current entity through sACT_Bill_Del.
    ' It follows the same build, execute and serialize steps as EditVendorBill and sends only the
    ' entity and bill IDs.
    Dim clsParam As New CPhxParam
    Dim clsBag As New CRPCBag
    Dim sStatus As String = String.Empty

    Try
      'Use the Databases PROC to Post to SQL
      ' Get SQL Command object.
      Using cmdData As New SqlCommand("sACT_Bill_Del")
        With cmdData
          sStatus = "Building command object"
          .CommandType = CommandType.StoredProcedure
          .Parameters.Add("@EntityID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = miEntityID
          .Parameters.Add("@ActAPOpenID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iActAPOpenID
        End With

        sStatus = "Executing SQL"
        'Execute the SQL command.
        mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdData)

        clsBag.AddBoolean(True)
        clsParam.SerializeRPCBag(clsBag)
      End Using
    Catch ex As Exception   ' Log the error.
      mclsLog.LogError(String.Format("Exception raised while {0} for ActAPOpenID {1}. Client State is {2}", _
          sStatus, iActAPOpenID, Me.State), ex)
      Throw New Exception("Failed to Delete Vendor Bill.  This error has been logged on the server, please Contact Support.", ex)
    End Try

    Return clsParam
  End Function

  'Method to add vendor repeating bill
  'Same properties as vendor bill plus extra properties
  Private Function AddVendorRepeatingBill(ByVal dtEntryDt As Date, ByVal iActAPOpenID As Integer, ByVal dBillAmt As Decimal,
                                          ByVal iPayPlanID As Integer, ByVal bActiveInd As Boolean, ByVal dtEndDt As Date,
                                          ByVal bAutoPayInd As Boolean, ByVal iBankAcctID As Integer, ByVal iPymtClassID As Integer,
                                          ByVal sChkMemo As String, ByVal iEmployeeID As Integer) As CPhxParam
    ' Creates a repeating schedule for the bill named by iActAPOpenID through
    ' sACT_RepeatingBill_Add. The call sends the amount, pay plan, active and auto-pay flags,
    ' optional end date, bank account, payment class and check memo.
    Dim clsParam As New CPhxParam
    Dim clsBag As New CRPCBag
    Dim sStatus As String = String.Empty

    Try
      'Use the Databases PROC to Post to SQL
      ' Get SQL Command object.
      Using cmdData As New SqlCommand("sACT_RepeatingBill_Add")
        With cmdData
          sStatus = "Building command object"
          .CommandType = CommandType.StoredProcedure
          .Parameters.Add("@EntityID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = miEntityID
          .Parameters.Add("@EntryDt", SqlDbType.DateTime)
          .Parameters(.Parameters.Count - 1).Value = dtEntryDt
          .Parameters.Add("@ActAPOpenID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iActAPOpenID
          .Parameters.Add("@BillAmt", SqlDbType.Money)
          .Parameters(.Parameters.Count - 1).Value = dBillAmt
          .Parameters.Add("@PayPlanID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iPayPlanID
          .Parameters.Add("@ActiveInd", SqlDbType.Bit)
          ' Booleans are sent as 1 or 0 for the Bit parameter. Both IIf branches are constants, so
          ' evaluating both of them has no side effect.
          .Parameters(.Parameters.Count - 1).Value = IIf(bActiveInd, 1, 0)
          .Parameters.Add("@EndDt", SqlDbType.DateTime)
          ' The literal #12:00:00 AM# is the default Date value, midnight on 1/1/0001, which is
          ' what an unset Date holds. A caller that leaves dtEndDt unset sends DBNull, meaning no
          ' end date, instead of a year-1 date that SQL DateTime cannot store. Any other date is
          ' sent as given.
          .Parameters(.Parameters.Count - 1).Value = IIf(dtEndDt = #12:00:00 AM#, DBNull.Value, dtEndDt)
          .Parameters.Add("@AutoPayInd", SqlDbType.Bit)
          .Parameters(.Parameters.Count - 1).Value = IIf(bAutoPayInd, 1, 0)
          .Parameters.Add("@BankAcctID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iBankAcctID
          .Parameters.Add("@PymtClassID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iPymtClassID
          .Parameters.Add("@ChkMemo", SqlDbType.VarChar, 100)
          ' The check memo is capped at 100 characters, so a longer memo is cut when sent.
          .Parameters(.Parameters.Count - 1).Value = sChkMemo
          .Parameters.Add("@EmployeeID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iEmployeeID
        End With

        sStatus = "Executing SQL"
        'Execute the SQL command.
        mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdData)

        clsBag.AddBoolean(True)
        clsParam.SerializeRPCBag(clsBag)
      End Using
    Catch ex As Exception   ' Log the error.
      ' The log is keyed by the parent bill's iActAPOpenID, because no repeating-bill ID exists
      ' yet at this point.
      mclsLog.LogError(String.Format("Exception raised while {0} for ActAPOpenID {1}. Client State is {2}", _
          sStatus, iActAPOpenID, Me.State), ex)
      Throw New Exception("Failed to Add Vendor Repeating Bill.  This error has been logged on the server, please Contact Support.", ex)
    End Try

    Return clsParam
  End Function

  'Method to edit vendor repeating bill
  'Note: Changes done to the bill amount, account number, group ID, entity ID, amount info, post date and invoice number will not be edited
  Private Function EditVendorRepeatingBill(ByVal iActRepeatingBillID As Integer, ByVal iPayPlanID As Integer, ByVal bActiveInd As Boolean,
                                           ByVal dtEndDt As Date, ByVal bAutoPayInd As Boolean, ByVal iBankAcctID As Integer, ByVal iPymtClassID As Integer,
                                           ByVal sChkMemo As String, ByVal iEmployeeID As Integer) As CPhxParam
    ' Updates an existing schedule, identified by iActRepeatingBillID, through
    ' sACT_RepeatingBill_Edit. The call sends only the schedule and payment settings; it has no
    ' @BillAmt or @ActAPOpenID parameter.
    Dim clsParam As New CPhxParam
    Dim clsBag As New CRPCBag
    Dim sStatus As String = String.Empty

    Try
      'Use the Databases PROC to Post to SQL
      ' Get SQL Command object.
      Using cmdData As New SqlCommand("sACT_RepeatingBill_Edit")
        With cmdData
          sStatus = "Building command object"
          .CommandType = CommandType.StoredProcedure
          .Parameters.Add("@EntityID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = miEntityID
          .Parameters.Add("@ActRepeatingBillID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iActRepeatingBillID
          .Parameters.Add("@PayPlanID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iPayPlanID
          .Parameters.Add("@ActiveInd", SqlDbType.Bit)
          .Parameters(.Parameters.Count - 1).Value = IIf(bActiveInd, 1, 0)
          .Parameters.Add("@EndDt", SqlDbType.DateTime)
          ' This uses the same rule as the add method: an unset end date becomes DBNull, so an
          ' edit can clear the end date by passing the default Date.
          .Parameters(.Parameters.Count - 1).Value = IIf(dtEndDt = #12:00:00 AM#, DBNull.Value, dtEndDt)
          .Parameters.Add("@AutoPayInd", SqlDbType.Bit)
          .Parameters(.Parameters.Count - 1).Value = IIf(bAutoPayInd, 1, 0)
          .Parameters.Add("@BankAcctID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iBankAcctID
          .Parameters.Add("@PymtClassID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iPymtClassID
          .Parameters.Add("@ChkMemo", SqlDbType.VarChar, 100)
          .Parameters(.Parameters.Count - 1).Value = sChkMemo
          .Parameters.Add("@EmployeeID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iEmployeeID
        End With

        sStatus = "Executing SQL"
        'Execute the SQL command.
        mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdData)

        clsBag.AddBoolean(True)
        clsParam.SerializeRPCBag(clsBag)
      End Using
    Catch ex As Exception   ' Log the error.
      ' The log uses the repeating bill's own ID, because this method is not given the parent
      ' bill's ID.
      mclsLog.LogError(String.Format("Exception raised while {0} for ActRepeatingBillID {1}. Client State is {2}", _
          sStatus, iActRepeatingBillID, Me.State), ex)
      Throw New Exception("Failed to Edit Vendor Repeating Bill.  This error has been logged on the server, please Contact Support.", ex)
    End Try

    Return clsParam
  End Function

#End Region

#Region "Acord Transaction Method"

  'Method to link an Acord Transaction
  Private Function PostAcordTransactionLinks(ByVal iActTransactionListID As Integer, ByVal sGridData As String) As CPhxParam
    ' Sends the grid text for one transaction list entry to sACT_AcordTrnLinking_Post. That
    ' procedure receives the links as a single unbounded Text value together with
    ' iActTransactionListID.
    Dim clsParam As New CPhxParam
    Dim clsBag As New CRPCBag
    Dim sStatus As String = String.Empty

    Try
      'Use the Databases PROC to Post to SQL
      ' Get SQL Command object.
      Using cmdData As New SqlCommand("sACT_AcordTrnLinking_Post")
        With cmdData
          sStatus = "Building command object"
          .CommandType = CommandType.StoredProcedure
          .Parameters.Add("@EntityID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = miEntityID
          .Parameters.Add("@ActTransactionListID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iActTransactionListID
          .Parameters.Add("@GridData", SqlDbType.Text)
          ' The grid text has no size limit here, just like the grid data in EditVendorBill.
          .Parameters(.Parameters.Count - 1).Value = sGridData
        End With

        sStatus = "Executing SQL"
        'Execute the SQL command.
        mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdData)

        ' Success is reported only as True; any link-level result is not returned to the caller.
        clsBag.AddBoolean(True)
        clsParam.SerializeRPCBag(clsBag)
      End Using
    Catch ex As Exception   ' Log the error.
      mclsLog.LogError(String.Format("Exception raised while {0} for ActTransactionListID {1}. Client State is {2}", _
          sStatus, iActTransactionListID, Me.State), ex)
      Throw New Exception("Failed to Link Acord Transaction.  This error has been logged on the server, please Contact Support.", ex)
    End Try

    Return clsParam
  End Function

#End Region

#Region "Chart Of Account Methods"

  'Method to add Chart Of Account
  Private Function AddChartOfAccount(ByVal iAcctNo As Integer, ByVal sAcctName As String, ByVal sAssetTypeRef As String,
                                     ByVal sBalTypeRef As String, ByVal sReportingGrp As String, ByVal bActiveInd As Boolean,
                                     ByVal bLockedInd As Boolean, ByVal iReportingLevel As Integer, ByVal iBankID As Integer,
                                     ByVal sBankAcctNo As String, ByVal sTransitNo As String, ByVal iNextChkNo As Integer,
                                     ByVal sNote As String) As CPhxParam
    ' Inserts a chart-of-account row through sACT_ChartOfAcct_Add and returns the new row's ID,
    ' which the procedure places in an output parameter. This is the only method in the group that
    ' reads a value back from the command after it runs.
    Dim clsParam As New CPhxParam
    Dim clsBag As New CRPCBag
    Dim sStatus As String = String.Empty

    Try
      'Use the Databases PROC to Post to SQL
      ' Get SQL Command object.
      Using cmdData As New SqlCommand("sACT_ChartOfAcct_Add")
        With cmdData
          sStatus = "Building command object"
          .CommandType = CommandType.StoredProcedure
          .Parameters.Add("@EntityID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = miEntityID
          .Parameters.Add("@AcctNo", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iAcctNo
          .Parameters.Add("@AcctName", SqlDbType.VarChar, 60)
          .Parameters(.Parameters.Count - 1).Value = sAcctName
          .Parameters.Add("@AssetTypeRef", SqlDbType.Char, 2)
          ' The asset and balance type codes are fixed two-character Char values, and each is cut
          ' to 2 characters if longer.
          .Parameters(.Parameters.Count - 1).Value = sAssetTypeRef
          .Parameters.Add("@BalTypeRef", SqlDbType.Char, 2)
          .Parameters(.Parameters.Count - 1).Value = sBalTypeRef
          .Parameters.Add("@ReportingGrp", SqlDbType.VarChar, 30)
          .Parameters(.Parameters.Count - 1).Value = sReportingGrp
          .Parameters.Add("@ActiveInd", SqlDbType.Bit)
          .Parameters(.Parameters.Count - 1).Value = IIf(bActiveInd, 1, 0)
          .Parameters.Add("@LockedInd", SqlDbType.Bit)
          .Parameters(.Parameters.Count - 1).Value = IIf(bLockedInd, 1, 0)
          .Parameters.Add("@ReportingLevel", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iReportingLevel
          .Parameters.Add("@BankID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iBankID
          .Parameters.Add("@BankAcctNo", SqlDbType.VarChar, 20)
          .Parameters(.Parameters.Count - 1).Value = sBankAcctNo
          .Parameters.Add("@TransitNo", SqlDbType.VarChar, 9)
          ' The transit number is limited to 9 characters, and the bank account number to 20.
          .Parameters(.Parameters.Count - 1).Value = sTransitNo
          .Parameters.Add("@NextChkNo", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iNextChkNo
          .Parameters.Add("@Note", SqlDbType.VarChar, 200)
          .Parameters(.Parameters.Count - 1).Value = sNote
          ' No value is set on this output parameter; sACT_ChartOfAcct_Add fills it during
          ' ExecuteNonQuery.
          .Parameters.Add("@ActChartOfAcctID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.Output
        End With

        ' After execution, the output value is converted with CInt and stored with AddLong instead
        ' of a Boolean. If the procedure leaves it NULL, CInt on DBNull throws, and the Catch
        ' block reports the whole add as failed.
        sStatus = "Executing SQL"
        'Execute the SQL command.
        mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdData)

        'Return the Row ID
        clsBag.AddLong(CInt(cmdData.Parameters("@ActChartOfAcctID").Value))
        clsParam.SerializeRPCBag(clsBag)
      End Using
    Catch ex As Exception   ' Log the error.
      ' The log is keyed by iAcctNo because the row ID is not known until the procedure returns.
      mclsLog.LogError(String.Format("Exception raised while {0} for AcctNo {1}. Client State is {2}", _
          sStatus, iAcctNo, Me.State), ex)
      Throw New Exception("Failed to Add Chart Of Account.  This error has been logged on the server, please Contact Support.", ex)
    End Try

    Return clsParam
  End Function

  'Method to edit Chart Of Account
  'Note: Changes done to the Acct type will not be edited
  Private Function EditChartOfAccount(ByVal iActChartOfAcctID As Integer, ByVal iAcctNo As Integer, ByVal sAcctName As String,
                                      ByVal sReportingGrp As String, ByVal bActiveInd As Boolean, ByVal bLockedInd As Boolean,
                                      ByVal iBankID As Integer, ByVal sBankAcctNo As String, ByVal sTransitNo As String,
                                      ByVal iNextChkNo As Integer, ByVal sNote As String, ByVal iEmployeeID As Integer) As CPhxParam
    ' Updates the row identified by iActChartOfAcctID through sACT_ChartOfAcct_Edit. The call
    ' sends no asset type, balance type or reporting level, unlike the add method, but it does
    ' pass iEmployeeID, which the add method does not send.
    Dim clsParam As New CPhxParam
    Dim clsBag As New CRPCBag
    Dim sStatus As String = String.Empty

    Try
      'Use the Databases PROC to Post to SQL
      ' Get SQL Command object.
      Using cmdData As New SqlCommand("sACT_ChartOfAcct_Edit")
        With cmdData
          sStatus = "Building command object"
          .CommandType = CommandType.StoredProcedure
          .Parameters.Add("@EntityID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = miEntityID
          .Parameters.Add("@ActChartOfAcctID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iActChartOfAcctID
          .Parameters.Add("@AcctNo", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iAcctNo
          .Parameters.Add("@AcctName", SqlDbType.VarChar, 60)
          .Parameters(.Parameters.Count - 1).Value = sAcctName
          .Parameters.Add("@ReportingGrp", SqlDbType.VarChar, 30)
          .Parameters(.Parameters.Count - 1).Value = sReportingGrp
          .Parameters.Add("@ActiveInd", SqlDbType.Bit)
          .Parameters(.Parameters.Count - 1).Value = IIf(bActiveInd, 1, 0)
          .Parameters.Add("@LockedInd", SqlDbType.Bit)
          .Parameters(.Parameters.Count - 1).Value = IIf(bLockedInd, 1, 0)
          .Parameters.Add("@BankID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iBankID
          .Parameters.Add("@BankAcctNo", SqlDbType.VarChar, 20)
          .Parameters(.Parameters.Count - 1).Value = sBankAcctNo
          .Parameters.Add("@TransitNo", SqlDbType.VarChar, 9)
          .Parameters(.Parameters.Count - 1).Value = sTransitNo
          .Parameters.Add("@NextChkNo", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iNextChkNo
          .Parameters.Add("@Note", SqlDbType.VarChar, 200)
          ' The note is capped at 200 characters, the same as in the add method.
          .Parameters(.Parameters.Count - 1).Value = sNote
          .Parameters.Add("@EmployeeID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iEmployeeID
        End With

        sStatus = "Executing SQL"
        'Execute the SQL command.
        mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdData)

        ' The edit reports only True; the row ID is already known to the caller.
        clsBag.AddBoolean(True)
        clsParam.SerializeRPCBag(clsBag)
      End Using
    Catch ex As Exception   ' Log the error.
      mclsLog.LogError(String.Format("Exception raised while {0} for ActChartOfAcctID {1}. Client State is {2}", _
          sStatus, iActChartOfAcctID, Me.State), ex)
      Throw New Exception("Failed to Edit Chart Of Account.  This error has been logged on the server, please Contact Support.", ex)
    End Try

    Return clsParam
  End Function

  'Method to delete Chart Of Account
  Private Function DeleteChartOfAccount(ByVal iActChartOfAcctID As Integer) As CPhxParam
    ' Removes the chart-of-account row named by iActChartOfAcctID within the current entity
    ' through sACT_ChartOfAcct_Del. It sends only the entity and row IDs.
    Dim clsParam As New CPhxParam
    Dim clsBag As New CRPCBag
    Dim sStatus As String = String.Empty

    Try
      'Use the Databases PROC to Post to SQL
      ' Get SQL Command object.
      Using cmdData As New SqlCommand("sACT_ChartOfAcct_Del")
        With cmdData
          sStatus = "Building command object"
          .CommandType = CommandType.StoredProcedure
          .Parameters.Add("@EntityID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = miEntityID
          .Parameters.Add("@ActChartOfAcctID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iActChartOfAcctID
        End With

        sStatus = "Executing SQL"
        'Execute the SQL command.
        mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdData)

        ' Any database failure, such as a refusal to delete, surfaces through the Catch block and
        ' the rethrown exception, not through this flag.
        clsBag.AddBoolean(True)
        clsParam.SerializeRPCBag(clsBag)
      End Using
    Catch ex As Exception   ' Log the error.
      mclsLog.LogError(String.Format("Exception raised while {0} for ActChartOfAcctID {1}. Client State is {2}", _
          sStatus, iActChartOfAcctID, Me.State), ex)
      Throw New Exception("Failed to Delete Chart Of Account.  This error has been logged on the server, please Contact Support.", ex)
    End Try

    Return clsParam
  End Function

#End Region

#Region "Miscellaneous Deposit Method"

  'Method to Post a Miscellaneous Deposit
  Private Function PostMiscDeposit(ByVal dtTrnDt As Date, ByVal sRefNo As String, ByVal iBank_ActChartOfAcctID As Integer,
                                   ByVal dAmount As Decimal, ByVal sDescription As String, ByVal iGL_ActChartOfAcctID As Integer,
                                   ByVal iEmployeeID As Integer, ByVal iActBranchID As Integer, ByVal iActDivisionID As Integer,
                                   ByVal iActDepartmentID As Integer) As CPhxParam
    ' Posts a miscellaneous deposit through sACT_MiscDeposit_Post. The call sends two
    ' chart-of-account IDs, one for the bank account and one for the GL account, plus the branch,
    ' division and department IDs.
    Dim clsParam As New CPhxParam
    Dim clsBag As New CRPCBag
    Dim sStatus As String = String.Empty

    Try
      'Use the Databases PROC to Post to SQL
      ' Get SQL Command object.
      Using cmdData As New SqlCommand("sACT_MiscDeposit_Post")
        With cmdData
          sStatus = "Building command object"
          .CommandType = CommandType.StoredProcedure
          .Parameters.Add("@EntityID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = miEntityID
          .Parameters.Add("@TrnDt", SqlDbType.DateTime)
          .Parameters(.Parameters.Count - 1).Value = dtTrnDt
          .Parameters.Add("@RefNo", SqlDbType.VarChar, 20)
          ' The reference number is capped at 20 characters.
          .Parameters(.Parameters.Count - 1).Value = sRefNo
          .Parameters.Add("@Bank_ActChartOfAcctID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iBank_ActChartOfAcctID
          .Parameters.Add("@Amount", SqlDbType.Money)
          .Parameters(.Parameters.Count - 1).Value = dAmount
          ' Description is capped at 20 characters here, compared with 255 for vendor bills. A
          ' 40-character description therefore reaches the procedure as its first 20 characters.
          .Parameters.Add("@Description", SqlDbType.VarChar, 20)
          .Parameters(.Parameters.Count - 1).Value = sDescription
          .Parameters.Add("@GL_ActChartOfAcctID", SqlDbType.Int)
          ' This second chart-of-account ID is sent separately from the bank account's ID above.
          .Parameters(.Parameters.Count - 1).Value = iGL_ActChartOfAcctID
          .Parameters.Add("@EmployeeID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iEmployeeID
          .Parameters.Add("@ActBranchID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iActBranchID
          .Parameters.Add("@ActDivisionID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iActDivisionID
          .Parameters.Add("@ActDepartmentID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iActDepartmentID
        End With

        sStatus = "Executing SQL"
        'Execute the SQL command.
        mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdData)

        clsBag.AddBoolean(True)
        clsParam.SerializeRPCBag(clsBag)
      End Using
    Catch ex As Exception   ' Log the error.
      ' The log is keyed by the bank account's chart-of-account ID, because no deposit ID is
      ' returned.
      mclsLog.LogError(String.Format("Exception raised while {0} for Bank_ActChartOfAcctID {1}. Client State is {2}", _
          sStatus, iBank_ActChartOfAcctID, Me.State), ex)
      Throw New Exception("Failed to Post a Miscellaneous Deposit.  This error has been logged on the server, please Contact Support.", ex)
    End Try

    Return clsParam
  End Function

#End Region

End Class
