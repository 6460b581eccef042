Imports System.Globalization
Imports MelviVan
Imports PhxLibS

''' <summary>
''' The accounting handler (object 11), part one (CAccounting.vb, .ScreenInformation, .PrintingAndVendorPayables,
''' .VendorBillsAndChartOfAccounts, .Postings, .InvoicesAndDirectAdvances, .DirectBillsAndSetup,
''' .SetupListsAndBankReconciliation, .Reconciliations, .RecordInformation) and part two (CAccounting.HandleCall,
''' .ChecksAndReceipts, .ReceiptsAndClientLedger, .MonthEndAndScreens, .ListsAndDetails, .EntryData,
''' .FiscalCloseAndClientJournal, .StatusQueries, .Lookups, .DefaultsAndProcessManager, .ProcessManagerAndAllocations,
''' .MethodTypes): each job sent as a request packet of a session to the started server, on
''' rows the test put in. Each test works in an entity of its own (its session number), so the tests share
''' the agency database without meeting.
''' </summary>
<Collection("Server")>
Public Class AccountingTests

    ''' <summary>
    ''' The object number sent with every method here; the method numbers passed to the CAcct
    ''' helpers pick the job inside this object.
    ''' </summary>
    Private Const OBJTYPE As Integer = 11
    ''' <summary>
    ''' The started server, shared by every class in the Server collection and handed in by xUnit;
    ''' tests in that collection never run in parallel.
    ''' </summary>
    Private ReadOnly mclsServer As ServerFixture

    Public Sub New(ByVal clsServer As ServerFixture)
        mclsServer = clsServer
    End Sub

#Region " Helpers "

    ''' <summary>A session (number 1000-1199) of employee 7 that works in the entity of the same number.</summary>
    Private Class CAcct
        Public ReadOnly Entity As Integer
        Private ReadOnly miClientID As Integer
        Private ReadOnly mclsServer As ServerFixture

        Public Sub New(ByVal clsServer As ServerFixture, ByVal iSession As Short)
            mclsServer = clsServer
            Entity = iSession
            ' AddSession registers the session for employee 7 under ACCT plus the number (for
            ' example ACCT1016) and returns the client ID that every Send uses.
            miClientID = clsServer.AddSession(iSession, 7, "ACCT" & iSession)
        End Sub

        ''' <summary>
        ''' Sends one method with the entity and then the values in its bag (Integer as a long, Short as
        ''' an integer, Decimal as its text) and returns the handler's result.
        ''' </summary>
        Public Function Result(ByVal iMethodType As Integer, ByVal ParamArray oaValues() As Object) As CPhxParam
            Dim clsBag As New CRPCBag
            ' The entity always leads the bag, so a test's own values start at the handler's
            ' second parameter.
            clsBag.AddLong(Entity)
            For Each oValue As Object In oaValues
                ' The order of these type tests sets the wire type: a 32-bit Integer goes as the
                ' bag's long and a Short as its integer, which is why tests write 0S or 2S for
                ' those slots; any other type, such as Long or Double, falls through to CStr and
                ' goes as text.
                If TypeOf oValue Is Integer Then
                    clsBag.AddLong(CInt(oValue))
                ElseIf TypeOf oValue Is Short Then
                    clsBag.AddInteger(CShort(oValue))
                ElseIf TypeOf oValue Is Decimal Then
                    ' Decimals go as invariant text, so 75.5D is sent as "75.5" whatever the
                    ' thread culture.
                    clsBag.AddString(CDec(oValue).ToString(CultureInfo.InvariantCulture))
                ElseIf TypeOf oValue Is Date Then
                    clsBag.AddDate(CDate(oValue))
                ElseIf TypeOf oValue Is Boolean Then
                    clsBag.AddBoolean(CBool(oValue))
                Else
                    clsBag.AddString(CStr(oValue))
                End If
            Next
            ' A reply of message type 100 is required even when the method itself fails; the
            ' method's result, either a bag or an error, is the third parameter of the reply's
            ' first method.
            Dim clsReply As ServerFixture.CReply = mclsServer.Send(miClientID, False, ServerFixture.Method(OBJTYPE, iMethodType, clsBag))
            Assert.Equal(100, clsReply.MessageType)
            Return clsReply.Methods(0).Params(2)
        End Function

        ''' <summary>The bag of a method that succeeds.</summary>
        Public Function Bag(ByVal iMethodType As Integer, ByVal ParamArray oaValues() As Object) As CRPCBag
            Dim clsResult As CPhxParam = Result(iMethodType, oaValues)
            ' An error result becomes a test failure that carries the method number and the
            ' server's text, so calling Bag on a refused method fails with that message.
            If clsResult.PType = MPhxDefs.enumcommParamType.paramError Then
                Throw New Xunit.Sdk.XunitException("Method " & iMethodType & ": " & ServerFixture.ErrorText(clsResult))
            End If
            Return ServerFixture.Bag(clsResult)
        End Function

        ''' <summary>The error text of a method that fails.</summary>
        Public Function Fails(ByVal iMethodType As Integer, ByVal ParamArray oaValues() As Object) As String
            Return ServerFixture.ErrorText(Result(iMethodType, oaValues))
        End Function

        ''' <summary>The result sets of a loader (their count, then the recordsets), each as its rows.</summary>
        Public Function Sets(ByVal iMethodType As Integer, ByVal ParamArray oaValues() As Object) As List(Of List(Of Dictionary(Of String, Object)))
            Dim clsBag As CRPCBag = Bag(iMethodType, oaValues)
            ' A loader's bag starts with the count of the recordsets that follow; the count is
            ' checked against what was actually read, so announcing more sets than are sent fails
            ' here.
            Dim iCount As Integer = clsBag.GetInteger()
            Dim clsSets As New List(Of List(Of Dictionary(Of String, Object)))
            For Each rs As ADODB.Recordset In clsBag.GetRSCollection()
                clsSets.Add(ServerFixture.Rows(rs))
            Next
            Assert.Equal(iCount, clsSets.Count)
            Return clsSets
        End Function

        ''' <summary>The rows of a loader that returns one recordset.</summary>
        Public Function Rows(ByVal iMethodType As Integer, ByVal ParamArray oaValues() As Object) As List(Of Dictionary(Of String, Object))
            ' For loaders that put a single recordset straight into the bag, with no count in
            ' front.
            Return ServerFixture.Rows(CType(Bag(iMethodType, oaValues).GetRecordSet(), ADODB.Recordset))
        End Function

        ''' <summary>Runs SQL on the agency database with @EntityID set to this entity.</summary>
        Public Sub Execute(ByVal sSQL As String, ByVal ParamArray oaNamesAndValues() As Object)
            ' Names and values alternate after @EntityID; for example, Execute(sql, "@AcctNo",
            ' 1010) binds both @EntityID and @AcctNo.
            mclsServer.Execute("Agency", sSQL, {"@EntityID", CObj(Entity)}.Concat(oaNamesAndValues).ToArray())
        End Sub

        ''' <summary>The first value of a query with @EntityID set to this entity.</summary>
        Public Function Value(ByVal sSQL As String, ByVal ParamArray oaNamesAndValues() As Object) As Object
            Dim clsRow As Dictionary(Of String, Object) = mclsServer.Row("Agency", sSQL, {"@EntityID", CObj(Entity)}.Concat(oaNamesAndValues).ToArray())
            ' No row gives Nothing, while a row whose first column is NULL gives DBNull; the
            ' direct bill delete test relies on that difference.
            Return If(clsRow Is Nothing, Nothing, clsRow.Values.First())
        End Function

        ''' <summary>Adds an account of the entity and returns its ID.</summary>
        Public Function Account(ByVal iAcctNo As Integer, ByVal sName As String, ByVal sAssetTypeRef As String) As Integer
            ' Every account gets balance type DR and NextChkNo 101, so the first check written
            ' with no number on a bank account is 101 and the next-number look-up answers 102
            ' after one check.
            Execute("INSERT INTO ActChartOfAcct (EntityID, AcctNo, AcctName, AssetTypeRef, BalTypeRef, NextChkNo) " & _
                "VALUES (@EntityID, @AcctNo, @AcctName, @Type, 'DR', 101)", "@AcctNo", iAcctNo, "@AcctName", sName, "@Type", sAssetTypeRef)
            ' The ID is found by entity and account number, so an entity may hold each account
            ' number only once for this to return the new row.
            Return CInt(Value("SELECT ActChartOfAcctID FROM ActChartOfAcct WHERE EntityID = @EntityID AND AcctNo = @AcctNo", "@AcctNo", iAcctNo))
        End Function

        ''' <summary>
        ''' The ledger a posting needs: a bank account and the control accounts of the system defaults
        ''' (1 receivable, 2 payable, 3 premium payable, 4 commission income, 5/6 producer commission
        ''' payable/expense, 7 undeposited funds, 8 finance charge income, 10 direct bill receivable, 11 fees,
        ''' 13 miscellaneous expense), by name.
        ''' </summary>
        Public Function Ledger() As Dictionary(Of String, Integer)
            Dim clsLedger As New Dictionary(Of String, Integer)
            ' The bank account carries no system default; only the control accounts below are
            ' written to ActSystemDefault.
            clsLedger("Bank") = Account(1010, "Checking", "BK")
            For Each oaDefault As Object() In {New Object() {1, 1200, "Receivable", "AS"}, New Object() {2, 2000, "Payable", "LI"}, _
                    New Object() {3, 2100, "PremiumPayable", "LI"}, New Object() {4, 4000, "Commission", "IN"}, _
                    New Object() {5, 2200, "ProducerPayable", "LI"}, New Object() {6, 6100, "ProducerExpense", "EX"}, _
                    New Object() {7, 1100, "Undeposited", "AS"}, New Object() {8, 4100, "FinanceCharges", "IN"}, _
                    New Object() {10, 1300, "DirectBill", "AS"}, New Object() {11, 4200, "Fees", "IN"}, New Object() {13, 6900, "Misc", "EX"}}
                ' Each entry is {DefaultID, AcctNo, name, AssetTypeRef}; the account is created
                ' first, and its ID as text becomes the General default under that DefaultID, so
                ' Ledger()("Receivable") is the ID stored under default 1.
                clsLedger(CStr(oaDefault(2))) = Account(CInt(oaDefault(1)), CStr(oaDefault(2)), CStr(oaDefault(3)))
                Execute("INSERT INTO ActSystemDefault (EntityID, DefaultID, DefaultGroup, DefaultValue) VALUES (@EntityID, @ID, 'General', @Value)", _
                    "@ID", oaDefault(0), "@Value", CStr(clsLedger(CStr(oaDefault(2)))))
            Next
            Return clsLedger
        End Function

        ''' <summary>An account's balance in the general ledger.</summary>
        Public Function Balance(ByVal iActChartOfAcctID As Integer) As Decimal
            ' Sums every GL detail row of the account across all dates, and no rows gives 0;
            ' debits are positive and credits negative, so a 1200 receivable reads 1200D and a 170
            ' income credit reads -170D.
            Return CDec(Value("SELECT CAST(ISNULL(SUM(Amount), 0) AS money) AS B FROM ActGLDetail WHERE ActChartOfAcctID = @ID", "@ID", iActChartOfAcctID))
        End Function

        ''' <summary>Adds an invoice (method 59) of the client and returns its receivable and sale IDs.</summary>
        Public Function Invoice(ByVal iClientID As Integer, ByVal sInvNo As String, ByVal dtPostDt As Date, ByVal dAmount As Decimal, _
                ByVal sGrid As String, Optional ByVal iInstallmentGrp As Integer = 0, Optional ByVal iProducerID As Integer = 0) As Integer()
            ' Method 59's values in order: post date, post date plus 30 days, invoice number,
            ' invoice date, installment group, amount, client, producer, type IN, bill-to text,
            ' blanks, a description, then the line grid; with an empty number the handler numbers
            ' invoices 1, 2, 3 in order.
            Dim clsBag As CRPCBag = Bag(59, dtPostDt, dtPostDt.AddDays(30), sInvNo, dtPostDt, iInstallmentGrp, dAmount, iClientID, iProducerID, _
                "IN", "Bill to", 0, 0, "", "Invoice " & sInvNo, "", sGrid)
            ' The bag returns the receivable item ID first and the sale ID second, the order every
            ' caller indexes with (0) and (1).
            Return {clsBag.GetLong(), clsBag.GetLong()}
        End Function

        ''' <summary>Puts in a client's receipt (as part two's receipt entry would) and returns its ID.</summary>
        Public Function Receipt(ByVal iClientID As Integer, ByVal sCheckNo As String, ByVal dAmount As Decimal, Optional ByVal dUnapplied As Decimal = 0D) As Integer
            ' The receipt goes straight into ActARPayment, dated 2024-03-01 and with no GL
            ' posting, so Undeposited starts at zero when a deposit later moves the money.
            Execute("INSERT INTO ActARPayment (EntityID, TrnPartyID, TrnPartyType, CheckNo, TrnDt, ReceiptAmt, UnapplyAmt, EnteredDt) " & _
                "VALUES (@EntityID, @Client, 'C', @CheckNo, '2024-03-01', @Amount, @Unapplied, GETDATE())", _
                "@Client", iClientID, "@CheckNo", sCheckNo, "@Amount", dAmount, "@Unapplied", dUnapplied)
            ' The entity's highest receipt ID is the row just inserted, because only this test
            ' writes receipts for its entity.
            Return CInt(Value("SELECT MAX(ActARPaymentID) FROM ActARPayment WHERE EntityID = @EntityID"))
        End Function

        ''' <summary>Adds a check (method 101) from the bank to a party and returns its ID.</summary>
        Public Function Check(ByVal iBank As Integer, ByVal sCheckNo As String, ByVal sPartyType As String, ByVal iPartyID As Integer, _
                ByVal dtTrnDt As Date, ByVal dAmount As Decimal, ByVal sGrid1 As String, ByVal sGrid2 As String, Optional ByVal bResequence As Boolean = False) As Integer
            ' Method 101's value list in order: check number, party, party type, date, amount,
            ' bank, a run of zeros and blanks, payee text "Payee" plus the party ID, memo, the two
            ' grids, False, then the resequence flag; the first long in the bag is the new check
            ' ID.
            Return Bag(101, sCheckNo, iPartyID, sPartyType, dtTrnDt, dAmount, iBank, 0, 0, 0D, 0, 0, 0, 0, 0D, 0, 0, 0, "Payee " & iPartyID, "", "memo", "", _
                "", 0, 0D, 0, 0, 0, 0, 0D, 0, 0, 0, sGrid1, sGrid2, False, bResequence).GetLong()
        End Function

        ''' <summary>Adds a profile of the class and returns its ID.</summary>
        Public Function Profile(ByVal iProfileClassID As Integer, ByVal sName As String) As Integer
            Execute("INSERT INTO Profile (ProfileClassID, Name, EntityID) VALUES (@Class, @Name, @EntityID)", "@Class", iProfileClassID, "@Name", sName)
            ' The profile is found again by name, so names carry the session number to stay unique
            ' across tests that share the database.
            Return CInt(Value("SELECT MAX(ProfileID) FROM Profile WHERE Name = @Name", "@Name", sName))
        End Function
    End Class

    ''' <summary>An amount as text without trailing zeros.</summary>
    Private Shared Function Amt(ByVal oValue As Object) As String
        ' The format 0.## drops trailing zeros and a bare decimal point: 225.50 gives "225.5" and
        ' 1200.00 gives "1200".
        Return CDec(oValue).ToString("0.##", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Grid data: the rows' cells joined by tabs, the rows ended by carriage returns.</summary>
    Private Shared Function Grid(ByVal ParamArray oaRows As Object()()) As String
        ' Cells are written with the invariant culture and joined by tabs, and every row ends with
        ' a carriage return; Grid({1, "1200"}, {9, "3900"}) is 1 Tab 1200 CR 9 Tab 3900 CR, and no
        ' rows gives an empty string.
        Return String.Concat(oaRows.Select(Function(oaRow) String.Join(vbTab, oaRow.Select(Function(o) Convert.ToString(o, CultureInfo.InvariantCulture))) & vbCr))
    End Function

#End Region

#Region " Set-up "

    <Fact>
    Public Sub ChartOfAccountsAreAddedEditedReadAndDeleted()
        ' Session 1001 keeps this test's rows in entity 1001.
        Dim clsAcct As New CAcct(mclsServer, 1001)
        Dim iBank As Integer = clsAcct.Profile(5, "First Bank 1001")

        ' Method 39 adds the account (number, name, type, balance type, then bank details
        ' including the bank profile, bank account number and next check number 5001) and returns
        ' its ID.
        Dim iID As Integer = clsAcct.Bag(39, 1010, "Operating", "BK", "DR", "Cash", True, False, 1, iBank, "778899", "123456789", 5001, "main").GetLong()
        ' Method 87 reads one account by ID, with BankName taken from the linked profile; Single
        ' fails unless exactly one row comes back.
        Dim clsRow As Dictionary(Of String, Object) = clsAcct.Rows(87, iID).Single()
        Assert.Equal({"Operating", "First Bank 1001", "778899"}, {clsRow("AcctName"), clsRow("BankName"), clsRow("BankAcctNo")})

        ' Method 40 edits the account in place and answers True, changing its number, name and
        ' next check number.
        Assert.True(clsAcct.Bag(40, iID, 1011, "Operating Account", "Cash", True, True, iBank, "778899", "123456789", 5005, "renamed").GetBoolean())
        clsRow = clsAcct.Rows(87, iID).Single()
        Assert.Equal({1011, 5005}, {CInt(clsRow("AcctNo")), CInt(clsRow("NextChkNo"))})
        Assert.Equal("Operating Account", clsRow("AcctName"))

        ' The edited account now holds 1011, so adding another account with that number must fail.
        Assert.Contains("Failed to Add Chart Of Account", clsAcct.Fails(39, 1011, "Again", "AS", "DR", "", True, False, 1, 0, "", "", 0, ""))

        Assert.True(clsAcct.Bag(41, iID).GetBoolean())
        ' After method 41 deletes the account, reading it by ID returns no rows.
        Assert.Empty(clsAcct.Rows(87, iID))
    End Sub


    <Theory>
    <InlineData(79, "PaymentTerms", "TERMS", "", "30|0|0")>
    <InlineData(80, "PaymentTypes", "PAYTYPES", "", "")>
    <InlineData(81, "CampaignTypes", "CAMPAIGNS", "", "")>
    <InlineData(82, "InvoiceMessages", "MESSAGES", "", "")>
    <InlineData(83, "TransactionTypes", "TRNTYPES", "NBS", "AB")>
    <InlineData(84, "TrnSubTypes", "", "7", "")>
    Public Sub ListIsPostedAsAWholeAndLeftOutEntriesTurnInactive(ByVal iMethodType As Integer, ByVal sListName As String, ByVal sTab As String, _
            ByVal sBefore As String, ByVal sAfter As String)
        ' Each case has its own entity, 1002 plus the offset from 79 (case 83 works in 1006), so
        ' the cases never see each other's lists.
        Dim clsAcct As New CAcct(mclsServer, CShort(1002 + iMethodType - 79))
        ' Builds a grid row from a blank ID, the cells of sBefore, the description, the cells of
        ' sAfter and the active flag 1; empty parts drop out, so case 79 gives {"", "Alpha", "30",
        ' "0", "0", "1"} and case 80 gives {"", "Alpha", "1"}.
        Dim oaNew = Function(sDesc As String) {""}.Concat(sBefore.Split("|"c).Where(Function(s) s <> "")).Concat({sDesc}) _
            .Concat(sAfter.Split("|"c).Where(Function(s) s <> "")).Concat({"1"}).Cast(Of Object).ToArray()
        ' Both rows have blank IDs, so the posted list gains two new entries.
        Assert.True(clsAcct.Bag(iMethodType, Grid(oaNew("Alpha"), oaNew("Beta"))).GetBoolean())

        Dim clsList As List(Of Dictionary(Of String, Object)) = clsAcct.Rows(89, sListName, 0)
        Assert.Equal(2, clsList.Count)
        ' Only the end of the description is checked, so a prefix added when listing does not
        ' matter.
        Assert.EndsWith("Alpha", CStr(clsList(0)("Description")))
        Dim iAlpha As Integer = CInt(clsList(0)("ID")), iBeta As Integer = CInt(clsList(1)("ID"))
        ' Lists with a setup tab must also show both entries in the first result set of method 29
        ' for that tab.
        If sTab <> "" Then Assert.Equal(2, clsAcct.Sets(29, sTab, 0)(0).Count)

        Dim oaAlpha As Object() = oaNew("Alpha")
        oaAlpha(0) = iAlpha
        ' The list is posted again with only Alpha, now carrying its ID; Alpha is kept, and Beta,
        ' being left out, turns inactive instead of being deleted.
        clsAcct.Bag(iMethodType, Grid(oaAlpha))
        ' With 0 as the second value, only active entries come back.
        Assert.Equal({iAlpha}, clsAcct.Rows(89, sListName, 0).Select(Function(r) CInt(r("ID"))))
        ' Passing Beta's ID as the second value brings that inactive entry back into the list
        ' alongside Alpha.
        Assert.Equal({iAlpha, iBeta}, clsAcct.Rows(89, sListName, iBeta).Select(Function(r) CInt(r("ID"))))
    End Sub

    <Fact>
    Public Sub AcordTransactionTypesAreLinkedToOneTransactionTypeEach()
        Dim clsAcct As New CAcct(mclsServer, 1008)
        ' Two transaction types, NEW and REN, are posted through the list method so that each has
        ' an ActTransactionList row to link to.
        clsAcct.Bag(83, Grid({"", "NEW", "New business", "AB", 1}, {"", "REN", "Renewal", "AB", 1}))
        Dim iNew As Integer = CInt(clsAcct.Value("SELECT ActTransactionListID FROM ActTransactionList WHERE EntityID = @EntityID AND TrnType = 'NEW'"))
        Dim iRenewal As Integer = CInt(clsAcct.Value("SELECT ActTransactionListID FROM ActTransactionList WHERE EntityID = @EntityID AND TrnType = 'REN'"))

        ' Method 38 links the ACORD types NBS and REI to NEW, and method 85 lists them back in
        ' that order.
        Assert.True(clsAcct.Bag(38, iNew, Grid({"NBS", "New business"}, {"REI", "Reissue"})).GetBoolean())

        Assert.Equal({"NBS", "REI"}, clsAcct.Rows(85, iNew).Select(Function(r) CStr(r("TrnType"))))
        ' Method 86 is True for the renewal type with NBS, which already belongs to NEW, and False
        ' both for NEW itself and for the unlinked RWL; it reports an ACORD type that is taken by
        ' another transaction type.
        Assert.True(clsAcct.Bag(86, iRenewal, "NBS").GetBoolean())
        Assert.False(clsAcct.Bag(86, iNew, "NBS").GetBoolean())
        Assert.False(clsAcct.Bag(86, iRenewal, "RWL").GetBoolean())
    End Sub

    <Fact>
    Public Sub DefaultsAndFinancialSettingsAreSavedAndShownOnTheirTabs()
        Dim clsAcct As New CAcct(mclsServer, 1009)

        ' General defaults are posted as {DefaultID, value} rows and sales defaults through method
        ' 75; default 9 is then posted again on its own.
        clsAcct.Bag(74, Grid({1, "1200"}, {9, "3900"}))
        clsAcct.Bag(75, Grid({21, "18"}))
        clsAcct.Bag(74, Grid({9, "3950"}))
        clsAcct.Bag(76, 1, 2, 3, 4, 5, True, False)

        ' Default 1 survives the second post and default 9 takes its new value, so a post replaces
        ' defaults by ID rather than replacing the whole group.
        Assert.Equal({"1:1200", "9:3950"}, clsAcct.Sets(29, "GENERAL", 0)(0).Select(Function(r) r("DefaultID") & ":" & CStr(r("DefaultValue"))))
        Assert.Equal({"21:18"}, clsAcct.Sets(29, "SALES", 0)(0).Select(Function(r) r("DefaultID") & ":" & CStr(r("DefaultValue"))))
        Dim clsFinancial As Dictionary(Of String, Object) = clsAcct.Sets(29, "FINANCIAL", 0)(0).Single()
        ' Method 76's values are read back by position: the third (3) is AgencyBillPost, the fifth
        ' (5) is PayablePost, the first flag is ReconDBill and the second is ReconProd.
        Assert.Equal({3, 5}, {CInt(clsFinancial("AgencyBillPost")), CInt(clsFinancial("PayablePost"))})
        Assert.True(CBool(clsFinancial("ReconDBill")))
        Assert.False(CBool(clsFinancial("ReconProd")))
    End Sub

    <Fact>
    Public Sub BudgetIsPostedPerPeriodAndLoadedWithWhatWasPosted()
        Dim clsAcct As New CAcct(mclsServer, 1010)
        Dim iRent As Integer = clsAcct.Account(6000, "Rent", "EX")
        ' Method 73 posts fiscal periods as {ID, year, period number, start, end, closed flag};
        ' blank IDs add three periods, two in 2024 and one in 2025.
        clsAcct.Bag(73, Grid({"", 2024, 1, "2024-01-01", "2024-01-31", 0}, {"", 2024, 2, "2024-02-01", "2024-02-29", 0}, _
                             {"", 2025, 1, "2025-01-01", "2025-01-31", 0}))
        Dim clsPeriods As List(Of Dictionary(Of String, Object)) = clsAcct.Sets(29, "PERIODS", 0)(0)
        Assert.Equal(3, clsPeriods.Count)
        ' A 450 journal line on Rent dated 10 February is inserted directly, to serve as
        ' February's actual amount.
        clsAcct.Execute("INSERT INTO ActGLTransaction (EntityID, TrnTypeRef, TrnDt, EnteredDt) VALUES (@EntityID, 'JE', '2024-02-10', GETDATE())")
        clsAcct.Execute("INSERT INTO ActGLDetail (ActGLTransactionID, ActChartOfAcctID, Amount) " & _
            "SELECT MAX(ActGLTransactionID), @Rent, 450 FROM ActGLTransaction WHERE EntityID = @EntityID", "@Rent", iRent)

        ' Method 46 posts the budget by period ID: 500 for January and 400 for February.
        Assert.True(clsAcct.Bag(46, iRent, Grid({clsPeriods(0)("ActPeriodID"), "500"}, {clsPeriods(1)("ActPeriodID"), "400"})).GetBoolean())

        Dim clsBudget As List(Of Dictionary(Of String, Object)) = clsAcct.Sets(9, iRent, #1/1/2024#)(1)
        ' The second set of method 9 pairs each period's budget with its actual: January has 500
        ' budget and 0 actual, February 400 and 450.
        Assert.Equal({"1:500:0", "2:400:450"}, clsBudget.Select(Function(r) r("PeriodNo") & ":" & Amt(r("BudgetAmt")) & ":" & Amt(r("ActualAmt"))))
        Dim clsBalances As List(Of Dictionary(Of String, Object)) = clsAcct.Sets(10, iRent)(1)
        ' Method 10's balances accumulate through the three periods: 0 in January, 450 after
        ' February, and still 450 in January 2025.
        Assert.Equal({0D, 450D, 450D}, clsBalances.Select(Function(r) CDec(r("EndingBalance"))))
    End Sub

    <Fact>
    Public Sub VendorSetUpKeepsTermsAccountNumberAndExpenseAllocation()
        Dim clsAcct As New CAcct(mclsServer, 1011)
        Dim iVendor As Integer = clsAcct.Profile(4, "Office Supply 1011")
        Dim iSupplies As Integer = clsAcct.Account(6200, "Supplies", "EX"), iPostage As Integer = clsAcct.Account(6210, "Postage", "EX")
        ' A payment term, Net 30, is posted as {ID, description, three numbers, active} and read
        ' back to get its ID.
        clsAcct.Bag(79, Grid({"", "Net 30", 30, 0, 0, 1}))
        Dim iTerm As Integer = CInt(clsAcct.Rows(89, "PaymentTerms", 0).Single()("ID"))

        clsAcct.Bag(69, iVendor, iTerm, "AC-55", Grid({iSupplies, 100, "", "", "", "All"}))
        ' The second setup replaces the first: account number AC-56 and a 60/40 split between
        ' Supplies and Postage instead of 100 to Supplies.
        clsAcct.Bag(69, iVendor, iTerm, "AC-56", Grid({iSupplies, 60, "", "", "", "Paper"}, {iPostage, 40, "", "", "", "Stamps"}))

        Dim clsVendor As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(15, iVendor)
        Assert.Equal({"Office Supply 1011", "Net 30", "AC-56"}, {clsVendor(0)(0)("VendorName"), clsVendor(0)(0)("PaymentTerm"), clsVendor(0)(0)("AccountNo")})
        Assert.Equal({"Supplies:60", "Postage:40"}, clsVendor(1).Select(Function(r) r("AcctName") & ":" & Amt(r("Pct"))))
        ' Method 26 with party type V returns the vendor's allocation lines in its second set, in
        ' the order posted.
        Assert.Equal({iSupplies, iPostage}, clsAcct.Sets(26, iVendor, "V", "")(1).Select(Function(r) CInt(r("ActChartOfAcctID"))))
    End Sub

    <Fact>
    Public Sub CompanySetUpKeepsItsGLAccountAndCommissionDefaults()
        Dim clsAcct As New CAcct(mclsServer, 1012)
        Dim iCompany As Integer = clsAcct.Profile(13, "Mutual 1012")
        Dim iLife As Integer = clsAcct.Account(4300, "Life commission", "IN")

        ' Method 71 stores the company's life and health account; method 72 posts commission
        ' defaults whose fourth cell is the bill type and sixth cell the percentage.
        clsAcct.Bag(71, iCompany, iLife)
        clsAcct.Bag(72, iCompany, Grid({"", "", "", "AB", "", "12.5"}, {"", "", "", "DB", "", "10"}))

        Dim clsCompany As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(18, iCompany)
        Assert.Equal(4300, CInt(clsCompany(0).Single()("LifeAndHealthAcctNo")))
        Assert.Equal({"AB:12.5", "DB:10"}, clsCompany(1).Select(Function(r) CStr(r("BillType")) & ":" & Amt(r("CommPct"))))
        Assert.Equal(iLife, CInt(clsAcct.Sets(26, iCompany, "I", "")(0).Single()("LifeAndHealth_ActChartOfAcctID")))
    End Sub

    <Fact>
    Public Sub EmployeeSetUpKeepsCommissionDefaultsAndCheckTemplates()
        Dim clsAcct As New CAcct(mclsServer, 1013)
        Dim iProfile As Integer = clsAcct.Profile(7, "Pat Producer 1013")
        ' The Employee row links the username to the profile, so the employee screen can show the
        ' profile's name.
        clsAcct.Execute("INSERT INTO Employee (UserName, ProfileID) VALUES ('pat1013', @ProfileID)", "@ProfileID", iProfile)
        Dim iEmployee As Integer = CInt(clsAcct.Value("SELECT EmployeeID FROM Employee WHERE UserName = 'pat1013'"))
        Dim iCompany As Integer = clsAcct.Profile(13, "Mutual 1013")
        Dim iTax As Integer = clsAcct.Account(2300, "Tax withheld", "LI")

        ' Employee commission defaults are {company, blank, blank, term type, percentage}.
        clsAcct.Bag(68, iEmployee, Grid({iCompany, "", "", "N", 40}, {iCompany, "", "", "R", 30}))
        clsAcct.Bag(66, iEmployee, 0, "Weekly", Grid({iTax, "Federal tax", "", 10, 0}))
        ' Two withholding templates, Weekly at 10 and Bonus at 25, are added as separate lists
        ' with ID 0.
        clsAcct.Bag(66, iEmployee, 0, "Bonus", Grid({iTax, "Federal tax", "", 25, 1}))

        Dim clsEmployee As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(16, iEmployee)
        Assert.Equal("Pat Producer 1013", clsEmployee(0).Single()("FullName"))
        Assert.Equal({"N:40", "R:30"}, clsEmployee(1).Select(Function(r) CStr(r("TermType")) & ":" & Amt(r("CommPct"))))
        Assert.Equal({"Weekly:10", "Bonus:25"}, clsEmployee(2).Select(Function(r) CStr(r("Template")) & ":" & Amt(r("Pct"))))

        ' Method 67 deletes the first template by its ActAEListID, leaving only Bonus for method
        ' 26 with type E and WH.
        clsAcct.Bag(67, CInt(clsEmployee(2)(0)("ActAEListID")))
        Assert.Equal({"Bonus"}, clsAcct.Sets(26, iEmployee, "E", "WH")(1).Select(Function(r) CStr(r("Template"))))
    End Sub

    <Fact>
    Public Sub BankAccountSetUpKeepsItsCheckTemplates()
        Dim clsAcct As New CAcct(mclsServer, 1014)
        Dim iBank As Integer = clsAcct.Account(1010, "Checking", "BK")

        ' Method 70 posts the bank's check templates as {ID, name, RPX file, flag}; blank IDs add
        ' both.
        clsAcct.Bag(70, iBank, Grid({"", "Standard", "check.rpx", 1}, {"", "Voucher", "voucher.rpx", 0}))
        Dim clsTemplates As List(Of Dictionary(Of String, Object)) = clsAcct.Sets(17, iBank)(1)
        Assert.Equal({"check.rpx", "voucher.rpx"}, clsTemplates.Select(Function(r) CStr(r("RPXName"))))

        ' Posting only the voucher row, with its ID and a new file, replaces the set: the Standard
        ' template is left out and no longer appears.
        clsAcct.Bag(70, iBank, Grid({clsTemplates(1)("ActCheckTemplateID"), "Voucher", "voucher2.rpx", 1}))
        Assert.Equal({"voucher2.rpx"}, clsAcct.Sets(26, iBank, "B", "")(1).Select(Function(r) CStr(r("RPXName"))))
    End Sub

    <Fact>
    Public Sub AutomatedEntriesAndGLBeginningBalancesAreSaved()
        Dim clsAcct As New CAcct(mclsServer, 1015)
        Dim iRent As Integer = clsAcct.Account(6000, "Rent", "EX"), iBank As Integer = clsAcct.Account(1010, "Checking", "BK")

        ' Method 77 with ID 0 adds an automated entry with a duration date and balanced lines of
        ' 1000 and -1000.
        clsAcct.Bag(77, 0, "Monthly rent", #12/31/2025#, Grid({iRent, 1000, "", "", "", "Rent"}, {iBank, -1000, "", "", "", "Paid"}))
        Dim iList As Integer = CInt(clsAcct.Sets(29, "AE", 0)(0).Single()("ActAEListID"))
        ' Posting again with the list's ID edits it in place, giving the new duration date and
        ' 1100 lines that the AE tab then shows.
        clsAcct.Bag(77, iList, "Monthly rent", #12/31/2026#, Grid({iRent, 1100, "", "", "", "Rent"}, {iBank, -1100, "", "", "", "Paid"}))
        Dim clsTab As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(29, "AE", iList)
        Assert.Equal(#12/31/2026#, CDate(clsTab(0).Single()("DurationDt")))
        Assert.Equal({1100D, -1100D}, clsTab(1).Select(Function(r) CDec(r("Amount"))))

        ' Method 78 posts GL beginning balances as {account ID, amount}; the BEGBAL tab shows them
        ' by account number.
        clsAcct.Bag(78, Grid({iBank, 5000}, {iRent, 250}))
        Assert.Equal({"1010:5000", "6000:250"}, clsAcct.Sets(29, "BEGBAL", 0)(0).Select(Function(r) r("AcctNo") & ":" & Amt(r("Amount"))))
    End Sub

#End Region

#Region " Invoices "

    <Fact>
    Public Sub InvoiceIsAddedPostedReadPrintedEditedAndDeleted()
        Dim clsAcct As New CAcct(mclsServer, 1016)
        ' Creates the bank and control accounts that the invoice posting needs.
        Dim clsLedger As Dictionary(Of String, Integer) = clsAcct.Ledger()
        Dim iClient As Integer = clsAcct.Profile(1, "Client 1016"), iCompany As Integer = clsAcct.Profile(13, "Mutual 1016")
        Dim iAgency As Integer = clsAcct.Profile(11, "Agency 1016")
        ' The Entity row points at the agency profile whose name and address the invoice print
        ' shows.
        clsAcct.Execute("INSERT INTO Entity (EntityID, ProfileID) VALUES (@EntityID, @ProfileID)", "@ProfileID", iAgency)
        clsAcct.Execute("INSERT INTO Address (ProfileID, Addr1, City, State, ZipCode) VALUES (@ProfileID, '1 Main St', 'Springfield', 'IL', '62701')", "@ProfileID", iAgency)

        ' Grid lines are {policy version, blank, company, description, amount, commission,
        ' producer commission}; the two lines total 1200, with commission 150 + 20 = 170.
        Dim iaIDs As Integer() = clsAcct.Invoice(iClient, "", #3/10/2024#, 1200D, Grid({"", "", iCompany, "Auto policy", 1000, 150, 0}, {"", "", iCompany, "Home policy", 200, 20, 0}))

        Dim clsInvoice As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(12, iaIDs(1))
        Dim clsHeader As Dictionary(Of String, Object) = clsInvoice(0).Single()
        ' The empty invoice number was assigned as 1, the first in the entity.
        Assert.Equal({"1", "Client 1016"}, {clsHeader("InvNo"), clsHeader("ClientName")})
        Assert.Equal({iaIDs(0), 1200, 1200}, {CInt(clsHeader("ActAROpenID")), CInt(clsHeader("Amount")), CInt(clsHeader("Balance"))})
        Assert.Equal({"Auto policy:1000", "Home policy:200"}, clsInvoice(1).Select(Function(r) r("Description") & ":" & Amt(r("Amount"))))
        ' Posting debits the receivable 1200, credits commission 170, and credits premium payable
        ' with the rest: 1200 - 170 = 1030.
        Assert.Equal({1200D, -170D, -1030D}, {clsAcct.Balance(clsLedger("Receivable")), clsAcct.Balance(clsLedger("Commission")), clsAcct.Balance(clsLedger("PremiumPayable"))})

        ' Method 11 with True gives the print data: agency details from the entity's profile and
        ' one detail row per invoice line.
        Dim clsPrint As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(11, iaIDs(1), True)
        Assert.Equal({"Agency 1016", "1 Main St", "Client 1016"}, {clsPrint(0)(0)("AgencyName"), clsPrint(0)(0)("AgencyAddr1"), clsPrint(0)(0)("ClientName")})
        Assert.Equal(2, clsPrint(1).Count)
        ' Method 51 marks the invoice printed.
        clsAcct.Bag(51, iaIDs(1))
        Assert.True(CBool(clsAcct.Sets(12, iaIDs(1))(0)(0)("PrintedInd")))

        ' Method 60 edits the invoice by sale ID down to one line of 1000 with commission 100, and
        ' returns the same receivable and sale IDs rather than new ones.
        Dim clsEdit As CRPCBag = clsAcct.Bag(60, #3/10/2024#, #4/10/2024#, "1", #3/12/2024#, 0, 1000D, iaIDs(1), iClient, 0, "IN", "Bill to", 0, 0, "", _
            "Invoice 1", "", Grid({"", "", iCompany, "Auto policy", 1000, 100, 0}))
        Assert.Equal(iaIDs, {clsEdit.GetLong(), clsEdit.GetLong()})
        ' The edit reposts the ledger from the new figures: receivable 1000, commission -100, and
        ' payable 1000 - 100 = 900.
        Assert.Equal({1000D, -100D, -900D}, {clsAcct.Balance(clsLedger("Receivable")), clsAcct.Balance(clsLedger("Commission")), clsAcct.Balance(clsLedger("PremiumPayable"))})
        Assert.Single(clsAcct.Sets(12, iaIDs(1))(1))

        ' Deleting by method 61 removes the invoice and reverses its posting, leaving the
        ' receivable at 0.
        clsAcct.Bag(61, iaIDs(1))
        Assert.Empty(clsAcct.Sets(12, iaIDs(1))(0))
        Assert.Equal(0D, clsAcct.Balance(clsLedger("Receivable")))
    End Sub

    <Fact>
    Public Sub InvoiceRefusesAUsedNumberAClosedPeriodAndDeletingWhatHasBeenPaid()
        Dim clsAcct As New CAcct(mclsServer, 1017)
        clsAcct.Ledger()
        Dim iClient As Integer = clsAcct.Profile(1, "Client 1017")
        ' January is posted closed (last cell 1) and February open.
        clsAcct.Bag(73, Grid({"", 2024, 1, "2024-01-01", "2024-01-31", 1}, {"", 2024, 2, "2024-02-01", "2024-02-29", 0}))
        Dim iaIDs As Integer() = clsAcct.Invoice(iClient, "A-1", #2/5/2024#, 100D, Grid({"", "", "", "Fee", 100, 0, 0}))

        ' A second A-1 is refused because the number is already used.
        Assert.Contains("Failed to Add an Invoice", clsAcct.Fails(59, #2/5/2024#, #3/5/2024#, "A-1", #2/5/2024#, 0, 50D, iClient, 0, "IN", "", 0, 0, "", "", "", ""))
        ' A-2, dated in closed January, is refused, and the failure leaves no ActARSale row
        ' behind.
        Assert.Contains("Failed to Add an Invoice", clsAcct.Fails(59, #1/5/2024#, #2/5/2024#, "A-2", #1/5/2024#, 0, 50D, iClient, 0, "IN", "", 0, 0, "", "", "", ""))
        Assert.Null(clsAcct.Value("SELECT ActARSaleID FROM ActARSale WHERE EntityID = @EntityID AND InvNo = 'A-2'"))

        ' A payment of 40 is applied directly, so the invoice is part paid.
        clsAcct.Execute("INSERT INTO ActARApply (EntityID, ActAROpenID, Amount, ApplyDt) VALUES (@EntityID, @ID, 40, GETDATE())", "@ID", iaIDs(0))
        Assert.Contains("Failed to Delete an Invoice", clsAcct.Fails(61, iaIDs(1)))
        ' Once paid in part, the invoice can be neither deleted nor edited, and its balance stays
        ' at 100 - 40 = 60.
        Assert.Contains("Failed to Edit an Invoice", clsAcct.Fails(60, #2/5/2024#, #3/5/2024#, "A-1", #2/5/2024#, 0, 30D, iaIDs(1), iClient, 0, "IN", "", _
            0, 0, "", "", "", ""))
        Assert.Equal(60D, CDec(clsAcct.Sets(12, iaIDs(1))(0)(0)("Balance")))
    End Sub

    <Fact>
    Public Sub NewInvoiceDefaultsComeFromThePolicyAndTheCommissionDefaults()
        Dim clsAcct As New CAcct(mclsServer, 1018)
        Dim iClient As Integer = clsAcct.Profile(1, "Client 1018"), iCompany As Integer = clsAcct.Profile(13, "Mutual 1018")
        clsAcct.Execute("INSERT INTO Address (ProfileID, Addr1, City, State, ZipCode) VALUES (@ProfileID, '9 Elm St', 'Salem', 'OR', '97301')", "@ProfileID", iClient)
        clsAcct.Execute("INSERT INTO CompanyNAIC (ProfileID, NAICCode) VALUES (@ProfileID, '1018')", "@ProfileID", iCompany)
        ' A policy with premium 800 and producer employee 7, plus a version row, gives method 22 a
        ' policy to take defaults from.
        clsAcct.Execute("INSERT INTO Policy (Client_ProfileID, CompanyNAICID, PolicyNo, Premium, Prod_EmployeeID) " & _
            "SELECT @Client, CompanyNAICID, 'P-1018', 800, 7 FROM CompanyNAIC WHERE NAICCode = '1018'", "@Client", iClient)
        clsAcct.Execute("INSERT INTO PolTracking (PolicyID, TrnTS) SELECT PolicyID, GETDATE() FROM Policy WHERE PolicyNo = 'P-1018'")
        Dim iPolTracking As Integer = CInt(clsAcct.Value("SELECT T.PolTrackingID FROM PolTracking T JOIN Policy P ON P.PolicyID = T.PolicyID WHERE P.PolicyNo = 'P-1018'"))
        ' The company's 15% agency bill default and employee 7's 50% for term N set the two
        ' commission figures.
        clsAcct.Bag(72, iCompany, Grid({"", "", "", "AB", "", 15}))
        clsAcct.Bag(68, 7, Grid({iCompany, "", "", "N", 50}))

        ' Method 22 gets the version, type IN and, as its last short, 20, which the test expects
        ' as the days between the transaction and due dates.
        Dim clsDefaults As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(22, iPolTracking, 0, "IN", 0S, 0S, 20S)
        Dim clsHeader As Dictionary(Of String, Object) = clsDefaults(0).Single()
        Assert.Equal(iClient, CInt(clsHeader("ClientID")))
        ' The bill-to text is the client name and address lines joined by carriage returns, with
        ' City, ST Zip on the last line.
        Assert.Equal("Client 1018" & vbCr & "9 Elm St" & vbCr & "Salem, OR 97301", clsHeader("BillTo"))
        Assert.Equal(20, (CDate(clsHeader("DueDt")) - CDate(clsHeader("TrnDt"))).Days)
        Dim clsLine As Dictionary(Of String, Object) = clsDefaults(1).Single()
        ' The line defaults to premium 800, commission 800 x 15% = 120 and producer commission 120
        ' x 50% = 60.
        Assert.Equal({"P-1018", "800", "120", "60"}, {clsLine("PolicyNo"), Amt(clsLine("Amount")), Amt(clsLine("CommAmt")), Amt(clsLine("ProducerCommAmt"))})
    End Sub

    <Fact>
    Public Sub PayPlanListsTheInvoicesOfAnInstallmentGroup()
        Dim clsAcct As New CAcct(mclsServer, 1019)
        clsAcct.Ledger()
        Dim iClient As Integer = clsAcct.Profile(1, "Client 1019")
        ' The first two invoices share installment group 5 and get numbers 1 and 2; the third has
        ' no group and gets 3.
        Dim iaFirst As Integer() = clsAcct.Invoice(iClient, "", #1/15/2024#, 300D, Grid({"", "", "", "1 of 2", 300, 0, 0}), 5)
        clsAcct.Invoice(iClient, "", #2/15/2024#, 300D, Grid({"", "", "", "2 of 2", 300, 0, 0}), 5)
        clsAcct.Invoice(iClient, "", #2/15/2024#, 75D, Grid({"", "", "", "other", 75, 0, 0}))

        ' Method 13, given one invoice of the group, lists the invoices of that group, so invoice
        ' 3 is left out.
        Assert.Equal({"1", "2"}, clsAcct.Sets(13, iaFirst(1))(0).Select(Function(r) CStr(r("InvNo"))))
    End Sub

#End Region

#Region " Receipts and deposits "

    <Fact>
    Public Sub DepositTakesReceiptsToTheBankPrintsItsSlipAndIsUnposted()
        Dim clsAcct As New CAcct(mclsServer, 1020)
        Dim clsLedger As Dictionary(Of String, Integer) = clsAcct.Ledger()
        Dim iClient As Integer = clsAcct.Profile(1, "Client 1020")
        ' Receipts of 150 and 75.50 are inserted directly and wait to be deposited.
        Dim iFirst As Integer = clsAcct.Receipt(iClient, "chk 11", 150D), iSecond As Integer = clsAcct.Receipt(iClient, "chk 12", 75.5D)

        ' Method 52 deposits the listed receipts into the bank on the given date and returns the
        ' deposit ID; the bank gains 150 + 75.5 = 225.5 and Undeposited loses the same.
        Dim iDeposit As Integer = clsAcct.Bag(52, clsLedger("Bank"), #3/2/2024#, Grid({iFirst}, {iSecond})).GetLong()
        Assert.Equal({225.5D, -225.5D}, {clsAcct.Balance(clsLedger("Bank")), clsAcct.Balance(clsLedger("Undeposited"))})
        Dim clsSlip As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(3, iDeposit)
        Assert.Equal({"225.5", "2", "Checking"}, {Amt(clsSlip(0)(0)("Amount")), CStr(clsSlip(0)(0)("ReceiptCount")), CStr(clsSlip(0)(0)("AcctName"))})
        Assert.Equal({"chk 11", "chk 12"}, clsSlip(1).Select(Function(r) CStr(r("CheckNo"))))
        ' A receipt that is already in a deposit cannot be deposited again.
        Assert.Contains("Failed to Post Deposit", clsAcct.Fails(52, clsLedger("Bank"), #3/2/2024#, Grid({iFirst})))

        ' Method 53 unposts the deposit, clearing the bank posting and freeing its receipts.
        clsAcct.Bag(53, iDeposit)
        Assert.Equal(0D, clsAcct.Balance(clsLedger("Bank")))
        ' The freed receipt goes into a new deposit with a higher ID, and the bank then holds its
        ' 150.
        Assert.True(clsAcct.Bag(52, clsLedger("Bank"), #3/3/2024#, Grid({iFirst})).GetLong() > iDeposit)
        Assert.Equal(150D, clsAcct.Balance(clsLedger("Bank")))
    End Sub

    <Fact>
    Public Sub ReceiptIsShownAndPrintedWithWhatItPaid()
        Dim clsAcct As New CAcct(mclsServer, 1021)
        clsAcct.Ledger()
        Dim iClient As Integer = clsAcct.Profile(1, "Client 1021")
        Dim iaPaid As Integer() = clsAcct.Invoice(iClient, "", #2/1/2024#, 400D, Grid({"", "", "", "Auto", 400, 0, 0}))
        Dim iaOpen As Integer() = clsAcct.Invoice(iClient, "", #2/2/2024#, 90D, Grid({"", "", "", "Fee", 90, 0, 0}))
        Dim iReceipt As Integer = clsAcct.Receipt(iClient, "chk 21", 250D)
        ' 250 of the receipt is applied directly to the 400 invoice, leaving 150 open.
        clsAcct.Execute("INSERT INTO ActARApply (EntityID, ActAROpenID, ActARPaymentID, Amount, ApplyDt) VALUES (@EntityID, @Open, @Receipt, 250, '2024-03-01')", _
            "@Open", iaPaid(0), "@Receipt", iReceipt)

        ' Method 23 for a new client receipt, with the open 90 item in its grid, lists every open
        ' item with its balance and fills the apply amount only for the named item: 150 applying
        ' 0, and 90 applying 90.
        Dim clsNew As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(23, "C", iClient, Grid({iaOpen(0)}))
        Assert.Equal("Client 1021", clsNew(0).Single()("PartyName"))
        Assert.Equal({"150:0", "90:90"}, clsNew(1).Select(Function(r) Amt(r("Balance")) & ":" & Amt(r("ApplyAmt"))))

        Dim clsDetails As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(21, "C", iClient, iReceipt, 0)
        Assert.Equal("chk 21", clsDetails(0).Single()("CheckNo"))
        ' The receipt's details list what it paid: 250 applied, leaving that invoice at 150.
        Assert.Equal({"250:150"}, clsDetails(1).Select(Function(r) Amt(r("AppliedAmt")) & ":" & Amt(r("Balance"))))

        ' Method 2's print data shows the payer and the amount, with one row for invoice 1, which
        ' the receipt paid.
        Dim clsPrint As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(2, iReceipt)
        Assert.Equal({"Client 1021", "250"}, {CStr(clsPrint(0)(0)("Payer")), Amt(clsPrint(0)(0)("ReceiptAmt"))})
        Assert.Equal("1", clsPrint(1).Single()("InvNo"))
    End Sub

    <Fact>
    Public Sub MiscellaneousBankTransactionsPostAndUnpost()
        Dim clsAcct As New CAcct(mclsServer, 1022)
        Dim iBank As Integer = clsAcct.Account(1010, "Checking", "BK"), iSavings As Integer = clsAcct.Account(1020, "Savings", "BK")
        Dim iInterest As Integer = clsAcct.Account(4500, "Interest", "IN"), iCharges As Integer = clsAcct.Account(6500, "Bank charges", "EX")

        ' Methods 42, 43 and 44 post a miscellaneous deposit, a withdrawal and a transfer; the
        ' bank ends at 100 - 30 - 50 = 20 and Savings at 50.
        clsAcct.Bag(42, #3/5/2024#, "INT", iBank, 100D, "Interest", iInterest, 0, 0, 0)
        clsAcct.Bag(43, #3/6/2024#, "FEE", iBank, 30D, "Service charge", iCharges, 0, 0, 0)
        clsAcct.Bag(44, #3/7/2024#, "TRF", iBank, 50D, "To savings", iSavings)
        Assert.Equal({20D, 50D, -100D, 30D}, {clsAcct.Balance(iBank), clsAcct.Balance(iSavings), clsAcct.Balance(iInterest), clsAcct.Balance(iCharges)})

        ' The deposit is found by its type, MD, and method 88 reads its details by bank
        ' transaction ID.
        Dim iDeposit As Integer = CInt(clsAcct.Value("SELECT ActBankTransactionID FROM ActBankTransaction WHERE EntityID = @EntityID AND TrnTypeRef = 'MD'"))
        Dim clsDetails As Dictionary(Of String, Object) = clsAcct.Rows(88, iDeposit).Single()
        Assert.Equal({"Interest", "INT", "100"}, {CStr(clsDetails("GLAcctName")), CStr(clsDetails("RefNo")), Amt(clsDetails("Amount"))})

        ' Method 45 unposts through the deposit's GL transaction and a date: the bank drops to 20
        ' - 100 = -80, Interest returns to 0, and the deposit is marked void.
        clsAcct.Bag(45, CInt(clsDetails("ActGLTransactionID")), #3/8/2024#)
        Assert.Equal({-80D, 0D}, {clsAcct.Balance(iBank), clsAcct.Balance(iInterest)})
        Assert.True(CBool(clsAcct.Rows(88, iDeposit).Single()("VoidInd")))
        ' A voided transaction cannot be unposted again.
        Assert.Contains("Failed to UnPost a Miscellaneous Transaction", clsAcct.Fails(45, CInt(clsDetails("ActGLTransactionID")), #3/8/2024#))
    End Sub

    <Fact>
    Public Sub DirectAdvanceSellsReceivesAndAdvancesThePremiumToTheCompany()
        Dim clsAcct As New CAcct(mclsServer, 1023)
        Dim clsLedger As Dictionary(Of String, Integer) = clsAcct.Ledger()
        Dim iClient As Integer = clsAcct.Profile(1, "Client 1023"), iCompany As Integer = clsAcct.Profile(13, "Mutual 1023")
        ' The NAIC row links the company to the policy, so the advance check can name the company
        ' as payee.
        clsAcct.Execute("INSERT INTO CompanyNAIC (ProfileID, NAICCode) VALUES (@ProfileID, '1023')", "@ProfileID", iCompany)
        clsAcct.Execute("INSERT INTO Policy (Client_ProfileID, CompanyNAICID, PolicyNo) SELECT @Client, CompanyNAICID, 'P-1023' FROM CompanyNAIC WHERE NAICCode = '1023'", "@Client", iClient)
        clsAcct.Execute("INSERT INTO PolTracking (PolicyID, TrnTS) SELECT PolicyID, GETDATE() FROM Policy WHERE PolicyNo = 'P-1023'")
        Dim iPolTracking As Integer = CInt(clsAcct.Value("SELECT T.PolTrackingID FROM PolTracking T JOIN Policy P ON P.PolicyID = T.PolicyID WHERE P.PolicyNo = 'P-1023'"))

        ' Method 57's values include premium 500, fee 25, the bank, check number 3001 and bill
        ' type DB; it returns the receipt ID and then the sale ID.
        Dim clsBag As CRPCBag = clsAcct.Bag(57, iClient, iPolTracking, #3/9/2024#, 500D, 25D, "advance", False, "rcpt 1", 0, clsLedger("Bank"), 0, _
            True, "3001", "DB", clsLedger("Bank"), "premium")
        Dim iReceipt As Integer = clsBag.GetLong(), iSale As Integer = clsBag.GetLong()

        ' The client's 500 + 25 goes to Undeposited as a receipt, the fee becomes income, the 500
        ' premium leaves the bank as the check, and both receivable and premium payable end at 0.
        Assert.Equal({0D, 0D, -25D, 525D, -500D}, {clsAcct.Balance(clsLedger("Receivable")), clsAcct.Balance(clsLedger("PremiumPayable")), _
            clsAcct.Balance(clsLedger("Fees")), clsAcct.Balance(clsLedger("Undeposited")), clsAcct.Balance(clsLedger("Bank"))})
        Assert.Equal("Mutual 1023", clsAcct.Value("SELECT Payee FROM ActAPPayment WHERE EntityID = @EntityID AND CheckNo = '3001'"))
        ' The 525 sale is fully paid by the receipt of the same amount.
        Assert.Equal({"525:0"}, clsAcct.Sets(12, iSale)(0).Select(Function(r) Amt(r("Amount")) & ":" & Amt(r("Balance"))))
        Assert.Equal(525D, CDec(clsAcct.Sets(21, "C", iClient, iReceipt, 0)(0).Single()("ReceiptAmt")))

        ' Check number 3001 is already used on that bank, so a second advance with it is refused.
        Assert.Contains("Failed to Post a Direct Advance", clsAcct.Fails(57, iClient, iPolTracking, #3/9/2024#, 100D, 0D, "", True, "", 0, 0, 0, _
            True, "3001", "DB", clsLedger("Bank"), ""))
    End Sub

#End Region

#Region " Checks and vendor bills "

    <Fact>
    Public Sub VendorBillIsPaidByACheckThatIsShownAndPrinted()
        Dim clsAcct As New CAcct(mclsServer, 1024)
        Dim clsLedger As Dictionary(Of String, Integer) = clsAcct.Ledger()
        Dim iVendor As Integer = clsAcct.Profile(4, "Office Supply 1024"), iSupplies As Integer = clsAcct.Account(6200, "Supplies", "EX")

        ' Method 33 adds a 300 vendor bill with one expense line and returns its ID; method 34
        ' edits it to 320, with the bill ID passed last.
        Dim iBill As Integer = clsAcct.Bag(33, #3/1/2024#, #3/31/2024#, iVendor, "V-77", "Paper", "", 0, 300D, Grid({iSupplies, 300, "", "", "", "Paper"})).GetLong()
        clsAcct.Bag(34, #3/1/2024#, #3/31/2024#, iVendor, "V-77", "Paper and toner", "", 0, 320D, Grid({iSupplies, 320, "", "", "", "Paper"}), iBill)
        Dim clsBill As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(5, iBill)
        Assert.Equal({"Office Supply 1024", "320", "320"}, {CStr(clsBill(0)(0)("VendorName")), Amt(clsBill(0)(0)("BillAmt")), Amt(clsBill(0)(0)("Balance"))})
        ' The bill posts 320 to Supplies and credits Payable with the same amount.
        Assert.Equal({320D, -320D}, {clsAcct.Balance(iSupplies), clsAcct.Balance(clsLedger("Payable"))})

        ' Method 25 prepares a new check for the vendor with the bill in its grid; the check
        ' amount and the bill's pay amount both come to 320.
        Dim clsNew As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(25, "V", iVendor, "", 0D, 0, Grid({iBill}), False, 0D)
        Assert.Equal({"320", "320"}, {Amt(clsNew(0)(0)("CheckAmt")), Amt(clsNew(1).Single()("PayAmt"))})
        ' Method 58 asks whether a check number is used on that bank; 101 is still free.
        Assert.False(clsAcct.Bag(58, clsLedger("Bank"), "101").GetBoolean())

        ' The check pays the bill in full with number 101, taking 320 from the bank and clearing
        ' both Payable and the bill's balance.
        Dim iCheck As Integer = clsAcct.Check(clsLedger("Bank"), "101", "V", iVendor, #3/15/2024#, 320D, Grid({iBill, 320}), "")
        Assert.True(clsAcct.Bag(58, clsLedger("Bank"), "101").GetBoolean())
        Assert.Equal({-320D, 0D}, {clsAcct.Balance(clsLedger("Bank")), clsAcct.Balance(clsLedger("Payable"))})
        Assert.Equal(0D, CDec(clsAcct.Sets(5, iBill)(0)(0)("Balance")))
        Assert.Equal("101", clsAcct.Sets(24, "V", iVendor, iCheck, 0, "")(0).Single()("CheckNo"))
        Assert.Equal({"V-77:320"}, clsAcct.Sets(24, "V", iVendor, iCheck, 0, "")(1).Select(Function(r) r("InvNo") & ":" & Amt(r("PaidAmt"))))

        ' Method 4's print data shows the payee and the amount, with a stub row carrying the
        ' bill's invoice number.
        Dim clsPrint As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(4, iCheck, 1S, 0S, 0S)
        Assert.Equal({"Payee " & iVendor, "320"}, {CStr(clsPrint(0)(0)("Payee")), Amt(clsPrint(0)(0)("CheckAmt"))})
        Assert.Equal("V-77", clsPrint(1).Single()("Reference"))
        ' Method 47 marks the check printed.
        clsAcct.Bag(47, iCheck)
        Assert.True(CBool(clsAcct.Sets(24, "V", iVendor, iCheck, 0, "")(0)(0)("PrintedInd")))
        ' A bill that a check has paid cannot be deleted.
        Assert.Contains("Failed to Delete Vendor Bill", clsAcct.Fails(35, iBill))
    End Sub

    <Fact>
    Public Sub CheckNumberAlreadyUsedIsRefusedOrResequencedAndAClosedPeriodIsRefused()
        Dim clsAcct As New CAcct(mclsServer, 1025)
        Dim clsLedger As Dictionary(Of String, Integer) = clsAcct.Ledger()
        Dim iClient As Integer = clsAcct.Profile(1, "Client 1025")
        ' Checks 101 and 102 are written to a client on the bank.
        clsAcct.Check(clsLedger("Bank"), "101", "C", iClient, #3/15/2024#, 10D, "", "")
        clsAcct.Check(clsLedger("Bank"), "102", "C", iClient, #3/15/2024#, 10D, "", "")

        ' Reusing 101 without resequencing is refused.
        Assert.Contains("Failed to Add Check", ServerFixture.ErrorText(clsAcct.Result(101, "101", iClient, "C", #3/15/2024#, 10D, clsLedger("Bank"), 0, 0, 0D, _
            0, 0, 0, 0, 0D, 0, 0, 0, "", "", "", "", "", 0, 0D, 0, 0, 0, 0, 0D, 0, 0, 0, "", "", False, False)))
        ' With resequencing on, the used 101 is replaced by the next free number, 103, and a check
        ' with no number then takes 104.
        Dim iResequenced As Integer = clsAcct.Check(clsLedger("Bank"), "101", "C", iClient, #3/15/2024#, 10D, "", "", True)
        Dim iNext As Integer = clsAcct.Check(clsLedger("Bank"), "", "C", iClient, #3/15/2024#, 10D, "", "")
        Assert.Equal({"103", "104"}, {CStr(clsAcct.Value("SELECT CheckNo FROM ActAPPayment WHERE ActAPPaymentID = @ID", "@ID", iResequenced)), _
            CStr(clsAcct.Value("SELECT CheckNo FROM ActAPPayment WHERE ActAPPaymentID = @ID", "@ID", iNext))})
        ' Each of the four checks posted 10 to the client's receivable: 4 x 10 = 40.
        Assert.Equal(40D, clsAcct.Balance(clsLedger("Receivable")))

        ' Once March is closed, a check dated 20 March fails, and number 200 stays unused.
        clsAcct.Bag(73, Grid({"", 2024, 3, "2024-03-01", "2024-03-31", 1}))
        Assert.Contains("Failed to Add Check", ServerFixture.ErrorText(clsAcct.Result(101, "200", iClient, "C", #3/20/2024#, 10D, clsLedger("Bank"), 0, 0, 0D, _
            0, 0, 0, 0, 0D, 0, 0, 0, "", "", "", "", "", 0, 0D, 0, 0, 0, 0, 0D, 0, 0, 0, "", "", False, False)))
        Assert.False(clsAcct.Bag(58, clsLedger("Bank"), "200").GetBoolean())
    End Sub

    <Fact>
    Public Sub EmployeeCheckTakesItsTemplatesWithholdings()
        Dim clsAcct As New CAcct(mclsServer, 1026)
        Dim clsLedger As Dictionary(Of String, Integer) = clsAcct.Ledger()
        Dim iTax As Integer = clsAcct.Account(2300, "Tax withheld", "LI"), iWages As Integer = clsAcct.Account(6300, "Wages", "EX")
        ' Employee 7 gets a Weekly withholding template of 10% on the tax account.
        clsAcct.Bag(66, 7, 0, "Weekly", Grid({iTax, "Federal tax", "", 10, 0}))
        Dim iTemplate As Integer = CInt(clsAcct.Sets(16, 7)(2)(0)("ActAEListID"))

        ' Method 25 for the employee, with gross 1000 and the template, gives a check of 1000 -
        ' 10% = 900 and a tax line of -100.
        Dim clsNew As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(25, "E", 7, "", 1000D, iTemplate, "", False, 0D)
        Assert.Equal("900", Amt(clsNew(0)(0)("CheckAmt")))
        Dim clsTax As Dictionary(Of String, Object) = clsNew(1).Single()
        Assert.Equal({iTax, -100}, {CInt(clsTax("ActChartOfAcctID")), CInt(clsTax("PayAmt"))})

        ' The check's second grid carries the wage and withholding lines, so the bank pays the net
        ' 900, Wages takes 1000 and the tax liability takes 100.
        clsAcct.Check(clsLedger("Bank"), "", "E", 7, #3/15/2024#, 900D, "", Grid({iWages, 1000, "", "", "", "Gross"}, {iTax, -100, "", "", "", "Federal tax"}))
        Assert.Equal({-900D, 1000D, -100D}, {clsAcct.Balance(clsLedger("Bank")), clsAcct.Balance(iWages), clsAcct.Balance(iTax)})
    End Sub

    <Fact>
    Public Sub RepeatingBillAndNotePayableAreKept()
        Dim clsAcct As New CAcct(mclsServer, 1027)
        Dim clsLedger As Dictionary(Of String, Integer) = clsAcct.Ledger()
        Dim iVendor As Integer = clsAcct.Profile(4, "Farm Credit 1027")
        Dim iLand As Integer = clsAcct.Account(1500, "Land", "AS"), iLoan As Integer = clsAcct.Account(2500, "Land loan", "LI")
        Dim iBill As Integer = clsAcct.Bag(33, #3/1/2024#, #3/31/2024#, iVendor, "Rent", "Rent", "", 0, 1000D, Grid({clsLedger("Misc"), 1000, "", "", "", ""})).GetLong()

        ' Method 36 makes the bill repeat until 31 December 2024 without autopay; method 5 then
        ' reports the repeating bill's ID.
        clsAcct.Bag(36, #3/1/2024#, iBill, 1000D, 1, True, #12/31/2024#, False, 0, 0, "")
        Dim iRepeating As Integer = CInt(clsAcct.Sets(5, iBill)(0)(0)("ActRepeatingBillID"))
        ' Method 37 edits the repeating bill to end 30 June 2025 and to autopay from the bank.
        clsAcct.Bag(37, iRepeating, 2, True, #6/30/2025#, True, clsLedger("Bank"), 0, "rent")
        Assert.True(CBool(clsAcct.Value("SELECT AutoPayInd FROM ActRepeatingBill WHERE ActRepeatingBillID = @ID", "@ID", iRepeating)))
        Assert.Equal(#6/30/2025#, CDate(clsAcct.Value("SELECT EndDt FROM ActRepeatingBill WHERE ActRepeatingBillID = @ID", "@ID", iRepeating)))

        ' Method 31 adds a note payable of 50000 with payments of 2500, debiting the Land asset
        ' and crediting the loan.
        clsAcct.Bag(31, iVendor, iLand, iLoan, "North field", 50000D, 2500D, "N-1", 1, #4/1/2024#, "", False, #3/1/2024#, clsLedger("Bank"), 0, "loan")
        Dim iNote As Integer = CInt(clsAcct.Value("SELECT ActNotePayableID FROM ActNotePayable WHERE EntityID = @EntityID"))
        Assert.Equal({50000D, -50000D}, {clsAcct.Balance(iLand), clsAcct.Balance(iLoan)})
        ' Method 32 edits the note to 45000, and both balances follow the new amount.
        clsAcct.Bag(32, iNote, iVendor, iLand, iLoan, "North field", 45000D, 2500D, "N-1", 1, #4/1/2024#, "", False, #3/5/2024#, clsLedger("Bank"), 0, "loan")
        Assert.Equal({45000D, -45000D}, {clsAcct.Balance(iLand), clsAcct.Balance(iLoan)})

        ' Method 30 ends the note on the given date; a note that has ended cannot be ended again.
        clsAcct.Bag(30, iNote, #3/20/2024#)
        Assert.Equal(#3/20/2024#, CDate(clsAcct.Value("SELECT EndDt FROM ActNotePayable WHERE ActNotePayableID = @ID", "@ID", iNote)))
        Assert.Contains("Failed to End Vendor Note Payable", clsAcct.Fails(30, iNote, #3/21/2024#))

        ' Deleting the bill also removes its repeating bill and reverses the 1000 from Misc.
        clsAcct.Bag(35, iBill)
        Assert.Empty(clsAcct.Sets(5, iBill)(0))
        Assert.Null(clsAcct.Value("SELECT ActRepeatingBillID FROM ActRepeatingBill WHERE ActRepeatingBillID = @ID", "@ID", iRepeating))
        Assert.Equal(0D, clsAcct.Balance(clsLedger("Misc")))
    End Sub

#End Region

#Region " Journal entries and bank reconciliation "

    <Fact>
    Public Sub JournalEntryIsPostedReplacedReadAndReversed()
        Dim clsAcct As New CAcct(mclsServer, 1028)
        Dim iBank As Integer = clsAcct.Account(1010, "Checking", "BK"), iRent As Integer = clsAcct.Account(6000, "Rent", "EX")
        Dim iPrepaid As Integer = clsAcct.Account(1400, "Prepaid", "AS")

        ' Journal entry grid rows are {account, debit, credit, ...}; ID 0 adds an entry debiting
        ' Rent 800 and crediting the bank 800.
        clsAcct.Bag(48, 0, #3/1/2024#, "March rent", "R-3", Grid({iRent, 800, "", "", "", "", "rent"}, {iBank, "", 800, "", "", "", "paid"}))
        Dim iEntry As Integer = CInt(clsAcct.Value("SELECT ActGLTransactionID FROM ActGLTransaction WHERE EntityID = @EntityID AND TrnTypeRef = 'JE'"))
        ' Posting with the entry's ID replaces its lines: Rent 600, Prepaid 200 and bank 800.
        clsAcct.Bag(48, iEntry, #3/1/2024#, "March rent", "R-3", Grid({iRent, 600, "", "", "", "", "rent"}, {iPrepaid, 200, "", "", "", "", ""}, _
            {iBank, "", 800, "", "", "", "paid"}))
        Assert.Equal({600D, 200D, -800D}, {clsAcct.Balance(iRent), clsAcct.Balance(iPrepaid), clsAcct.Balance(iBank)})

        ' The ID is read again after the replacement rather than reusing the old value.
        iEntry = CInt(clsAcct.Value("SELECT ActGLTransactionID FROM ActGLTransaction WHERE EntityID = @EntityID AND TrnTypeRef = 'JE'"))
        Dim clsEntry As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(8, iEntry)
        Assert.Equal({"March rent", "R-3"}, {CStr(clsEntry(0)(0)("Description")), CStr(clsEntry(0)(0)("Reference"))})
        Assert.Equal({"6000:600:0", "1400:200:0", "1010:0:800"}, clsEntry(1).Select(Function(r) r("AcctNo") & ":" & Amt(r("Debit")) & ":" & Amt(r("Credit"))))
        ' The bank's third reconciliation set shows the entry's 800 credit as a withdrawal with a
        ' positive amount.
        Assert.Equal(-800D, CDec(clsAcct.Sets(6, iBank)(2).Single()("Amount")) * -1)

        ' Method 49 reverses the entry on 31 March, bringing every account back to 0 and marking
        ' the entry reversed.
        clsAcct.Bag(49, iEntry, #3/31/2024#)
        Assert.Equal({0D, 0D, 0D}, {clsAcct.Balance(iRent), clsAcct.Balance(iPrepaid), clsAcct.Balance(iBank)})
        Assert.True(CBool(clsAcct.Sets(8, iEntry)(0)(0)("ReversedInd")))
    End Sub

    <Fact>
    Public Sub JournalEntryRefusesWhatDoesNotBalanceAndAClosedPeriod()
        Dim clsAcct As New CAcct(mclsServer, 1029)
        Dim iBank As Integer = clsAcct.Account(1010, "Checking", "BK"), iRent As Integer = clsAcct.Account(6000, "Rent", "EX")
        ' January is closed.
        clsAcct.Bag(73, Grid({"", 2024, 1, "2024-01-01", "2024-01-31", 1}))

        ' Debits of 800 against credits of 700 are refused, and so is a balanced entry dated in
        ' closed January.
        Assert.Contains("Failed to Post a Journal Entry", clsAcct.Fails(48, 0, #2/1/2024#, "rent", "", Grid({iRent, 800, ""}, {iBank, "", 700})))
        Assert.Contains("Failed to Post a Journal Entry", clsAcct.Fails(48, 0, #1/15/2024#, "rent", "", Grid({iRent, 800, ""}, {iBank, "", 800})))
        ' The failed posts leave no GL transaction for the entity.
        Assert.Null(clsAcct.Value("SELECT ActGLTransactionID FROM ActGLTransaction WHERE EntityID = @EntityID"))

        clsAcct.Bag(48, 0, #2/1/2024#, "rent", "", Grid({iRent, 800, ""}, {iBank, "", 800}))
        Dim iEntry As Integer = CInt(clsAcct.Value("SELECT ActGLTransactionID FROM ActGLTransaction WHERE EntityID = @EntityID"))
        ' A reversal dated in the closed month is refused.
        Assert.Contains("Failed to UnPost a Journal Entry", clsAcct.Fails(49, iEntry, #1/31/2024#))
    End Sub

    <Fact>
    Public Sub BankReconciliationIsSavedClearedAndPosted()
        Dim clsAcct As New CAcct(mclsServer, 1030)
        Dim iBank As Integer = clsAcct.Account(1010, "Checking", "BK"), iIncome As Integer = clsAcct.Account(4500, "Interest", "IN")
        ' Deposits of 500 and 70 and a withdrawal of 20 leave a book balance of 500 + 70 - 20 =
        ' 550.
        clsAcct.Bag(42, #3/1/2024#, "D1", iBank, 500D, "Deposit", iIncome, 0, 0, 0)
        clsAcct.Bag(42, #3/2/2024#, "D2", iBank, 70D, "Deposit", iIncome, 0, 0, 0)
        clsAcct.Bag(43, #3/3/2024#, "W1", iBank, 20D, "Charge", iIncome, 0, 0, 0)

        ' Method 6 returns the bank header, its deposits and its withdrawals as three sets.
        Dim clsRec As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(6, iBank)
        Assert.Equal("550", Amt(clsRec(0)(0)("BookBalance")))
        Assert.Equal({"D1", "D2"}, clsRec(1).Select(Function(r) CStr(r("RefNo"))))
        Dim iD1 As Integer = CInt(clsRec(1)(0)("ActBankTransactionID")), iD2 As Integer = CInt(clsRec(1)(1)("ActBankTransactionID"))
        Dim iW1 As Integer = CInt(clsRec(2).Single()("ActBankTransactionID"))

        ' Method 91 saves the reconciliation without posting it: the statement date, a balance of
        ' 480, and {item, cleared} grids for deposits and withdrawals.
        clsAcct.Bag(91, iBank, #3/31/2024#, 480D, Grid({iD1, 1}, {iD2, 0}), Grid({iW1, 1}))
        clsRec = clsAcct.Sets(6, iBank)
        Assert.Equal({True, False, True}, {CBool(clsRec(1)(0)("ClearedInd")), CBool(clsRec(1)(1)("ClearedInd")), CBool(clsRec(2)(0)("ClearedInd"))})
        ' Method 92 clears the saved work and resets the cleared flags.
        clsAcct.Bag(92, iBank)
        Assert.False(CBool(clsAcct.Sets(6, iBank)(1)(0)("ClearedInd")))

        ' Method 90 posts a reconciliation that clears D1 and W1, matching the statement: 500 - 20
        ' = 480.
        clsAcct.Bag(90, iBank, #3/31/2024#, 480D, Grid({iD1, 1}), Grid({iW1, 1}))
        clsRec = clsAcct.Sets(6, iBank)
        Assert.Equal("480", Amt(clsRec(0)(0)("LastStatementBalance")))
        ' Only the uncleared D2 is still outstanding after posting.
        Assert.Equal({"D2"}, clsRec(1).Select(Function(r) CStr(r("RefNo"))))
        Assert.Empty(clsRec(2))
        ' Method 7 reads the posted reconciliation, whose cleared items are D1 at 500 and W1 at
        ' 20.
        Dim clsPosted As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(7, CInt(clsRec(0)(0)("LastActBankRecID")))
        Assert.True(CBool(clsPosted(0)(0)("PostedInd")))
        Assert.Equal({"D1:500", "W1:20"}, clsPosted(1).Concat(clsPosted(2)).Select(Function(r) r("RefNo") & ":" & Amt(r("Amount"))))
    End Sub

#End Region

#Region " Direct bill and reconciliations "

    <Fact>
    Public Sub DirectBillEntryIsAddedEditedReadAndDeleted()
        Dim clsAcct As New CAcct(mclsServer, 1031)
        Dim clsLedger As Dictionary(Of String, Integer) = clsAcct.Ledger()
        Dim iClient As Integer = clsAcct.Profile(1, "Client 1031"), iCompany As Integer = clsAcct.Profile(13, "Mutual 1031")
        ' A downloaded line item with premium 1000 and commission 120, for the direct bill entry
        ' to be tied to.
        clsAcct.Execute("INSERT INTO PolDBillLineItem (EntityID, CompanyID, PolicyNo, PremiumAmt, CommAmt) VALUES (@EntityID, @Company, 'D-1', 1000, 120)", "@Company", iCompany)
        Dim iLine As Integer = CInt(clsAcct.Value("SELECT PolDBillLineItemID FROM PolDBillLineItem WHERE EntityID = @EntityID"))

        ' Method 63 adds a direct bill entry with commission 120 and producer shares of 30 for
        ' employee 7 and 10 for employee 8, linked to the line item.
        clsAcct.Bag(63, #3/4/2024#, 7, iClient, iCompany, 0, 0, 1000D, 0, "statement", 0, 120D, 7, 30D, 8, 10D, 0, 0D, 0, 0D, 0, 0D, 0, "AUTO", iLine, 0, 0, 0, "N")
        Dim iEntry As Integer = CInt(clsAcct.Value("SELECT ActARSaleID FROM PolDBillLineItem WHERE PolDBillLineItemID = @ID", "@ID", iLine))
        ' The commission becomes a direct bill receivable and income of 120; the producers' 30 +
        ' 10 = 40 is an expense owed to them.
        Assert.Equal({120D, -120D, 40D, -40D}, {clsAcct.Balance(clsLedger("DirectBill")), clsAcct.Balance(clsLedger("Commission")), _
            clsAcct.Balance(clsLedger("ProducerExpense")), clsAcct.Balance(clsLedger("ProducerPayable"))})

        ' Method 64 edits the entry to commission 150 with a single producer share of 45, dropping
        ' employee 8's share.
        clsAcct.Bag(64, #3/4/2024#, 7, iClient, iCompany, 0, 0, 1000D, 0, "statement", 0, 150D, 7, 45D, 0, 0D, 0, 0D, 0, 0D, 0, 0D, 0, "AUTO", iEntry, 0, 0, 0, "N")
        Dim clsEntry As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(20, iEntry)
        Assert.Equal({"Client 1031", "Mutual 1031", "150"}, {CStr(clsEntry(0)(0)("ClientName")), CStr(clsEntry(0)(0)("CompanyName")), Amt(clsEntry(0)(0)("TotalCommAmt"))})
        Assert.Equal({"7:45"}, clsEntry(1).Select(Function(r) r("ProducerID") & ":" & Amt(r("Amount"))))
        Assert.Equal({150D, 45D}, {clsAcct.Balance(clsLedger("DirectBill")), clsAcct.Balance(clsLedger("ProducerExpense"))})

        ' Method 65 deletes the entry, reverses its posting and sets the line item's sale link
        ' back to NULL.
        clsAcct.Bag(65, iEntry)
        Assert.Empty(clsAcct.Sets(20, iEntry)(0))
        Assert.Equal(0D, clsAcct.Balance(clsLedger("DirectBill")))
        Assert.IsType(Of DBNull)(clsAcct.Value("SELECT ActARSaleID FROM PolDBillLineItem WHERE PolDBillLineItemID = @ID", "@ID", iLine))
    End Sub

    <Fact>
    Public Sub ProducerReconciliationIsSavedPostedUnpostedAndCleared()
        Dim clsAcct As New CAcct(mclsServer, 1032)
        clsAcct.Ledger()
        Dim iClient As Integer = clsAcct.Profile(1, "Client 1032")
        ' Two invoices with producer 7 commissions of 20 and 12 create two ActProducerComm items.
        clsAcct.Invoice(iClient, "", #3/1/2024#, 500D, Grid({"", "", "", "Auto", 500, 50, 20}), 0, 7)
        clsAcct.Invoice(iClient, "", #3/2/2024#, 300D, Grid({"", "", "", "Home", 300, 30, 12}), 0, 7)
        Dim clsItems As List(Of Integer) = {"MIN", "MAX"}.Select(Function(sAggregate) CInt(clsAcct.Value( _
            "SELECT " & sAggregate & "(ActProducerCommID) FROM ActProducerComm WHERE EntityID = @EntityID"))).ToList()
        Dim sSaved As String = "SELECT COUNT(*) FROM ActProducerComm WHERE EntityID = @EntityID AND RecSavedInd = 1"

        ' Method 95 saves both items as selected, which sets RecSavedInd; method 96 clears that
        ' saved work.
        clsAcct.Bag(95, 7, Grid({clsItems(0), 1}, {clsItems(1), 1}))
        Assert.Equal(2, CInt(clsAcct.Value(sSaved)))
        clsAcct.Bag(96, 7)
        Assert.Equal(0, CInt(clsAcct.Value(sSaved)))

        ' Method 93 posts only the selected first item and returns post group 1; posting the
        ' second item alone gives group 2, and posting it again is refused.
        Dim iGroup As Integer = clsAcct.Bag(93, #3/31/2024#, 7, Grid({clsItems(0), 1}, {clsItems(1), 0})).GetLong()
        Assert.Equal(1, iGroup)
        Assert.Equal(2, clsAcct.Bag(93, #3/31/2024#, 7, Grid({clsItems(1), 1})).GetLong())
        Assert.Contains("Failed to Post Producer Reconciliation", clsAcct.Fails(93, #3/31/2024#, 7, Grid({clsItems(1), 1})))

        ' Method 94 unposts group 1: the first item's PostGrp becomes NULL, read back as an empty
        ' string, while the second item keeps 2.
        clsAcct.Bag(94, #4/1/2024#, 7, "", 1)
        Assert.Equal({"", "2"}, clsItems.Select(Function(i) Convert.ToString(clsAcct.Value("SELECT PostGrp FROM ActProducerComm WHERE ActProducerCommID = @ID", "@ID", i))))
    End Sub

    <Fact>
    Public Sub DirectBillAndAccountCurrentReconciliationsAreKept()
        Dim clsAcct As New CAcct(mclsServer, 1033)
        clsAcct.Ledger()
        Dim iClient As Integer = clsAcct.Profile(1, "Client 1033"), iCompany As Integer = clsAcct.Profile(13, "Mutual 1033")
        For Each dComm As Decimal In {100D, 60D}
            ' Two direct bill entries, with commissions of 100 and 60.
            clsAcct.Bag(63, #3/4/2024#, 0, iClient, iCompany, 0, 0, 1000D, 0, "", 0, dComm, 0, 0D, 0, 0D, 0, 0D, 0, 0D, 0, 0D, 0, "", 0, 0, 0, 0, "N")
        Next
        Dim iFirst As Integer = CInt(clsAcct.Value("SELECT MIN(ActARSaleID) FROM ActARSale WHERE EntityID = @EntityID"))
        Dim iSecond As Integer = CInt(clsAcct.Value("SELECT MAX(ActARSaleID) FROM ActARSale WHERE EntityID = @EntityID"))

        ' Method 99 saves the direct bill reconciliation as {sale, selected, received amount},
        ' storing 95 for the first item.
        clsAcct.Bag(99, iCompany, Grid({iFirst, 1, 95}, {iSecond, 0, ""}))
        Assert.Equal("95", Amt(clsAcct.Value("SELECT DBRecAmt FROM ActARSale WHERE ActARSaleID = @ID", "@ID", iFirst)))
        ' Method 97 posts both entries, after which the March commission due on method 27's screen
        ' is 0.
        clsAcct.Bag(97, iCompany, #3/31/2024#, Grid({iFirst, 1, 95}, {iSecond, 1, ""}))
        Assert.Equal({"Mutual 1033", "0"}, {CStr(clsAcct.Sets(27, iCompany, "DB", #3/1/2024#, #3/31/2024#)(0)(0)("CompanyName")), _
            Amt(clsAcct.Sets(27, iCompany, "DB", #3/1/2024#, #3/31/2024#)(0)(0)("DirectBillCommDue"))})
        ' Method 98 unposts the second entry, so its 60 is due again; reposting the first, which
        ' is still posted, is refused.
        clsAcct.Bag(98, iCompany, #4/1/2024#, Grid({iSecond}), 1)
        Assert.Equal("60", Amt(clsAcct.Sets(27, iCompany, "DB", #3/1/2024#, #3/31/2024#)(0)(0)("DirectBillCommDue")))
        Assert.Contains("Failed to Post Direct Bill Reconciliation", clsAcct.Fails(97, iCompany, #3/31/2024#, Grid({iFirst, 1, ""})))

        Dim iaInvoice As Integer() = clsAcct.Invoice(iClient, "", #3/5/2024#, 400D, Grid({"", "", iCompany, "Auto", 400, 40, 0}))
        Dim iLine As Integer = CInt(clsAcct.Value("SELECT ActARSaleDetailID FROM ActARSaleDetail WHERE ActARSaleID = @ID", "@ID", iaInvoice(1)))
        ' Method 100 saves an account current line for the company's invoice.
        clsAcct.Bag(100, iCompany, Grid({iLine, 1}))
        Assert.True(CBool(clsAcct.Value("SELECT ACRecSavedInd FROM ActARSaleDetail WHERE ActARSaleDetailID = @ID", "@ID", iLine)))
        Dim clsScreen As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(27, iCompany, "AL", #3/1/2024#, #3/31/2024#)
        ' The agency owes the company the 400 premium less its 40 commission, which is 360.
        Assert.Equal("360", Amt(clsScreen(0)(0)("AgencyBillOwed")))
        Assert.Equal({"DB", "DB", "AB"}, clsScreen(1).Select(Function(r) CStr(r("Code"))))
    End Sub

#End Region

#Region " Client ledger and finance charges "

    <Fact>
    Public Sub ClientBeginningBalancesAreAddedEditedAndDeleted()
        Dim clsAcct As New CAcct(mclsServer, 1034)
        Dim iClient As Integer = clsAcct.Profile(1, "Client 1034")

        ' Method 54 adds beginning balance items as {number, date, due date, amount, description};
        ' a blank due date is allowed.
        clsAcct.Bag(54, iClient, Grid({"OLD-1", "2023-12-01", "2023-12-31", 250, "Opening"}, {"OLD-2", "2023-12-15", "", 80, "Opening"}))
        Dim sItems As String = "SELECT ActAROpenID FROM ActAROpen WHERE EntityID = @EntityID AND TypeRef = 'BB' ORDER BY ActAROpenID"
        Dim iFirst As Integer = CInt(clsAcct.Value(sItems))
        Assert.Equal({"80", "250"}, clsAcct.Sets(23, "C", iClient, "")(1).Select(Function(r) Amt(r("Balance"))))

        ' Method 55 edits OLD-1 to 240, due 15 January 2024; OLD-1 is the second row of the
        ' open-item list.
        clsAcct.Bag(55, iFirst, Grid({"OLD-1", "2023-12-01", "2024-01-15", 240, "Opening"}))
        Assert.Equal(#1/15/2024#, CDate(clsAcct.Sets(23, "C", iClient, "")(1)(1)("DueDt")))
        ' Once 100 has been applied to OLD-1, editing or deleting it is refused.
        clsAcct.Execute("INSERT INTO ActARApply (EntityID, ActAROpenID, Amount, ApplyDt) VALUES (@EntityID, @ID, 100, GETDATE())", "@ID", iFirst)
        Assert.Contains("Failed to Edit a Client Beginning Balance", clsAcct.Fails(55, iFirst, Grid({"OLD-1", "2023-12-01", "", 90, ""})))
        Assert.Contains("Failed to Delete a Client Beginning Balance", clsAcct.Fails(56, iFirst))

        ' iFirst + 1 is OLD-2, which relies on the two rows having consecutive IDs.
        clsAcct.Bag(56, iFirst + 1)
        ' Only OLD-1 remains, at 240 - 100 = 140.
        Assert.Equal({"140"}, clsAcct.Sets(23, "C", iClient, "")(1).Select(Function(r) Amt(r("Balance"))))
    End Sub

    <Fact>
    Public Sub ReceiptsCreditIsTransferredToAnotherClientsInvoice()
        Dim clsAcct As New CAcct(mclsServer, 1035)
        clsAcct.Ledger()
        Dim iPayer As Integer = clsAcct.Profile(1, "Payer 1035"), iOther As Integer = clsAcct.Profile(1, "Other 1035")
        Dim iaInvoice As Integer() = clsAcct.Invoice(iOther, "", #3/1/2024#, 300D, Grid({"", "", "", "Auto", 300, 0, 0}))
        ' A 200 receipt, left wholly unapplied, is the credit to transfer.
        Dim iReceipt As Integer = clsAcct.Receipt(iPayer, "chk 35", 200D, 200D)

        ' 250 is more than the 200 credit, so the transfer is refused.
        Assert.Contains("Failed to Post a Transfer Credit", clsAcct.Fails(62, iPayer, iReceipt, Grid({iaInvoice(0), 250})))
        clsAcct.Bag(62, iPayer, iReceipt, Grid({iaInvoice(0), 120}))

        ' Transferring 120 to the other client's invoice leaves it at 300 - 120 = 180.
        Assert.Equal("180", Amt(clsAcct.Sets(12, iaInvoice(1))(0)(0)("Balance")))
        Dim iEntry As Integer = CInt(clsAcct.Value("SELECT ActClientJournalEntryID FROM ActClientJournalEntry WHERE EntityID = @EntityID"))
        Dim clsEntry As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(14, iEntry)
        Assert.Equal({"Payer 1035", "Other 1035", "120"}, {CStr(clsEntry(0)(0)("FromClientName")), CStr(clsEntry(0)(0)("ToClientName")), Amt(clsEntry(0)(0)("Amount"))})
        Dim clsTransfer As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(19, iEntry, iOther)
        ' The receipt keeps 200 - 120 = 80 unapplied.
        Assert.Equal("80", Amt(clsTransfer(0)(0)("UnapplyAmt")))
        Assert.Equal({"180"}, clsTransfer(1).Select(Function(r) Amt(r("Balance"))))
    End Sub

    <Fact>
    Public Sub FinanceChargesAreCalculatedPostedAndPostedAgain()
        Dim clsAcct As New CAcct(mclsServer, 1036)
        Dim clsLedger As Dictionary(Of String, Integer) = clsAcct.Ledger()
        ' Sales defaults 21 to 24, which the finance charge calculation reads.
        clsAcct.Bag(75, Grid({21, 18}, {22, 2}, {23, 10}, {24, 5}))
        Dim iLate As Integer = clsAcct.Profile(1, "Late 1036"), iSmall As Integer = clsAcct.Profile(1, "Small 1036")
        Dim iaLate As Integer() = clsAcct.Invoice(iLate, "", #1/1/2024#, 1000D, Grid({"", "", "", "Auto", 1000, 0, 0}))
        clsAcct.Invoice(iSmall, "", #1/1/2024#, 50D, Grid({"", "", "", "Fee", 50, 0, 0}))
        clsAcct.Invoice(iSmall, "", #3/20/2024#, 70D, Grid({"", "", "", "Not due", 70, 0, 0}))
        ' 200 is paid on the late invoice on 10 March, leaving 800 overdue.
        clsAcct.Execute("INSERT INTO ActARApply (EntityID, ActAROpenID, Amount, ApplyDt) VALUES (@EntityID, @ID, 200, '2024-03-10')", "@ID", iaLate(0))

        Dim clsCharges As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(28, #3/31/2024#)
        ' At 31 March the overdue balances of 800 and 50 get charges of 12 and 2; the 70 invoice
        ' dated 20 March gets no charge.
        Assert.Equal({"Late 1036:800:12", "Small 1036:50:2"}, clsCharges(0).Select(Function(r) r("ClientName") & ":" & Amt(r("OverdueBalance")) & ":" & Amt(r("ChargeAmt"))))
        ' The second set charges 5 on the late client's payment of 200.
        Assert.Equal({"Late 1036:200:5"}, clsCharges(1).Select(Function(r) r("ClientName") & ":" & Amt(r("AppliedAmt")) & ":" & Amt(r("ChargeAmt"))))

        ' Method 50 posts the charges from both grids, 12 + 2 + 5 = 19, to finance charge income;
        ' the receivable becomes 1000 + 50 + 70 + 19 = 1139, because the 200 payment was inserted
        ' without a GL posting.
        clsAcct.Bag(50, #3/31/2024#, Grid({iLate, 12}, {iSmall, 2}), Grid({iLate, 5}))
        Assert.Equal({-19D, 1139D}, {clsAcct.Balance(clsLedger("FinanceCharges")), clsAcct.Balance(clsLedger("Receivable"))})
        ' Posting again for the same date replaces the earlier charges: income becomes just 12,
        ' and one FC item is left.
        clsAcct.Bag(50, #3/31/2024#, Grid({iLate, 12}), "")
        Assert.Equal(-12D, clsAcct.Balance(clsLedger("FinanceCharges")))
        Assert.Equal(1, CInt(clsAcct.Value("SELECT COUNT(*) FROM ActAROpen WHERE EntityID = @EntityID AND TypeRef = 'FC'")))

        ' Once the FC item has been paid, reposting that date is refused.
        clsAcct.Execute("INSERT INTO ActARApply (EntityID, ActAROpenID, Amount, ApplyDt) SELECT @EntityID, ActAROpenID, 12, GETDATE() FROM ActAROpen " & _
            "WHERE EntityID = @EntityID AND TypeRef = 'FC'")
        Assert.Contains("Failed to Post Finance Charges", clsAcct.Fails(50, #3/31/2024#, "", ""))
    End Sub

    <Fact>
    Public Sub DailyProcessingCountsWhatWaitsToBeDone()
        Dim clsAcct As New CAcct(mclsServer, 1037)
        Dim clsLedger As Dictionary(Of String, Integer) = clsAcct.Ledger()
        Dim iClient As Integer = clsAcct.Profile(1, "Client 1037"), iVendor As Integer = clsAcct.Profile(4, "Vendor 1037")
        Dim iaInvoice As Integer() = clsAcct.Invoice(iClient, "", #3/1/2024#, 100D, Grid({"", "", "", "Auto", 100, 0, 0}))
        clsAcct.Invoice(iClient, "", #3/1/2024#, 100D, Grid({"", "", "", "Home", 100, 0, 0}))
        ' One of the two invoices is printed; the other is still waiting to be printed.
        clsAcct.Bag(51, iaInvoice(1))
        clsAcct.Receipt(iClient, "chk 37", 100D)
        ' B-1's second date is 10 March and B-2's is 10 April, so only B-1 falls before 5 April.
        clsAcct.Bag(33, #3/1/2024#, #3/10/2024#, iVendor, "B-1", "Bill", "", 0, 60D, "")
        clsAcct.Bag(33, #3/1/2024#, #4/10/2024#, iVendor, "B-2", "Bill", "", 0, 60D, "")
        clsAcct.Check(clsLedger("Bank"), "", "C", iClient, #3/2/2024#, 5D, "", "")

        ' Counted as of 5 April: one unprinted invoice, one unprinted check, one undeposited
        ' receipt, one bill due, and both invoices past due, since each was due 30 days after 1
        ' March.
        Dim clsCounts As Dictionary(Of String, Object) = clsAcct.Sets(1, #4/5/2024#)(0).Single()
        Assert.Equal({1, 1, 1, 1, 2}, {CInt(clsCounts("InvoicesToPrint")), CInt(clsCounts("ChecksToPrint")), CInt(clsCounts("ReceiptsToDeposit")), _
            CInt(clsCounts("BillsDue")), CInt(clsCounts("InvoicesPastDue"))})
    End Sub

#End Region

#Region " Part two: checks and receipts "

    ''' <summary>The values of a client receipt (method 105) in their order, paying the items of the grid.</summary>
    Private Shared Function ReceiptValues(ByVal iClientID As Integer, ByVal sCheckNo As String, ByVal dAmount As Decimal, ByVal dUnapplied As Decimal, _
            ByVal sGrid As String) As Object()
        ' Method 105's values in order: check number, client, type C, the date 5 March 2024,
        ' amount, unapplied amount, a run of zeros and blanks, the apply grid second to last, and
        ' a blank; an edit (method 106) appends the receipt ID.
        Return {sCheckNo, iClientID, "C", #3/5/2024#, dAmount, dUnapplied, 0, "", 0, "", 0, 0D, 0, 0, 0, 0, 0D, 0, 0, 0, 0, 0D, 0, 0, 0, 0, 0D, 0, 0, 0, "", sGrid, ""}
    End Function

    ''' <summary>A column of rows as amounts, joined by commas.</summary>
    Private Shared Function Amts(ByVal clsRows As List(Of Dictionary(Of String, Object)), ByVal sColumn As String) As String
        ' For example, rows holding 5, 7 and 9 give "5,7,9".
        Return String.Join(",", clsRows.Select(Function(r) Amt(r(sColumn))))
    End Function

    <Fact>
    Public Sub CheckIsEditedVoidedAndDeleted()
        Dim clsAcct As New CAcct(mclsServer, 1101)
        Dim clsLedger As Dictionary(Of String, Integer) = clsAcct.Ledger()
        Dim iVendor As Integer = clsAcct.Profile(4, "Vendor 1101")
        Dim iBill As Integer = clsAcct.Bag(33, #3/1/2024#, #3/10/2024#, iVendor, "B-1", "Bill", "", 0, 60D, "").GetLong()
        ' The first check with no number takes the account's 101 and pays the bill; the
        ' miscellaneous check then takes 102.
        Dim iCheck As Integer = clsAcct.Check(clsLedger("Bank"), "", "V", iVendor, #3/2/2024#, 60D, Grid({iBill, 60}), "")
        Dim iOther As Integer = clsAcct.Check(clsLedger("Bank"), "", "M", 0, #3/2/2024#, 15D, "", "")

        ' Method 102 edits the check, keeping its own number 101, cutting it to 40 and paying 40
        ' of the bill.
        Assert.True(clsAcct.Bag(102, "101", iVendor, "V", #3/3/2024#, 40D, clsLedger("Bank"), 0, 0, 0D, 0, 0, 0, 0, 0D, 0, 0, 0, "Payee", "", "memo", "", _
            "", 0, 0D, 0, 0, 0, 0, 0D, 0, 0, 0, Grid({iBill, 40}), "", iCheck).GetBoolean())
        ' Renumbering the check to 102 is refused because the other check holds that number.
        Assert.Contains("Failed to Edit Check", clsAcct.Fails(102, "102", iVendor, "V", #3/3/2024#, 40D, clsLedger("Bank"), 0, 0, 0D, 0, 0, 0, 0, 0D, 0, 0, 0, _
            "Payee", "", "memo", "", "", 0, 0D, 0, 0, 0, 0, 0D, 0, 0, 0, Grid({iBill, 40}), "", iCheck))
        Dim clsCheck As Dictionary(Of String, Object) = clsAcct.Rows(132, iCheck).Single()
        Assert.Equal({"40", "Payee"}, {Amt(clsCheck("CheckAmt")), CStr(clsCheck("Payee"))})
        Assert.False(CBool(clsCheck("ReconciledInd")))
        ' Bank: -40 - 15 = -55; Payable: -60 + 40 = -20.
        Assert.Equal({-55D, -20D}, {clsAcct.Balance(clsLedger("Bank")), clsAcct.Balance(clsLedger("Payable"))})

        ' Voiding returns the 40 to the bank and puts the bill back at 60 payable; a voided check
        ' can be neither voided again nor deleted.
        clsAcct.Bag(104, iCheck, #3/4/2024#)
        Assert.Equal({-15D, -60D}, {clsAcct.Balance(clsLedger("Bank")), clsAcct.Balance(clsLedger("Payable"))})
        Assert.True(CBool(clsAcct.Rows(132, iCheck).Single()("VoidInd")))
        Assert.Contains("Failed to Void Check", clsAcct.Fails(104, iCheck, #3/4/2024#))
        Assert.Contains("Failed to Delete Check", clsAcct.Fails(103, iCheck))

        ' Deleting the unvoided miscellaneous check removes it together with its 15 from the bank.
        clsAcct.Bag(103, iOther)
        Assert.Empty(clsAcct.Rows(132, iOther))
        Assert.Equal(0D, clsAcct.Balance(clsLedger("Bank")))
    End Sub

    <Fact>
    Public Sub ReconciledCheckIsNeitherEditedNorDeleted()
        Dim clsAcct As New CAcct(mclsServer, 1102)
        Dim clsLedger As Dictionary(Of String, Integer) = clsAcct.Ledger()
        Dim iCheck As Integer = clsAcct.Check(clsLedger("Bank"), "", "M", 0, #3/2/2024#, 25D, "", "")
        Dim iBankTrn As Integer = CInt(clsAcct.Value("SELECT ActBankTransactionID FROM ActAPPayment WHERE ActAPPaymentID = @ID", "@ID", iCheck))
        ' Method 90 posts a reconciliation that clears the check, with a statement balance of -25.
        clsAcct.Bag(90, clsLedger("Bank"), #3/31/2024#, -25D, "", Grid({iBankTrn, 1}))

        ' Method 187 reports the check as reconciled, after which edit and delete are both
        ' refused.
        Assert.True(clsAcct.Bag(187, iCheck).GetBoolean())
        Assert.Contains("Failed to Edit Check", clsAcct.Fails(102, "101", 0, "M", #3/2/2024#, 30D, clsLedger("Bank"), 0, 0, 0D, 0, 0, 0, 0, 0D, 0, 0, 0, _
            "Payee", "", "", "", "", 0, 0D, 0, 0, 0, 0, 0D, 0, 0, 0, "", "", iCheck))
        Assert.Contains("Failed to Delete Check", clsAcct.Fails(103, iCheck))
        ' Voiding is still allowed and posts a reversing CK line, so the register shows -25 and
        ' +25.
        clsAcct.Bag(104, iCheck, #4/1/2024#)
        Assert.Equal({"CK:-25", "CK:25"}, clsAcct.Rows(125, clsLedger("Bank"), "", #3/1/2024#, #4/30/2024#).Select(Function(r) r("TrnTypeRef") & ":" & Amt(r("Amount"))))
    End Sub

    <Fact>
    Public Sub ReceiptIsAddedEditedReturnedNSFAndDeleted()
        Dim clsAcct As New CAcct(mclsServer, 1103)
        Dim clsLedger As Dictionary(Of String, Integer) = clsAcct.Ledger()
        Dim iClient As Integer = clsAcct.Profile(1, "Client 1103")
        Dim iaInvoice As Integer() = clsAcct.Invoice(iClient, "", #3/1/2024#, 300D, Grid({"", "", "", "Auto", 300, 0, 0}))

        ' Method 105 adds a 200 receipt applied to the invoice and returns its ID; method 131
        ' reads it back.
        Dim iReceipt As Integer = clsAcct.Bag(105, ReceiptValues(iClient, "chk 1", 200D, 0D, Grid({iaInvoice(0), 200}))).GetLong()
        Dim clsReceipt As Dictionary(Of String, Object) = clsAcct.Rows(131, iReceipt).Single()
        Assert.Equal({"Client 1103", "200", "200"}, {CStr(clsReceipt("PartyName")), Amt(clsReceipt("ReceiptAmt")), Amt(clsReceipt("AppliedAmt"))})
        ' Method 106 edits the receipt to 320, applying 300 and leaving 20 unapplied; the
        ' receivable becomes 300 - 320 = -20 and the invoice is paid.
        Assert.True(clsAcct.Bag(106, ReceiptValues(iClient, "chk 1", 320D, 20D, Grid({iaInvoice(0), 300})).Concat({iReceipt}).ToArray()).GetBoolean())
        Assert.Equal({-20D, 320D}, {clsAcct.Balance(clsLedger("Receivable")), clsAcct.Balance(clsLedger("Undeposited"))})
        Assert.Equal("0", Amt(clsAcct.Sets(12, iaInvoice(1))(0)(0)("Balance")))
        ' A new receipt applying to the paid invoice is refused.
        Assert.Contains("Failed to Add Receipt", clsAcct.Fails(105, ReceiptValues(iClient, "chk 2", 10D, 0D, Grid({iaInvoice(0), 10}))))

        ' Once deposited, the receipt can be neither edited nor deleted, and method 179 answers
        ' False for the deposit.
        Dim iDeposit As Integer = clsAcct.Bag(52, clsLedger("Bank"), #3/6/2024#, Grid({iReceipt})).GetLong()
        Assert.Contains("Failed to Edit Receipt", clsAcct.Fails(106, ReceiptValues(iClient, "chk 1", 300D, 0D, "").Concat({iReceipt}).ToArray()))
        Assert.Contains("Failed to Delete Receipt", clsAcct.Fails(107, iReceipt))
        Assert.False(clsAcct.Bag(179, iDeposit).GetBoolean())

        ' Method 108 returns the receipt NSF: method 179 then answers True, the bank loses the
        ' 320, and both the receivable and the invoice go back to 300.
        clsAcct.Bag(108, iReceipt, "returned", #3/9/2024#)
        Assert.True(clsAcct.Bag(179, iDeposit).GetBoolean())
        Assert.Equal({0D, 300D}, {clsAcct.Balance(clsLedger("Bank")), clsAcct.Balance(clsLedger("Receivable"))})
        Assert.Equal("300", Amt(clsAcct.Sets(12, iaInvoice(1))(0)(0)("Balance")))
        ' A receipt that has already been returned NSF cannot be returned again.
        Assert.Contains("Failed to NSF Receipt", clsAcct.Fails(108, iReceipt, "again", #3/9/2024#))

        Dim iOther As Integer = clsAcct.Bag(105, ReceiptValues(iClient, "chk 3", 50D, 0D, Grid({iaInvoice(0), 50}))).GetLong()
        ' An undeposited receipt can be deleted, which undoes its 50 against the receivable.
        clsAcct.Bag(107, iOther)
        Assert.Empty(clsAcct.Rows(131, iOther))
        Assert.Equal(300D, clsAcct.Balance(clsLedger("Receivable")))
    End Sub

    <Fact>
    Public Sub CheckAndReceiptListsFollowTheirFilters()
        Dim clsAcct As New CAcct(mclsServer, 1104)
        Dim clsLedger As Dictionary(Of String, Integer) = clsAcct.Ledger()
        Dim iClient As Integer = clsAcct.Profile(1, "Client 1104")
        ' Checks of 5 (printed), 7, 9 and 11, the last in April, for parties C, M, E and M.
        Dim iPrinted As Integer = clsAcct.Check(clsLedger("Bank"), "", "C", iClient, #3/2/2024#, 5D, "", "")
        clsAcct.Bag(47, iPrinted)
        clsAcct.Check(clsLedger("Bank"), "", "M", 0, #3/3/2024#, 7D, "", "")
        clsAcct.Check(clsLedger("Bank"), "", "E", 7, #3/4/2024#, 9D, "", "")
        clsAcct.Check(clsLedger("Bank"), "", "M", 0, #4/3/2024#, 11D, "", "")
        ' Receipts of 30 and 40 are left unapplied, and only the 30 is deposited.
        Dim iReceipt As Integer = clsAcct.Bag(105, ReceiptValues(iClient, "r1", 30D, 30D, "")).GetLong()
        clsAcct.Bag(105, ReceiptValues(iClient, "r2", 40D, 40D, ""))
        Dim iDeposit As Integer = clsAcct.Bag(52, clsLedger("Bank"), #3/6/2024#, Grid({iReceipt})).GetLong()

        ' Method 109 for the bank in March lists 5, 7 and 9; with bank 0 and True over March and
        ' April it lists 7, 9 and 11, leaving out the printed 5.
        Assert.Equal("5,7,9", Amts(clsAcct.Rows(109, clsLedger("Bank"), False, #3/1/2024#, #3/31/2024#), "CheckAmt"))
        Assert.Equal("7,9,11", Amts(clsAcct.Rows(109, 0, True, #3/1/2024#, #4/30/2024#), "CheckAmt"))
        ' Method 122 lists March's miscellaneous check of 7, and method 124 lists employee 7's
        ' check of 9.
        Assert.Equal("7", Amts(clsAcct.Rows(122, #3/1/2024#, #3/31/2024#), "CheckAmt"))
        Assert.Equal("9", Amts(clsAcct.Rows(124, 7, #3/1/2024#, #3/31/2024#), "CheckAmt"))
        ' Method 143 lists the undeposited 40 receipt, method 136 lists the deposit's 30, and
        ' method 168 returns 40.
        Assert.Equal("40", Amts(clsAcct.Rows(143, 0, True, #3/1/2024#, #3/31/2024#), "ReceiptAmt"))
        Assert.Equal("30", Amts(clsAcct.Rows(136, iDeposit), "ReceiptAmt"))
        Assert.Equal("40", Amt(clsAcct.Bag(168, 0).GetString()))
        ' Method 123 has no rows for March.
        Assert.Empty(clsAcct.Rows(123, #3/1/2024#, #3/31/2024#))
    End Sub

#End Region

#Region " Part two: the client ledger and client journal entries "

    ''' <summary>Adds a policy of the client with one version and returns the version's ID.</summary>
    Private Shared Function PolicyVersion(ByVal clsAcct As CAcct, ByVal iClientID As Integer, ByVal sPolicyNo As String, ByVal sStatus As String) As Integer
        ' Every policy from this helper has premium 500 and the given status.
        clsAcct.Execute("INSERT INTO Policy (Client_ProfileID, PolicyNo, Premium, Status) VALUES (@Client, @No, 500, @Status)", _
            "@Client", iClientID, "@No", sPolicyNo, "@Status", sStatus)
        clsAcct.Execute("INSERT INTO PolTracking (PolicyID, TrnTS) SELECT MAX(PolicyID), GETDATE() FROM Policy WHERE PolicyNo = @No", "@No", sPolicyNo)
        ' The highest version ID for the policy number, which is the row just inserted.
        Return CInt(clsAcct.Value("SELECT MAX(T.PolTrackingID) FROM PolTracking T JOIN Policy P ON P.PolicyID = T.PolicyID WHERE P.PolicyNo = @No", "@No", sPolicyNo))
    End Function

    <Fact>
    Public Sub ClientLedgerShowsItemsAndReceiptsByItsFiltersAndTheBalance()
        Dim clsAcct As New CAcct(mclsServer, 1105)
        clsAcct.Ledger()
        Dim iClient As Integer = clsAcct.Profile(1, "Client 1105")
        Dim iVersion As Integer = PolicyVersion(clsAcct, iClient, "L-1105", "Active")
        ' The 500 invoice's line is tied to the policy version; the 80 fee is not.
        Dim iaInvoice As Integer() = clsAcct.Invoice(iClient, "", #3/1/2024#, 500D, Grid({iVersion, "", "", "Auto", 500, 0, 0}))
        clsAcct.Invoice(iClient, "", #3/2/2024#, 80D, Grid({"", "", "", "Fee", 80, 0, 0}))
        ' A 150 receipt on 5 March, with 100 applied to the 500 invoice and 50 left unapplied.
        Dim iReceipt As Integer = clsAcct.Bag(105, ReceiptValues(iClient, "chk 5", 150D, 50D, Grid({iaInvoice(0), 100}))).GetLong()

        ' Method 110 totals open balances per policy: 500 - 100 = 400.
        Assert.Equal({"L-1105:400"}, clsAcct.Rows(110, iClient).Select(Function(r) r("PolicyNo") & ":" & Amt(r("Balance"))))
        Assert.Equal({"PolicyStatus:Active", "Type:IN", "Type:RC"}, clsAcct.Rows(111).Select(Function(r) r("Filter") & ":" & CStr(r("Code"))))
        ' Method 112 lists the ledger with type, charge and balance: the invoices at 400 and 80,
        ' and the receipt as a credit of -50; its last value is a from,to date range that may be
        ' open at either end.
        Assert.Equal({"IN:500:400", "IN:80:80", "RC:0:-50"}, clsAcct.Rows(112, iClient, "", "", "", "").Select(Function(r) r("TypeRef") & ":" & Amt(r("Charge")) & ":" & Amt(r("Balance"))))
        Assert.Equal({"RC"}, clsAcct.Rows(112, iClient, "RC", "", "", "2024-03-05,").Select(Function(r) CStr(r("TypeRef"))))
        Assert.Equal({"1"}, clsAcct.Rows(112, iClient, "", "L-1105", "Active", ",2024-03-31").Select(Function(r) CStr(r("Reference"))))
        ' Method 114 gives the balance as of a date: 500 + 80 = 580 before the receipt's date, and
        ' 580 - 150 = 430 from 5 March.
        Assert.Equal({"580", "430"}, {Amt(clsAcct.Bag(114, iClient, #3/4/2024#).GetString()), Amt(clsAcct.Bag(114, iClient, #3/5/2024#).GetString())})
        Assert.Equal("430", Amt(clsAcct.Rows(197, iClient).Single()("Balance")))
        Assert.Equal("400", Amt(clsAcct.Rows(190, iaInvoice(0)).Single()("Balance")))
        Assert.Equal("50", Amt(clsAcct.Rows(191, iReceipt).Single()("UnapplyAmt")))
    End Sub

    <Fact>
    Public Sub ClientJournalEntryMovesCreditAndIsDeletedUnlessItsRefundIsReconciled()
        Dim clsAcct As New CAcct(mclsServer, 1106)
        Dim clsLedger As Dictionary(Of String, Integer) = clsAcct.Ledger()
        Dim iPayer As Integer = clsAcct.Profile(1, "Payer 1106"), iOther As Integer = clsAcct.Profile(1, "Other 1106")
        Dim iaInvoice As Integer() = clsAcct.Invoice(iOther, "", #3/1/2024#, 300D, Grid({"", "", "", "Auto", 300, 0, 0}))
        ' A 200 receipt, left unapplied, to be moved to the other client.
        Dim iReceipt As Integer = clsAcct.Bag(105, ReceiptValues(iPayer, "chk 6", 200D, 200D, "")).GetLong()

        ' Method 175 moves receipt credit (PY) onto the other client's open item (AO); 250 is more
        ' than the credit and is refused, while 120 posts.
        Assert.Contains("Failed to Post the Client Journal Entry", clsAcct.Fails(175, 0, iPayer, "PY", iReceipt, "AO", 0, 0D, "move", #3/6/2024#, Grid({iaInvoice(0), 250})))
        clsAcct.Bag(175, 0, iPayer, "PY", iReceipt, "AO", 0, 0D, "move", #3/6/2024#, Grid({iaInvoice(0), 120}))
        Dim iEntry As Integer = CInt(clsAcct.Value("SELECT MAX(ActClientJournalEntryID) FROM ActClientJournalEntry WHERE EntityID = @EntityID"))
        Assert.Equal({"180:120"}, clsAcct.Rows(153, iReceipt, iOther).Select(Function(r) Amt(r("Balance")) & ":" & Amt(r("AppliedAmt"))))
        ' While the entry uses the receipt, method 192 reports that use and the receipt cannot be
        ' deleted; method 152 still allows deleting the entry.
        Assert.True(clsAcct.Bag(192, iReceipt).GetBoolean())
        Assert.Contains("Failed to Delete Receipt", clsAcct.Fails(107, iReceipt))
        Assert.True(clsAcct.Bag(152, iEntry).GetBoolean())

        ' Deleting the entry gives back the receipt's 200 unapplied and the invoice's 300 balance.
        clsAcct.Bag(174, iEntry)
        Assert.Equal("200", Amt(clsAcct.Rows(191, iReceipt).Single()("UnapplyAmt")))
        Assert.Equal("300", Amt(clsAcct.Rows(190, iaInvoice(0)).Single()("Balance")))

        Dim iRefund As Integer = clsAcct.Check(clsLedger("Bank"), "", "C", iPayer, #3/7/2024#, 200D, "", "")
        ' A second entry refunds the 200 by a check (CK) to the payer.
        clsAcct.Bag(175, 0, iPayer, "PY", iReceipt, "CK", iRefund, 200D, "refund", #3/7/2024#, "")
        iEntry = CInt(clsAcct.Value("SELECT MAX(ActClientJournalEntryID) FROM ActClientJournalEntry WHERE EntityID = @EntityID"))
        Assert.True(clsAcct.Bag(193, iReceipt, "PY").GetBoolean())
        Dim iBankTrn As Integer = CInt(clsAcct.Value("SELECT ActBankTransactionID FROM ActAPPayment WHERE ActAPPaymentID = @ID", "@ID", iRefund))
        ' Once the refund check is reconciled, method 152 reports the entry as not deletable and
        ' method 174 refuses to delete it.
        clsAcct.Bag(90, clsLedger("Bank"), #3/31/2024#, -200D, "", Grid({iBankTrn, 1}))
        Assert.False(clsAcct.Bag(152, iEntry).GetBoolean())
        Assert.Contains("Failed to Delete the Client Journal Entry", clsAcct.Fails(174, iEntry))
    End Sub

#End Region

#Region " Part two: reconciliations "

    <Fact>
    Public Sub BankReconciliationIsUnpostedOnlyWhenItIsTheLatest()
        Dim clsAcct As New CAcct(mclsServer, 1107)
        Dim iBank As Integer = clsAcct.Account(1010, "Checking", "BK"), iIncome As Integer = clsAcct.Account(4500, "Interest", "IN")
        clsAcct.Bag(42, #3/1/2024#, "D1", iBank, 500D, "Deposit", iIncome, 0, 0, 0)
        clsAcct.Bag(42, #4/1/2024#, "D2", iBank, 70D, "Deposit", iIncome, 0, 0, 0)
        ' The IDs of D1 and D2, in the order listed.
        Dim iaTrn As Integer() = clsAcct.Sets(6, iBank)(1).Select(Function(r) CInt(r("ActBankTransactionID"))).ToArray()
        ' March is reconciled with D1, then April with D2.
        clsAcct.Bag(90, iBank, #3/31/2024#, 500D, Grid({iaTrn(0), 1}), "")
        Dim iFirst As Integer = CInt(clsAcct.Sets(6, iBank)(0)(0)("LastActBankRecID"))
        clsAcct.Bag(90, iBank, #4/30/2024#, 570D, Grid({iaTrn(1), 1}), "")
        Dim iSecond As Integer = CInt(clsAcct.Sets(6, iBank)(0)(0)("LastActBankRecID"))
        Dim iJE As Integer = CInt(clsAcct.Value("SELECT ActGLTransactionID FROM ActBankTransaction WHERE ActBankTransactionID = @ID", "@ID", iaTrn(1)))
        ' Method 232 reports D2's GL transaction as reconciled.
        Assert.True(clsAcct.Bag(232, iJE).GetBoolean())

        ' Method 234 allows unposting only the latest reconciliation, so the March one is refused.
        Assert.Equal({False, True}, {clsAcct.Bag(234, iBank, iFirst).GetBoolean(), clsAcct.Bag(234, iBank, iSecond).GetBoolean()})
        Assert.Contains("Failed to Unpost Bank Reconciliation", clsAcct.Fails(235, iBank, iFirst))
        ' Unposting April makes March the last posted reconciliation and leaves April as the
        ' current one, with D2 still marked cleared but no longer counted as reconciled.
        clsAcct.Bag(235, iBank, iSecond)
        Dim clsRec As List(Of List(Of Dictionary(Of String, Object))) = clsAcct.Sets(6, iBank)
        Assert.Equal({iFirst, iSecond}, {CInt(clsRec(0)(0)("LastActBankRecID")), CInt(clsRec(0)(0)("ActBankRecID"))})
        Assert.True(CBool(clsRec(1).Single()("ClearedInd")))
        Assert.False(clsAcct.Bag(232, iJE).GetBoolean())
        Assert.False(clsAcct.Bag(234, iBank, iFirst).GetBoolean())
    End Sub

    <Fact>
    Public Sub ProducerAndCompanyReconciliationsShowWhatIsOutstandingAndPosted()
        Dim clsAcct As New CAcct(mclsServer, 1108)
        clsAcct.Ledger()
        Dim iClient As Integer = clsAcct.Profile(1, "Client 1108"), iCompany As Integer = clsAcct.Profile(13, "Mutual 1108")
        Dim iaInvoice As Integer() = clsAcct.Invoice(iClient, "", #3/1/2024#, 500D, Grid({"", "", iCompany, "Auto", 500, 50, 20}), 0, 7)
        clsAcct.Bag(63, #3/4/2024#, 0, iClient, iCompany, 0, 0, 1000D, 0, "", 0, 100D, 7, 30D, 0, 0D, 0, 0D, 0, 0D, 0, 0D, 0, "", 0, 0, 0, 0, "N")
        Dim iDB As Integer = CInt(clsAcct.Value("SELECT ActARSaleID FROM ActARSale WHERE EntityID = @EntityID AND InvTypeRef = 'DB'"))
        ' Method 176 is False until method 76's financial settings turn on both reconciliation
        ' flags.
        Assert.False(clsAcct.Bag(176).GetBoolean())
        clsAcct.Bag(76, 1, 1, 1, 1, 1, True, True)
        Assert.Equal({True, True}, {clsAcct.Bag(176).GetBoolean(), clsAcct.Bag(177).GetBoolean()})

        ' Method 148 lists producer 7's commissions; these two calls return both items, then only
        ' the direct bill's 30 for March.
        Assert.Equal({"IN:20", "DB:30"}, clsAcct.Rows(148, 7, False, True, 1, 1, #1/1/2024#, #1/2/2024#).Select(Function(r) r("InvTypeRef") & ":" & Amt(r("Amount"))))
        Assert.Equal({"DB:30"}, clsAcct.Rows(148, 7, False, False, 1, 0, #3/1/2024#, #3/31/2024#).Select(Function(r) r("InvTypeRef") & ":" & Amt(r("Amount"))))
        ' Method 126 for the company: the direct bill commission of 100; for agency bill as of 2
        ' March, the 500 invoice less its 50 commission, which is 450; as of 28 February, before
        ' the invoice, nothing.
        Assert.Equal({"DB:100"}, clsAcct.Rows(126, iCompany, "DB", False, #3/31/2024#, False, #3/1/2024#, #3/31/2024#).Select(Function(r) r("BillType") & ":" & Amt(r("RecAmt"))))
        Assert.Equal({"AB:450"}, clsAcct.Rows(126, iCompany, "AB", False, #3/2/2024#, False, #3/1/2024#, #3/31/2024#).Select(Function(r) r("BillType") & ":" & Amt(r("RecAmt"))))
        Assert.Empty(clsAcct.Rows(126, iCompany, "AB", False, #2/28/2024#, False, #3/1/2024#, #3/31/2024#))

        Assert.False(clsAcct.Bag(233, iaInvoice(1)).GetBoolean())
        Dim iComm As Integer = CInt(clsAcct.Value("SELECT ActProducerCommID FROM ActProducerComm WHERE ActARSaleID = @ID", "@ID", iaInvoice(1)))
        ' Posting the producer reconciliation for the invoice's commission makes method 233 report
        ' it.
        clsAcct.Bag(93, #3/31/2024#, 7, Grid({iComm, 1}))
        Assert.True(clsAcct.Bag(233, iaInvoice(1)).GetBoolean())
        Assert.False(clsAcct.Bag(185, iDB).GetBoolean())
        ' Posting the direct bill reconciliation makes method 185 report the entry and turns
        ' method 177 False.
        clsAcct.Bag(97, iCompany, #3/31/2024#, Grid({iDB, 1, ""}))
        Assert.True(clsAcct.Bag(185, iDB).GetBoolean())
        Assert.False(clsAcct.Bag(177).GetBoolean())
        ' With True as its third value, method 126 lists the posted direct bill item.
        Assert.Equal({"DB:100"}, clsAcct.Rows(126, iCompany, "DB", True, #3/31/2024#, False, #3/1/2024#, #4/30/2024#).Select(Function(r) r("BillType") & ":" & Amt(r("RecAmt"))))
    End Sub

#End Region

#Region " Part two: the ledger, month end and the fiscal year "

    <Fact>
    Public Sub ChartOfAccountsIsListedWithBalancesAndPostingsAndAnswersAboutItsAccounts()
        Dim clsAcct As New CAcct(mclsServer, 1109)
        Dim iBank As Integer = clsAcct.Account(1010, "Checking", "BK"), iRent As Integer = clsAcct.Account(6000, "Rent", "EX")
        Dim iIdle As Integer = clsAcct.Account(6100, "Idle", "EX")
        ' A single period covers all of 2024 and stays open.
        clsAcct.Bag(73, Grid({"", 2024, 1, "2024-01-01", "2024-12-31", 0}))
        clsAcct.Bag(48, 0, #2/1/2024#, "rent", "R1", Grid({iRent, 800, ""}, {iBank, "", 800}))
        clsAcct.Bag(48, 0, #3/1/2024#, "rent", "R2", Grid({iRent, 700, ""}, {iBank, "", 700}))
        ' The bank account is locked directly, and method 167 makes it the default account for
        ' Checks.
        clsAcct.Execute("UPDATE ActChartOfAcct SET LockedInd = 1 WHERE ActChartOfAcctID = @ID", "@ID", iBank)
        clsAcct.Bag(167, iBank, "Checks")

        ' Method 140 gives balances as of a date: 800 + 700 = 1500 by year end, and as of 29
        ' February with True only the 800, leaving out 6100, which has no postings.
        Assert.Equal({"1010:-1500", "6000:1500", "6100:0"}, clsAcct.Rows(140, False, #12/31/2024#, False).Select(Function(r) r("AcctNo") & ":" & Amt(r("Balance"))))
        Assert.Equal({"1010:-800", "6000:800"}, clsAcct.Rows(140, False, #2/29/2024#, True).Select(Function(r) r("AcctNo") & ":" & Amt(r("Balance"))))
        ' Method 116 lists Rent's March postings with a running balance of 800 + 700 = 1500.
        Assert.Equal({"R2:1500"}, clsAcct.Rows(116, iRent, #3/1/2024#, #3/31/2024#).Select(Function(r) r("Reference") & ":" & Amt(r("Balance"))))
        ' Method 199 sums Rent between 15 February and 31 March, which is only March's 700.
        Assert.Equal("700", Amt(clsAcct.Bag(199, iRent, #2/15/2024#, #3/31/2024#, True).GetString()))
        ' Method 200 gives Rent's account number, and method 202 says whether an account number
        ' exists.
        Assert.Equal({"6000", "True", "False"}, {clsAcct.Bag(200, iRent).GetString(), CStr(clsAcct.Bag(202, "6100").GetBoolean()), CStr(clsAcct.Bag(202, "6200").GetBoolean())})
        ' Method 181 is True for the account with postings, and method 203 for the locked account.
        Assert.Equal({True, False}, {clsAcct.Bag(181, iRent).GetBoolean(), clsAcct.Bag(181, iIdle).GetBoolean()})
        Assert.Equal({True, False}, {clsAcct.Bag(203, iBank).GetBoolean(), clsAcct.Bag(203, iRent).GetBoolean()})
        Assert.Equal({False, True}, {clsAcct.Bag(211, 1010).GetBoolean(), clsAcct.Bag(211, 6000).GetBoolean()})
        ' Method 182 turns True once Rent has a budget.
        Assert.False(clsAcct.Bag(182, iRent).GetBoolean())
        clsAcct.Bag(46, iRent, Grid({clsAcct.Sets(29, "PERIODS", 0)(0)(0)("ActPeriodID"), 9000}))
        Assert.True(clsAcct.Bag(182, iRent).GetBoolean())

        ' Method 236 deletes Idle; method 140 with False then omits it, while with True it still
        ' lists all three accounts.
        clsAcct.Bag(236, iIdle)
        Assert.Equal({"1010", "6000"}, clsAcct.Rows(140, False, #12/31/2024#, False).Select(Function(r) CStr(r("AcctNo"))))
        Assert.Equal(3, clsAcct.Rows(140, True, #12/31/2024#, False).Count)
    End Sub

    <Fact>
    Public Sub JournalEntriesAreListedAndGLBeginningBalancesPosted()
        Dim clsAcct As New CAcct(mclsServer, 1110)
        Dim iBank As Integer = clsAcct.Account(1010, "Checking", "BK"), iEquity As Integer = clsAcct.Account(3000, "Capital", "EQ")
        Dim iRent As Integer = clsAcct.Account(6000, "Rent", "EX")
        ' There are no GL beginning balances yet, so method 113 is False.
        Assert.False(clsAcct.Bag(113).GetBoolean())
        ' 1000 against -900 does not balance and is refused.
        Assert.Contains("Failed to Post the GL Beginning Balances", clsAcct.Fails(166, #1/1/2024#, Grid({iBank, 1000}, {iEquity, -900})))
        clsAcct.Bag(166, #1/1/2024#, Grid({iBank, 1000}, {iEquity, -1000}))
        ' A second post replaces the first rather than adding to it, giving 1200, not 2200.
        clsAcct.Bag(166, #1/1/2024#, Grid({iBank, 1200}, {iEquity, -1200}))
        Assert.True(clsAcct.Bag(113).GetBoolean())
        Assert.Equal({1200D, -1200D}, {clsAcct.Balance(iBank), clsAcct.Balance(iEquity)})
        Assert.Equal({"1010:1200", "3000:-1200"}, clsAcct.Sets(29, "BEGBAL", 0)(0).Where(Function(r) Not IsDBNull(r("Amount"))).Select(Function(r) r("AcctNo") & ":" & Amt(r("Amount"))))
        clsAcct.Bag(48, 0, #2/1/2024#, "rent", "R1", Grid({iRent, 800, ""}, {iBank, "", 800}))

        Assert.Equal({"R1:800"}, clsAcct.Rows(141, #1/1/2024#, #12/31/2024#).Select(Function(r) r("Reference") & ":" & Amt(r("Amount"))))
        ' Method 142 filtered by BB lists the two beginning balance lines; unfiltered, it also
        ' includes the journal entry's two lines.
        Assert.Equal({"BB:1200", "BB:-1200"}, clsAcct.Rows(142, "BB", #1/1/2024#, #12/31/2024#).Select(Function(r) r("TrnTypeRef") & ":" & Amt(r("Amount"))))
        Assert.Equal(4, clsAcct.Rows(142, "", #1/1/2024#, #12/31/2024#).Count)
        ' Method 201 is True for 2024, which has postings, and False for 2023.
        Assert.Equal({True, False}, {clsAcct.Bag(201, #1/1/2024#, #12/31/2024#).GetBoolean(), clsAcct.Bag(201, #1/1/2023#, #12/31/2023#).GetBoolean()})
    End Sub

    <Fact>
    Public Sub MonthIsClosedAndADateInItIsThenReportedClosed()
        Dim clsAcct As New CAcct(mclsServer, 1111)
        clsAcct.Bag(73, Grid({"", 2024, 1, "2024-01-01", "2024-01-31", 0}, {"", 2024, 2, "2024-02-01", "2024-02-29", 0}))
        ' Method 117 gives the period that contains a date, or 0 when no period does.
        Dim iJanuary As Integer = clsAcct.Bag(117, #1/15/2024#).GetLong()
        Assert.Equal(0, clsAcct.Bag(117, #3/15/2024#).GetLong())
        ' Method 115 gives the current period, January, and the fiscal year end, 29 February.
        Dim clsCurrent As Dictionary(Of String, Object) = clsAcct.Rows(115).Single()
        Assert.Equal({iJanuary, 1}, {CInt(clsCurrent("ActPeriodID")), CInt(clsCurrent("PeriodNo"))})
        Assert.Equal(#2/29/2024#, CDate(clsCurrent("FiscalEndDt")))
        Assert.False(clsAcct.Bag(180, #1/15/2024#).GetBoolean())

        ' Closing January makes its dates closed, moves the current period to 2, and makes a
        ' second close of January fail.
        clsAcct.Bag(163, iJanuary)
        Assert.Equal({True, False}, {clsAcct.Bag(180, #1/15/2024#).GetBoolean(), clsAcct.Bag(180, #2/15/2024#).GetBoolean()})
        Assert.Equal(2, CInt(clsAcct.Rows(115).Single()("PeriodNo")))
        Assert.Contains("Failed to Close the Month", clsAcct.Fails(163, iJanuary))
        Assert.False(clsAcct.Bag(198).GetBoolean())
        ' Method 198 turns True once February, the last period, is closed as well.
        clsAcct.Bag(163, clsAcct.Bag(117, #2/15/2024#).GetLong())
        Assert.True(clsAcct.Bag(198).GetBoolean())
    End Sub

    <Fact>
    Public Sub MonthEndEntriesArePostedOnceForAMonthEnd()
        Dim clsAcct As New CAcct(mclsServer, 1112)
        Dim iBank As Integer = clsAcct.Account(1010, "Checking", "BK"), iRent As Integer = clsAcct.Account(6000, "Rent", "EX")
        clsAcct.Bag(77, 0, "Rent 1112", #12/31/2024#, Grid({iRent, 1000, "", "", "", "Rent"}, {iBank, -1000, "", "", "", "Paid"}))
        ' A second entry, ending 31 January 2024, is not due for March.
        clsAcct.Bag(77, 0, "Old 1112", #1/31/2024#, Grid({iRent, 5, "", "", "", "Old"}, {iBank, -5, "", "", "", "Old"}))
        Dim iRentEntry As Integer = CInt(clsAcct.Value("SELECT ActAEListID FROM ActAEList WHERE Description = 'Rent 1112'"))
        ' The Client list report is marked for month end so that method 155 lists it.
        clsAcct.Execute("UPDATE RptReportList SET MonthEndInd = 1 WHERE ReportName = 'Client list'")
        clsAcct.Bag(73, Grid({"", 2024, 3, "2024-03-01", "2024-03-31", 0}))

        ' Method 137 lists the entries due at 31 March: only Rent at 1000, not yet posted.
        Assert.Equal({"Rent 1112:1000:False"}, clsAcct.Rows(137, #3/31/2024#).Select(Function(r) r("Description") & ":" & Amt(r("Amount")) & ":" & CBool(r("PostedInd"))))
        Assert.Equal({"Rent:1000", "Paid:-1000"}, clsAcct.Rows(138, CStr(iRentEntry)).Select(Function(r) r("Description") & ":" & Amt(r("Amount"))))
        ' Method 119 posts Rent for the month end; posting it again for the same date is refused.
        clsAcct.Bag(119, #3/31/2024#, Grid({iRentEntry}))
        Assert.Equal({1000D, -1000D}, {clsAcct.Balance(iRent), clsAcct.Balance(iBank)})
        Assert.True(CBool(clsAcct.Rows(137, #3/31/2024#).Single()("PostedInd")))
        Assert.Contains("Failed to Post Month End Journal Entries", clsAcct.Fails(119, #3/31/2024#, Grid({iRentEntry})))
        ' The posting reaches the bank register as a JE of -1000.
        Assert.Equal("-1000", Amt(clsAcct.Rows(125, iBank, "JE", #3/1/2024#, #3/31/2024#).Single()("Amount")))

        Dim clsReport = clsAcct.Rows(155).Single(Function(r) CStr(r("ReportName")) = "Client list")
        Assert.False(CBool(clsReport("PrintedInd")))
        ' Method 164 marks the month-end reports as printed.
        clsAcct.Bag(164)
        Assert.True(CBool(clsAcct.Rows(155).Single(Function(r) CStr(r("ReportName")) = "Client list")("PrintedInd")))
    End Sub

    <Fact>
    Public Sub FiscalYearIsAdvancedClosedIntoRetainedEarningsAndItsPeriodsClosed()
        Dim clsAcct As New CAcct(mclsServer, 1113)
        Dim iBank As Integer = clsAcct.Account(1010, "Checking", "BK"), iSales As Integer = clsAcct.Account(4000, "Commission", "IN")
        Dim iRent As Integer = clsAcct.Account(6000, "Rent", "EX"), iRE As Integer = clsAcct.Account(3900, "Retained earnings", "EQ")
        clsAcct.Account(1900, "Old deposit", "AS")
        clsAcct.Bag(74, Grid({9, iRE}))
        ' Two half-year periods in 2024.
        clsAcct.Bag(73, Grid({"", 2024, 1, "2024-01-01", "2024-06-30", 0}, {"", 2024, 2, "2024-07-01", "2024-12-31", 0}))
        clsAcct.Bag(48, 0, #2/1/2024#, "sales", "S1", Grid({iBank, 900, ""}, {iSales, "", 900}))
        clsAcct.Bag(48, 0, #8/1/2024#, "rent", "R1", Grid({iRent, 300, ""}, {iBank, "", 300}))

        ' Method 159 gives the next year's periods, each shifted forward by one year.
        Assert.Equal({"2025-01-01:2025-06-30", "2025-07-01:2025-12-31"}, clsAcct.Rows(159).Select(Function(r) _
            CDate(r("NextStartDt")).ToString("yyyy-MM-dd") & ":" & CDate(r("NextEndDt")).ToString("yyyy-MM-dd")))
        ' After method 160, the unused 1900 account no longer appears in the account list.
        clsAcct.Bag(160)
        Assert.Equal({"1010", "3900", "4000", "6000"}, clsAcct.Rows(140, False, #12/31/2024#, False).Select(Function(r) CStr(r("AcctNo"))))
        ' Retained earnings cannot be posted before method 161 adds the new year's periods, making
        ' 2 + 2 = 4.
        Assert.Contains("Failed to Post the Retained Earnings", clsAcct.Fails(162))
        clsAcct.Bag(161)
        Assert.Equal(4, clsAcct.Sets(29, "PERIODS", 0)(0).Count)
        Assert.False(clsAcct.Bag(178).GetBoolean())

        clsAcct.Bag(162)
        ' Method 162 closes the 900 income and the 300 rent into retained earnings, a credit of
        ' 900 - 300 = 600, while the bank keeps 900 - 300 = 600.
        Assert.Equal({600D, 0D, 0D, -600D}, {clsAcct.Balance(iBank), clsAcct.Balance(iSales), clsAcct.Balance(iRent), clsAcct.Balance(iRE)})
        ' Method 199 for sales over 2024 gives -900 with False and 0 with True, and a second
        ' retained earnings post is refused.
        Assert.Equal({"-900", "0"}, {Amt(clsAcct.Bag(199, iSales, #1/1/2024#, #12/31/2024#, False).GetString()), Amt(clsAcct.Bag(199, iSales, #1/1/2024#, #12/31/2024#, True).GetString())})
        Assert.Contains("Failed to Post the Retained Earnings", clsAcct.Fails(162))
        ' Method 165 closes the year's periods: method 178 turns True, 31 December 2024 is closed
        ' and 1 January 2025 stays open.
        clsAcct.Bag(165)
        Assert.Equal({True, True, False}, {clsAcct.Bag(178).GetBoolean(), clsAcct.Bag(180, #12/31/2024#).GetBoolean(), clsAcct.Bag(180, #1/1/2025#).GetBoolean()})
    End Sub

#End Region

#Region " Part two: look-ups, vendor allocations, direct bill downloads, screens "

    <Fact>
    Public Sub LookUpsAnswerFromTheRowsTheyName()
        Dim clsAcct As New CAcct(mclsServer, 1114)
        Dim clsLedger As Dictionary(Of String, Integer) = clsAcct.Ledger()
        Dim iClient As Integer = clsAcct.Profile(1, "Client 1114"), iCompany As Integer = clsAcct.Profile(13, "Mutual 1114")
        ' Two addresses, of types 1 and 2, for the address look-ups.
        clsAcct.Execute("INSERT INTO Address (ProfileID, AddressTypeID, Addr1) VALUES (@ID, 1, 'Home'); INSERT INTO Address (ProfileID, AddressTypeID, Addr1) " & _
            "VALUES (@ID, 2, 'Office')", "@ID", iClient)
        clsAcct.Execute("INSERT INTO ActRefCode (CatCode, RefKey, RefDescription) VALUES ('TrnType1114', 'JE', 'Journal entry')")
        clsAcct.Execute("INSERT INTO ActCheckTemplate (EntityID, Bank_ActChartOfAcctID, RPXName) VALUES (@EntityID, @Bank, 'chk1114.rpx')", "@Bank", clsLedger("Bank"))
        clsAcct.Bag(83, Grid({"", "NEW", "New business", "AB", 1}))
        Dim iTrnType As Integer = CInt(clsAcct.Value("SELECT ActTransactionListID FROM ActTransactionList WHERE EntityID = @EntityID"))
        ' A sub-type and an ACORD link for the new transaction type, plus a withholding template
        ' on Misc.
        clsAcct.Bag(84, Grid({"", iTrnType, "Renewal sub", 1}))
        clsAcct.Bag(38, iTrnType, Grid({"NBS", "New business"}))
        clsAcct.Bag(66, 7, 0, "Weekly", Grid({clsLedger("Misc"), "Bonus", "", "", 1}))
        ' The invoice is numbered A-14 and uses installment group 4; a BB item of 75 is inserted
        ' directly.
        Dim iaInvoice As Integer() = clsAcct.Invoice(iClient, "A-14", #3/1/2024#, 100D, Grid({"", "", "", "Fee", 100, 0, 0}), 4)
        clsAcct.Execute("INSERT INTO ActAROpen (EntityID, ClientID, TypeRef, TrnDt, Amount, EnteredDt) VALUES (@EntityID, @Client, 'BB', '2023-12-31', 75, GETDATE())", "@Client", iClient)

        ' Method 184 gives the account ID stored under a default, as text: default 2 is Payable,
        ' while 30 has no row and gives an empty string.
        Assert.Equal({CStr(clsLedger("Payable")), ""}, {clsAcct.Bag(184, 2, #3/1/2024#).GetString(), clsAcct.Bag(184, 30, #3/1/2024#).GetString()})
        Assert.Equal("Journal entry", clsAcct.Bag(194, "TrnType1114", "JE").GetString())
        ' Method 205 gives the profile's name; method 206 gives the address of one type, or every
        ' address with type 0.
        Assert.Equal({"Client 1114", "Office"}, {clsAcct.Bag(205, iClient).GetString(), CStr(clsAcct.Rows(206, iClient, 2S).Single()("Addr1"))})
        Assert.Equal(2, clsAcct.Rows(206, iClient, 0S).Count)
        ' Method 204 gives the company's account for a bill type: 2100 for AB, "1300 - DirectBill"
        ' for DB when the last value is 0, and 4000 for LH, since this company has no life and
        ' health account.
        Assert.Equal({"2100", "1300 - DirectBill", "4000"}, {clsAcct.Bag(204, iCompany, "AB", 2S).GetString(), clsAcct.Bag(204, iCompany, "DB", 0S).GetString(), _
            clsAcct.Bag(204, iCompany, "LH", 2S).GetString()})
        Assert.Equal("Misc", clsAcct.Bag(208, CInt(clsAcct.Value("SELECT ActAEListID FROM ActAEList WHERE EntityID = @EntityID AND AETypeRef = 'WH'"))).GetString())
        Assert.Equal("chk1114.rpx", clsAcct.Bag(230, CInt(clsAcct.Value("SELECT ActCheckTemplateID FROM ActCheckTemplate WHERE RPXName = 'chk1114.rpx'"))).GetString())
        Assert.Empty(clsAcct.Rows(156))
        clsAcct.Bag(75, Grid({21, 18}))
        ' Once default 21 is 18, method 118 reports an annual rate of 18 together with the finance
        ' charge account.
        Assert.Equal({"18", "FinanceCharges"}, {Amt(clsAcct.Rows(118).Single()("AnnualRate")), CStr(clsAcct.Rows(118).Single()("AcctName"))})
        Assert.Equal("Misc", clsAcct.Rows(157).Single()("AcctName"))
        clsAcct.Check(clsLedger("Bank"), "", "M", 0, #3/2/2024#, 1D, "", "")
        ' Method 144 gives the bank's next check number: 102, after one check took 101.
        Assert.Equal(102, clsAcct.Bag(144, clsLedger("Bank")).GetLong())
        ' Method 170 gives 5, one more than the installment group 4 used above.
        Assert.Equal(5, clsAcct.Bag(170).GetLong())
        ' Method 183 gives 75, the amount of the beginning balance item.
        Assert.Equal("75", Amt(clsAcct.Bag(183).GetString()))
        Assert.Equal({True, False}, {clsAcct.Bag(186, "A-14").GetBoolean(), clsAcct.Bag(186, "A-15").GetBoolean()})
        ' Method 207 turns True once a receipt is applied to the invoice.
        Assert.False(clsAcct.Bag(207, iaInvoice(1)).GetBoolean())
        clsAcct.Bag(105, ReceiptValues(iClient, "r", 10D, 0D, Grid({iaInvoice(0), 10})))
        Assert.True(clsAcct.Bag(207, iaInvoice(1)).GetBoolean())
        Assert.Equal({"NEW", "NEW"}, {CStr(clsAcct.Rows(189, iTrnType).Single()("TrnType")), CStr(clsAcct.Rows(210, "NBS").Single()("TrnType"))})
        Assert.Equal("Renewal sub", clsAcct.Rows(209, iTrnType).Single()("SubType"))
        ' Method 196 gives 0 until method 167 sets the bank as the Receipts default.
        Assert.Equal(0, clsAcct.Bag(196, "Receipts").GetLong())
        clsAcct.Bag(167, clsLedger("Bank"), "Receipts")
        Assert.Equal(clsLedger("Bank"), clsAcct.Bag(196, "Receipts").GetLong())
    End Sub

    <Fact>
    Public Sub DefaultCommissionsTakeTheMostSpecificMatchingRow()
        Dim clsAcct As New CAcct(mclsServer, 1115)
        Dim iCompany As Integer = clsAcct.Profile(13, "Mutual 1115")
        ' Three company rows: 10% for any bill type, 12% for DB, and 15% for DB with 3 in the
        ' third cell.
        clsAcct.Bag(72, iCompany, Grid({"", "", "", "", "", 10}, {"", "", "", "DB", "", 12}, {"", "", 3, "DB", "", 15}))
        clsAcct.Bag(68, 7, Grid({"", "", "", "", 40}, {iCompany, "", "", "R", 30}))

        ' On 1000, the row matching both 3 and DB gives 150, DB alone (with 4) gives 120, and AB,
        ' which matches only the open row, gives 100.
        Assert.Equal({"150", "120", "100"}, {Amt(clsAcct.Bag(213, iCompany, "0", "", "3", "DB", "", 1000D).GetString()), _
            Amt(clsAcct.Bag(213, iCompany, "", "", "4", "DB", "", 1000D).GetString()), Amt(clsAcct.Bag(213, iCompany, "", "", "", "AB", "", 1000D).GetString())})
        ' Employee 7 has 30% for the company's term R and 40% for any other term; both rates apply
        ' to the 100 passed last, not to the 500.
        Assert.Equal({"30", "40"}, {Amt(clsAcct.Bag(212, 7, iCompany, "", "R", "", 500D, 100D).GetString()), Amt(clsAcct.Bag(212, 7, iCompany, "", "N", "", 500D, 100D).GetString())})
    End Sub

    <Fact>
    Public Sub VendorAllocationsArePostedReadUsedForABillAndDeleted()
        Dim clsAcct As New CAcct(mclsServer, 1116)
        Dim iVendor As Integer = clsAcct.Profile(4, "Vendor 1116")
        Dim iSupplies As Integer = clsAcct.Account(6200, "Supplies", "EX"), iPostage As Integer = clsAcct.Account(6210, "Postage", "EX")

        ' Method 228 adds two allocations, Office split 75/25 and Postage only at 100, with
        ' account numbers AC-16 and AC-17.
        clsAcct.Bag(228, iVendor, 0, "AC-16", 0, "Office", Grid({iSupplies, 75, "", "", "", "Paper"}, {iPostage, 25, "", "", "", "Stamps"}))
        clsAcct.Bag(228, iVendor, 0, "AC-17", 0, "Postage only", Grid({iPostage, 100, "", "", "", "Stamps"}))
        Dim clsAllocations As List(Of Dictionary(Of String, Object)) = clsAcct.Rows(229, iVendor)
        Assert.Equal({"Office:75", "Office:25", "Postage only:100"}, clsAllocations.Select(Function(r) r("Allocation") & ":" & Amt(r("Pct"))))
        ' Method 195 gives the latest account number, AC-17.
        Assert.Equal("AC-17", clsAcct.Bag(195, iVendor).GetString())
        ' Method 158 splits 40 by an allocation: with 0, the Office split gives 30 and 10; with
        ' Postage only's ID, all 40 goes to Postage.
        Assert.Equal({"Supplies:30", "Postage:10"}, clsAcct.Rows(158, iVendor, 0, 40D).Select(Function(r) r("AcctName") & ":" & Amt(r("Amount"))))
        Dim iPostageOnly As Integer = CInt(clsAllocations(2)("ActAEListID"))
        Assert.Equal({"Postage:40"}, clsAcct.Rows(158, iVendor, iPostageOnly, 40D).Select(Function(r) r("AcctName") & ":" & Amt(r("Amount"))))

        ' Method 227 deletes one allocation's lines, leaving Office's two.
        clsAcct.Bag(227, iPostageOnly)
        Assert.Equal(2, clsAcct.Rows(229, iVendor).Count)
    End Sub

    <Fact>
    Public Sub DirectBillDownloadLinesAreAssignedListedAndProcessed()
        Dim clsAcct As New CAcct(mclsServer, 1117)
        clsAcct.Ledger()
        Dim iClient As Integer = clsAcct.Profile(1, "Client 1117"), iCompany As Integer = clsAcct.Profile(13, "Mutual 1117")
        clsAcct.Execute("INSERT INTO CompanyNAIC (ProfileID, NAICCode, EntityID) VALUES (@ID, '1117', @EntityID)", "@ID", iCompany)
        Dim iVersion As Integer = PolicyVersion(clsAcct, iClient, "D-1117", "Active")
        ' The D-1117 line has no company; the X-1117 line has one.
        clsAcct.Execute("INSERT INTO PolDBillLineItem (EntityID, CompanyID, PolicyNo, PremiumAmt, CommAmt) VALUES (@EntityID, NULL, 'D-1117', 1000, 100); " & _
            "INSERT INTO PolDBillLineItem (EntityID, CompanyID, PolicyNo, PremiumAmt, CommAmt) VALUES (@EntityID, @Company, 'X-1117', 500, 50)", "@Company", iCompany)
        Dim iLine As Integer = CInt(clsAcct.Value("SELECT PolDBillLineItemID FROM PolDBillLineItem WHERE PolicyNo = 'D-1117'"))

        ' Method 173 finds companies by NAIC code.
        Assert.Contains("Mutual 1117", clsAcct.Rows(173, 1117).Select(Function(r) CStr(r("CompanyName"))))
        ' Method 172 assigns the D-1117 line to the company, so method 120 counts 2 lines and 100
        ' + 50 = 150 in commission.
        clsAcct.Bag(172, iLine, iCompany)
        Assert.Equal({"Mutual 1117:2:150"}, clsAcct.Rows(120).Select(Function(r) r("CompanyName") & ":" & r("LineCount") & ":" & Amt(r("CommAmt"))))
        ' Method 139 with True lists the assigned line with the client and version of policy
        ' D-1117; with False it lists the unmatched X-1117.
        Dim clsAssigned As Dictionary(Of String, Object) = clsAcct.Rows(139, iCompany, True).Single()
        Assert.Equal({"Client 1117", CStr(iVersion)}, {CStr(clsAssigned("ClientName")), CStr(clsAssigned("PolTrackingID"))})
        Assert.Equal({"X-1117"}, clsAcct.Rows(139, iCompany, False).Select(Function(r) CStr(r("PolicyNo"))))

        ' Method 231 unassigns the line; once the line is reassigned and used by a direct bill
        ' entry, unassigning is refused.
        clsAcct.Bag(231, iLine)
        Assert.Equal(2, clsAcct.Rows(139, iCompany, False).Count)
        clsAcct.Bag(172, iLine, iCompany)
        clsAcct.Bag(63, #3/4/2024#, 0, iClient, iCompany, 0, 0, 1000D, iVersion, "", 0, 100D, 0, 0D, 0, 0D, 0, 0D, 0, 0D, 0, 0D, 0, "", iLine, 0, 0, 0, "N")
        Assert.Contains("Failed to Unassign the DBill Line Item", clsAcct.Fails(231, iLine))
        ' Method 171 processes the line, leaving X-1117's 1 line and 50.
        clsAcct.Bag(171, iLine)
        Assert.Equal({"Mutual 1117:1:50"}, clsAcct.Rows(120).Select(Function(r) r("CompanyName") & ":" & r("LineCount") & ":" & Amt(r("CommAmt"))))
    End Sub

    <Fact>
    Public Sub CommissionDefaultsAndCheckTemplatesAreCopied()
        Dim clsAcct As New CAcct(mclsServer, 1118)
        Dim iaCompany As Integer() = {clsAcct.Profile(13, "Mutual 1118a"), clsAcct.Profile(13, "Mutual 1118b"), clsAcct.Profile(13, "Mutual 1118c")}
        Dim iTax As Integer = clsAcct.Account(2300, "Tax withheld", "LI")
        clsAcct.Execute("INSERT INTO Employee (UserName) VALUES ('e1118a'); INSERT INTO Employee (UserName) VALUES ('e1118b')")
        Dim iaEmployee As Integer() = {"e1118a", "e1118b"}.Select(Function(s) CInt(clsAcct.Value("SELECT EmployeeID FROM Employee WHERE UserName = @U", "@U", s))).ToArray()
        clsAcct.Bag(72, iaCompany(0), Grid({"", "", "", "AB", "", 12}))
        clsAcct.Bag(72, iaCompany(2), Grid({"", "", "", "DB", "", 5}))
        clsAcct.Bag(68, 7, Grid({iaCompany(0), "", "", "N", 40}))
        clsAcct.Bag(66, 7, 0, "Weekly", Grid({iTax, "Federal tax", "", 10, 0}))

        ' Method 129 copies the first company's defaults to the IDs in the comma list, and the
        ' third company's DB 5% is replaced by AB 12%.
        clsAcct.Bag(129, iaCompany(0), iaCompany(1) & "," & iaCompany(2))
        Assert.Equal({"AB:12", "AB:12"}, iaCompany.Skip(1).Select(Function(i) clsAcct.Sets(18, i)(1).Single()).Select(Function(r) r("BillType") & ":" & Amt(r("CommPct"))))
        ' Method 127 copies employee 7's commission defaults to a list separated by a comma and a
        ' space.
        clsAcct.Bag(127, 7, String.Join(", ", iaEmployee))
        Assert.Equal({"N:40", "N:40"}, iaEmployee.Select(Function(i) clsAcct.Sets(16, i)(1).Single()).Select(Function(r) r("TermType") & ":" & Amt(r("CommPct"))))
        ' Method 128 copies the Weekly template to the employee whose ID is passed as text.
        clsAcct.Bag(128, CInt(clsAcct.Value("SELECT ActAEListID FROM ActAEList WHERE EntityID = @EntityID AND EmployeeID = 7")), CStr(iaEmployee(1)))
        Assert.Equal({"Weekly"}, clsAcct.Rows(145, iaEmployee(1)).Select(Function(r) CStr(r("Description"))))
        Assert.Equal({"Weekly:10"}, clsAcct.Sets(16, iaEmployee(1))(2).Select(Function(r) r("Template") & ":" & Amt(r("Pct"))))
    End Sub

    <Fact>
    Public Sub VendorBankAndOutstandingItemScreensShowTheirRows()
        Dim clsAcct As New CAcct(mclsServer, 1119)
        Dim clsLedger As Dictionary(Of String, Integer) = clsAcct.Ledger()
        Dim iVendor As Integer = clsAcct.Profile(4, "Vendor 1119"), iClient As Integer = clsAcct.Profile(1, "Client 1119")
        Dim iBill As Integer = clsAcct.Bag(33, #3/1/2024#, #3/10/2024#, iVendor, "B-19", "Bill", "", 0, 60D, "").GetLong()
        clsAcct.Bag(33, #3/1/2024#, #4/10/2024#, iVendor, "B-20", "Bill", "", 0, 80D, "")
        ' B-19 is paid by a 60 check, and B-20 stays open.
        clsAcct.Check(clsLedger("Bank"), "", "V", iVendor, #3/2/2024#, 60D, Grid({iBill, 60}), "")
        Dim iaInvoice As Integer() = clsAcct.Invoice(iClient, "I-19", #3/1/2024#, 100D, Grid({"", "", "", "Fee", 100, 0, 0}))
        clsAcct.Invoice(iClient, "I-20", #3/1/2024#, 50D, Grid({"", "", "", "Fee", 50, 0, 0}))
        clsAcct.Bag(51, iaInvoice(1))
        ' A direct advance of 400 with no policy version and no check.
        clsAcct.Bag(57, iClient, 0, #3/3/2024#, 400D, 0D, "", True, "", 0, 0, 0, False, "", "", 0, "")

        ' Method 121 lists the vendor's bills and checks with code, amount and balance; a check
        ' has a NULL balance, shown as blank.
        Assert.Equal({"BL:60:0", "BL:80:80", "CK:60:"}, clsAcct.Rows(121, iVendor, "", #3/1/2024#, #3/31/2024#).Select(Function(r) _
            r("Code") & ":" & Amt(r("Amount")) & ":" & If(IsDBNull(r("Balance")), "", Amt(r("Balance")))))
        Assert.Equal({"CK"}, clsAcct.Rows(121, iVendor, "CK", #3/1/2024#, #3/31/2024#).Select(Function(r) CStr(r("Code"))))
        Assert.Equal({"CK:-60"}, clsAcct.Rows(125, clsLedger("Bank"), "CK", #3/1/2024#, #3/31/2024#).Select(Function(r) r("TrnTypeRef") & ":" & Amt(r("Amount"))))
        ' Method 133 with True, True lists the unprinted I-20, and method 134 lists the bills open
        ' at 15 March, which is B-20.
        Assert.Equal({"I-20"}, clsAcct.Rows(133, True, True).Select(Function(r) CStr(r("InvNo"))))
        Assert.Equal({"B-20:80"}, clsAcct.Rows(134, True, #3/15/2024#).Select(Function(r) r("InvNo") & ":" & Amt(r("Balance"))))
        Assert.Empty(clsAcct.Rows(134, False, #3/15/2024#))
        ' Method 135 lists the advance's 400 premium.
        Assert.Equal({"400"}, clsAcct.Rows(135).Select(Function(r) Amt(r("PremiumAmt"))))
    End Sub

    <Fact>
    Public Sub PolicyListsAndDocumentsAreLoadedAndInstallmentsRedated()
        Dim clsAcct As New CAcct(mclsServer, 1120)
        Dim clsLedger As Dictionary(Of String, Integer) = clsAcct.Ledger()
        Dim iClient As Integer = clsAcct.Profile(1, "Client 1120"), iVendor As Integer = clsAcct.Profile(4, "Vendor 1120")
        Dim iInvoiced As Integer = PolicyVersion(clsAcct, iClient, "P-1120", "Active"), iOpen As Integer = PolicyVersion(clsAcct, iClient, "Q-1120", "Active")
        ' Only the P-1120 version is invoiced, in installment group 3.
        Dim iaInvoice As Integer() = clsAcct.Invoice(iClient, "", #3/1/2024#, 250D, Grid({iInvoiced, "", "", "1 of 2", 250, 0, 0}), 3)

        ' Method 146 lists the versions that have no invoice, which is only Q-1120.
        Assert.Equal({iOpen}, clsAcct.Rows(146, iClient).Select(Function(r) CInt(r("PolTrackingID"))))
        Assert.Equal({"P-1120", "Q-1120"}, clsAcct.Rows(150, iClient, 0).Select(Function(r) CStr(r("PolicyNo"))))
        Assert.Equal({"P-1120", "P-1120"}, {CStr(clsAcct.Rows(151, iInvoiced).Single()("PolicyNo")), CStr(clsAcct.Rows(188, iInvoiced).Single()("PolicyNo"))})
        ' Method 130 redates installment invoices from {sale, new due date} rows.
        clsAcct.Bag(130, iInvoiced, Grid({iaInvoice(1), "2024-05-01"}))
        Assert.Equal(#5/1/2024#, CDate(clsAcct.Rows(190, iaInvoice(0)).Single()("DueDt")))

        clsAcct.Bag(54, iClient, Grid({"OLD-20", "2023-12-01", "", 90, "Opening"}))
        Assert.Equal("90", Amt(clsAcct.Rows(154, CInt(clsAcct.Value("SELECT ActAROpenID FROM ActAROpen WHERE InvNo = 'OLD-20'"))).Single()("Balance")))
        Dim iBill As Integer = clsAcct.Bag(33, #3/1/2024#, #3/10/2024#, iVendor, "B-1120", "Bill", "", 0, 60D, "").GetLong()
        ' Method 169 gives 0 before the bill repeats, and the repeating bill's ID afterwards.
        Assert.Equal(0, clsAcct.Bag(169, iBill).GetLong())
        clsAcct.Bag(36, #3/1/2024#, iBill, 60D, 0, True, #12/31/2024#, False, 0, 0, "")
        Dim iRepeating As Integer = clsAcct.Bag(169, iBill).GetLong()
        Assert.Equal("Vendor 1120", clsAcct.Rows(147, iRepeating).Single()("VendorName"))
        clsAcct.Bag(31, iVendor, clsLedger("Misc"), clsLedger("Payable"), "Truck", 5000D, 500D, "N-1", 0, #4/1/2024#, "", False, #1/1/2024#, 0, 0, "")
        Dim iNote As Integer = CInt(clsAcct.Value("SELECT MAX(ActNotePayableID) FROM ActNotePayable WHERE EntityID = @EntityID"))
        Assert.Equal("Vendor 1120", clsAcct.Rows(149, iNote).Single()("VendorName"))
    End Sub

    <Theory>
    <InlineData(214, "CBankScreenInformationTask", "LsDD")>
    <InlineData(215, "CVendorScreenInformationTask", "LsDD")>
    <InlineData(216, "CCompanyScreenInformationTask", "LsDD")>
    <InlineData(217, "CEmployeeChecksTask", "LDD")>
    <InlineData(218, "CMiscellaneousChecksTask", "DD")>
    <InlineData(219, "CMiscellaneousReceiptsTask", "DD")>
    <InlineData(220, "CGeneralJournalEntriesTask", "DD")>
    <InlineData(221, "CJournalEntriesTask", "sDD")>
    <InlineData(222, "CIssuedCheckListTask", "LBDD")>
    <InlineData(223, "CReceiptListTask", "LBDD")>
    <InlineData(224, "CProducerReconciliationDataTask", "LBBLLDD")>
    <InlineData(225, "CCompanyReconciliationDataTask", "LsBDBDD")>
    <InlineData(226, "CChartOfAccountTransactionsTask", "LDD")>
    Public Sub ScreenAndListRequestIsQueuedForTheProcessManager(ByVal iMethodType As Integer, ByVal sTask As String, ByVal sLayout As String)
        ' Each case has its own entity, 1121 plus the offset from 214, so case 226 works in 1133.
        Dim clsAcct As New CAcct(mclsServer, CShort(1121 + iMethodType - 214))
        ' Each layout letter becomes one value: L gives the Integer 5, s gives "AL", B gives True,
        ' and any other letter gives the date 1 March 2024; so "LsDD" gives {5, "AL", #3/1/2024#,
        ' #3/1/2024#}.
        Dim oaValues As Object() = sLayout.Select(Function(c) If(c = "L"c, CObj(5), If(c = "s"c, CObj("AL"), If(c = "B"c, CObj(True), CObj(#3/1/2024#))))).ToArray()

        ' The method returns the ID of the process manager request it queues.
        Dim iRequestID As Integer = clsAcct.Bag(iMethodType, oaValues).GetLong()

        ' The queued row lives in the PHXSYS database and must name the task class and the
        ' session's employee, 7.
        Dim clsRequest As Dictionary(Of String, Object) = mclsServer.Row("PHXSYS", "SELECT FunctionName, EmployeeID FROM PMRequest WHERE PMRequestID = @ID", "@ID", iRequestID)
        Assert.Equal({"SELRENORTasks." & sTask, "7"}, {CStr(clsRequest("FunctionName")), CStr(clsRequest("EmployeeID"))})
    End Sub

#End Region

End Class
