Option Explicit On

Imports PhxLibS
Imports MelviVan
Imports System.Xml

Partial Public Class CAccounting
    Implements PhxLibS.IPhxHandler

#Region "Properties and Methods"
    Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As CPhxMethod _
        , ByVal clsAgency As CAgency, ByVal iEmployeeID As Integer) As CPhxParam Implements IPhxHandler.HandleCall

        ' The return param is created before the Try so the Catch and the Case Else branch have an
        ' object to put the error into. Most branches replace it with the param returned by the
        ' operation. The SerializeRPCBag branches fill this same object instead.
        Dim clsReturnParam As CPhxParam

        'create a return param
        clsReturnParam = New CPhxParam()

        ' The agency and employee are kept in module-level fields so the called operations can use
        ' them without taking them as arguments. They are set on every call, before any work, and
        ' remain set after this method returns.
        mclsAgency = clsAgency
        ' The employee ID always comes from the authenticated call, never from the bag. Write
        ' operations below pass miEmployeeID in the employee slot, so a client cannot post under
        ' another employee by putting an ID in the payload.
        miEmployeeID = iEmployeeID

        Try
            'create a CRPCBag
            With clsMethod
                ' The request data is taken from the third method parameter. A request without it
                ' fails here and is reported through the Catch.
                Dim bytaRPCData() As Byte = .Params(2).DeSerializeParamData(True)
                Dim clsBag As New CRPCBag(bytaRPCData)
                ' The entity ID is always read first, before the method code is looked at, even
                ' for codes that read nothing else (111, 113, 115, 118 and others). Every client
                ' payload must therefore start with this Long. Operations that use miEntityID see
                ' the value from this request.
                miEntityID = clsBag.GetLong

                ' Every value is taken from the bag in the order the calls run. Visual Basic
                ' evaluates arguments left to right, so the order of the Get calls in each
                ' argument list is the wire order the client must write in. Each value must also
                ' be written with the same type it is read with here. Reordering an argument list,
                ' or moving a Get call into a local variable at a different position, shifts every
                ' later value and breaks that method code.
                Select Case .MethodType
                    Case 1 'Daily Tran
                        ' The date is read into a local first, but it is still the second value
                        ' after the entity ID, so the order matches an inline read.
                        Dim dtaDate As Date = clsBag.GetDate
                        clsReturnParam = GetDailyProcessingCounts(dtaDate)
                    Case 2 'get info to print a receipt 
                        clsReturnParam = GetReceiptPrintingInformation(clsBag.GetLong)

                    Case 3 'get info to print a deposit
                        clsReturnParam = GetDepositPrintingInformation(clsBag.GetLong)

                    Case 4 'get info to print a check
                        ' Account, check number, start and end numbers are read in this order. The
                        ' three numbers after the account use GetInteger, not GetLong.
                        Dim lngAcctID As Integer = clsBag.GetLong
                        Dim intCheckNo As Integer = clsBag.GetInteger
                        Dim intStartNo As Integer = clsBag.GetInteger
                        Dim intEndNo As Integer = clsBag.GetInteger
                        clsReturnParam = GetCheckPrintingInformation(lngAcctID, intCheckNo, intStartNo, intEndNo)

                    Case 5 'get info to print a vendor bill
                        clsReturnParam = GetVendorBillInformation(clsBag.GetLong)

                    Case 6 'get info for bank reconciliation
                        clsReturnParam = GetBankReconciliationData(clsBag.GetLong)

                    Case 7 'get last bank rec info
                        clsReturnParam = GetPreviousBankRecData(clsBag.GetLong)

                    Case 8 ' Get detailed GL transaction history by account
                        clsReturnParam = GetGLTransactionData(clsBag.GetLong)

                    Case 9 'get GL budget data
                        Dim lAcctNo As Integer
                        Dim dtDate As Date
                        lAcctNo = clsBag.GetLong
                        ' The account number precedes the date in the payload.
                        dtDate = clsBag.GetDate
                        clsReturnParam = GetGLBudgetData(lAcctNo, dtDate)

                    Case 10 'get gl balances into an XML string
                        clsReturnParam = GetGLBalanceData(clsBag.GetLong)

                    Case 11 'get invoice information to print an invoice
                        Dim lInvoiceID As Integer
                        Dim bShowComm As Boolean

                        lInvoiceID = clsBag.GetLong
                        ' The Boolean that follows the invoice ID sets whether commission is shown
                        ' on the printed invoice.
                        bShowComm = clsBag.GetBoolean

                        clsReturnParam = GetInvoicePrintingInformation(lInvoiceID, bShowComm)

                    Case 12 'get an invoice object

                        clsReturnParam = GetInvoiceInformation(clsBag.GetLong)

                    Case 13 'get a pay plan object

                        clsReturnParam = GetPayPlanInformation(clsBag.GetLong)

                    Case 14 'get a client journal entry object

                        clsReturnParam = GetClientJournalInformation(clsBag.GetLong)

                    Case 15 'get a vendor object

                        clsReturnParam = GetVendorInformation(clsBag.GetLong)

                    Case 16 'get an employee object

                        clsReturnParam = GetEmployeeInformation(clsBag.GetLong)

                    Case 17 'get a bank account object

                        clsReturnParam = GetBankAccountInformation(clsBag.GetLong)

                    Case 18 'get a company object

                        clsReturnParam = GetCompanyInformation(clsBag.GetLong)

                    Case 19 'get a Transfer Credit object

                        ' Both values are read with GetLong. The first Get call runs first, so the
                        ' client must send them in the order of this method's parameters.
                        clsReturnParam = GetTransferCreditInformation(clsBag.GetLong, clsBag.GetLong)

                    Case 20 'get a Direct Bill Entry object

                        clsReturnParam = GetDirectBillEntryInformation(clsBag.GetLong)

                    Case 21 'get a maint receipt object

                        ' The leading string is read before the three Longs. The same string-first
                        ' layout is used by codes 23, 24 and 25.
                        clsReturnParam = GetReceiptDetails(clsBag.GetString, clsBag.GetLong, clsBag.GetLong, clsBag.GetLong)

                    Case 22 'get a maint invoice object
                        'this will get an object for adding a brand new invoice and one that populates the invoice
                        'based on client, company, and producer
                        clsReturnParam = GetNewInvoiceInformation(clsBag.GetLong, clsBag.GetLong, clsBag.GetString, clsBag.GetInteger, clsBag.GetInteger, clsBag.GetInteger)

                    Case 23 'get a maint client receipt object
                        'this will get an object for adding a brand new receipt and one that populates the receipt
                        'based on client and invoice number

                        clsReturnParam = GetNewReceiptInformation(clsBag.GetString, clsBag.GetLong, clsBag.GetString)

                    Case 24 'get a maint check object
                        clsReturnParam = GetCheckDetails(clsBag.GetString, clsBag.GetLong, clsBag.GetLong, clsBag.GetLong, clsBag.GetString)

                    Case 25 'get a maint check object
                        'this will get an object for adding a brand new check and one that populates the check
                        'based on account number and check number

                        clsReturnParam = GetNewCheckInformation(clsBag.GetString, clsBag.GetLong, clsBag.GetString, CDec(clsBag.GetString), clsBag.GetLong, clsBag.GetString, clsBag.GetBoolean, CDec(clsBag.GetString))

                    Case 26 'get a setup object based on tran type

                        clsReturnParam = GetSetupDataInformation(clsBag.GetLong, clsBag.GetString, clsBag.GetString)

                    Case 27 'get info for the company screen
                        ' These screen methods return a bag rather than a CPhxParam, so the result
                        ' is serialized into the param created above. The other SerializeRPCBag
                        ' branches (109, 116, 121 to 126, 141 to 143, 148) follow the same
                        ' pattern.
                        clsReturnParam.SerializeRPCBag(GetCompanyScreenInformation(clsBag.GetLong, clsBag.GetString, clsBag.GetDate, clsBag.GetDate))

                    Case 28 'get a finance charge object
                        clsReturnParam = GetFinanceChargeInformation(clsBag.GetDate)

                    Case 29 'get the accounting tools
                        clsReturnParam = GetAccountingToolsInformation(clsBag.GetString, clsBag.GetLong)

                    Case 30  'end a note payable
                        ' The employee ID is inserted between the note ID and the date, so the
                        ' payload here is only a Long followed by a Date.
                        clsReturnParam = EndVendorNotePayable(clsBag.GetLong, miEmployeeID, clsBag.GetDate)

                    Case 31 'add a vendor note payable
                        ' Amounts travel as strings and are converted with CDec, which parses
                        ' using the server's current culture. An empty or non-numeric string
                        ' throws, and the request comes back as an error param. This method code
                        ' reads two separate amounts.
                        clsReturnParam = AddVendorNotePayable(clsBag.GetLong, clsBag.GetLong, clsBag.GetLong, clsBag.GetString, CDec(clsBag.GetString), CDec(clsBag.GetString), clsBag.GetString, clsBag.GetLong, clsBag.GetDate, clsBag.GetString, clsBag.GetBoolean, clsBag.GetDate, clsBag.GetLong, clsBag.GetLong, clsBag.GetString, miEmployeeID)

                    Case 32 'edit a vendor note payable
                        ' The edit layout is the add layout of code 31 with one extra Long in
                        ' front. Both must stay in step when fields are added.
                        clsReturnParam = EditVendorNotePayable(clsBag.GetLong, clsBag.GetLong, clsBag.GetLong, clsBag.GetLong, clsBag.GetString, CDec(clsBag.GetString), CDec(clsBag.GetString), clsBag.GetString, clsBag.GetLong, clsBag.GetDate, clsBag.GetString, clsBag.GetBoolean, clsBag.GetDate, clsBag.GetLong, clsBag.GetLong, clsBag.GetString, miEmployeeID)

                    Case 33 'add a vendor bill
                        clsReturnParam = AddVendorBill(clsBag.GetDate, clsBag.GetDate, clsBag.GetLong, clsBag.GetString _
                        , clsBag.GetString, clsBag.GetString, clsBag.GetLong, CDec(clsBag.GetString), miEmployeeID, clsBag.GetString)

                    Case 34 'edit a vendor bill
                        ' The edit payload is the code 33 layout followed by one trailing Long.
                        clsReturnParam = EditVendorBill(clsBag.GetDate, clsBag.GetDate, clsBag.GetLong, clsBag.GetString _
                        , clsBag.GetString, clsBag.GetString, clsBag.GetLong, CDec(clsBag.GetString), miEmployeeID, clsBag.GetString, clsBag.GetLong)

                    Case 35 'delete a vendor bill
                        clsReturnParam = DeleteVendorBill(clsBag.GetLong)

                    Case 36 'add a vendor repeating bill
                        ' The date is converted to text with CStr before it is passed on, so the
                        ' string follows the server's current culture date format.
                        clsReturnParam = AddVendorRepeatingBill(clsBag.GetDate, clsBag.GetLong _
                         , CDec(clsBag.GetString), clsBag.GetLong, clsBag.GetBoolean _
                         , CStr(clsBag.GetDate), clsBag.GetBoolean, clsBag.GetLong, clsBag.GetLong _
                         , clsBag.GetString, miEmployeeID)

                    Case 37 'edit a vendor repeating bill
                        ' The edit reads only the trailing part of the add layout of code 36. It
                        ' does not carry a start date or an amount.
                        clsReturnParam = EditVendorRepeatingBill(clsBag.GetLong, clsBag.GetLong _
                         , clsBag.GetBoolean, CStr(clsBag.GetDate), clsBag.GetBoolean, clsBag.GetLong _
                         , clsBag.GetLong, clsBag.GetString, miEmployeeID)

                    Case 38 'post an Acord transaction link
                        clsReturnParam = PostAcordTransactionLinks(clsBag.GetLong, clsBag.GetString)

                    Case 39 'add/edit GL Accounts
                        ' CInt narrows the value read with GetLong. If the value does not fit in
                        ' an Integer, CInt throws an OverflowException, which is reported through
                        ' the Catch below.
                        clsReturnParam = AddChartOfAccount(clsBag.GetLong, clsBag.GetString, clsBag.GetString, clsBag.GetString, clsBag.GetString, clsBag.GetBoolean, clsBag.GetBoolean, clsBag.GetLong, clsBag.GetLong, clsBag.GetString, clsBag.GetString, CInt(clsBag.GetLong), clsBag.GetString)

                    Case 40 'add/edit GL Accounts
                        ' The edit payload has one Long fewer after the two leading strings than
                        ' code 39. It reads GetLong once where the add reads it twice before the
                        ' CInt value.
                        clsReturnParam = EditChartOfAccount(clsBag.GetLong, clsBag.GetLong, clsBag.GetString, clsBag.GetString, clsBag.GetBoolean, clsBag.GetBoolean, clsBag.GetLong, clsBag.GetString, clsBag.GetString, CInt(clsBag.GetLong), clsBag.GetString, miEmployeeID)

                    Case 41 'delete a chart of account record
                        clsReturnParam = DeleteChartOfAccount(clsBag.GetLong)

                    Case 42 'post a misc deposit
                        clsReturnParam = PostMiscDeposit(clsBag.GetDate, clsBag.GetString, clsBag.GetLong _
                         , CDec(clsBag.GetString), clsBag.GetString, clsBag.GetLong, miEmployeeID _
                         , clsBag.GetLong, clsBag.GetLong, clsBag.GetLong)

                    Case 43 'post a misc withdrawal
                        ' Misc deposit (42) and misc withdrawal (43) share an identical layout.
                        ' Misc transfer (44) is the same up to the employee slot and reads no
                        ' trailing Longs.
                        clsReturnParam = PostMiscWithdrawal(clsBag.GetDate, clsBag.GetString, clsBag.GetLong _
                         , CDec(clsBag.GetString), clsBag.GetString, clsBag.GetLong, miEmployeeID _
                         , clsBag.GetLong, clsBag.GetLong, clsBag.GetLong)

                    Case 44 'post a misc bank transfer
                        clsReturnParam = PostMiscBankTransfer(clsBag.GetDate, clsBag.GetString, clsBag.GetLong _
                         , CDec(clsBag.GetString), clsBag.GetString, clsBag.GetLong, miEmployeeID)

                    Case 45 'unpost a misc transaction
                        ' The unpost date follows the transaction ID. The same ID, employee, date
                        ' pattern is used by codes 30, 49 and 104.
                        clsReturnParam = UnPostMiscTransaction(clsBag.GetLong, miEmployeeID, clsBag.GetDate)

                    Case 46 'post a budget
                        clsReturnParam = PostBudget(clsBag.GetLong, clsBag.GetString)

                    Case 47 'mark check as printed
                        clsReturnParam = MarkCheckAsPrinted(clsBag.GetLong)

                    Case 48 'post a journal entry
                        clsReturnParam = PostJournalEntry(clsBag.GetLong, clsBag.GetDate _
                         , clsBag.GetString, clsBag.GetString, miEmployeeID, clsBag.GetString)

                    Case 49 'unpost a journal entry
                        clsReturnParam = UnPostJournalEntry(clsBag.GetLong, miEmployeeID, clsBag.GetDate)

                    Case 50 'post and unpost finance charges
                        clsReturnParam = PostFinanceCharges(clsBag.GetDate, miEmployeeID _
                         , clsBag.GetString, clsBag.GetString)

                    Case 51 'mark invoice as printed
                        clsReturnParam = MarkInvoiceAsPrinted(clsBag.GetLong)

                    Case 52 'post deposit
                        clsReturnParam = PostDeposit(clsBag.GetLong, clsBag.GetDate, clsBag.GetString)

                    Case 53 'unpost deposit
                        clsReturnParam = UnPostDeposit(clsBag.GetLong)

                    Case 54 'post client beginning balance
                        clsReturnParam = AddClientBeginningBalance(clsBag.GetLong, clsBag.GetString, miEmployeeID)

                    Case 55 'edit client beginning balance
                        clsReturnParam = EditClientBeginningBalance(clsBag.GetLong, clsBag.GetString, miEmployeeID)

                    Case 56 'delete client beginning balance
                        clsReturnParam = DeleteClientBeginningBalance(clsBag.GetLong, miEmployeeID)

                    Case 57 'post and unpost agent advance
                        clsReturnParam = PostDirectAdvance(clsBag.GetLong, clsBag.GetLong, miEmployeeID _
                         , clsBag.GetDate, CDec(clsBag.GetString), CDec(clsBag.GetString) _
                         , clsBag.GetString, clsBag.GetBoolean, clsBag.GetString, clsBag.GetLong _
                         , clsBag.GetLong, clsBag.GetLong, clsBag.GetBoolean, clsBag.GetString _
                         , clsBag.GetString, clsBag.GetLong, clsBag.GetString)

                    Case 58 'has check number been used
                        clsReturnParam = HasCheckNumberAlreadyBeenUsed(clsBag.GetLong, clsBag.GetString)

                    Case 59 'add an invoice
                        ' iEmployeeID is the same value stored in miEmployeeID above.
                        clsReturnParam = AddInvoice(clsBag.GetDate, clsBag.GetDate _
                         , clsBag.GetString, clsBag.GetDate, clsBag.GetLong _
                         , CDec(clsBag.GetString), clsBag.GetLong, iEmployeeID _
                         , clsBag.GetLong, clsBag.GetString, clsBag.GetString, clsBag.GetLong _
                         , clsBag.GetLong, clsBag.GetString, clsBag.GetString, clsBag.GetString _
                         , clsBag.GetString)

                    Case 60 'edit an invoice
                        ' The edit payload is not the add layout plus a key. It reads an extra
                        ' Long just before the employee slot and an extra string at the end,
                        ' compared with code 59.
                        clsReturnParam = EditInvoice(clsBag.GetDate(), clsBag.GetDate(), clsBag.GetString _
                         , clsBag.GetDate(), clsBag.GetLong(), CDec(clsBag.GetString), clsBag.GetLong(), clsBag.GetLong(), iEmployeeID _
                         , clsBag.GetLong(), clsBag.GetString, clsBag.GetString, clsBag.GetLong, clsBag.GetLong, clsBag.GetString, clsBag.GetString, clsBag.GetString, clsBag.GetString)

                    Case 61 'delete an invoice
                        clsReturnParam = DeleteInvoice(clsBag.GetLong, miEmployeeID)

                    Case 62 'post a Transfer Credit
                        clsReturnParam = PostTransferCredit(clsBag.GetLong, clsBag.GetLong _
                         , clsBag.GetString)

                    Case 63 'add a direct bill
                        ' The amount pairs are read as Long then string. Each string is converted
                        ' with CDec, so every amount slot must hold a parsable number even when
                        ' the paired Long is unused.
                        clsReturnParam = AddDirectBill(clsBag.GetDate(), clsBag.GetLong(), clsBag.GetLong, clsBag.GetLong, _
                                                         miEmployeeID, clsBag.GetLong, clsBag.GetLong, CDec(clsBag.GetString), clsBag.GetLong, clsBag.GetString, clsBag.GetLong, _
                                         CDec(clsBag.GetString), clsBag.GetLong, CDec(clsBag.GetString), clsBag.GetLong, CDec(clsBag.GetString), clsBag.GetLong, CDec(clsBag.GetString), clsBag.GetLong, _
                                         CDec(clsBag.GetString), clsBag.GetLong, CDec(clsBag.GetString), clsBag.GetLong, clsBag.GetString, clsBag.GetLong, clsBag.GetLong, _
                                         clsBag.GetLong, clsBag.GetLong, clsBag.GetString)

                    Case 64 'edit a direct bill

                        ' The edit layout is identical to code 63 in count and order. A change to
                        ' one must be made to both.
                        clsReturnParam = EditDirectBill(clsBag.GetDate(), clsBag.GetLong(), clsBag.GetLong, clsBag.GetLong, _
                                              miEmployeeID, clsBag.GetLong, clsBag.GetLong, CDec(clsBag.GetString), clsBag.GetLong, clsBag.GetString, clsBag.GetLong, _
                                         CDec(clsBag.GetString), clsBag.GetLong, CDec(clsBag.GetString), clsBag.GetLong, CDec(clsBag.GetString), clsBag.GetLong, CDec(clsBag.GetString), clsBag.GetLong, _
                                         CDec(clsBag.GetString), clsBag.GetLong, CDec(clsBag.GetString), clsBag.GetLong, clsBag.GetString, clsBag.GetLong, clsBag.GetLong, _
                                         clsBag.GetLong, clsBag.GetLong, clsBag.GetString)

                    Case 65 'delete a direct bill
                        clsReturnParam = DeleteDirectBill(clsBag.GetLong, miEmployeeID)

                    Case 66 'post check withholdings
                        clsReturnParam = PostEmployeeCheckWithholdings(clsBag.GetLong _
                            , clsBag.GetLong, clsBag.GetString, clsBag.GetString)

                    Case 67 'clear check withholdings
                        clsReturnParam = DeleteEmployeeCheckWithholdings(clsBag.GetLong)

                    Case 68 'post employee commission defaults
                        clsReturnParam = PostEmployeeCommissionDefaults(clsBag.GetLong _
                            , clsBag.GetString)

                    Case 69 'post vendor acct setup
                        clsReturnParam = PostVendorAcctSetup(clsBag.GetLong _
                            , clsBag.GetLong, clsBag.GetString, clsBag.GetString)

                    Case 70 'post bank acct setup
                        clsReturnParam = PostBankAcctSetup(clsBag.GetLong _
                            , clsBag.GetString)

                    Case 71 'post gl default accts
                        clsReturnParam = PostCompanyGLAcctDefaults(clsBag.GetLong _
                            , clsBag.GetLong)

                    Case 72 'post company commission defaults
                        clsReturnParam = PostCompanyCommissionDefaults(clsBag.GetLong _
                            , clsBag.GetString)

                    Case 73 'save Acct Periods
                        clsReturnParam = SaveAccountingPeriods(clsBag.GetString)

                    Case 74 'save system defaults
                        clsReturnParam = SaveGeneralDefaults(clsBag.GetString)

                    Case 75 'save sales defaults
                        clsReturnParam = SaveSalesDefaults(clsBag.GetString)

                    Case 76 'save financials
                        clsReturnParam = SaveFinancials(clsBag.GetLong _
                            , clsBag.GetLong, clsBag.GetLong, clsBag.GetLong, clsBag.GetLong, clsBag.GetBoolean, clsBag.GetBoolean)

                    Case 77 'save automated entries
                        clsReturnParam = SaveAutomatedEntries(clsBag.GetLong _
                            , clsBag.GetString, clsBag.GetDate, clsBag.GetString)

                    Case 78 'save gl beginning balances
                        clsReturnParam = SaveGLBegBalances(clsBag.GetString)

                    Case 79 'post payment terms
                        clsReturnParam = PostPaymentTerms(clsBag.GetString)

                    Case 80 'post payment types
                        clsReturnParam = PostPaymentTypes(clsBag.GetString)

                    Case 81 'post campaign types
                        clsReturnParam = PostCampaignTypes(clsBag.GetString)

                    Case 82 'post invoice message types
                        clsReturnParam = PostInvoiceMessageTypes(clsBag.GetString)

                    Case 83 'post transaction list to the database
                        clsReturnParam = PostTransactionList(clsBag.GetString)

                    Case 84 'post transaction sub type list to the database
                        clsReturnParam = PostTrnSubTypeList(clsBag.GetString)

                    Case 85 'get acord transaction links
                        clsReturnParam = GetAcordTransactionLinks(clsBag.GetLong)

                    Case 86 'see if an Acord transaction link already exists for an object
                        clsReturnParam = DoesAcordTransactionLinkAlreadyExist(clsBag.GetLong, clsBag.GetString)

                    Case 87 'get GL account information
                        clsReturnParam = GetGLAccountInformation(clsBag.GetLong)

                    Case 88 'get misc bank transaction details
                        clsReturnParam = GetMiscBankTransactionDetails(clsBag.GetLong)

                    Case 89 'load a combobox
                        clsReturnParam = LoadComboBoxList(clsBag.GetString, clsBag.GetLong, miEmployeeID)

                    Case 90 'post a bank reconciliation record
                        clsReturnParam = PostBankReconciliation(clsBag.GetLong _
                         , clsBag.GetDate, CDec(clsBag.GetString), miEmployeeID _
                         , clsBag.GetString, clsBag.GetString)

                    Case 91 'save a bank reconciliation record
                        clsReturnParam = SaveBankReconciliation(clsBag.GetLong _
                         , clsBag.GetDate, CDec(clsBag.GetString), clsBag.GetString, clsBag.GetString)

                    Case 92 'clear a bank reconciliation record
                        clsReturnParam = ClearBankReconciliation(clsBag.GetLong)

                    Case 93 'post producer reconciliation
                        clsReturnParam = PostProducerReconciliation(clsBag.GetDate, miEmployeeID _
                         , clsBag.GetLong, clsBag.GetString)

                    Case 94 'unpost producer reconciliation
                        clsReturnParam = UnpostProducerReconciliation(clsBag.GetDate, miEmployeeID _
                         , clsBag.GetLong, clsBag.GetString, clsBag.GetLong)

                    Case 95 'save producer reconciliation
                        clsReturnParam = SaveProducerReconciliation(clsBag.GetLong, clsBag.GetString)

                    Case 96 'clear producer reconciliation
                        clsReturnParam = ClearProducerReconciliation(clsBag.GetLong)

                    Case 97 'post direct bill reconciliation
                        clsReturnParam = PostDirectBillReconciliation(miEmployeeID, clsBag.GetLong, clsBag.GetDate, clsBag.GetString)

                    Case 98 'unpost direct bill reconciliation
                        clsReturnParam = UnpostDirectBillReconciliation(miEmployeeID, clsBag.GetLong, clsBag.GetDate, clsBag.GetString, clsBag.GetLong)

                    Case 99 'save direct bill reconciliation
                        clsReturnParam = SaveDirectBillReconciliation(clsBag.GetLong, clsBag.GetString)

                    Case 100 'save account current reconciliation
                        clsReturnParam = SaveAccountCurrentReconciliation(clsBag.GetLong, clsBag.GetString)

                    Case 101
                        ' The add payload ends with two Booleans. The edit in code 102 ends with a
                        ' single Long instead, so the two are not interchangeable.
                        clsReturnParam = AddCheck(miEmployeeID, clsBag.GetString _
                         , clsBag.GetLong, clsBag.GetString, clsBag.GetDate _
                         , CDec(clsBag.GetString), clsBag.GetLong, clsBag.GetLong _
                         , clsBag.GetLong, CDec(clsBag.GetString), clsBag.GetLong _
                         , clsBag.GetLong, clsBag.GetLong, clsBag.GetLong, CDec(clsBag.GetString) _
                         , clsBag.GetLong, clsBag.GetLong, clsBag.GetLong, clsBag.GetString _
                         , clsBag.GetString, clsBag.GetString, clsBag.GetString, clsBag.GetString _
                         , clsBag.GetLong, CDec(clsBag.GetString), clsBag.GetLong, clsBag.GetLong _
                         , clsBag.GetLong, clsBag.GetLong, CDec(clsBag.GetString), clsBag.GetLong _
                         , clsBag.GetLong, clsBag.GetLong, clsBag.GetString, clsBag.GetString _
                         , clsBag.GetBoolean, clsBag.GetBoolean)

                    Case 102
                        clsReturnParam = EditCheck(miEmployeeID, clsBag.GetString _
                         , clsBag.GetLong, clsBag.GetString, clsBag.GetDate _
                         , CDec(clsBag.GetString), clsBag.GetLong, clsBag.GetLong _
                         , clsBag.GetLong, CDec(clsBag.GetString), clsBag.GetLong _
                         , clsBag.GetLong, clsBag.GetLong, clsBag.GetLong, CDec(clsBag.GetString) _
                         , clsBag.GetLong, clsBag.GetLong, clsBag.GetLong, clsBag.GetString _
                         , clsBag.GetString, clsBag.GetString, clsBag.GetString, clsBag.GetString _
                         , clsBag.GetLong, CDec(clsBag.GetString), clsBag.GetLong, clsBag.GetLong _
                         , clsBag.GetLong, clsBag.GetLong, CDec(clsBag.GetString), clsBag.GetLong _
                         , clsBag.GetLong, clsBag.GetLong, clsBag.GetString, clsBag.GetString _
                         , clsBag.GetLong)

                    Case 103 'delete a check
                        clsReturnParam = DeleteCheck(clsBag.GetLong, miEmployeeID)

                    Case 104 'void a check
                        clsReturnParam = VoidCheck(clsBag.GetLong, miEmployeeID, clsBag.GetDate)

                    Case 105
                        ' The receipt add payload ends with three strings. The edit in code 106
                        ' reads one more Long after them.
                        clsReturnParam = AddReceipt(miEmployeeID, clsBag.GetString _
                         , clsBag.GetLong, clsBag.GetString, clsBag.GetDate, CDec(clsBag.GetString) _
                         , CDec(clsBag.GetString), clsBag.GetLong, clsBag.GetString _
                         , clsBag.GetLong, clsBag.GetString, clsBag.GetLong, CDec(clsBag.GetString) _
                         , clsBag.GetLong, clsBag.GetLong, clsBag.GetLong, clsBag.GetLong _
                         , CDec(clsBag.GetString), clsBag.GetLong, clsBag.GetLong, clsBag.GetLong _
                         , clsBag.GetLong, CDec(clsBag.GetString), clsBag.GetLong, clsBag.GetLong _
                         , clsBag.GetLong, clsBag.GetLong, CDec(clsBag.GetString), clsBag.GetLong _
                         , clsBag.GetLong, clsBag.GetLong _
                         , clsBag.GetString, clsBag.GetString, clsBag.GetString)

                    Case 106
                        clsReturnParam = EditReceipt(miEmployeeID, clsBag.GetString _
                         , clsBag.GetLong, clsBag.GetString, clsBag.GetDate, CDec(clsBag.GetString) _
                         , CDec(clsBag.GetString), clsBag.GetLong, clsBag.GetString _
                         , clsBag.GetLong, clsBag.GetString, clsBag.GetLong, CDec(clsBag.GetString) _
                         , clsBag.GetLong, clsBag.GetLong, clsBag.GetLong, clsBag.GetLong _
                         , CDec(clsBag.GetString), clsBag.GetLong, clsBag.GetLong, clsBag.GetLong _
                         , clsBag.GetLong, CDec(clsBag.GetString), clsBag.GetLong, clsBag.GetLong _
                         , clsBag.GetLong, clsBag.GetLong, CDec(clsBag.GetString), clsBag.GetLong _
                         , clsBag.GetLong, clsBag.GetLong _
                         , clsBag.GetString, clsBag.GetString, clsBag.GetString, clsBag.GetLong)

                    Case 107 'delete a receipt
                        clsReturnParam = DeleteReceipt(clsBag.GetLong, miEmployeeID)

                    Case 108 'mark a receipt as NSF
                        ' The NSF reason string comes before the date, unlike the other ID,
                        ' employee, date calls.
                        clsReturnParam = NSFReceipt(clsBag.GetLong, miEmployeeID, clsBag.GetString, clsBag.GetDate)


                    Case 109 'get an issued check list

                        clsReturnParam.SerializeRPCBag(GetIssuedCheckList(clsBag.GetLong, clsBag.GetBoolean, clsBag.GetDate, clsBag.GetDate))

                    Case 110 'get a client policy listing for the client hopper account
                        clsReturnParam = GetClientPolicyList(clsBag.GetLong)

                    Case 111 'get the account filters for the client ledger screen
                        ' These codes read nothing past the entity ID. Any extra data the client
                        ' sends is ignored.
                        clsReturnParam = GetClientLedgerFilters()

                    Case 112 'get the client ledger
                        clsReturnParam = GetClientLedger(clsBag.GetLong, clsBag.GetString, clsBag.GetString, clsBag.GetString, clsBag.GetString)

                    Case 113 'see if there are any beginning balances entered
                        clsReturnParam = HasBeginningBalancesBeenPosted()

                    Case 114 'get a client balance as of a date
                        clsReturnParam = GetClientBalance(clsBag.GetLong, clsBag.GetDate)

                    Case 115 'get the current fiscal period is
                        clsReturnParam = GetCurrentFiscalPeriodInfo()

                    Case 116 'get a chart of accounts transaction history
                        clsReturnParam.SerializeRPCBag(GetChartOfAccountTransactions(clsBag.GetLong, clsBag.GetDate, clsBag.GetDate))

                    Case 117 'get the fiscal period for a given date & year
                        clsReturnParam = GetPeriodByDate(clsBag.GetDate)

                    Case 118 'get finance charge settings
                        clsReturnParam = GetFinanceChargeSettings()

                    Case 119 'post month end entries
                        clsReturnParam = PostMonthEndEntries(miEmployeeID, clsBag.GetDate, clsBag.GetString)

                    Case 120 'get download companies for the direct bill commission import
                        clsReturnParam = GetDirectBillCommissionDownloadCompanies()

                    Case 121 'get info for the vendor screen
                        clsReturnParam.SerializeRPCBag(GetVendorScreenInformation(clsBag.GetLong, clsBag.GetString, clsBag.GetDate, clsBag.GetDate))

                    Case 122 'get info for the miscellaneous checks screen
                        clsReturnParam.SerializeRPCBag(GetMiscellaneousChecks(clsBag.GetDate, clsBag.GetDate))

                    Case 123 'get info for the miscellaneous receipts screen
                        clsReturnParam.SerializeRPCBag(GetMiscellaneousReceipts(clsBag.GetDate, clsBag.GetDate))

                    Case 124 'get info for the employee payroll checks screen
                        clsReturnParam.SerializeRPCBag(GetEmployeeChecks(clsBag.GetLong, clsBag.GetDate, clsBag.GetDate))

                    Case 125 'get info for the bank screen
                        clsReturnParam.SerializeRPCBag(GetBankScreenInformation(clsBag.GetLong, clsBag.GetString, clsBag.GetDate, clsBag.GetDate))

                    Case 126 'get info for the bank reconciliation screen
                        clsReturnParam.SerializeRPCBag(GetCompanyReconciliationData(clsBag.GetLong, clsBag.GetString, clsBag.GetBoolean, clsBag.GetDate, clsBag.GetBoolean, clsBag.GetDate, clsBag.GetDate))

                    Case 127 'copy an employee's check commissions from another employee
                        clsReturnParam = CopyEmployeeCommissions(clsBag.GetLong, clsBag.GetString)

                    Case 128 'copy an employee's check withholdings from other employee
                        clsReturnParam = CopyEmployeeCheckWithholdings(clsBag.GetLong, clsBag.GetString)

                    Case 129 'copy a company's billing commissions from another company
                        clsReturnParam = CopyCompanyCommissions(clsBag.GetLong, clsBag.GetString)


                    Case 130 'edit an instalment date
                        clsReturnParam = EditInstallment(clsBag.GetLong, clsBag.GetString, miEmployeeID)

                    Case 131 ' get a receipt object
                        clsReturnParam = GetReceiptInformation(clsBag.GetLong)

                    Case 132 ' get a check object
                        clsReturnParam = GetCheckInformation(clsBag.GetLong)

                    Case 133 'get list of invoices with balances and details
                        clsReturnParam = GetInvoiceList(clsBag.GetBoolean, clsBag.GetBoolean)

                    Case 134 'get list of vendor payables with balances and details
                        clsReturnParam = GetVendorPayablesList(clsBag.GetBoolean, clsBag.GetDate)

                    Case 135 'get list of direct advance payables
                        clsReturnParam = GetDirectAdvancePayablesList()

                    Case 136 'get deposit details
                        clsReturnParam = GetDepositDetails(clsBag.GetLong)

                    Case 137 'get month end entries list
                        clsReturnParam = GetMonthEndEntries(clsBag.GetDate)

                    Case 138 'get month end details
                        clsReturnParam = GetMonthEndDetails(clsBag.GetString)

                    Case 139 'get automated entries for direct bill commission downloads
                        clsReturnParam = GetDirectBillCommissionDownloadAutomatedEntries(clsBag.GetLong, clsBag.GetBoolean)

                    Case 140 'get chart of accounts list
                        clsReturnParam = GetChartOfAccounts(clsBag.GetBoolean, clsBag.GetDate, clsBag.GetBoolean)

                    Case 141 'get general journal entries
                        clsReturnParam.SerializeRPCBag(GetGeneralJournalEntries(clsBag.GetDate, clsBag.GetDate))

                    Case 142 'get journal entries
                        clsReturnParam.SerializeRPCBag(GetJournalEntries(clsBag.GetString, clsBag.GetDate, clsBag.GetDate))

                    Case 143 'get receipt listing
                        clsReturnParam.SerializeRPCBag(GetReceiptList(clsBag.GetLong, clsBag.GetBoolean, clsBag.GetDate, clsBag.GetDate))

                    Case 144 'get next check number in a bank account
                        clsReturnParam = GetNextCheckNumber(clsBag.GetLong)

                    Case 145 'get employee check templates
                        clsReturnParam = GetEmployeeCheckTemplates(clsBag.GetLong)

                    Case 146 'get invoice hopper listing
                        clsReturnParam = GetInvoicePolicyList(clsBag.GetLong)

                    Case 147 'get vendor repeating bill info
                        clsReturnParam = GetVendorRepeatingBill(clsBag.GetLong)

                    Case 148 'get producer reconciliation data
                        clsReturnParam.SerializeRPCBag(GetProducerReconciliationData(clsBag.GetLong, clsBag.GetBoolean, clsBag.GetBoolean, clsBag.GetLong, clsBag.GetLong, clsBag.GetDate, clsBag.GetDate))

                    Case 149 'get vendor note payable object
                        clsReturnParam = GetVendorNotePayable(clsBag.GetLong)

                    Case 150 'get policy list for db entry screen
                        clsReturnParam = GetDBEntryClientPolicies(clsBag.GetLong, clsBag.GetLong)

                    Case 151 'get db entry info
                        clsReturnParam = GetDBEntryPolicyInfo(clsBag.GetLong)

                    Case 152 'can an existing client journal entry be edited (reconciled check)
                        clsReturnParam = OkToEditOrDeleteClientJournalEntry(clsBag.GetLong)

                    Case 153 'get list of invoices with balances for a client journal entry
                        clsReturnParam = GetClientJournalEntryInvoicesWithBalances(clsBag.GetLong, clsBag.GetLong)

                    Case 154 'get beginning balance info
                        clsReturnParam = GetBeginningBalanceData(clsBag.GetLong)

                    Case 155 'get month end reports list
                        clsReturnParam = GetMonthEndReportsList()

                    Case 156 'get MVR acct info
                        clsReturnParam = GetMVRAcctInfo()

                    Case 157 'get misc spend acct info
                        clsReturnParam = GetMiscExpenseAcctInfo()

                    Case 158 'get vendor bill default expense accounts
                        clsReturnParam = GetVendorBillDefaultExpenseAccounts(clsBag.GetLong, clsBag.GetLong, CDec(clsBag.GetString))

                    Case 159 'get temp table listing of periods
                        ' These fiscal-close steps take no arguments from the bag and act on the
                        ' current agency state. They rely on being called in the order the client
                        ' drives them, which is not enforced here.
                        clsReturnParam = GetPeriodDates

                    Case 160 'mark non-closing accounts as inactive
                        clsReturnParam = MarkAccountsInactive

                    Case 161 'advance the fiscal year
                        clsReturnParam = AdvanceFiscalYear

                    Case 162 'post retained earnings
                        ' Only the employee ID is passed. The operation reads nothing else from
                        ' the payload.
                        clsReturnParam = PostRetainedEarnings(miEmployeeID)

                    Case 163 'close the month
                        clsReturnParam = CloseMonth(clsBag.GetLong)

                    Case 164 'set the item as an update month end reports
                        clsReturnParam = UpdateMonthEndReportsFlag

                    Case 165 'assign oldest fiscal year to new current year
                        clsReturnParam = ClosePeriodsOnNextFiscalYear

                    Case 166 'post gl beg balances
                        clsReturnParam = PostGLBegBalances(miEmployeeID, clsBag.GetDate, clsBag.GetString)

                    Case 167 'save the default bank acct
                        clsReturnParam = SaveDefaultBankAcct(miEmployeeID, clsBag.GetLong, clsBag.GetString)

                    Case 168 'get amount of pending deposists
                        clsReturnParam = GetPendingDepositAmount(clsBag.GetLong)

                    Case 169 'does a repeating bill exist in the database
                        clsReturnParam = GetRepeatingBillID(clsBag.GetLong)

                    Case 170 'get the next installment group
                        clsReturnParam = GetNextInstallmentGroup

                    Case 171 't = 'mark db comm items as processed
                        clsReturnParam = MarkDBCommItemsAsProcessed(clsBag.GetLong)

                    Case 172 't = 'assign line items from db commision download to a client
                        clsReturnParam = AssignDBillLineItem(clsBag.GetLong(), clsBag.GetLong())

                    Case 173 't = 'get a listing of companies for db assignments
                        clsReturnParam = GetCompanyListForDBAssignment(clsBag.GetLong())

                    Case 174 't = 'delete a client journal entry 
                        clsReturnParam = DeleteClientJournalEntry(clsBag.GetLong(), miEmployeeID)

                    Case 175 't = 'postClientJournalEntry 
                        ' Eleven values are read here, with the employee slot supplied from the
                        ' call between the date and the last string.
                        clsReturnParam = PostClientJournalEntry(clsBag.GetLong(), clsBag.GetLong(), clsBag.GetString(),
                                                                clsBag.GetLong(), clsBag.GetString(), clsBag.GetLong(), _
                                                                CDec(clsBag.GetString), clsBag.GetString, clsBag.GetDate, miEmployeeID, clsBag.GetString)

                    Case 176 't = 'AnyProducerStatementsNeedingReconciled 
                        clsReturnParam = AnyProducerStatementsNeedingReconciled()

                    Case 177 't = 'AnyDirectBillStatementsNeedingReconciled 
                        clsReturnParam = AnyDirectBillStatementsNeedingReconciled()

                    Case 178 't = 'IsPreviousFiscalYearClosed 
                        clsReturnParam = IsPreviousFiscalYearClosed()

                    Case 179 't = 'AnyNSFChecksInDeposit
                        clsReturnParam = AnyNSFChecksInDeposit(clsBag.GetLong)

                    Case 180 't = 'IsDateInAClosedPeriod
                        clsReturnParam = IsDateInAClosedPeriod(clsBag.GetDate)

                    Case 181 't = 'DoesGLAccountHaveActivity
                        clsReturnParam = DoesGLAccountHaveActivity(clsBag.GetLong)

                    Case 182 't = 'DoesGLAccountHaveBudgetFiguresForCurrentYear
                        clsReturnParam = DoesGLAccountHaveBudgetFiguresForCurrentYear(clsBag.GetLong)

                    Case 183 't = 'GetTotalAmountOfClientBeginningBalances
                        clsReturnParam = GetTotalAmountOfClientBeginningBalances()

                    Case 184 't = 'GetSystemDefaults
                        clsReturnParam = GetSystemDefaults(clsBag.GetLong, clsBag.GetDate)

                    Case 185 't = 'HasDirectBillBeenReconciled
                        clsReturnParam = HasDirectBillBeenReconciled(clsBag.GetLong)

                    Case 186 't = 'HasInvoiceNumberBeenUsed
                        clsReturnParam = HasInvoiceNumberBeenUsed(clsBag.GetString)

                    Case 187 't = 'HasCheckBeenReconciled
                        clsReturnParam = HasCheckBeenReconciled(clsBag.GetLong)

                    Case 188 't = 'GetPolicyInformation
                        clsReturnParam = GetPolicyInformation(clsBag.GetLong)

                    Case 189 't = 'GetTransactionTypeInformation
                        clsReturnParam = GetTransactionTypeInformation(clsBag.GetLong)

                    Case 190 't = 'GetAROpenRecord
                        clsReturnParam = GetAROpenRecord(clsBag.GetLong)

                    Case 191 't = 'GetARPaymentRecord
                        clsReturnParam = GetARPaymentRecord(clsBag.GetLong)

                    Case 192 't = 'DoesReceiptHaveACJEAttached 
                        clsReturnParam = DoesReceiptHaveACJEAttached(clsBag.GetLong())

                    Case 193 't = 'does initial refund exist?
                        clsReturnParam = HasARefundBeenIssued(clsBag.GetLong(), clsBag.GetString())

                    Case 194 't = 'Gets the ref desc field for a given scenario
                        clsReturnParam = GetRefDescription(clsBag.GetString(), clsBag.GetString())

                    Case 195 't = 'Gets the chart of acct id for a given vendor
                        clsReturnParam = GetVendorAccountNumber(clsBag.GetLong())

                    Case 196 't = 'Finds the chart of acct id for a given bank account
                        clsReturnParam = GetDefaultBankAcctID(clsBag.GetString())

                    Case 197 't = 'Gets the information for a given client
                        clsReturnParam = GetClientInformation(clsBag.GetLong())

                    Case 198 't = 'AreAllPeriodsClosed
                        clsReturnParam = HaveAllPeriodsBeenClosed()

                    Case 199 't = 'get a chart of accounts balance
                        clsReturnParam = GetChartOfAcctBalance(clsBag.GetLong, clsBag.GetDate, clsBag.GetDate, clsBag.GetBoolean)

                    Case 200 't = 'get the account number for a given account id
                        clsReturnParam = GetChartOfAcctNo(clsBag.GetLong)

                    Case 201 't = 'see if there are any GL balances for a given fiscal year
                        clsReturnParam = AnyGLEntriesInFiscalYear(clsBag.GetDate, clsBag.GetDate)

                    Case 202 't = 'see if a chart of accounts number already exists
                        clsReturnParam = DoesChartOfAcctNoExist(clsBag.GetString)

                    Case 203 't = 'see if the account is used as a default acct
                        clsReturnParam = IsAcctUsedAsADefaultAcct(clsBag.GetLong)

                    Case 204 't = 'get company acct info
                        clsReturnParam = GetCompanyAcctInfo(clsBag.GetLong, clsBag.GetString, clsBag.GetInteger)

                    Case 205 't = 'get profile full name
                        clsReturnParam = GetProfileFullName(clsBag.GetLong)

                    Case 206 't = 'get profile address
                        clsReturnParam = GetProfileAddress(clsBag.GetLong, clsBag.GetInteger)

                    Case 207 't = 'has a payment been applied to a given AP Record?
                        clsReturnParam = HasAPaymentBeenApplied(clsBag.GetLong)

                    Case 208 't = 'get a given check's prompt account name
                        clsReturnParam = GetEmployeeCheckPromptAcctName(clsBag.GetLong)

                    Case 209 't = 'get the default transaction type settings
                        clsReturnParam = GetTransactionDefaults(clsBag.GetLong)

                    Case 210 't = 'get the id of a transaction list record
                        clsReturnParam = GetTransactionListRecord(clsBag.GetString)

                    Case 211 't = 'is the account number in an alterable range
                        clsReturnParam = IsAcctNoInAnAlterableRange(clsBag.GetLong)

                    Case 212 't = 'get default employee commission settings
                        clsReturnParam = GetDefaultEmployeeCommission(clsBag.GetLong, clsBag.GetLong, clsBag.GetString, clsBag.GetString, clsBag.GetString, CDec(clsBag.GetString), CDec(clsBag.GetString))

                    Case 213 't = 'get default agency commission settings
                        clsReturnParam = GetDefaultAgencyCommission(clsBag.GetLong, clsBag.GetString, clsBag.GetString, clsBag.GetString, clsBag.GetString, clsBag.GetString, CDec(clsBag.GetString))


                    Case 214 't = 'get the bank screen information from the phxPM
                        ' The UsingPM variants from here to 226 read the same argument layout as
                        ' their bag-returning counterparts (125, 121, 27 and so on). However, they
                        ' return a CPhxParam directly, so they are assigned rather than serialized
                        ' into clsReturnParam.
                        clsReturnParam = GetBankScreenInformationUsingPM(clsBag.GetLong, clsBag.GetString, clsBag.GetDate, clsBag.GetDate)

                    Case 215 't = 'get the vendor sccreen information from the phxPM
                        clsReturnParam = GetVendorScreenInformationUsingPM(clsBag.GetLong, clsBag.GetString, clsBag.GetDate, clsBag.GetDate)

                    Case 216 't = 'get the company sccreen information from the phxPM
                        clsReturnParam = GetCompanyScreenInformationUsingPM(clsBag.GetLong, clsBag.GetString, clsBag.GetDate, clsBag.GetDate)

                    Case 217 't = 'get the employee check list from the phxPM
                        clsReturnParam = GetEmployeeChecksUsingPM(clsBag.GetLong, clsBag.GetDate, clsBag.GetDate)

                    Case 218 't = 'get the miscellaneous check list from the phxPM
                        clsReturnParam = GetMiscellaneousChecksUsingPM(clsBag.GetDate, clsBag.GetDate)

                    Case 219 't = 'get the miscellaneous receipt list from the phxPM
                        clsReturnParam = GetMiscellaneousReceiptsUsingPM(clsBag.GetDate, clsBag.GetDate)

                    Case 220 't = 'get the general journal entries from the phxPM
                        clsReturnParam = GetGeneralJournalEntriesUsingPM(clsBag.GetDate, clsBag.GetDate)

                    Case 221 't = 'get the journal entries from the phxPM
                        clsReturnParam = GetJournalEntriesUsingPM(clsBag.GetString, clsBag.GetDate, clsBag.GetDate)

                    Case 222 't = 'get the issued check list from the phxPM
                        clsReturnParam = GetIssuedCheckListUsingPM(clsBag.GetLong, clsBag.GetBoolean, clsBag.GetDate, clsBag.GetDate)

                    Case 223 't = 'get the receipt list from the phxPM
                        clsReturnParam = GetReceiptListUsingPM(clsBag.GetLong, clsBag.GetBoolean, clsBag.GetDate, clsBag.GetDate)

                    Case 224 't = 'get the producer reconciliation data from the phxPM
                        clsReturnParam = GetProducerReconciliationDataUsingPM(clsBag.GetLong, clsBag.GetBoolean, clsBag.GetBoolean, clsBag.GetLong, clsBag.GetLong, clsBag.GetDate, clsBag.GetDate)

                    Case 225 't = 'get the company reconciliation data from the phxPM
                        clsReturnParam = GetCompanyReconciliationDataUsingPM(clsBag.GetLong, clsBag.GetString, clsBag.GetBoolean, clsBag.GetDate, clsBag.GetBoolean, clsBag.GetDate, clsBag.GetDate)

                    Case 226 't = 'get the chart of account transactions from the phxPM
                        clsReturnParam = GetChartOfAccountTransactionsUsingPM(clsBag.GetLong, clsBag.GetDate, clsBag.GetDate)

                    Case 227 't = 'DeleteVendorAllocationDetails
                        clsReturnParam = DeleteVendorAllocationDetails(clsBag.GetLong)

                    Case 228 't = 'PostVendorAllocationDetails
                        clsReturnParam = PostVendorAllocationDetails(clsBag.GetLong, clsBag.GetLong, clsBag.GetString, clsBag.GetLong, clsBag.GetString, clsBag.GetString)

                    Case 229 't = 'GetVendorBillingAllocations
                        clsReturnParam = GetVendorBillingAllocations(clsBag.GetLong)

                    Case 230 't = 'GetDefaultCheckTemplateRPXName
                        clsReturnParam = GetDefaultCheckTemplateRPXName(clsBag.GetLong)

                    Case 231 't = 'UnassignDBillLineItem
                        clsReturnParam = UnassignDBillLineItem(clsBag.GetLong)

                    Case 232 't = 'HasJournalEntryBeenReconciled
                        clsReturnParam = HasJournalEntryBeenReconciled(clsBag.GetLong)

                    Case 233 't = 'HasProducerBeenReconciled
                        clsReturnParam = HasProducerBeenReconciled(clsBag.GetLong)

                    Case 234 't = 'CanBankRecBeUnreconciled
                        clsReturnParam = CanBankRecBeUnreconciled(clsBag.GetLong, clsBag.GetLong)

                    Case 235 't = 'UnpostBankReconciliation
                        clsReturnParam = UnpostBankReconciliation(clsBag.GetLong, clsBag.GetLong)


                    Case 236 't = 'InActivate a GL Account
                        clsReturnParam = InactivateAccount(clsBag.GetLong)

                    Case Else
                        ' An unknown method code is logged and returned as an error instead of
                        ' throwing. The reference combines object type and method, for example
                        ' ObjType 3 with MethodType 237 gives "3237".
                        Dim strMsg As String = String.Format("Not implemented MethodRef: {0}", (.ObjType * 1000 + .MethodType).ToString)
                        mclsLog.LogError(strMsg)
                        clsReturnParam.SerializeErrorParam(strMsg)
                End Select
            End With
        Catch ex As Exception
            ' Any exception from unpacking or from the operation is turned into an error param
            ' here rather than passed up. This includes a missing parameter, a payload shorter
            ' than the method expects, or a CDec or CInt conversion failure. The caller must check
            ' the returned param for an error. Only the exception message is logged and returned,
            ' prefixed with CLASS_NAME, with no stack trace.
            Dim strMsg As String = String.Format("{0}: {1}", CLASS_NAME, ex.Message)
            mclsLog.LogError(strMsg)
            clsReturnParam.SerializeErrorParam(strMsg)
        End Try

        'return the result
        Return clsReturnParam
    End Function
#End Region

End Class
