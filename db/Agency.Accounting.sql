-- ===== Accounting: 008 PhxCompS CAccounting (object 11) =====
-- Serves the accounting handler, one partial class over PhxCompS/CAccounting.vb and its pieces.
-- Part one: CAccounting.vb, CAccounting.ScreenInformation.vb, .PrintingAndVendorPayables.vb,
-- .VendorBillsAndChartOfAccounts.vb, .Postings.vb, .InvoicesAndDirectAdvances.vb, .DirectBillsAndSetup.vb,
-- .SetupListsAndBankReconciliation.vb, .Reconciliations.vb and CAccounting.RecordInformation.vb. Part two
-- (CAccounting.HandleCall.vb, .ChecksAndReceipts.vb, .ReceiptsAndClientLedger.vb, .MonthEndAndScreens.vb,
-- .ListsAndDetails.vb, .EntryData.vb, .FiscalCloseAndClientJournal.vb, .StatusQueries.vb, .Lookups.vb,
-- .DefaultsAndProcessManager.vb, .ProcessManagerAndAllocations.vb, .MethodTypes.vb) adds its procedures to this
-- script and reuses these tables.
--
-- Conventions of the accounting area
-- * Every table carries the EntityID (the agency location) that the handler reads first from each request;
--   every procedure works within @EntityID.
-- * Parties are profiles: ClientID, VendorID, CompanyID (the insurance company), BankID are Profile.ProfileID;
--   ProducerID, SalesPersonID, EmployeeID are Employee.EmployeeID. TrnPartyType names the kind of party:
--   'C' client, 'V' vendor, 'E' employee, 'I' insurance company, 'M' miscellaneous (no party).
-- * Amounts are money. In the general ledger a debit is a positive Amount and a credit a negative one.
-- * ActBranchID, ActDivisionID, ActDepartmentID are Branch, Division and Department IDs (0 or NULL: none).
-- * Grid data (@GridData, @GridData1, @GridData2, @RecData, @OverdueBalanceData, @LatePaymentsData) is the
--   text of a grid of the client screen, as its clipboard text: one line per row (a row ends with CHAR(13);
--   an LF is ignored), the cells of a row separated by CHAR(9). sACT_GridRows splits it into RowNo and the
--   cells C1 … C10 (NULL when empty); each procedure names the columns it reads. Dates are written
--   yyyy-mm-dd, flags 1 or 0.
-- * Codes: ActChartOfAcct.AssetTypeRef 'AS' asset, 'BK' bank account (an asset the bank screens use),
--   'LI' liability, 'EQ' equity, 'IN' income, 'EX' expense; BalTypeRef 'DR' or 'CR' (its normal balance).
--   ActGLTransaction.TrnTypeRef: 'JE' journal entry, 'IN' invoice, 'DB' direct bill entry, 'DA' direct
--   advance, 'RC' receipt, 'DP' deposit, 'CK' check, 'BL' vendor bill, 'NP' note payable, 'MD'
--   miscellaneous deposit, 'MW' miscellaneous withdrawal, 'BT' bank transfer, 'FC' finance charges,
--   'BB' beginning balances, 'RV' reversal of another transaction (OrigGLTransactionID), 'ME' a month
--   end's automated entry (Reference: its ActAEListID), 'YE' the year-end closing into retained earnings.
--   ActARSale.InvTypeRef: 'IN' invoice, 'DB' direct bill entry, 'DA' direct advance.
--   ActAROpen.TypeRef: 'IN' an invoice's receivable, 'BB' client beginning balance, 'FC' finance charge.
--   ActAEList.AETypeRef: 'AE' automated (recurring) journal entry, 'WH' an employee's check (payroll)
--   template with its withholdings, 'VA' a vendor's expense allocation.
-- * The control accounts the postings use are system defaults (ActSystemDefault, DefaultID → an
--   ActChartOfAcctID): 1 accounts receivable, 2 accounts payable, 3 premium payable (to companies),
--   4 commission income, 5 producer commission payable, 6 producer commission expense, 7 undeposited
--   funds (receipts not yet deposited), 8 finance charge income, 9 retained earnings, 10 direct bill
--   commission receivable, 11 fee income, 12 MVR (motor vehicle report) fees, 13 miscellaneous expense.
--   Finance charges: 21 annual rate in percent, 22 minimum charge, 23 grace days after the due date,
--   24 late payment charge.
-- * Fiscal years: the current fiscal year is the latest one set up in ActPeriod (advancing the fiscal year
--   adds the next); its current period is the earliest open one.

-- ===== Tables =====

-- The agency's accounting settings that the general and sales defaults screens keep, by DefaultID
-- (see above); DefaultGroup 'General' or 'Sales'.
CREATE TABLE ActSystemDefault (
    EntityID int NOT NULL,
    DefaultID int NOT NULL,
    DefaultGroup varchar(10) NOT NULL,
    DefaultValue varchar(255) NULL,
    PRIMARY KEY (EntityID, DefaultID)
)
GO

-- The financials settings of an entity: when direct bill, agency bill and payables post, and whether
-- direct bill and producer statements are reconciled.
CREATE TABLE ActEntitySetup (
    EntityID int NOT NULL PRIMARY KEY,
    DirectBillPost smallint NULL,
    DirectBillProducer smallint NULL,
    AgencyBillPost smallint NULL,
    AgencyBillProducer smallint NULL,
    PayablePost smallint NULL,
    ReconDBill bit NOT NULL DEFAULT 0,
    ReconProd bit NOT NULL DEFAULT 0
)
GO

-- The chart of accounts. A bank account ('BK') names its bank (BankID, a bank profile), its account
-- and transit numbers and the next check number.
CREATE TABLE ActChartOfAcct (
    ActChartOfAcctID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    AcctNo int NOT NULL,
    AcctName varchar(60) NOT NULL,
    AssetTypeRef char(2) NOT NULL,
    BalTypeRef char(2) NOT NULL,
    ReportingGrp varchar(30) NULL,
    ActiveInd bit NOT NULL DEFAULT 1,
    LockedInd bit NOT NULL DEFAULT 0,
    ReportingLevel int NULL,
    BankID int NULL,
    BankAcctNo varchar(20) NULL,
    TransitNo varchar(9) NULL,
    NextChkNo int NULL,
    Note varchar(200) NULL,
    EditEmployeeID int NULL
)
GO

-- Accounting periods of the fiscal years; a closed period takes no more postings.
CREATE TABLE ActPeriod (
    ActPeriodID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    FiscalYear int NOT NULL,
    PeriodNo int NOT NULL,
    StartDt datetime NOT NULL,
    EndDt datetime NOT NULL,
    ClosedInd bit NOT NULL DEFAULT 0,
    MonthEndReportsInd bit NOT NULL DEFAULT 0
)
GO

-- The budget of an account, per period.
CREATE TABLE ActBudget (
    ActBudgetID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    ActChartOfAcctID int NOT NULL,
    ActPeriodID int NOT NULL,
    Amount money NOT NULL
)
GO

-- General ledger beginning balances as entered (saved), before they are posted as a 'BB' transaction.
CREATE TABLE ActGLBegBalance (
    EntityID int NOT NULL,
    ActChartOfAcctID int NOT NULL,
    Amount money NOT NULL,
    PRIMARY KEY (EntityID, ActChartOfAcctID)
)
GO

-- The general ledger: one transaction per posting, its lines in ActGLDetail (they sum to zero).
-- A reversal ('RV') names the transaction it reverses, which is then marked ReversedInd.
CREATE TABLE ActGLTransaction (
    ActGLTransactionID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    TrnTypeRef char(2) NOT NULL,
    TrnDt datetime NOT NULL,
    Description varchar(255) NULL,
    Reference varchar(50) NULL,
    OrigGLTransactionID int NULL,
    ReversedInd bit NOT NULL DEFAULT 0,
    EmployeeID int NULL,
    EnteredDt datetime NOT NULL
)
GO

CREATE TABLE ActGLDetail (
    ActGLDetailID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ActGLTransactionID int NOT NULL,
    ActChartOfAcctID int NOT NULL,
    Amount money NOT NULL,
    ActBranchID int NULL,
    ActDivisionID int NULL,
    ActDepartmentID int NULL,
    Description varchar(255) NULL
)
GO

-- Bank reconciliations of a bank account: at most one not yet posted (saved work) per account.
CREATE TABLE ActBankRec (
    ActBankRecID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    Bank_ActChartOfAcctID int NOT NULL,
    StatementDt datetime NOT NULL,
    StatementBalance money NOT NULL,
    PostedInd bit NOT NULL DEFAULT 0,
    PostDt datetime NULL,
    EmployeeID int NULL
)
GO

-- What went into or out of a bank account (positive in, negative out): deposits 'DP', checks 'CK',
-- miscellaneous deposits 'MD', withdrawals 'MW', transfers 'BT', journal entry lines 'JE' and receipts
-- returned NSF 'NS'. ActBankRecID is the reconciliation that cleared it (saved or posted).
CREATE TABLE ActBankTransaction (
    ActBankTransactionID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    Bank_ActChartOfAcctID int NOT NULL,
    TrnTypeRef char(2) NOT NULL,
    TrnDt datetime NOT NULL,
    RefNo varchar(20) NULL,
    Description varchar(255) NULL,
    Amount money NOT NULL,
    ActGLTransactionID int NULL,
    ActBankRecID int NULL,
    VoidInd bit NOT NULL DEFAULT 0,
    EmployeeID int NULL
)
GO

-- Lists kept on the accounting set-up screens.
CREATE TABLE ActPymtTermList (
    ActPymtTermListID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    Description varchar(50) NOT NULL,
    DueDays int NULL,
    DiscountPct money NULL,
    DiscountDays int NULL,
    ActiveInd bit NOT NULL DEFAULT 1
)
GO

CREATE TABLE ActPayTypeList (
    ActPayTypeListID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    Description varchar(50) NOT NULL,
    ActiveInd bit NOT NULL DEFAULT 1
)
GO

-- Invoice messages and (CampaignInd) marketing campaign messages printed on invoices.
CREATE TABLE ActInvMessageList (
    ActInvMessageListID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    CampaignInd bit NOT NULL DEFAULT 0,
    Message varchar(255) NOT NULL,
    ActiveInd bit NOT NULL DEFAULT 1
)
GO

-- Transaction types (TrnType, a short code) with their sub types; BillTypeRef 'AB' agency bill,
-- 'DB' direct bill or blank (either). ACORD transaction types (TrnType of a download, e.g. NBS)
-- are linked to a transaction type in ActAcordTrnLink.
CREATE TABLE ActTransactionList (
    ActTransactionListID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    TrnType varchar(3) NOT NULL,
    Description varchar(50) NOT NULL,
    BillTypeRef char(2) NULL,
    ActiveInd bit NOT NULL DEFAULT 1
)
GO

CREATE TABLE ActTrnSubTypeList (
    ActTrnSubTypeListID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    ActTransactionListID int NOT NULL,
    Description varchar(50) NOT NULL,
    ActiveInd bit NOT NULL DEFAULT 1
)
GO

CREATE TABLE ActAcordTrnLink (
    ActAcordTrnLinkID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    ActTransactionListID int NOT NULL,
    TrnType varchar(3) NOT NULL,
    Description varchar(50) NULL
)
GO

-- Automated entry lists (see AETypeRef) and their lines: an account with an amount or a percent
-- (Pct, of a gross amount or a bill), a prompt flag (the amount is asked for when used) and the
-- branch, division and department.
CREATE TABLE ActAEList (
    ActAEListID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    AETypeRef char(2) NOT NULL,
    Description varchar(50) NULL,
    EmployeeID int NULL,
    VendorID int NULL,
    DurationDt datetime NULL
)
GO

CREATE TABLE ActAEDetail (
    ActAEDetailID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ActAEListID int NOT NULL,
    ActChartOfAcctID int NOT NULL,
    Amount money NULL,
    Pct money NULL,
    PromptInd bit NOT NULL DEFAULT 0,
    ActBranchID int NULL,
    ActDivisionID int NULL,
    ActDepartmentID int NULL,
    Description varchar(50) NULL
)
GO

-- Set-up of vendors, companies and bank accounts.
CREATE TABLE ActVendorSetup (
    EntityID int NOT NULL,
    VendorID int NOT NULL,
    ActPymtTermListID int NULL,
    AccountNo varchar(30) NULL,
    PRIMARY KEY (EntityID, VendorID)
)
GO

CREATE TABLE ActCompanySetup (
    EntityID int NOT NULL,
    CompanyID int NOT NULL,
    LifeAndHealth_ActChartOfAcctID int NULL,
    PRIMARY KEY (EntityID, CompanyID)
)
GO

-- The agency's commission percent from a company, by transaction type, sub type, line of business,
-- bill type and company product (a NULL or 0 matches any).
CREATE TABLE ActCompanyCommDefault (
    ActCompanyCommDefaultID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    CompanyID int NOT NULL,
    ActTransactionListID int NULL,
    ActTrnSubTypeListID int NULL,
    PolLOBID int NULL,
    BillType char(2) NULL,
    CompanyProduct varchar(20) NULL,
    CommPct money NOT NULL
)
GO

-- A producer's share (percent of the agency commission) by company, transaction type, line of
-- business and term type ('N' new, 'R' renewal).
CREATE TABLE ActEmployeeCommDefault (
    ActEmployeeCommDefaultID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    EmployeeID int NOT NULL,
    CompanyID int NULL,
    ActTransactionListID int NULL,
    PolLOBID int NULL,
    TermType char(1) NULL,
    CommPct money NOT NULL
)
GO

-- Check layouts of a bank account (RPXName, the report the client prints with).
CREATE TABLE ActCheckTemplate (
    ActCheckTemplateID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    Bank_ActChartOfAcctID int NOT NULL,
    Description varchar(50) NULL,
    RPXName varchar(50) NOT NULL,
    DefaultInd bit NOT NULL DEFAULT 0
)
GO

-- The bank account each process (e.g. Receipts, Checks, Payroll) uses by default.
CREATE TABLE ActDefaultBankAcct (
    EntityID int NOT NULL,
    Process varchar(20) NOT NULL,
    Bank_ActChartOfAcctID int NOT NULL,
    PRIMARY KEY (EntityID, Process)
)
GO

-- The descriptions of reference codes (RefKey) by category (CatCode), e.g. a transaction type's.
CREATE TABLE ActRefCode (
    CatCode varchar(25) NOT NULL,
    RefKey char(2) NOT NULL,
    RefDescription varchar(255) NOT NULL,
    PRIMARY KEY (CatCode, RefKey)
)
GO

-- Sales: invoices ('IN'), direct bill entries ('DB') and direct advances ('DA'), with their lines.
-- Invoices of one pay plan share an InstallmentGrp. A direct bill entry records the premium billed by
-- the company (DBPremiumAmt) and the commission due to the agency (TotalCommAmt); DBRec… is its
-- direct bill reconciliation (saved selection, amount, post group).
CREATE TABLE ActARSale (
    ActARSaleID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    InvTypeRef char(2) NOT NULL,
    ClientID int NULL,
    InvNo varchar(10) NULL,
    TrnDt datetime NOT NULL,
    DueDt datetime NULL,
    PostDt datetime NULL,
    InstallmentGrp int NULL,
    Amount money NOT NULL,
    ProducerID int NULL,
    SalesPersonID int NULL,
    CompanyID int NULL,
    PolTrackingID int NULL,
    BillTo varchar(500) NULL,
    InvMessageListID int NULL,
    InvMessageListID_Campaign int NULL,
    SpecialCd varchar(10) NULL,
    InvDescription varchar(255) NULL,
    Note varchar(500) NULL,
    ActTransactionListID int NULL,
    ActTrnSubTypeListID int NULL,
    DBPremiumAmt money NULL,
    TotalCommAmt money NULL,
    PolLOBID int NULL,
    CoProduct varchar(4) NULL,
    PolDBillLineItemID int NULL,
    BulkDB_ActBranchID int NULL,
    BulkDB_ActDivisionID int NULL,
    BulkDB_ActDepartmentID int NULL,
    TermType char(1) NULL,
    PrintedInd bit NOT NULL DEFAULT 0,
    DBRecSavedInd bit NOT NULL DEFAULT 0,
    DBRecAmt money NULL,
    DBRecPostGrp int NULL,
    DBRecPostDt datetime NULL,
    ActGLTransactionID int NULL,
    EmployeeID int NULL,
    EnteredDt datetime NOT NULL
)
GO

-- The lines of an invoice: the policy version, transaction type and company, the amount billed,
-- the agency's commission in it and the producer's share. ACRec… is the account current
-- (agency bill) reconciliation with the company.
CREATE TABLE ActARSaleDetail (
    ActARSaleDetailID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ActARSaleID int NOT NULL,
    PolTrackingID int NULL,
    ActTransactionListID int NULL,
    CompanyID int NULL,
    Description varchar(255) NULL,
    Amount money NOT NULL,
    CommAmt money NULL,
    ProducerCommAmt money NULL,
    ACRecSavedInd bit NOT NULL DEFAULT 0,
    ACRecPostGrp int NULL
)
GO

-- Receipts: money received from a party (CheckNo is the payer's check or document number), held in
-- the undeposited funds until a deposit (ActBankTransactionID) takes it to a bank account. UnapplyAmt
-- is the part not applied to anything (a credit). The MVR, Misc, DBill and OI slots carry amounts
-- received for those accounts rather than for the client's items.
CREATE TABLE ActARPayment (
    ActARPaymentID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    TrnPartyID int NULL,
    TrnPartyType char(1) NOT NULL,
    CheckNo varchar(20) NULL,
    TrnDt datetime NOT NULL,
    ReceiptAmt money NOT NULL,
    UnapplyAmt money NOT NULL DEFAULT 0,
    Bank_ActChartOfAcctID int NULL,
    Payer varchar(100) NULL,
    ActPayTypeListID int NULL,
    AltAddress varchar(255) NULL,
    MVR_ActChartOfAcctID int NULL,
    MVRAmt money NULL,
    MVR_ActBranchID int NULL,
    MVR_ActDivisionID int NULL,
    MVR_ActDepartmentID int NULL,
    Misc_ActChartOfAcctID int NULL,
    MiscAmt money NULL,
    Misc_ActBranchID int NULL,
    Misc_ActDivisionID int NULL,
    Misc_ActDepartmentID int NULL,
    DBill_ActChartOfAcctID int NULL,
    DBillAmt money NULL,
    DBill_ActBranchID int NULL,
    DBill_ActDivisionID int NULL,
    DBill_ActDepartmentID int NULL,
    OI_ActChartOfAcctID int NULL,
    OIAmt money NULL,
    OI_ActBranchID int NULL,
    OI_ActDivisionID int NULL,
    OI_ActDepartmentID int NULL,
    Note varchar(255) NULL,
    ActBankTransactionID int NULL,
    NSFInd bit NOT NULL DEFAULT 0,
    NSFDt datetime NULL,
    ActGLTransactionID int NULL,
    EmployeeID int NULL,
    EnteredDt datetime NOT NULL
)
GO

-- What was applied to a client's open item: from a receipt (ActARPaymentID) and, when a client
-- journal entry moved the credit, that entry (ActClientJournalEntryID).
CREATE TABLE ActARApply (
    ActARApplyID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    ActAROpenID int NOT NULL,
    ActARPaymentID int NULL,
    ActClientJournalEntryID int NULL,
    Amount money NOT NULL,
    ApplyDt datetime NOT NULL
)
GO

-- Client journal entries: an amount moved from one client item (FromTypeRef 'PY' a receipt's credit,
-- 'AO' an open item) to another ('AO' an open item of ToClientID) or to a refund check ('CK', ToTypeID
-- its ActAPPaymentID).
CREATE TABLE ActClientJournalEntry (
    ActClientJournalEntryID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    FromClientID int NOT NULL,
    FromTypeRef char(2) NOT NULL,
    FromID int NOT NULL,
    ToClientID int NULL,
    ToTypeRef char(2) NOT NULL,
    ToTypeID int NOT NULL,
    Amount money NOT NULL,
    Description varchar(255) NULL,
    PostDt datetime NOT NULL,
    EmployeeID int NULL
)
GO

-- Producer commissions owed on sales, reconciled (saved, then posted under a PostGrp) with the producer.
CREATE TABLE ActProducerComm (
    ActProducerCommID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    ProducerID int NOT NULL,
    ActARSaleID int NOT NULL,
    Amount money NOT NULL,
    RecSavedInd bit NOT NULL DEFAULT 0,
    PostGrp int NULL,
    PostDt datetime NULL,
    PostEmployeeID int NULL
)
GO

-- Direct bill commission statements downloaded from companies, one row per policy line, until they
-- are entered as direct bill entries (ActARSaleID). The import (db/Agency.Imports.sql) keeps the rest of
-- the line as the company sent it: its statement (PolDBillSummary), the writing company (AssignedInd
-- once one is known), the matched policy and contract, the producer and the line's amounts and terms.
CREATE TABLE PolDBillLineItem (
    PolDBillLineItemID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    CompanyID int NULL,
    ClientID int NULL,
    PolicyNo varchar(25) NULL,
    PolTrackingID int NULL,
    TrnDt datetime NULL,
    PremiumAmt money NULL,
    CommAmt money NULL,
    ProcessedInd bit NOT NULL DEFAULT 0,
    ActARSaleID int NULL,
    PolDBillSummaryID int NULL,
    ItemNo int NULL,
    InsuredShortName varchar(60) NULL,
    InsuredAgencyID varchar(30) NULL,
    ProdSubCode varchar(10) NULL,
    Prod_EmployeeID int NULL,
    NAICCode varchar(10) NULL,
    CompanyNAICID int NULL,
    AssignedInd bit NOT NULL DEFAULT 0,
    TrnType varchar(3) NULL,
    CommRatePct decimal(9,4) NULL,
    InstallmentNo smallint NULL,
    PaymentCode varchar(5) NULL,
    LOBCode varchar(6) NULL,
    LOBSubCode varchar(6) NULL,
    CompanyProdCode varchar(10) NULL,
    PolEffDt datetime NULL,
    PolExpDt datetime NULL,
    PolVer varchar(10) NULL,
    BillAcctNo varchar(30) NULL,
    CommAdj money NULL,
    PolicyID int NULL,
    ContractID int NULL
)
GO

-- Vendor bills (payables), their expense lines, and the checks that pay them.
CREATE TABLE ActAPOpen (
    ActAPOpenID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    VendorID int NOT NULL,
    InvNo varchar(50) NULL,
    TrnDt datetime NOT NULL,
    DueDt datetime NULL,
    Description varchar(255) NULL,
    Note varchar(500) NULL,
    ActPymtTermListID int NULL,
    BillAmt money NOT NULL,
    ActRepeatingBillID int NULL,
    ActGLTransactionID int NULL,
    EmployeeID int NULL,
    EnteredDt datetime NOT NULL
)
GO

CREATE TABLE ActAPOpenDetail (
    ActAPOpenDetailID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ActAPOpenID int NOT NULL,
    ActChartOfAcctID int NOT NULL,
    Amount money NOT NULL,
    ActBranchID int NULL,
    ActDivisionID int NULL,
    ActDepartmentID int NULL,
    Description varchar(255) NULL
)
GO

-- Checks: paid from a bank account to a party, distributed to the bills it pays (ActAPApply), the
-- fixed MVR, Misc, DBill (direct bill) and OI (other income) slots, and lines of its own
-- (ActAPPaymentDetail); what is left goes to the party's control account.
CREATE TABLE ActAPPayment (
    ActAPPaymentID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    Bank_ActChartOfAcctID int NOT NULL,
    CheckNo varchar(20) NOT NULL,
    TrnPartyID int NULL,
    TrnPartyType char(1) NOT NULL,
    TrnDt datetime NOT NULL,
    CheckAmt money NOT NULL,
    PymtClassRefID int NULL,
    PymtClassRef char(2) NULL,
    MVR_ActChartOfAcctID int NULL,
    MVRAmt money NULL,
    MVR_ActBranchID int NULL,
    MVR_ActDivisionID int NULL,
    MVR_ActDepartmentID int NULL,
    Misc_ActChartOfAcctID int NULL,
    MiscAmt money NULL,
    Misc_ActBranchID int NULL,
    Misc_ActDivisionID int NULL,
    Misc_ActDepartmentID int NULL,
    Payee varchar(100) NULL,
    AltAddress varchar(255) NULL,
    Memo varchar(100) NULL,
    Note varchar(500) NULL,
    BillMethodRef char(2) NULL,
    DBill_ActChartOfAcctID int NULL,
    DBillAmt money NULL,
    DBill_ActBranchID int NULL,
    DBill_ActDivisionID int NULL,
    DBill_ActDepartmentID int NULL,
    OI_ActChartOfAcctID int NULL,
    OIAmt money NULL,
    OI_ActBranchID int NULL,
    OI_ActDivisionID int NULL,
    OI_ActDepartmentID int NULL,
    FromReconciliationInd bit NOT NULL DEFAULT 0,
    PrintedInd bit NOT NULL DEFAULT 0,
    VoidInd bit NOT NULL DEFAULT 0,
    VoidDt datetime NULL,
    ActBankTransactionID int NULL,
    ActGLTransactionID int NULL,
    EmployeeID int NULL,
    EnteredDt datetime NOT NULL
)
GO

CREATE TABLE ActAPApply (
    ActAPApplyID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ActAPPaymentID int NOT NULL,
    ActAPOpenID int NOT NULL,
    Amount money NOT NULL
)
GO

CREATE TABLE ActAPPaymentDetail (
    ActAPPaymentDetailID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ActAPPaymentID int NOT NULL,
    ActChartOfAcctID int NOT NULL,
    Amount money NOT NULL,
    ActBranchID int NULL,
    ActDivisionID int NULL,
    ActDepartmentID int NULL,
    Description varchar(255) NULL
)
GO

-- A bill that repeats (on its pay plan) from a bill entered once (ActAPOpenID), paid automatically
-- from a bank account when AutoPayInd.
CREATE TABLE ActRepeatingBill (
    ActRepeatingBillID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    ActAPOpenID int NOT NULL,
    EntryDt datetime NOT NULL,
    BillAmt money NOT NULL,
    PayPlanID int NULL,
    ActiveInd bit NOT NULL DEFAULT 1,
    EndDt datetime NULL,
    AutoPayInd bit NOT NULL DEFAULT 0,
    BankAcctID int NULL,
    PymtClassID int NULL,
    ChkMemo varchar(100) NULL,
    EmployeeID int NULL
)
GO

-- Notes payable to a vendor (e.g. for a farm asset): the asset and long-term liability accounts, the
-- note and payment amounts on its pay plan; EndDt once ended.
CREATE TABLE ActNotePayable (
    ActNotePayableID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    EntityID int NOT NULL,
    VendorID int NOT NULL,
    NCAssetAcctID int NOT NULL,
    LTLiabilityAcctID int NOT NULL,
    Description varchar(30) NULL,
    NoteAmt money NOT NULL,
    PaymentAmt money NULL,
    NoteNo varchar(20) NULL,
    PayPlanID int NULL,
    NextDueDt datetime NULL,
    Remarks varchar(255) NULL,
    AutoPayInd bit NOT NULL DEFAULT 0,
    BankAcctID int NULL,
    PymtClassID int NULL,
    ChkMemo varchar(100) NULL,
    EndDt datetime NULL,
    ActGLTransactionID int NULL,
    EmployeeID int NULL,
    EnteredDt datetime NOT NULL
)
GO

-- ===== Helpers shared by the accounting procedures =====

-- A profile's name: its Name, else its first and last names.
CREATE VIEW vACT_Profile AS
SELECT P.ProfileID, P.ProfileClassID, P.Code,
    COALESCE(P.Name, LTRIM(RTRIM(COALESCE(P.FName, '') + ' ' + COALESCE(P.LName, '')))) AS FullName
FROM Profile P
GO

-- A profile's first address.
CREATE VIEW vACT_ProfileAddress AS
SELECT A.ProfileID, A.Addr1, A.Addr2, A.City, A.State, A.ZipCode
FROM Address A
WHERE A.AddressID = (SELECT MIN(A2.AddressID) FROM Address A2 WHERE A2.ProfileID = A.ProfileID)
GO

-- The account a system default names (see the DefaultIDs above), or NULL.
CREATE FUNCTION dbo.fACT_DefaultAcct (@EntityID int, @DefaultID int) RETURNS int
AS
BEGIN
    DECLARE @ID int
    SELECT @ID = CAST(DefaultValue AS int) FROM ActSystemDefault
    WHERE EntityID = @EntityID AND DefaultID = @DefaultID AND DefaultValue <> ''
    RETURN @ID
END
GO

-- A numeric system default, or 0.
CREATE FUNCTION dbo.fACT_DefaultAmt (@EntityID int, @DefaultID int) RETURNS money
AS
BEGIN
    DECLARE @Amt money
    SET @Amt = 0
    SELECT @Amt = CAST(DefaultValue AS money) FROM ActSystemDefault
    WHERE EntityID = @EntityID AND DefaultID = @DefaultID AND DefaultValue <> ''
    RETURN @Amt
END
GO

-- 1 when the date falls in a closed accounting period.
CREATE FUNCTION dbo.fACT_IsClosedDate (@EntityID int, @Dt datetime) RETURNS bit
AS
BEGIN
    DECLARE @Closed bit
    SET @Closed = 0
    IF EXISTS (SELECT 1 FROM ActPeriod WHERE EntityID = @EntityID AND ClosedInd = 1
               AND @Dt >= StartDt AND @Dt < DATEADD(day, 1, EndDt))
        SET @Closed = 1
    RETURN @Closed
END
GO

-- A grid flag cell: 1 for 1, -1 or True.
CREATE FUNCTION dbo.fACT_Flag (@Value varchar(255)) RETURNS bit
AS
BEGIN
    DECLARE @Flag bit
    SET @Flag = 0
    IF @Value IN ('1', '-1', 'True', 'true', 'TRUE') SET @Flag = 1
    RETURN @Flag
END
GO

-- What is still owed on a client's open item.
CREATE FUNCTION dbo.fACT_AROpenBalance (@ActAROpenID int) RETURNS money
AS
BEGIN
    DECLARE @Balance money
    SELECT @Balance = O.Amount - ISNULL((SELECT SUM(P.Amount) FROM ActARApply P WHERE P.ActAROpenID = O.ActAROpenID), 0)
    FROM ActAROpen O WHERE O.ActAROpenID = @ActAROpenID
    RETURN @Balance
END
GO

-- What is still owed on a vendor bill.
CREATE FUNCTION dbo.fACT_APOpenBalance (@ActAPOpenID int) RETURNS money
AS
BEGIN
    DECLARE @Balance money
    SELECT @Balance = O.BillAmt - ISNULL((SELECT SUM(A.Amount) FROM ActAPApply A
        JOIN ActAPPayment P ON P.ActAPPaymentID = A.ActAPPaymentID
        WHERE A.ActAPOpenID = O.ActAPOpenID AND P.VoidInd = 0), 0)
    FROM ActAPOpen O WHERE O.ActAPOpenID = @ActAPOpenID
    RETURN @Balance
END
GO

-- A GL account's balance (debits less credits) up to and including a date.
CREATE FUNCTION dbo.fACT_AcctBalance (@ActChartOfAcctID int, @ThruDt datetime) RETURNS money
AS
BEGIN
    DECLARE @Balance money
    SELECT @Balance = ISNULL(SUM(D.Amount), 0) FROM ActGLDetail D
    JOIN ActGLTransaction T ON T.ActGLTransactionID = D.ActGLTransactionID
    WHERE D.ActChartOfAcctID = @ActChartOfAcctID AND T.TrnDt < DATEADD(day, 1, @ThruDt)
    RETURN @Balance
END
GO

-- Splits grid data (see the conventions above) into one row per grid row: RowNo, then the cells
-- C1 … C10, NULL where a cell is empty. Callers take the rows with
--     INSERT INTO #Grid EXEC sACT_GridRows @GridData
CREATE PROCEDURE sACT_GridRows
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Cells TABLE (RowNo int, ColNo int, Value varchar(255))
    DECLARE @Rest varchar(max), @Line varchar(max), @At int, @RowNo int, @ColNo int
    SET @Rest = REPLACE(ISNULL(CAST(@GridData AS varchar(max)), ''), CHAR(10), '') + CHAR(13)
    SET @RowNo = 0
    WHILE LEN(@Rest) > 0
    BEGIN
        SET @At = CHARINDEX(CHAR(13), @Rest)
        SET @Line = SUBSTRING(@Rest, 1, @At - 1)
        SET @Rest = SUBSTRING(@Rest, @At + 1, 2147483647)
        IF LEN(@Line) > 0
        BEGIN
            SET @RowNo = @RowNo + 1
            SET @ColNo = 0
            SET @Line = @Line + CHAR(9)
            WHILE LEN(@Line) > 0
            BEGIN
                SET @At = CHARINDEX(CHAR(9), @Line)
                SET @ColNo = @ColNo + 1
                INSERT INTO @Cells (RowNo, ColNo, Value) VALUES (@RowNo, @ColNo, LTRIM(RTRIM(SUBSTRING(@Line, 1, @At - 1))))
                SET @Line = SUBSTRING(@Line, @At + 1, 2147483647)
            END
        END
    END
    SELECT RowNo,
        MAX(CASE WHEN ColNo = 1 THEN NULLIF(Value, '') END) AS C1,
        MAX(CASE WHEN ColNo = 2 THEN NULLIF(Value, '') END) AS C2,
        MAX(CASE WHEN ColNo = 3 THEN NULLIF(Value, '') END) AS C3,
        MAX(CASE WHEN ColNo = 4 THEN NULLIF(Value, '') END) AS C4,
        MAX(CASE WHEN ColNo = 5 THEN NULLIF(Value, '') END) AS C5,
        MAX(CASE WHEN ColNo = 6 THEN NULLIF(Value, '') END) AS C6,
        MAX(CASE WHEN ColNo = 7 THEN NULLIF(Value, '') END) AS C7,
        MAX(CASE WHEN ColNo = 8 THEN NULLIF(Value, '') END) AS C8,
        MAX(CASE WHEN ColNo = 9 THEN NULLIF(Value, '') END) AS C9,
        MAX(CASE WHEN ColNo = 10 THEN NULLIF(Value, '') END) AS C10
    FROM @Cells GROUP BY RowNo ORDER BY RowNo
END
GO

-- Writes a general ledger transaction from the lines the caller put in #GL (ActChartOfAcctID, Amount,
-- ActBranchID, ActDivisionID, ActDepartmentID, Description); lines of no amount are left out. Refuses
-- (an error, return 1, nothing written) a date in a closed period, a line whose account is not one
-- of the entity's, and lines that do not balance.
CREATE PROCEDURE sACT_GL_Write
    @EntityID int,
    @TrnTypeRef char(2),
    @TrnDt datetime,
    @Description varchar(255),
    @Reference varchar(50),
    @EmployeeID int,
    @OrigGLTransactionID int,
    @ActGLTransactionID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM #GL WHERE ISNULL(Amount, 0) = 0
    IF dbo.fACT_IsClosedDate(@EntityID, @TrnDt) = 1
    BEGIN
        RAISERROR('The date falls in a closed accounting period.', 16, 1)
        RETURN 1
    END
    IF EXISTS (SELECT 1 FROM #GL G WHERE NOT EXISTS (SELECT 1 FROM ActChartOfAcct A
               WHERE A.ActChartOfAcctID = G.ActChartOfAcctID AND A.EntityID = @EntityID))
    BEGIN
        RAISERROR('An account of the entry is not in the chart of accounts (is its default account set up?).', 16, 1)
        RETURN 1
    END
    IF ABS(ISNULL((SELECT SUM(Amount) FROM #GL), 0)) > 0.005
    BEGIN
        RAISERROR('The entry does not balance: its debits and credits differ.', 16, 1)
        RETURN 1
    END
    INSERT INTO ActGLTransaction (EntityID, TrnTypeRef, TrnDt, Description, Reference, OrigGLTransactionID, EmployeeID, EnteredDt)
    VALUES (@EntityID, @TrnTypeRef, @TrnDt, @Description, @Reference, NULLIF(@OrigGLTransactionID, 0), @EmployeeID, GETDATE())
    SET @ActGLTransactionID = SCOPE_IDENTITY()
    INSERT INTO ActGLDetail (ActGLTransactionID, ActChartOfAcctID, Amount, ActBranchID, ActDivisionID, ActDepartmentID, Description)
    SELECT @ActGLTransactionID, ActChartOfAcctID, Amount, NULLIF(ActBranchID, 0), NULLIF(ActDivisionID, 0), NULLIF(ActDepartmentID, 0), Description
    FROM #GL
    RETURN 0
END
GO

-- Reverses a posted transaction: a 'RV' transaction dated @TrnDt with its lines negated; the original
-- is marked ReversedInd. Refuses one already reversed and a date in a closed period (return 1).
CREATE PROCEDURE sACT_GL_Reverse
    @EntityID int,
    @OrigGLTransactionID int,
    @TrnDt datetime,
    @EmployeeID int,
    @ActGLTransactionID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    IF NOT EXISTS (SELECT 1 FROM ActGLTransaction WHERE ActGLTransactionID = @OrigGLTransactionID AND EntityID = @EntityID AND ReversedInd = 0)
    BEGIN
        RAISERROR('The transaction is not posted or has already been reversed.', 16, 1)
        RETURN 1
    END
    IF dbo.fACT_IsClosedDate(@EntityID, @TrnDt) = 1
    BEGIN
        RAISERROR('The date falls in a closed accounting period.', 16, 1)
        RETURN 1
    END
    INSERT INTO ActGLTransaction (EntityID, TrnTypeRef, TrnDt, Description, Reference, OrigGLTransactionID, EmployeeID, EnteredDt)
    SELECT EntityID, 'RV', @TrnDt, 'Reversal: ' + ISNULL(Description, ''), Reference, ActGLTransactionID, @EmployeeID, GETDATE()
    FROM ActGLTransaction WHERE ActGLTransactionID = @OrigGLTransactionID
    SET @ActGLTransactionID = SCOPE_IDENTITY()
    INSERT INTO ActGLDetail (ActGLTransactionID, ActChartOfAcctID, Amount, ActBranchID, ActDivisionID, ActDepartmentID, Description)
    SELECT @ActGLTransactionID, ActChartOfAcctID, -Amount, ActBranchID, ActDivisionID, ActDepartmentID, Description
    FROM ActGLDetail WHERE ActGLTransactionID = @OrigGLTransactionID
    UPDATE ActGLTransaction SET ReversedInd = 1 WHERE ActGLTransactionID = @OrigGLTransactionID
    RETURN 0
END
GO

-- Removes the transaction of a document that is deleted or rewritten. Refuses (return 1) one dated
-- in a closed period.
CREATE PROCEDURE sACT_GL_Delete
    @EntityID int,
    @ActGLTransactionID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @TrnDt datetime
    SELECT @TrnDt = TrnDt FROM ActGLTransaction WHERE ActGLTransactionID = @ActGLTransactionID AND EntityID = @EntityID
    IF @TrnDt IS NULL RETURN 0
    IF dbo.fACT_IsClosedDate(@EntityID, @TrnDt) = 1
    BEGIN
        RAISERROR('The transaction is dated in a closed accounting period.', 16, 1)
        RETURN 1
    END
    DELETE FROM ActGLDetail WHERE ActGLTransactionID = @ActGLTransactionID
    DELETE FROM ActGLTransaction WHERE ActGLTransactionID = @ActGLTransactionID
    RETURN 0
END
GO

-- ===== Set-up: chart of accounts, lists, defaults, periods, budgets (CAccounting.VendorBillsAndChartOfAccounts, .DirectBillsAndSetup, .SetupListsAndBankReconciliation, .ScreenInformation, .RecordInformation) =====

-- Adds an account; refuses an account number the entity already has.
CREATE PROCEDURE sACT_ChartOfAcct_Add
    @EntityID int,
    @AcctNo int,
    @AcctName varchar(60),
    @AssetTypeRef char(2),
    @BalTypeRef char(2),
    @ReportingGrp varchar(30),
    @ActiveInd bit,
    @LockedInd bit,
    @ReportingLevel int,
    @BankID int,
    @BankAcctNo varchar(20),
    @TransitNo varchar(9),
    @NextChkNo int,
    @Note varchar(200),
    @ActChartOfAcctID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    IF EXISTS (SELECT 1 FROM ActChartOfAcct WHERE EntityID = @EntityID AND AcctNo = @AcctNo)
    BEGIN
        RAISERROR('Account number %d already exists.', 16, 1, @AcctNo)
        RETURN 1
    END
    INSERT INTO ActChartOfAcct (EntityID, AcctNo, AcctName, AssetTypeRef, BalTypeRef, ReportingGrp, ActiveInd, LockedInd,
        ReportingLevel, BankID, BankAcctNo, TransitNo, NextChkNo, Note)
    VALUES (@EntityID, @AcctNo, @AcctName, @AssetTypeRef, @BalTypeRef, @ReportingGrp, @ActiveInd, @LockedInd,
        @ReportingLevel, NULLIF(@BankID, 0), @BankAcctNo, @TransitNo, @NextChkNo, @Note)
    SET @ActChartOfAcctID = SCOPE_IDENTITY()
END
GO

-- Edits an account (its asset and balance types stay); refuses a number another account has.
CREATE PROCEDURE sACT_ChartOfAcct_Edit
    @EntityID int,
    @ActChartOfAcctID int,
    @AcctNo int,
    @AcctName varchar(60),
    @ReportingGrp varchar(30),
    @ActiveInd bit,
    @LockedInd bit,
    @BankID int,
    @BankAcctNo varchar(20),
    @TransitNo varchar(9),
    @NextChkNo int,
    @Note varchar(200),
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    IF EXISTS (SELECT 1 FROM ActChartOfAcct WHERE EntityID = @EntityID AND AcctNo = @AcctNo AND ActChartOfAcctID <> @ActChartOfAcctID)
    BEGIN
        RAISERROR('Account number %d already exists.', 16, 1, @AcctNo)
        RETURN 1
    END
    UPDATE ActChartOfAcct SET AcctNo = @AcctNo, AcctName = @AcctName, ReportingGrp = @ReportingGrp, ActiveInd = @ActiveInd,
        LockedInd = @LockedInd, BankID = NULLIF(@BankID, 0), BankAcctNo = @BankAcctNo, TransitNo = @TransitNo,
        NextChkNo = @NextChkNo, Note = @Note, EditEmployeeID = @EmployeeID
    WHERE ActChartOfAcctID = @ActChartOfAcctID AND EntityID = @EntityID
END
GO

-- Deletes an account with its budget and beginning balance; refuses one that has postings.
CREATE PROCEDURE sACT_ChartOfAcct_Del
    @EntityID int,
    @ActChartOfAcctID int
AS
BEGIN
    SET NOCOUNT ON
    IF EXISTS (SELECT 1 FROM ActGLDetail WHERE ActChartOfAcctID = @ActChartOfAcctID)
    BEGIN
        RAISERROR('The account has postings and cannot be deleted.', 16, 1)
        RETURN 1
    END
    DELETE FROM ActBudget WHERE ActChartOfAcctID = @ActChartOfAcctID AND EntityID = @EntityID
    DELETE FROM ActGLBegBalance WHERE ActChartOfAcctID = @ActChartOfAcctID AND EntityID = @EntityID
    DELETE FROM ActChartOfAcct WHERE ActChartOfAcctID = @ActChartOfAcctID AND EntityID = @EntityID
END
GO

-- One account, with its bank's name.
CREATE PROCEDURE sACT_frmAddGLAcct_SelGLAcct
    @EntityID int,
    @ActChartOfAcctID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT A.ActChartOfAcctID, A.AcctNo, A.AcctName, A.AssetTypeRef, A.BalTypeRef, A.ReportingGrp, A.ActiveInd, A.LockedInd,
        A.ReportingLevel, A.BankID, B.FullName AS BankName, A.BankAcctNo, A.TransitNo, A.NextChkNo, A.Note
    FROM ActChartOfAcct A LEFT JOIN vACT_Profile B ON B.ProfileID = A.BankID
    WHERE A.ActChartOfAcctID = @ActChartOfAcctID AND A.EntityID = @EntityID
END
GO

-- A bank account: the account with its bank and balance, its check templates, and the processes
-- that use it by default.
CREATE PROCEDURE sACT_frmBank_SelBankInfo
    @EntityID int,
    @ActChartOfAcctID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT A.ActChartOfAcctID, A.AcctNo, A.AcctName, A.BankID, B.FullName AS BankName, A.BankAcctNo, A.TransitNo,
        A.NextChkNo, A.ActiveInd, A.Note, CAST(dbo.fACT_AcctBalance(A.ActChartOfAcctID, '9000-12-31') AS money) AS Balance
    FROM ActChartOfAcct A LEFT JOIN vACT_Profile B ON B.ProfileID = A.BankID
    WHERE A.ActChartOfAcctID = @ActChartOfAcctID AND A.EntityID = @EntityID
    SELECT ActCheckTemplateID, Description, RPXName, DefaultInd FROM ActCheckTemplate
    WHERE Bank_ActChartOfAcctID = @ActChartOfAcctID AND EntityID = @EntityID ORDER BY ActCheckTemplateID
    SELECT Process FROM ActDefaultBankAcct WHERE Bank_ActChartOfAcctID = @ActChartOfAcctID AND EntityID = @EntityID ORDER BY Process
END
GO

-- A bank account's check templates: grid C1 ActCheckTemplateID (empty for a new one), C2 Description,
-- C3 RPXName, C4 DefaultInd. Templates not in the grid are removed.
CREATE PROCEDURE sACT_BankAcctSetup_Post
    @EntityID int,
    @Bank_ActChartOfAcctID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    DELETE FROM ActCheckTemplate WHERE EntityID = @EntityID AND Bank_ActChartOfAcctID = @Bank_ActChartOfAcctID
        AND ActCheckTemplateID NOT IN (SELECT CAST(C1 AS int) FROM #Grid WHERE C1 IS NOT NULL)
    UPDATE T SET Description = G.C2, RPXName = G.C3, DefaultInd = dbo.fACT_Flag(G.C4)
    FROM ActCheckTemplate T JOIN #Grid G ON CAST(G.C1 AS int) = T.ActCheckTemplateID
    WHERE T.EntityID = @EntityID AND T.Bank_ActChartOfAcctID = @Bank_ActChartOfAcctID
    INSERT INTO ActCheckTemplate (EntityID, Bank_ActChartOfAcctID, Description, RPXName, DefaultInd)
    SELECT @EntityID, @Bank_ActChartOfAcctID, C2, C3, dbo.fACT_Flag(C4) FROM #Grid WHERE ISNULL(CAST(C1 AS int), 0) = 0
END
GO

-- A vendor's terms and account number with the agency, and its default expense allocation (kept as the
-- vendor's first 'VA' list): grid C1 ActChartOfAcctID, C2 Pct, C3 ActBranchID, C4 ActDivisionID,
-- C5 ActDepartmentID, C6 Description.
CREATE PROCEDURE sACT_VendorAcctSetup_Post
    @EntityID int,
    @VendorID int,
    @ActPymtTermListID int,
    @AccountNo varchar(30),
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @ActAEListID int
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    IF EXISTS (SELECT 1 FROM ActVendorSetup WHERE EntityID = @EntityID AND VendorID = @VendorID)
        UPDATE ActVendorSetup SET ActPymtTermListID = NULLIF(@ActPymtTermListID, 0), AccountNo = @AccountNo
        WHERE EntityID = @EntityID AND VendorID = @VendorID
    ELSE
        INSERT INTO ActVendorSetup (EntityID, VendorID, ActPymtTermListID, AccountNo)
        VALUES (@EntityID, @VendorID, NULLIF(@ActPymtTermListID, 0), @AccountNo)
    SELECT @ActAEListID = MIN(ActAEListID) FROM ActAEList WHERE EntityID = @EntityID AND VendorID = @VendorID AND AETypeRef = 'VA'
    IF @ActAEListID IS NULL
    BEGIN
        INSERT INTO ActAEList (EntityID, AETypeRef, Description, VendorID) VALUES (@EntityID, 'VA', 'Default', @VendorID)
        SET @ActAEListID = SCOPE_IDENTITY()
    END
    DELETE FROM ActAEDetail WHERE ActAEListID = @ActAEListID
    INSERT INTO ActAEDetail (ActAEListID, ActChartOfAcctID, Pct, ActBranchID, ActDivisionID, ActDepartmentID, Description)
    SELECT @ActAEListID, CAST(C1 AS int), CAST(C2 AS money), CAST(C3 AS int), CAST(C4 AS int), CAST(C5 AS int), C6 FROM #Grid
END
GO

-- A company's life and health GL account.
CREATE PROCEDURE sACT_CompanyGLAcctDefaultsSetup_Post
    @EntityID int,
    @CompanyID int,
    @LifeAndHealth_ActChartOfAcctID int
AS
BEGIN
    SET NOCOUNT ON
    IF EXISTS (SELECT 1 FROM ActCompanySetup WHERE EntityID = @EntityID AND CompanyID = @CompanyID)
        UPDATE ActCompanySetup SET LifeAndHealth_ActChartOfAcctID = NULLIF(@LifeAndHealth_ActChartOfAcctID, 0)
        WHERE EntityID = @EntityID AND CompanyID = @CompanyID
    ELSE
        INSERT INTO ActCompanySetup (EntityID, CompanyID, LifeAndHealth_ActChartOfAcctID)
        VALUES (@EntityID, @CompanyID, NULLIF(@LifeAndHealth_ActChartOfAcctID, 0))
END
GO

-- A company's commission defaults, replaced by the grid: C1 ActTransactionListID, C2 ActTrnSubTypeListID,
-- C3 PolLOBID, C4 BillType, C5 CompanyProduct, C6 CommPct.
CREATE PROCEDURE sACT_CompanyCommDefaultsSetup_Post
    @EntityID int,
    @CompanyID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    DELETE FROM ActCompanyCommDefault WHERE EntityID = @EntityID AND CompanyID = @CompanyID
    INSERT INTO ActCompanyCommDefault (EntityID, CompanyID, ActTransactionListID, ActTrnSubTypeListID, PolLOBID, BillType, CompanyProduct, CommPct)
    SELECT @EntityID, @CompanyID, CAST(C1 AS int), CAST(C2 AS int), CAST(C3 AS int), C4, C5, CAST(ISNULL(C6, '0') AS money) FROM #Grid
END
GO

-- A producer's commission defaults, replaced by the grid: C1 CompanyID, C2 ActTransactionListID,
-- C3 PolLOBID, C4 TermType, C5 CommPct.
CREATE PROCEDURE sACT_EmployeeCommDefaultsSetup_Post
    @EntityID int,
    @CommDfltEmployeeID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    DELETE FROM ActEmployeeCommDefault WHERE EntityID = @EntityID AND EmployeeID = @CommDfltEmployeeID
    INSERT INTO ActEmployeeCommDefault (EntityID, EmployeeID, CompanyID, ActTransactionListID, PolLOBID, TermType, CommPct)
    SELECT @EntityID, @CommDfltEmployeeID, CAST(C1 AS int), CAST(C2 AS int), CAST(C3 AS int), C4, CAST(ISNULL(C5, '0') AS money) FROM #Grid
END
GO

-- An employee's check template ('WH' list; @ActAEListID 0 adds one) and its withholdings, replaced by the
-- grid: C1 ActChartOfAcctID, C2 Description, C3 Amount, C4 Pct (of the gross), C5 PromptInd.
CREATE PROCEDURE sACT_EmployeeCheckWithholdings_Post
    @EntityID int,
    @ChkWHEmployeeID int,
    @ActAEListID int,
    @Description varchar(50),
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    IF ISNULL(@ActAEListID, 0) = 0
    BEGIN
        INSERT INTO ActAEList (EntityID, AETypeRef, Description, EmployeeID) VALUES (@EntityID, 'WH', @Description, @ChkWHEmployeeID)
        SET @ActAEListID = SCOPE_IDENTITY()
    END
    ELSE
        UPDATE ActAEList SET Description = @Description, EmployeeID = @ChkWHEmployeeID WHERE ActAEListID = @ActAEListID AND EntityID = @EntityID
    DELETE FROM ActAEDetail WHERE ActAEListID = @ActAEListID
    INSERT INTO ActAEDetail (ActAEListID, ActChartOfAcctID, Description, Amount, Pct, PromptInd)
    SELECT @ActAEListID, CAST(C1 AS int), C2, CAST(C3 AS money), CAST(C4 AS money), dbo.fACT_Flag(C5) FROM #Grid
END
GO

-- Deletes an employee's check template with its withholdings.
CREATE PROCEDURE sACT_EmployeeCheckWithholdings_Del
    @EntityID int,
    @ActAEListID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM ActAEDetail WHERE ActAEListID IN (SELECT ActAEListID FROM ActAEList WHERE ActAEListID = @ActAEListID AND EntityID = @EntityID)
    DELETE FROM ActAEList WHERE ActAEListID = @ActAEListID AND EntityID = @EntityID
END
GO

-- Saves an automated (recurring) journal entry ('AE' list; @ActAEListID 0 adds one) that runs until
-- @DurationDt: grid C1 ActChartOfAcctID, C2 Amount (debit positive), C3 ActBranchID, C4 ActDivisionID,
-- C5 ActDepartmentID, C6 Description.
CREATE PROCEDURE sACT_AutomatedEntries_Save
    @EntityID int,
    @ActAEListID int,
    @Description varchar(50),
    @DurationDt datetime,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    IF ISNULL(@ActAEListID, 0) = 0
    BEGIN
        INSERT INTO ActAEList (EntityID, AETypeRef, Description, DurationDt) VALUES (@EntityID, 'AE', @Description, @DurationDt)
        SET @ActAEListID = SCOPE_IDENTITY()
    END
    ELSE
        UPDATE ActAEList SET Description = @Description, DurationDt = @DurationDt WHERE ActAEListID = @ActAEListID AND EntityID = @EntityID
    DELETE FROM ActAEDetail WHERE ActAEListID = @ActAEListID
    INSERT INTO ActAEDetail (ActAEListID, ActChartOfAcctID, Amount, ActBranchID, ActDivisionID, ActDepartmentID, Description)
    SELECT @ActAEListID, CAST(C1 AS int), CAST(ISNULL(C2, '0') AS money), CAST(C3 AS int), CAST(C4 AS int), CAST(C5 AS int), C6 FROM #Grid
END
GO

-- The accounting periods: grid C1 ActPeriodID (empty for a new one), C2 FiscalYear, C3 PeriodNo,
-- C4 StartDt, C5 EndDt, C6 ClosedInd.
CREATE PROCEDURE sACT_AccountingPeriods_Save
    @EntityID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    UPDATE P SET FiscalYear = CAST(G.C2 AS int), PeriodNo = CAST(G.C3 AS int), StartDt = CONVERT(datetime, G.C4),
        EndDt = CONVERT(datetime, G.C5), ClosedInd = dbo.fACT_Flag(G.C6)
    FROM ActPeriod P JOIN #Grid G ON CAST(G.C1 AS int) = P.ActPeriodID
    WHERE P.EntityID = @EntityID
    INSERT INTO ActPeriod (EntityID, FiscalYear, PeriodNo, StartDt, EndDt, ClosedInd)
    SELECT @EntityID, CAST(C2 AS int), CAST(C3 AS int), CONVERT(datetime, C4), CONVERT(datetime, C5), dbo.fACT_Flag(C6)
    FROM #Grid WHERE ISNULL(CAST(C1 AS int), 0) = 0
END
GO

-- The general defaults: grid C1 DefaultID, C2 value (see the DefaultIDs above).
CREATE PROCEDURE sACT_GeneralDefaults_Save
    @EntityID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    DELETE FROM ActSystemDefault WHERE EntityID = @EntityID AND DefaultID IN (SELECT CAST(C1 AS int) FROM #Grid)
    INSERT INTO ActSystemDefault (EntityID, DefaultID, DefaultGroup, DefaultValue)
    SELECT @EntityID, CAST(C1 AS int), 'General', C2 FROM #Grid
END
GO

-- The sales defaults: grid C1 DefaultID, C2 value.
CREATE PROCEDURE sACT_SalesDefaults_Save
    @EntityID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    DELETE FROM ActSystemDefault WHERE EntityID = @EntityID AND DefaultID IN (SELECT CAST(C1 AS int) FROM #Grid)
    INSERT INTO ActSystemDefault (EntityID, DefaultID, DefaultGroup, DefaultValue)
    SELECT @EntityID, CAST(C1 AS int), 'Sales', C2 FROM #Grid
END
GO

CREATE PROCEDURE sACT_Financials_Save
    @EntityID int,
    @DirectBillPost smallint,
    @DirectBillProducer smallint,
    @AgencyBillPost smallint,
    @AgencyBillProducer smallint,
    @PayablePost smallint,
    @ReconDBill bit,
    @ReconProd bit
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM ActEntitySetup WHERE EntityID = @EntityID
    INSERT INTO ActEntitySetup (EntityID, DirectBillPost, DirectBillProducer, AgencyBillPost, AgencyBillProducer, PayablePost, ReconDBill, ReconProd)
    VALUES (@EntityID, @DirectBillPost, @DirectBillProducer, @AgencyBillPost, @AgencyBillProducer, @PayablePost, @ReconDBill, @ReconProd)
END
GO

-- The general ledger beginning balances as entered: grid C1 ActChartOfAcctID, C2 Amount (debit positive).
CREATE PROCEDURE sACT_GLBegBalances_Save
    @EntityID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    DELETE FROM ActGLBegBalance WHERE EntityID = @EntityID
    INSERT INTO ActGLBegBalance (EntityID, ActChartOfAcctID, Amount)
    SELECT @EntityID, CAST(C1 AS int), CAST(C2 AS money) FROM #Grid WHERE C2 IS NOT NULL
END
GO

-- The lists of the set-up screens. Each grid is the whole list: rows with an ID are updated, rows
-- without one added, and entries left out of the grid made inactive (documents still name them).

-- Payment terms: C1 ActPymtTermListID, C2 Description, C3 DueDays, C4 DiscountPct, C5 DiscountDays, C6 ActiveInd.
CREATE PROCEDURE sACT_PaymentTerms_Post
    @EntityID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    UPDATE ActPymtTermList SET ActiveInd = 0 WHERE EntityID = @EntityID
        AND ActPymtTermListID NOT IN (SELECT CAST(C1 AS int) FROM #Grid WHERE C1 IS NOT NULL)
    UPDATE L SET Description = G.C2, DueDays = CAST(G.C3 AS int), DiscountPct = CAST(G.C4 AS money), DiscountDays = CAST(G.C5 AS int),
        ActiveInd = dbo.fACT_Flag(G.C6)
    FROM ActPymtTermList L JOIN #Grid G ON CAST(G.C1 AS int) = L.ActPymtTermListID
    WHERE L.EntityID = @EntityID
    INSERT INTO ActPymtTermList (EntityID, Description, DueDays, DiscountPct, DiscountDays, ActiveInd)
    SELECT @EntityID, C2, CAST(C3 AS int), CAST(C4 AS money), CAST(C5 AS int), dbo.fACT_Flag(C6) FROM #Grid WHERE ISNULL(CAST(C1 AS int), 0) = 0
END
GO

-- Payment types: C1 ActPayTypeListID, C2 Description, C3 ActiveInd.
CREATE PROCEDURE sACT_PaymentTypes_Post
    @EntityID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    UPDATE ActPayTypeList SET ActiveInd = 0 WHERE EntityID = @EntityID
        AND ActPayTypeListID NOT IN (SELECT CAST(C1 AS int) FROM #Grid WHERE C1 IS NOT NULL)
    UPDATE L SET Description = G.C2, ActiveInd = dbo.fACT_Flag(G.C3)
    FROM ActPayTypeList L JOIN #Grid G ON CAST(G.C1 AS int) = L.ActPayTypeListID
    WHERE L.EntityID = @EntityID
    INSERT INTO ActPayTypeList (EntityID, Description, ActiveInd)
    SELECT @EntityID, C2, dbo.fACT_Flag(C3) FROM #Grid WHERE ISNULL(CAST(C1 AS int), 0) = 0
END
GO

-- Campaign messages (invoice messages with CampaignInd): C1 ActInvMessageListID, C2 Message, C3 ActiveInd.
CREATE PROCEDURE sACT_CampaignTypes_Post
    @EntityID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    UPDATE ActInvMessageList SET ActiveInd = 0 WHERE EntityID = @EntityID AND CampaignInd = 1
        AND ActInvMessageListID NOT IN (SELECT CAST(C1 AS int) FROM #Grid WHERE C1 IS NOT NULL)
    UPDATE L SET Message = G.C2, ActiveInd = dbo.fACT_Flag(G.C3)
    FROM ActInvMessageList L JOIN #Grid G ON CAST(G.C1 AS int) = L.ActInvMessageListID
    WHERE L.EntityID = @EntityID AND L.CampaignInd = 1
    INSERT INTO ActInvMessageList (EntityID, CampaignInd, Message, ActiveInd)
    SELECT @EntityID, 1, C2, dbo.fACT_Flag(C3) FROM #Grid WHERE ISNULL(CAST(C1 AS int), 0) = 0
END
GO

-- Invoice messages: C1 ActInvMessageListID, C2 Message, C3 ActiveInd.
CREATE PROCEDURE sACT_InvoiceMessageTypes_Post
    @EntityID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    UPDATE ActInvMessageList SET ActiveInd = 0 WHERE EntityID = @EntityID AND CampaignInd = 0
        AND ActInvMessageListID NOT IN (SELECT CAST(C1 AS int) FROM #Grid WHERE C1 IS NOT NULL)
    UPDATE L SET Message = G.C2, ActiveInd = dbo.fACT_Flag(G.C3)
    FROM ActInvMessageList L JOIN #Grid G ON CAST(G.C1 AS int) = L.ActInvMessageListID
    WHERE L.EntityID = @EntityID AND L.CampaignInd = 0
    INSERT INTO ActInvMessageList (EntityID, CampaignInd, Message, ActiveInd)
    SELECT @EntityID, 0, C2, dbo.fACT_Flag(C3) FROM #Grid WHERE ISNULL(CAST(C1 AS int), 0) = 0
END
GO

-- Transaction types: C1 ActTransactionListID, C2 TrnType, C3 Description, C4 BillTypeRef, C5 ActiveInd.
CREATE PROCEDURE sACT_TransactionList_Post
    @EntityID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    UPDATE ActTransactionList SET ActiveInd = 0 WHERE EntityID = @EntityID
        AND ActTransactionListID NOT IN (SELECT CAST(C1 AS int) FROM #Grid WHERE C1 IS NOT NULL)
    UPDATE L SET TrnType = G.C2, Description = G.C3, BillTypeRef = G.C4, ActiveInd = dbo.fACT_Flag(G.C5)
    FROM ActTransactionList L JOIN #Grid G ON CAST(G.C1 AS int) = L.ActTransactionListID
    WHERE L.EntityID = @EntityID
    INSERT INTO ActTransactionList (EntityID, TrnType, Description, BillTypeRef, ActiveInd)
    SELECT @EntityID, C2, C3, C4, dbo.fACT_Flag(C5) FROM #Grid WHERE ISNULL(CAST(C1 AS int), 0) = 0
END
GO

-- Transaction sub types: C1 ActTrnSubTypeListID, C2 ActTransactionListID, C3 Description, C4 ActiveInd.
CREATE PROCEDURE sACT_TrnSubTypeList_Post
    @EntityID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    UPDATE ActTrnSubTypeList SET ActiveInd = 0 WHERE EntityID = @EntityID
        AND ActTrnSubTypeListID NOT IN (SELECT CAST(C1 AS int) FROM #Grid WHERE C1 IS NOT NULL)
    UPDATE L SET ActTransactionListID = CAST(G.C2 AS int), Description = G.C3, ActiveInd = dbo.fACT_Flag(G.C4)
    FROM ActTrnSubTypeList L JOIN #Grid G ON CAST(G.C1 AS int) = L.ActTrnSubTypeListID
    WHERE L.EntityID = @EntityID
    INSERT INTO ActTrnSubTypeList (EntityID, ActTransactionListID, Description, ActiveInd)
    SELECT @EntityID, CAST(C2 AS int), C3, dbo.fACT_Flag(C4) FROM #Grid WHERE ISNULL(CAST(C1 AS int), 0) = 0
END
GO

-- The ACORD transaction types linked to a transaction type, replaced by the grid: C1 TrnType (the
-- ACORD code), C2 Description.
CREATE PROCEDURE sACT_AcordTrnLinking_Post
    @EntityID int,
    @ActTransactionListID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    DELETE FROM ActAcordTrnLink WHERE EntityID = @EntityID AND ActTransactionListID = @ActTransactionListID
    INSERT INTO ActAcordTrnLink (EntityID, ActTransactionListID, TrnType, Description)
    SELECT @EntityID, @ActTransactionListID, C1, C2 FROM #Grid WHERE C1 IS NOT NULL
END
GO

-- The ACORD transaction types linked to a transaction type.
CREATE PROCEDURE sACT_frmTrnLink_LoadData
    @EntityID int,
    @ActTransactionListID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT L.ActAcordTrnLinkID, L.ActTransactionListID, T.TrnType AS TransactionType, L.TrnType, L.Description
    FROM ActAcordTrnLink L JOIN ActTransactionList T ON T.ActTransactionListID = L.ActTransactionListID
    WHERE L.EntityID = @EntityID AND L.ActTransactionListID = @ActTransactionListID
    ORDER BY L.TrnType
END
GO

-- 1 when the ACORD transaction type is already linked to another transaction type.
CREATE PROCEDURE sACT_DoesAcordTrnLinkAlreadyExist
    @EntityID int,
    @ActTransactionListID int,
    @TrnType varchar(3),
    @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 0
    IF EXISTS (SELECT 1 FROM ActAcordTrnLink WHERE EntityID = @EntityID AND TrnType = @TrnType AND ActTransactionListID <> @ActTransactionListID)
        SET @Result = 1
END
GO

-- An account's budget per period: grid C1 ActPeriodID, C2 Amount.
CREATE PROCEDURE sACT_Budget_Post
    @EntityID int,
    @ActChartOfAcctID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    DELETE FROM ActBudget WHERE EntityID = @EntityID AND ActChartOfAcctID = @ActChartOfAcctID
        AND ActPeriodID IN (SELECT CAST(C1 AS int) FROM #Grid)
    INSERT INTO ActBudget (EntityID, ActChartOfAcctID, ActPeriodID, Amount)
    SELECT @EntityID, @ActChartOfAcctID, CAST(C1 AS int), CAST(ISNULL(C2, '0') AS money) FROM #Grid
END
GO

-- An account's budget for the fiscal year that starts on @FiscalStartDt: each period with its budget
-- and what was posted to the account in it.
CREATE PROCEDURE sACT_frmBudget_LoadBudget
    @EntityID int,
    @ActChartOfAcctID int,
    @FiscalStartDt datetime
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @FiscalYear int
    SELECT @FiscalYear = FiscalYear FROM ActPeriod WHERE EntityID = @EntityID AND @FiscalStartDt >= StartDt AND @FiscalStartDt < DATEADD(day, 1, EndDt)
    SELECT ActChartOfAcctID, AcctNo, AcctName FROM ActChartOfAcct WHERE ActChartOfAcctID = @ActChartOfAcctID AND EntityID = @EntityID
    SELECT P.ActPeriodID, P.FiscalYear, P.PeriodNo, P.StartDt, P.EndDt,
        CAST(ISNULL((SELECT SUM(B.Amount) FROM ActBudget B WHERE B.ActPeriodID = P.ActPeriodID AND B.ActChartOfAcctID = @ActChartOfAcctID), 0) AS money) AS BudgetAmt,
        CAST(ISNULL((SELECT SUM(D.Amount) FROM ActGLDetail D JOIN ActGLTransaction T ON T.ActGLTransactionID = D.ActGLTransactionID
            WHERE D.ActChartOfAcctID = @ActChartOfAcctID AND T.TrnDt >= P.StartDt AND T.TrnDt < DATEADD(day, 1, P.EndDt)), 0) AS money) AS ActualAmt
    FROM ActPeriod P WHERE P.EntityID = @EntityID AND P.FiscalYear = @FiscalYear
    ORDER BY P.PeriodNo
END
GO

-- An account's balances: the account, then each period with what was posted in it and the balance at
-- its end.
CREATE PROCEDURE sACT_frmBalance_LoadBalances
    @EntityID int,
    @ActChartOfAcctID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT ActChartOfAcctID, AcctNo, AcctName, AssetTypeRef, BalTypeRef,
        CAST(dbo.fACT_AcctBalance(ActChartOfAcctID, '9000-12-31') AS money) AS Balance
    FROM ActChartOfAcct WHERE ActChartOfAcctID = @ActChartOfAcctID AND EntityID = @EntityID
    SELECT P.ActPeriodID, P.FiscalYear, P.PeriodNo, P.StartDt, P.EndDt,
        CAST(ISNULL((SELECT SUM(D.Amount) FROM ActGLDetail D JOIN ActGLTransaction T ON T.ActGLTransactionID = D.ActGLTransactionID
            WHERE D.ActChartOfAcctID = @ActChartOfAcctID AND T.TrnDt >= P.StartDt AND T.TrnDt < DATEADD(day, 1, P.EndDt)), 0) AS money) AS NetChange,
        CAST(dbo.fACT_AcctBalance(@ActChartOfAcctID, P.EndDt) AS money) AS EndingBalance
    FROM ActPeriod P WHERE P.EntityID = @EntityID
    ORDER BY P.StartDt
END
GO

-- A company: its profile and GL set-up, then its commission defaults.
CREATE PROCEDURE sACT_frmCompany_SelCompanyInfo
    @EntityID int,
    @CompanyID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT P.ProfileID AS CompanyID, P.Code, P.FullName AS CompanyName, S.LifeAndHealth_ActChartOfAcctID, A.AcctNo AS LifeAndHealthAcctNo
    FROM vACT_Profile P
    LEFT JOIN ActCompanySetup S ON S.CompanyID = P.ProfileID AND S.EntityID = @EntityID
    LEFT JOIN ActChartOfAcct A ON A.ActChartOfAcctID = S.LifeAndHealth_ActChartOfAcctID
    WHERE P.ProfileID = @CompanyID
    SELECT C.ActCompanyCommDefaultID, C.ActTransactionListID, T.Description AS TransactionType, C.ActTrnSubTypeListID,
        C.PolLOBID, C.BillType, C.CompanyProduct, C.CommPct
    FROM ActCompanyCommDefault C LEFT JOIN ActTransactionList T ON T.ActTransactionListID = C.ActTransactionListID
    WHERE C.EntityID = @EntityID AND C.CompanyID = @CompanyID
    ORDER BY C.ActCompanyCommDefaultID
END
GO

-- A vendor: its profile and set-up, its default expense allocation, and its unpaid bills.
CREATE PROCEDURE sACT_frmVendor_SelVendorInfo
    @EntityID int,
    @VendorID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT P.ProfileID AS VendorID, P.Code, P.FullName AS VendorName, S.ActPymtTermListID, T.Description AS PaymentTerm, S.AccountNo
    FROM vACT_Profile P
    LEFT JOIN ActVendorSetup S ON S.VendorID = P.ProfileID AND S.EntityID = @EntityID
    LEFT JOIN ActPymtTermList T ON T.ActPymtTermListID = S.ActPymtTermListID
    WHERE P.ProfileID = @VendorID
    SELECT L.ActAEListID, L.Description AS Allocation, D.ActChartOfAcctID, A.AcctNo, A.AcctName, D.Pct,
        D.ActBranchID, D.ActDivisionID, D.ActDepartmentID, D.Description
    FROM ActAEList L JOIN ActAEDetail D ON D.ActAEListID = L.ActAEListID
    LEFT JOIN ActChartOfAcct A ON A.ActChartOfAcctID = D.ActChartOfAcctID
    WHERE L.EntityID = @EntityID AND L.VendorID = @VendorID AND L.AETypeRef = 'VA'
    ORDER BY L.ActAEListID, D.ActAEDetailID
    SELECT ActAPOpenID, InvNo, TrnDt, DueDt, Description, BillAmt, CAST(dbo.fACT_APOpenBalance(ActAPOpenID) AS money) AS Balance
    FROM ActAPOpen WHERE EntityID = @EntityID AND VendorID = @VendorID AND dbo.fACT_APOpenBalance(ActAPOpenID) <> 0
    ORDER BY DueDt, ActAPOpenID
END
GO

-- An employee: the employee, its commission defaults, and its check templates with their withholdings.
CREATE PROCEDURE sACT_frmEmployee_SelEmployeeInfo
    @EntityID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT EmployeeID, UserName, FullName, ProfileID, BranchID FROM vSYS_Employee WHERE EmployeeID = @EmployeeID
    SELECT C.ActEmployeeCommDefaultID, C.CompanyID, P.FullName AS CompanyName, C.ActTransactionListID, C.PolLOBID, C.TermType, C.CommPct
    FROM ActEmployeeCommDefault C LEFT JOIN vACT_Profile P ON P.ProfileID = C.CompanyID
    WHERE C.EntityID = @EntityID AND C.EmployeeID = @EmployeeID
    ORDER BY C.ActEmployeeCommDefaultID
    SELECT L.ActAEListID, L.Description AS Template, D.ActChartOfAcctID, A.AcctName, D.Description, D.Amount, D.Pct, D.PromptInd
    FROM ActAEList L LEFT JOIN ActAEDetail D ON D.ActAEListID = L.ActAEListID
    LEFT JOIN ActChartOfAcct A ON A.ActChartOfAcctID = D.ActChartOfAcctID
    WHERE L.EntityID = @EntityID AND L.EmployeeID = @EmployeeID AND L.AETypeRef = 'WH'
    ORDER BY L.ActAEListID, D.ActAEDetailID
END
GO

-- The account set-up screen for one party (@LoadID, of @TrnPartyType): a vendor ('V') with its
-- allocation, an employee ('E') with its commission defaults or, for @ExtraParameter 'WH', its check
-- templates, a company ('I') with its set-up and commission defaults, a bank account ('B') with its
-- check templates.
CREATE PROCEDURE sACT_frmAcctSetup_LoadSetupData
    @EntityID int,
    @LoadID int,
    @TrnPartyType char(1),
    @ExtraParameter varchar(3)
AS
BEGIN
    SET NOCOUNT ON
    IF @TrnPartyType = 'V'
    BEGIN
        SELECT P.ProfileID AS VendorID, P.FullName AS VendorName, S.ActPymtTermListID, S.AccountNo
        FROM vACT_Profile P LEFT JOIN ActVendorSetup S ON S.VendorID = P.ProfileID AND S.EntityID = @EntityID
        WHERE P.ProfileID = @LoadID
        SELECT D.ActChartOfAcctID, D.Pct, D.ActBranchID, D.ActDivisionID, D.ActDepartmentID, D.Description
        FROM ActAEList L JOIN ActAEDetail D ON D.ActAEListID = L.ActAEListID
        WHERE L.EntityID = @EntityID AND L.VendorID = @LoadID AND L.AETypeRef = 'VA'
            AND L.ActAEListID = (SELECT MIN(L2.ActAEListID) FROM ActAEList L2 WHERE L2.EntityID = @EntityID AND L2.VendorID = @LoadID AND L2.AETypeRef = 'VA')
        ORDER BY D.ActAEDetailID
    END
    ELSE IF @TrnPartyType = 'E'
    BEGIN
        SELECT EmployeeID, FullName FROM vSYS_Employee WHERE EmployeeID = @LoadID
        IF @ExtraParameter = 'WH'
            SELECT L.ActAEListID, L.Description AS Template, D.ActChartOfAcctID, D.Description, D.Amount, D.Pct, D.PromptInd
            FROM ActAEList L LEFT JOIN ActAEDetail D ON D.ActAEListID = L.ActAEListID
            WHERE L.EntityID = @EntityID AND L.EmployeeID = @LoadID AND L.AETypeRef = 'WH'
            ORDER BY L.ActAEListID, D.ActAEDetailID
        ELSE
            SELECT CompanyID, ActTransactionListID, PolLOBID, TermType, CommPct FROM ActEmployeeCommDefault
            WHERE EntityID = @EntityID AND EmployeeID = @LoadID ORDER BY ActEmployeeCommDefaultID
    END
    ELSE IF @TrnPartyType = 'I'
    BEGIN
        SELECT P.ProfileID AS CompanyID, P.FullName AS CompanyName, S.LifeAndHealth_ActChartOfAcctID
        FROM vACT_Profile P LEFT JOIN ActCompanySetup S ON S.CompanyID = P.ProfileID AND S.EntityID = @EntityID
        WHERE P.ProfileID = @LoadID
        SELECT ActTransactionListID, ActTrnSubTypeListID, PolLOBID, BillType, CompanyProduct, CommPct FROM ActCompanyCommDefault
        WHERE EntityID = @EntityID AND CompanyID = @LoadID ORDER BY ActCompanyCommDefaultID
    END
    ELSE IF @TrnPartyType = 'B'
    BEGIN
        SELECT ActChartOfAcctID, AcctNo, AcctName, BankID, BankAcctNo, TransitNo, NextChkNo FROM ActChartOfAcct
        WHERE ActChartOfAcctID = @LoadID AND EntityID = @EntityID
        SELECT ActCheckTemplateID, Description, RPXName, DefaultInd FROM ActCheckTemplate
        WHERE Bank_ActChartOfAcctID = @LoadID AND EntityID = @EntityID ORDER BY ActCheckTemplateID
    END
    ELSE
        RAISERROR('Unknown party type %s.', 16, 1, @TrnPartyType)
END
GO

-- The accounting tools screen, one tab: TERMS, PAYTYPES, MESSAGES, CAMPAIGNS, TRNTYPES (with the sub
-- types), PERIODS, GENERAL and SALES (defaults), FINANCIAL, BEGBAL (GL beginning balances), AE (the
-- automated entries, with the lines of @ActAEListID).
CREATE PROCEDURE sACT_frmTool_SelSetupInfo
    @EntityID int,
    @Tab varchar(10),
    @ActAEListID int
AS
BEGIN
    SET NOCOUNT ON
    IF @Tab = 'TERMS'
        SELECT ActPymtTermListID, Description, DueDays, DiscountPct, DiscountDays, ActiveInd FROM ActPymtTermList
        WHERE EntityID = @EntityID ORDER BY Description
    ELSE IF @Tab = 'PAYTYPES'
        SELECT ActPayTypeListID, Description, ActiveInd FROM ActPayTypeList WHERE EntityID = @EntityID ORDER BY Description
    ELSE IF @Tab = 'MESSAGES' OR @Tab = 'CAMPAIGNS'
        SELECT ActInvMessageListID, Message, ActiveInd FROM ActInvMessageList
        WHERE EntityID = @EntityID AND CampaignInd = CASE WHEN @Tab = 'CAMPAIGNS' THEN 1 ELSE 0 END ORDER BY Message
    ELSE IF @Tab = 'TRNTYPES'
    BEGIN
        SELECT ActTransactionListID, TrnType, Description, BillTypeRef, ActiveInd FROM ActTransactionList
        WHERE EntityID = @EntityID ORDER BY TrnType
        SELECT ActTrnSubTypeListID, ActTransactionListID, Description, ActiveInd FROM ActTrnSubTypeList
        WHERE EntityID = @EntityID ORDER BY ActTransactionListID, Description
    END
    ELSE IF @Tab = 'PERIODS'
        SELECT ActPeriodID, FiscalYear, PeriodNo, StartDt, EndDt, ClosedInd FROM ActPeriod WHERE EntityID = @EntityID ORDER BY StartDt
    ELSE IF @Tab = 'GENERAL' OR @Tab = 'SALES'
        SELECT DefaultID, DefaultValue FROM ActSystemDefault
        WHERE EntityID = @EntityID AND DefaultGroup = CASE WHEN @Tab = 'SALES' THEN 'Sales' ELSE 'General' END ORDER BY DefaultID
    ELSE IF @Tab = 'FINANCIAL'
        SELECT DirectBillPost, DirectBillProducer, AgencyBillPost, AgencyBillProducer, PayablePost, ReconDBill, ReconProd
        FROM ActEntitySetup WHERE EntityID = @EntityID
    ELSE IF @Tab = 'BEGBAL'
        SELECT A.ActChartOfAcctID, A.AcctNo, A.AcctName, A.BalTypeRef, B.Amount
        FROM ActChartOfAcct A LEFT JOIN ActGLBegBalance B ON B.ActChartOfAcctID = A.ActChartOfAcctID AND B.EntityID = @EntityID
        WHERE A.EntityID = @EntityID ORDER BY A.AcctNo
    ELSE IF @Tab = 'AE'
    BEGIN
        SELECT ActAEListID, Description, DurationDt FROM ActAEList WHERE EntityID = @EntityID AND AETypeRef = 'AE' ORDER BY Description
        SELECT D.ActAEDetailID, D.ActChartOfAcctID, A.AcctNo, A.AcctName, D.Amount, D.ActBranchID, D.ActDivisionID, D.ActDepartmentID, D.Description
        FROM ActAEDetail D JOIN ActAEList L ON L.ActAEListID = D.ActAEListID
        LEFT JOIN ActChartOfAcct A ON A.ActChartOfAcctID = D.ActChartOfAcctID
        WHERE L.EntityID = @EntityID AND D.ActAEListID = @ActAEListID ORDER BY D.ActAEDetailID
    END
    ELSE
        RAISERROR('Unknown tab %s.', 16, 1, @Tab)
END
GO

-- The entries of a drop-down list by name (ID, Description): PaymentTerms, PaymentTypes,
-- InvoiceMessages, CampaignTypes, TransactionTypes, TrnSubTypes, ChartOfAccounts, BankAccounts,
-- AutomatedEntries, Vendors, Banks, Branches, Divisions, Departments, Employees. Inactive entries are
-- left out but for @InactiveListID (the one a record still names).
CREATE PROCEDURE sACT_ComboBoxLoadList
    @EntityID int,
    @ListName varchar(100),
    @InactiveListID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #List (ID int, Description varchar(255), ActiveInd bit)
    IF @ListName = 'PaymentTerms'
        INSERT INTO #List SELECT ActPymtTermListID, Description, ActiveInd FROM ActPymtTermList WHERE EntityID = @EntityID
    ELSE IF @ListName = 'PaymentTypes'
        INSERT INTO #List SELECT ActPayTypeListID, Description, ActiveInd FROM ActPayTypeList WHERE EntityID = @EntityID
    ELSE IF @ListName = 'InvoiceMessages' OR @ListName = 'CampaignTypes'
        INSERT INTO #List SELECT ActInvMessageListID, Message, ActiveInd FROM ActInvMessageList
        WHERE EntityID = @EntityID AND CampaignInd = CASE WHEN @ListName = 'CampaignTypes' THEN 1 ELSE 0 END
    ELSE IF @ListName = 'TransactionTypes'
        INSERT INTO #List SELECT ActTransactionListID, TrnType + ' - ' + Description, ActiveInd FROM ActTransactionList WHERE EntityID = @EntityID
    ELSE IF @ListName = 'TrnSubTypes'
        INSERT INTO #List SELECT ActTrnSubTypeListID, Description, ActiveInd FROM ActTrnSubTypeList WHERE EntityID = @EntityID
    ELSE IF @ListName = 'ChartOfAccounts'
        INSERT INTO #List SELECT ActChartOfAcctID, CAST(AcctNo AS varchar(12)) + ' - ' + AcctName, ActiveInd FROM ActChartOfAcct WHERE EntityID = @EntityID
    ELSE IF @ListName = 'BankAccounts'
        INSERT INTO #List SELECT ActChartOfAcctID, CAST(AcctNo AS varchar(12)) + ' - ' + AcctName, ActiveInd FROM ActChartOfAcct
        WHERE EntityID = @EntityID AND AssetTypeRef = 'BK'
    ELSE IF @ListName = 'AutomatedEntries'
        INSERT INTO #List SELECT ActAEListID, Description, 1 FROM ActAEList WHERE EntityID = @EntityID AND AETypeRef = 'AE'
    ELSE IF @ListName = 'Vendors'
        INSERT INTO #List SELECT ProfileID, FullName, 1 FROM vACT_Profile WHERE ProfileClassID = 4
    ELSE IF @ListName = 'Banks'
        INSERT INTO #List SELECT ProfileID, FullName, 1 FROM vACT_Profile WHERE ProfileClassID = 5
    ELSE IF @ListName = 'Branches'
        INSERT INTO #List SELECT B.BranchID, P.FullName, 1 FROM Branch B LEFT JOIN vACT_Profile P ON P.ProfileID = B.ProfileID WHERE B.EntityID = @EntityID
    ELSE IF @ListName = 'Divisions'
        INSERT INTO #List SELECT DivisionID, Description, 1 FROM Division
    ELSE IF @ListName = 'Departments'
        INSERT INTO #List SELECT DepartmentID, Description, 1 FROM Department
    ELSE IF @ListName = 'Employees'
        INSERT INTO #List SELECT EmployeeID, FullName, 1 FROM vSYS_Employee
    ELSE
    BEGIN
        RAISERROR('Unknown list %s.', 16, 1, @ListName)
        RETURN 1
    END
    SELECT ID, Description FROM #List WHERE ActiveInd = 1 OR ID = @InactiveListID ORDER BY Description
END
GO

-- ===== Invoices (CAccounting.InvoicesAndDirectAdvances, .Postings, .ScreenInformation, .RecordInformation) =====

-- The invoice number a new invoice gets when none is given: one above the highest numeric one.
CREATE FUNCTION dbo.fACT_NextInvNo (@EntityID int) RETURNS varchar(10)
AS
BEGIN
    DECLARE @Last int
    SELECT @Last = MAX(CASE WHEN ISNUMERIC(InvNo) = 1 AND CHARINDEX('.', InvNo) = 0 THEN CAST(InvNo AS int) END)
    FROM ActARSale WHERE EntityID = @EntityID
    RETURN CAST(ISNULL(@Last, 0) + 1 AS varchar(10))
END
GO

-- Adds an invoice: the sale, its lines (grid C1 PolTrackingID, C2 ActTransactionListID, C3 CompanyID,
-- C4 Description, C5 Amount, C6 CommAmt (the agency's commission), C7 ProducerCommAmt), the client's
-- receivable and the producer's commission, posted on @PostDt: receivable debited with the amount,
-- commission income credited with the commission, premium payable with the rest, and the producer's
-- commission expensed against producer commission payable. An empty @InvNo takes the next number; a
-- number already used, or a closed period, is refused.
CREATE PROCEDURE sACT_Invoice_Add
    @EntityID int,
    @TrnDt datetime,
    @DueDt datetime,
    @InvNo varchar(10),
    @PostDt datetime,
    @InstallmentGrp int,
    @Amount money,
    @ClientID int,
    @EmployeeID int,
    @ProducerID int,
    @InvTypeRef char(2),
    @BillTo varchar(500),
    @InvMessageListID int,
    @InvMessageListID_Campaign int,
    @SpecialCd varchar(10),
    @InvDescription varchar(255),
    @Note varchar(500),
    @GridData text,
    @ActAROpenID int OUTPUT,
    @ActARSaleID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int, @CommAmt money, @ProdAmt money
    SET @InvNo = ISNULL(NULLIF(LTRIM(RTRIM(@InvNo)), ''), dbo.fACT_NextInvNo(@EntityID))
    IF EXISTS (SELECT 1 FROM ActARSale WHERE EntityID = @EntityID AND InvNo = @InvNo)
    BEGIN
        RAISERROR('Invoice number %s has already been used.', 16, 1, @InvNo)
        RETURN 1
    END
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    SELECT @CommAmt = ISNULL(SUM(CAST(C6 AS money)), 0), @ProdAmt = ISNULL(SUM(CAST(C7 AS money)), 0) FROM #Grid
    IF ISNULL(@ProducerID, 0) = 0 SET @ProdAmt = 0
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money, ActBranchID int, ActDivisionID int, ActDepartmentID int, Description varchar(255))
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 1), @Amount)
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 4), -@CommAmt)
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 3), @CommAmt - @Amount)
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 6), @ProdAmt)
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 5), -@ProdAmt)
    SET @PostDt = ISNULL(@PostDt, @TrnDt)
    EXEC @rc = sACT_GL_Write @EntityID, 'IN', @PostDt, @InvDescription, @InvNo, @EmployeeID, 0, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    INSERT INTO ActARSale (EntityID, InvTypeRef, ClientID, InvNo, TrnDt, DueDt, PostDt, InstallmentGrp, Amount, ProducerID, BillTo,
        InvMessageListID, InvMessageListID_Campaign, SpecialCd, InvDescription, Note, ActGLTransactionID, EmployeeID, EnteredDt)
    VALUES (@EntityID, ISNULL(NULLIF(@InvTypeRef, ''), 'IN'), @ClientID, @InvNo, @TrnDt, @DueDt, @PostDt, NULLIF(@InstallmentGrp, 0), @Amount,
        NULLIF(@ProducerID, 0), @BillTo, NULLIF(@InvMessageListID, 0), NULLIF(@InvMessageListID_Campaign, 0), @SpecialCd, @InvDescription,
        @Note, @GLID, @EmployeeID, GETDATE())
    SET @ActARSaleID = SCOPE_IDENTITY()
    INSERT INTO ActARSaleDetail (ActARSaleID, PolTrackingID, ActTransactionListID, CompanyID, Description, Amount, CommAmt, ProducerCommAmt)
    SELECT @ActARSaleID, CAST(C1 AS int), CAST(C2 AS int), CAST(C3 AS int), C4, CAST(ISNULL(C5, '0') AS money), CAST(C6 AS money), CAST(C7 AS money)
    FROM #Grid ORDER BY RowNo
    INSERT INTO ActAROpen (EntityID, ClientID, TypeRef, ActARSaleID, InvNo, TrnDt, DueDt, Amount, Description, PolTrackingID, ActGLTransactionID, EmployeeID, EnteredDt)
    SELECT @EntityID, @ClientID, 'IN', @ActARSaleID, @InvNo, @TrnDt, @DueDt, @Amount, @InvDescription,
        (SELECT MIN(CAST(C1 AS int)) FROM #Grid), @GLID, @EmployeeID, GETDATE()
    SET @ActAROpenID = SCOPE_IDENTITY()
    IF @ProdAmt <> 0
        INSERT INTO ActProducerComm (EntityID, ProducerID, ActARSaleID, Amount) VALUES (@EntityID, @ProducerID, @ActARSaleID, @ProdAmt)
END
GO

-- Edits the invoice @CurrentActARSaleID with the fields and lines of sACT_Invoice_Add, posting it anew.
-- Refuses an invoice number another invoice has, less than has been paid on it, and an invoice or date
-- in a closed period.
CREATE PROCEDURE sACT_Invoice_Edit
    @EntityID int,
    @TrnDt datetime,
    @DueDt datetime,
    @InvNo varchar(10),
    @PostDt datetime,
    @InstallmentGrp int,
    @Amount money,
    @CurrentActARSaleID int,
    @ClientID int,
    @EmployeeID int,
    @ProducerID int,
    @InvTypeRef char(2),
    @BillTo varchar(500),
    @InvMessageListID int,
    @InvMessageListID_Campaign int,
    @SpecialCd varchar(10),
    @InvDescription varchar(255),
    @Note varchar(500),
    @GridData text,
    @ActAROpenID int OUTPUT,
    @ActARSaleID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int, @OldGLID int, @OldPostDt datetime, @CommAmt money, @ProdAmt money, @Paid money
    SELECT @OldGLID = ActGLTransactionID, @OldPostDt = PostDt FROM ActARSale
    WHERE ActARSaleID = @CurrentActARSaleID AND EntityID = @EntityID AND InvTypeRef NOT IN ('DB', 'DA')
    IF @OldPostDt IS NULL
    BEGIN
        RAISERROR('Invoice %d was not found.', 16, 1, @CurrentActARSaleID)
        RETURN 1
    END
    IF EXISTS (SELECT 1 FROM ActARSale WHERE EntityID = @EntityID AND InvNo = @InvNo AND ActARSaleID <> @CurrentActARSaleID)
    BEGIN
        RAISERROR('Invoice number %s has already been used.', 16, 1, @InvNo)
        RETURN 1
    END
    SELECT @Paid = ISNULL(SUM(P.Amount), 0) FROM ActARApply P JOIN ActAROpen O ON O.ActAROpenID = P.ActAROpenID
    WHERE O.ActARSaleID = @CurrentActARSaleID
    IF @Paid > @Amount
    BEGIN
        RAISERROR('More has been paid on the invoice than its new amount.', 16, 1)
        RETURN 1
    END
    IF dbo.fACT_IsClosedDate(@EntityID, @OldPostDt) = 1
    BEGIN
        RAISERROR('The invoice is posted in a closed accounting period.', 16, 1)
        RETURN 1
    END
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    SELECT @CommAmt = ISNULL(SUM(CAST(C6 AS money)), 0), @ProdAmt = ISNULL(SUM(CAST(C7 AS money)), 0) FROM #Grid
    IF ISNULL(@ProducerID, 0) = 0 SET @ProdAmt = 0
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money, ActBranchID int, ActDivisionID int, ActDepartmentID int, Description varchar(255))
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 1), @Amount)
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 4), -@CommAmt)
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 3), @CommAmt - @Amount)
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 6), @ProdAmt)
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 5), -@ProdAmt)
    SET @PostDt = ISNULL(@PostDt, @TrnDt)
    EXEC @rc = sACT_GL_Write @EntityID, 'IN', @PostDt, @InvDescription, @InvNo, @EmployeeID, 0, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    EXEC sACT_GL_Delete @EntityID, @OldGLID
    SET @ActARSaleID = @CurrentActARSaleID
    UPDATE ActARSale SET InvTypeRef = ISNULL(NULLIF(@InvTypeRef, ''), 'IN'), ClientID = @ClientID, InvNo = @InvNo, TrnDt = @TrnDt,
        DueDt = @DueDt, PostDt = @PostDt, InstallmentGrp = NULLIF(@InstallmentGrp, 0), Amount = @Amount, ProducerID = NULLIF(@ProducerID, 0),
        BillTo = @BillTo, InvMessageListID = NULLIF(@InvMessageListID, 0), InvMessageListID_Campaign = NULLIF(@InvMessageListID_Campaign, 0),
        SpecialCd = @SpecialCd, InvDescription = @InvDescription, Note = @Note, ActGLTransactionID = @GLID, EmployeeID = @EmployeeID
    WHERE ActARSaleID = @ActARSaleID
    DELETE FROM ActARSaleDetail WHERE ActARSaleID = @ActARSaleID
    INSERT INTO ActARSaleDetail (ActARSaleID, PolTrackingID, ActTransactionListID, CompanyID, Description, Amount, CommAmt, ProducerCommAmt)
    SELECT @ActARSaleID, CAST(C1 AS int), CAST(C2 AS int), CAST(C3 AS int), C4, CAST(ISNULL(C5, '0') AS money), CAST(C6 AS money), CAST(C7 AS money)
    FROM #Grid ORDER BY RowNo
    UPDATE ActAROpen SET ClientID = @ClientID, InvNo = @InvNo, TrnDt = @TrnDt, DueDt = @DueDt, Amount = @Amount, Description = @InvDescription,
        PolTrackingID = (SELECT MIN(CAST(C1 AS int)) FROM #Grid), ActGLTransactionID = @GLID
    WHERE ActARSaleID = @ActARSaleID
    SELECT @ActAROpenID = MIN(ActAROpenID) FROM ActAROpen WHERE ActARSaleID = @ActARSaleID
    DELETE FROM ActProducerComm WHERE ActARSaleID = @ActARSaleID AND PostGrp IS NULL
    IF @ProdAmt <> 0
        INSERT INTO ActProducerComm (EntityID, ProducerID, ActARSaleID, Amount) VALUES (@EntityID, @ProducerID, @ActARSaleID, @ProdAmt)
END
GO

-- Deletes an invoice with its lines, receivable, producer commission and posting. Refuses one that has
-- been paid on or is posted in a closed period.
CREATE PROCEDURE sACT_Invoice_Del
    @EntityID int,
    @ActARSaleID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int
    IF EXISTS (SELECT 1 FROM ActARApply P JOIN ActAROpen O ON O.ActAROpenID = P.ActAROpenID WHERE O.ActARSaleID = @ActARSaleID)
    BEGIN
        RAISERROR('Payments have been applied to the invoice; it cannot be deleted.', 16, 1)
        RETURN 1
    END
    SELECT @GLID = ActGLTransactionID FROM ActARSale WHERE ActARSaleID = @ActARSaleID AND EntityID = @EntityID
    EXEC @rc = sACT_GL_Delete @EntityID, @GLID
    IF @rc <> 0 RETURN 1
    DELETE FROM ActProducerComm WHERE ActARSaleID = @ActARSaleID AND EntityID = @EntityID
    DELETE FROM ActAROpen WHERE ActARSaleID = @ActARSaleID AND EntityID = @EntityID
    DELETE FROM ActARSaleDetail WHERE ActARSaleID IN (SELECT ActARSaleID FROM ActARSale WHERE ActARSaleID = @ActARSaleID AND EntityID = @EntityID)
    DELETE FROM ActARSale WHERE ActARSaleID = @ActARSaleID AND EntityID = @EntityID
END
GO

-- An invoice: its header with the client, producer and balance, its lines, and what has been paid on it.
CREATE PROCEDURE sACT_frmCLInv_SelInvoiceInfo
    @EntityID int,
    @ActARSaleID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT S.ActARSaleID, O.ActAROpenID, S.InvNo, S.InvTypeRef, S.ClientID, C.FullName AS ClientName, S.TrnDt, S.DueDt, S.PostDt,
        S.InstallmentGrp, S.Amount, CAST(ISNULL(dbo.fACT_AROpenBalance(O.ActAROpenID), 0) AS money) AS Balance, S.ProducerID,
        E.FullName AS ProducerName, S.BillTo, S.InvMessageListID, S.InvMessageListID_Campaign, S.SpecialCd, S.InvDescription, S.Note,
        S.PrintedInd, S.ActGLTransactionID
    FROM ActARSale S
    LEFT JOIN ActAROpen O ON O.ActAROpenID = (SELECT MIN(O2.ActAROpenID) FROM ActAROpen O2 WHERE O2.ActARSaleID = S.ActARSaleID)
    LEFT JOIN vACT_Profile C ON C.ProfileID = S.ClientID
    LEFT JOIN vSYS_Employee E ON E.EmployeeID = S.ProducerID
    WHERE S.ActARSaleID = @ActARSaleID AND S.EntityID = @EntityID
    SELECT D.ActARSaleDetailID, D.PolTrackingID, P.PolicyNo, D.ActTransactionListID, T.TrnType, D.CompanyID, C.FullName AS CompanyName,
        D.Description, D.Amount, D.CommAmt, D.ProducerCommAmt
    FROM ActARSaleDetail D JOIN ActARSale S ON S.ActARSaleID = D.ActARSaleID
    LEFT JOIN PolTracking PT ON PT.PolTrackingID = D.PolTrackingID
    LEFT JOIN Policy P ON P.PolicyID = PT.PolicyID
    LEFT JOIN ActTransactionList T ON T.ActTransactionListID = D.ActTransactionListID
    LEFT JOIN vACT_Profile C ON C.ProfileID = D.CompanyID
    WHERE D.ActARSaleID = @ActARSaleID AND S.EntityID = @EntityID
    ORDER BY D.ActARSaleDetailID
    SELECT A.ActARApplyID, A.ActARPaymentID, R.CheckNo, R.TrnDt AS ReceiptDt, A.ApplyDt, A.Amount
    FROM ActARApply A JOIN ActAROpen O ON O.ActAROpenID = A.ActAROpenID
    LEFT JOIN ActARPayment R ON R.ActARPaymentID = A.ActARPaymentID
    WHERE O.ActARSaleID = @ActARSaleID AND O.EntityID = @EntityID
    ORDER BY A.ActARApplyID
END
GO

-- The defaults of a new invoice for a client (or the client of the policy version @PolTrackingID): the
-- bill-to name and address, the policy's producer, the next invoice number, today's date and a due date
-- @UserPref3 days on, the invoice message @UserPref1 and campaign message @UserPref2; then the line
-- of the policy version, with the commission of the company's and producer's defaults.
CREATE PROCEDURE sACT_frmCLInv_NewInvoiceDefaults
    @EntityID int,
    @PolTrackingID int,
    @ClientID int,
    @InvTypeRef char(2),
    @UserPref1 int,
    @UserPref2 int,
    @UserPref3 int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Today datetime, @ProducerID int, @CompanyID int, @PolLOBID int, @Premium money, @PolicyNo varchar(25), @CommPct money, @ProdPct money
    SET @Today = CONVERT(datetime, CONVERT(varchar(10), GETDATE(), 120))
    SELECT @ClientID = CASE WHEN ISNULL(@ClientID, 0) = 0 THEN P.Client_ProfileID ELSE @ClientID END, @ProducerID = P.Prod_EmployeeID,
        @CompanyID = N.ProfileID, @PolLOBID = P.PolLOBID, @Premium = P.Premium, @PolicyNo = P.PolicyNo
    FROM PolTracking T JOIN Policy P ON P.PolicyID = T.PolicyID LEFT JOIN CompanyNAIC N ON N.CompanyNAICID = P.CompanyNAICID
    WHERE T.PolTrackingID = @PolTrackingID
    SELECT @CommPct = MAX(CommPct) FROM ActCompanyCommDefault WHERE EntityID = @EntityID AND CompanyID = @CompanyID
        AND ISNULL(PolLOBID, 0) IN (0, ISNULL(@PolLOBID, 0)) AND ISNULL(BillType, 'AB') IN ('AB', '')
    SELECT @ProdPct = MAX(CommPct) FROM ActEmployeeCommDefault WHERE EntityID = @EntityID AND EmployeeID = @ProducerID
        AND ISNULL(CompanyID, 0) IN (0, ISNULL(@CompanyID, 0)) AND ISNULL(PolLOBID, 0) IN (0, ISNULL(@PolLOBID, 0))
    SELECT C.ProfileID AS ClientID, C.FullName AS ClientName,
        C.FullName + ISNULL(CHAR(13) + A.Addr1, '') + ISNULL(CHAR(13) + A.Addr2, '') + ISNULL(CHAR(13) + A.City + ', ' + A.State + ' ' + A.ZipCode, '') AS BillTo,
        @ProducerID AS ProducerID, E.FullName AS ProducerName, ISNULL(NULLIF(@InvTypeRef, ''), 'IN') AS InvTypeRef, dbo.fACT_NextInvNo(@EntityID) AS InvNo,
        @Today AS TrnDt, DATEADD(day, ISNULL(@UserPref3, 0), @Today) AS DueDt, @Today AS PostDt,
        NULLIF(@UserPref1, 0) AS InvMessageListID, M.Message AS InvMessage, NULLIF(@UserPref2, 0) AS InvMessageListID_Campaign, CM.Message AS CampaignMessage
    FROM vACT_Profile C
    LEFT JOIN vACT_ProfileAddress A ON A.ProfileID = C.ProfileID
    LEFT JOIN vSYS_Employee E ON E.EmployeeID = @ProducerID
    LEFT JOIN ActInvMessageList M ON M.ActInvMessageListID = @UserPref1
    LEFT JOIN ActInvMessageList CM ON CM.ActInvMessageListID = @UserPref2
    WHERE C.ProfileID = @ClientID
    SELECT @PolTrackingID AS PolTrackingID, @PolicyNo AS PolicyNo, @CompanyID AS CompanyID, C.FullName AS CompanyName,
        'Policy ' + @PolicyNo AS Description, @Premium AS Amount,
        CAST(ROUND(@Premium * ISNULL(@CommPct, 0) / 100, 2) AS money) AS CommAmt,
        CAST(ROUND(@Premium * ISNULL(@CommPct, 0) / 100 * ISNULL(@ProdPct, 0) / 100, 2) AS money) AS ProducerCommAmt
    FROM PolTracking T LEFT JOIN vACT_Profile C ON C.ProfileID = @CompanyID
    WHERE T.PolTrackingID = @PolTrackingID
END
GO

-- An invoice to print: the agency (with @UseAgencyBillingAddress the entity's address, else the address
-- of the producer's branch), the client, the invoice with its messages and balance; then its lines.
CREATE PROCEDURE sRPT_Invoice
    @EntityID int,
    @ActARSaleID int,
    @UseAgencyBillingAddress bit
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @AgencyProfileID int
    SELECT @AgencyProfileID = ProfileID FROM Entity WHERE EntityID = @EntityID
    IF ISNULL(@UseAgencyBillingAddress, 0) = 0
        SELECT @AgencyProfileID = ISNULL(B.ProfileID, @AgencyProfileID) FROM ActARSale S
        JOIN Employee E ON E.EmployeeID = S.ProducerID JOIN Branch B ON B.BranchID = E.BranchID
        WHERE S.ActARSaleID = @ActARSaleID
    SELECT G.FullName AS AgencyName, GA.Addr1 AS AgencyAddr1, GA.Addr2 AS AgencyAddr2, GA.City AS AgencyCity, GA.State AS AgencyState,
        GA.ZipCode AS AgencyZipCode, S.ActARSaleID, S.InvNo, S.InvTypeRef, S.TrnDt, S.DueDt, S.ClientID, C.FullName AS ClientName, S.BillTo,
        S.Amount, CAST(ISNULL(dbo.fACT_AROpenBalance(O.ActAROpenID), 0) AS money) AS Balance, E.FullName AS ProducerName,
        M.Message AS InvMessage, CM.Message AS CampaignMessage, S.InvDescription, S.SpecialCd
    FROM ActARSale S
    LEFT JOIN ActAROpen O ON O.ActAROpenID = (SELECT MIN(O2.ActAROpenID) FROM ActAROpen O2 WHERE O2.ActARSaleID = S.ActARSaleID)
    LEFT JOIN vACT_Profile G ON G.ProfileID = @AgencyProfileID
    LEFT JOIN vACT_ProfileAddress GA ON GA.ProfileID = @AgencyProfileID
    LEFT JOIN vACT_Profile C ON C.ProfileID = S.ClientID
    LEFT JOIN vSYS_Employee E ON E.EmployeeID = S.ProducerID
    LEFT JOIN ActInvMessageList M ON M.ActInvMessageListID = S.InvMessageListID
    LEFT JOIN ActInvMessageList CM ON CM.ActInvMessageListID = S.InvMessageListID_Campaign
    WHERE S.ActARSaleID = @ActARSaleID AND S.EntityID = @EntityID
    SELECT D.ActARSaleDetailID, P.PolicyNo, T.Description AS TransactionType, C.FullName AS CompanyName, D.Description, D.Amount, D.CommAmt
    FROM ActARSaleDetail D JOIN ActARSale S ON S.ActARSaleID = D.ActARSaleID
    LEFT JOIN PolTracking PT ON PT.PolTrackingID = D.PolTrackingID
    LEFT JOIN Policy P ON P.PolicyID = PT.PolicyID
    LEFT JOIN ActTransactionList T ON T.ActTransactionListID = D.ActTransactionListID
    LEFT JOIN vACT_Profile C ON C.ProfileID = D.CompanyID
    WHERE D.ActARSaleID = @ActARSaleID AND S.EntityID = @EntityID
    ORDER BY D.ActARSaleDetailID
END
GO

CREATE PROCEDURE sACT_frmGridView_MarkInvoiceAsPrinted
    @EntityID int,
    @ActARSaleID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE ActARSale SET PrintedInd = 1 WHERE ActARSaleID = @ActARSaleID AND EntityID = @EntityID
END
GO

-- The pay plan of an invoice: the invoices of its installment group (or the invoice alone), by due date,
-- with what is still owed on each.
CREATE PROCEDURE sACT_frmPayPlan_LoadPayPlan
    @EntityID int,
    @ActARSaleID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Grp int
    SELECT @Grp = InstallmentGrp FROM ActARSale WHERE ActARSaleID = @ActARSaleID AND EntityID = @EntityID
    SELECT S.ActARSaleID, O.ActAROpenID, S.InstallmentGrp, S.InvNo, S.TrnDt, S.DueDt, S.Amount,
        CAST(ISNULL(dbo.fACT_AROpenBalance(O.ActAROpenID), 0) AS money) AS Balance
    FROM ActARSale S LEFT JOIN ActAROpen O ON O.ActARSaleID = S.ActARSaleID
    WHERE S.EntityID = @EntityID AND (S.ActARSaleID = @ActARSaleID OR (@Grp IS NOT NULL AND S.InstallmentGrp = @Grp))
    ORDER BY S.DueDt, S.ActARSaleID
END
GO

-- ===== Receipts, deposits and miscellaneous bank transactions (CAccounting.ScreenInformation, .PrintingAndVendorPayables, .VendorBillsAndChartOfAccounts, .Postings, .InvoicesAndDirectAdvances, .SetupListsAndBankReconciliation) =====

-- A new receipt from a party: the party with its unapplied credit, then what it can be applied to
-- (a client's open items, or a company's direct bill entries not yet reconciled); the items whose IDs
-- are in @RecData (grid C1) are applied in full.
CREATE PROCEDURE sACT_frmReceipt_NewReceiptDetails
    @EntityID int,
    @TrnPartyType char(1),
    @TrnPartyID int,
    @RecData varchar(8000)
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @RecData
    SELECT @TrnPartyType AS TrnPartyType, P.ProfileID AS TrnPartyID, P.FullName AS PartyName, A.Addr1, A.Addr2, A.City, A.State, A.ZipCode,
        CAST(ISNULL((SELECT SUM(R.UnapplyAmt) FROM ActARPayment R WHERE R.EntityID = @EntityID AND R.TrnPartyID = P.ProfileID
            AND R.TrnPartyType = @TrnPartyType AND R.NSFInd = 0), 0) AS money) AS UnappliedCredit
    FROM vACT_Profile P LEFT JOIN vACT_ProfileAddress A ON A.ProfileID = P.ProfileID
    WHERE P.ProfileID = @TrnPartyID
    IF @TrnPartyType = 'C'
        SELECT O.ActAROpenID, O.ActARSaleID, O.TypeRef, O.InvNo, O.TrnDt, O.DueDt, O.Description, O.Amount,
            CAST(dbo.fACT_AROpenBalance(O.ActAROpenID) AS money) AS Balance,
            CAST(CASE WHEN O.ActAROpenID IN (SELECT CAST(C1 AS int) FROM #Grid) THEN dbo.fACT_AROpenBalance(O.ActAROpenID) ELSE 0 END AS money) AS ApplyAmt
        FROM ActAROpen O
        WHERE O.EntityID = @EntityID AND O.ClientID = @TrnPartyID AND dbo.fACT_AROpenBalance(O.ActAROpenID) <> 0
        ORDER BY O.DueDt, O.ActAROpenID
    ELSE IF @TrnPartyType = 'I'
        SELECT S.ActARSaleID, S.ClientID, C.FullName AS ClientName, S.TrnDt, S.DBPremiumAmt, S.TotalCommAmt,
            CAST(CASE WHEN S.ActARSaleID IN (SELECT CAST(C1 AS int) FROM #Grid) THEN S.TotalCommAmt ELSE 0 END AS money) AS ApplyAmt
        FROM ActARSale S LEFT JOIN vACT_Profile C ON C.ProfileID = S.ClientID
        WHERE S.EntityID = @EntityID AND S.InvTypeRef = 'DB' AND S.CompanyID = @TrnPartyID AND S.DBRecPostGrp IS NULL
        ORDER BY S.TrnDt, S.ActARSaleID
END
GO

-- A receipt: the receipt with its party and deposit, what it was applied to, and the lines of its
-- posting (@ActGLTransactionID, or the receipt's own when 0).
CREATE PROCEDURE sACT_frmReceipt_LoadReceiptDetails
    @EntityID int,
    @TrnPartyType char(1),
    @TrnPartyID int,
    @ActARPaymentID int,
    @ActGLTransactionID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT R.ActARPaymentID, R.TrnPartyType, R.TrnPartyID, P.FullName AS PartyName, R.CheckNo, R.TrnDt, R.ReceiptAmt, R.UnapplyAmt,
        R.Bank_ActChartOfAcctID, R.Payer, R.ActPayTypeListID, T.Description AS PayType, R.AltAddress, R.MVR_ActChartOfAcctID, R.MVRAmt,
        R.Misc_ActChartOfAcctID, R.MiscAmt, R.DBill_ActChartOfAcctID, R.DBillAmt, R.OI_ActChartOfAcctID, R.OIAmt, R.Note,
        R.ActBankTransactionID, B.TrnDt AS DepositDt, R.NSFInd, R.NSFDt, R.ActGLTransactionID
    FROM ActARPayment R
    LEFT JOIN vACT_Profile P ON P.ProfileID = R.TrnPartyID
    LEFT JOIN ActPayTypeList T ON T.ActPayTypeListID = R.ActPayTypeListID
    LEFT JOIN ActBankTransaction B ON B.ActBankTransactionID = R.ActBankTransactionID
    WHERE R.ActARPaymentID = @ActARPaymentID AND R.EntityID = @EntityID
    SELECT A.ActARApplyID, A.ActAROpenID, O.InvNo, O.TypeRef, O.DueDt, O.Amount AS ItemAmt, A.Amount AS AppliedAmt,
        CAST(dbo.fACT_AROpenBalance(O.ActAROpenID) AS money) AS Balance
    FROM ActARApply A JOIN ActAROpen O ON O.ActAROpenID = A.ActAROpenID
    WHERE A.ActARPaymentID = @ActARPaymentID AND A.EntityID = @EntityID
    ORDER BY A.ActARApplyID
    SELECT D.ActGLDetailID, D.ActChartOfAcctID, C.AcctNo, C.AcctName, D.Amount, D.ActBranchID, D.ActDivisionID, D.ActDepartmentID, D.Description
    FROM ActGLDetail D JOIN ActGLTransaction T ON T.ActGLTransactionID = D.ActGLTransactionID
    JOIN ActChartOfAcct C ON C.ActChartOfAcctID = D.ActChartOfAcctID
    WHERE T.EntityID = @EntityID AND T.ActGLTransactionID = CASE WHEN ISNULL(@ActGLTransactionID, 0) = 0
        THEN (SELECT R.ActGLTransactionID FROM ActARPayment R WHERE R.ActARPaymentID = @ActARPaymentID) ELSE @ActGLTransactionID END
    ORDER BY D.ActGLDetailID
END
GO

-- A receipt to print: the agency, the receipt and who paid it; then what it was applied to.
CREATE PROCEDURE sRPT_Receipt
    @EntityID int,
    @ActARPaymentID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT G.FullName AS AgencyName, GA.Addr1 AS AgencyAddr1, GA.Addr2 AS AgencyAddr2, GA.City AS AgencyCity, GA.State AS AgencyState,
        GA.ZipCode AS AgencyZipCode, R.ActARPaymentID, R.TrnDt, ISNULL(NULLIF(R.Payer, ''), P.FullName) AS Payer, PA.Addr1, PA.Addr2,
        PA.City, PA.State, PA.ZipCode, R.CheckNo, T.Description AS PayType, R.ReceiptAmt, R.UnapplyAmt, R.Note
    FROM ActARPayment R
    LEFT JOIN Entity N ON N.EntityID = R.EntityID
    LEFT JOIN vACT_Profile G ON G.ProfileID = N.ProfileID
    LEFT JOIN vACT_ProfileAddress GA ON GA.ProfileID = N.ProfileID
    LEFT JOIN vACT_Profile P ON P.ProfileID = R.TrnPartyID
    LEFT JOIN vACT_ProfileAddress PA ON PA.ProfileID = R.TrnPartyID
    LEFT JOIN ActPayTypeList T ON T.ActPayTypeListID = R.ActPayTypeListID
    WHERE R.ActARPaymentID = @ActARPaymentID AND R.EntityID = @EntityID
    SELECT O.InvNo, O.Description, O.DueDt, A.Amount AS AppliedAmt, CAST(dbo.fACT_AROpenBalance(O.ActAROpenID) AS money) AS Balance
    FROM ActARApply A JOIN ActAROpen O ON O.ActAROpenID = A.ActAROpenID
    WHERE A.ActARPaymentID = @ActARPaymentID AND A.EntityID = @EntityID
    ORDER BY A.ActARApplyID
END
GO

-- Deposits receipts (grid C1 ActARPaymentID) into a bank account: one bank transaction of their total,
-- posted from the undeposited funds to the bank. Refuses a receipt already deposited or returned NSF.
CREATE PROCEDURE sACT_Deposit_Post
    @EntityID int,
    @Bank_ActChartOfAcctID int,
    @TrnDt datetime,
    @GridData text,
    @ActBankTransactionID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int, @Total money, @Count int
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    IF EXISTS (SELECT 1 FROM #Grid G LEFT JOIN ActARPayment R ON R.ActARPaymentID = CAST(G.C1 AS int) AND R.EntityID = @EntityID
               WHERE R.ActARPaymentID IS NULL OR R.ActBankTransactionID IS NOT NULL OR R.NSFInd = 1)
    BEGIN
        RAISERROR('A receipt of the deposit is unknown, already deposited or returned NSF.', 16, 1)
        RETURN 1
    END
    SELECT @Total = ISNULL(SUM(ReceiptAmt), 0), @Count = COUNT(*) FROM ActARPayment WHERE ActARPaymentID IN (SELECT CAST(C1 AS int) FROM #Grid)
    IF @Count = 0
    BEGIN
        RAISERROR('The deposit has no receipts.', 16, 1)
        RETURN 1
    END
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money, ActBranchID int, ActDivisionID int, ActDepartmentID int, Description varchar(255))
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (@Bank_ActChartOfAcctID, @Total)
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 7), -@Total)
    EXEC @rc = sACT_GL_Write @EntityID, 'DP', @TrnDt, 'Deposit', NULL, NULL, 0, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    INSERT INTO ActBankTransaction (EntityID, Bank_ActChartOfAcctID, TrnTypeRef, TrnDt, Description, Amount, ActGLTransactionID)
    VALUES (@EntityID, @Bank_ActChartOfAcctID, 'DP', @TrnDt, 'Deposit', @Total, @GLID)
    SET @ActBankTransactionID = SCOPE_IDENTITY()
    UPDATE ActARPayment SET ActBankTransactionID = @ActBankTransactionID, Bank_ActChartOfAcctID = @Bank_ActChartOfAcctID
    WHERE ActARPaymentID IN (SELECT CAST(C1 AS int) FROM #Grid)
END
GO

-- Takes a deposit back: its receipts are undeposited again and its posting removed. Refuses a deposit
-- a posted bank reconciliation cleared, or one in a closed period.
CREATE PROCEDURE sACT_Deposit_UnPost
    @EntityID int,
    @ActBankTransactionID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int
    IF EXISTS (SELECT 1 FROM ActBankTransaction B JOIN ActBankRec R ON R.ActBankRecID = B.ActBankRecID
               WHERE B.ActBankTransactionID = @ActBankTransactionID AND R.PostedInd = 1)
    BEGIN
        RAISERROR('The deposit has been reconciled and cannot be unposted.', 16, 1)
        RETURN 1
    END
    SELECT @GLID = ActGLTransactionID FROM ActBankTransaction
    WHERE ActBankTransactionID = @ActBankTransactionID AND EntityID = @EntityID AND TrnTypeRef = 'DP'
    IF @GLID IS NULL
    BEGIN
        RAISERROR('Deposit %d was not found.', 16, 1, @ActBankTransactionID)
        RETURN 1
    END
    EXEC @rc = sACT_GL_Delete @EntityID, @GLID
    IF @rc <> 0 RETURN 1
    UPDATE ActARPayment SET ActBankTransactionID = NULL WHERE ActBankTransactionID = @ActBankTransactionID AND EntityID = @EntityID
    DELETE FROM ActBankTransaction WHERE ActBankTransactionID = @ActBankTransactionID
END
GO

-- A deposit slip: the bank account and the deposit, then its receipts.
CREATE PROCEDURE sRPT_BankDeposit
    @EntityID int,
    @ActBankTransactionID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT B.ActBankTransactionID, B.TrnDt, B.Amount, A.AcctNo, A.AcctName, K.FullName AS BankName, A.BankAcctNo, A.TransitNo,
        (SELECT COUNT(*) FROM ActARPayment R WHERE R.ActBankTransactionID = B.ActBankTransactionID) AS ReceiptCount
    FROM ActBankTransaction B JOIN ActChartOfAcct A ON A.ActChartOfAcctID = B.Bank_ActChartOfAcctID
    LEFT JOIN vACT_Profile K ON K.ProfileID = A.BankID
    WHERE B.ActBankTransactionID = @ActBankTransactionID AND B.EntityID = @EntityID
    SELECT R.ActARPaymentID, R.TrnDt, R.CheckNo, ISNULL(NULLIF(R.Payer, ''), P.FullName) AS Payer, T.Description AS PayType, R.ReceiptAmt
    FROM ActARPayment R LEFT JOIN vACT_Profile P ON P.ProfileID = R.TrnPartyID
    LEFT JOIN ActPayTypeList T ON T.ActPayTypeListID = R.ActPayTypeListID
    WHERE R.ActBankTransactionID = @ActBankTransactionID AND R.EntityID = @EntityID
    ORDER BY R.ActARPaymentID
END
GO

-- A deposit into a bank account from a GL account (e.g. interest): the bank debited, the account credited.
CREATE PROCEDURE sACT_MiscDeposit_Post
    @EntityID int,
    @TrnDt datetime,
    @RefNo varchar(20),
    @Bank_ActChartOfAcctID int,
    @Amount money,
    @Description varchar(20),
    @GL_ActChartOfAcctID int,
    @EmployeeID int,
    @ActBranchID int,
    @ActDivisionID int,
    @ActDepartmentID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money, ActBranchID int, ActDivisionID int, ActDepartmentID int, Description varchar(255))
    INSERT INTO #GL (ActChartOfAcctID, Amount, Description) VALUES (@Bank_ActChartOfAcctID, @Amount, @Description)
    INSERT INTO #GL (ActChartOfAcctID, Amount, ActBranchID, ActDivisionID, ActDepartmentID, Description)
    VALUES (@GL_ActChartOfAcctID, -@Amount, @ActBranchID, @ActDivisionID, @ActDepartmentID, @Description)
    EXEC @rc = sACT_GL_Write @EntityID, 'MD', @TrnDt, @Description, @RefNo, @EmployeeID, 0, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    INSERT INTO ActBankTransaction (EntityID, Bank_ActChartOfAcctID, TrnTypeRef, TrnDt, RefNo, Description, Amount, ActGLTransactionID, EmployeeID)
    VALUES (@EntityID, @Bank_ActChartOfAcctID, 'MD', @TrnDt, @RefNo, @Description, @Amount, @GLID, @EmployeeID)
END
GO

-- A withdrawal from a bank account to a GL account (e.g. bank charges): the account debited, the bank credited.
CREATE PROCEDURE sACT_MiscWithdrawal_Post
    @EntityID int,
    @TrnDt datetime,
    @RefNo varchar(20),
    @Bank_ActChartOfAcctID int,
    @Amount money,
    @Description varchar(20),
    @GL_ActChartOfAcctID int,
    @EmployeeID int,
    @ActBranchID int,
    @ActDivisionID int,
    @ActDepartmentID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money, ActBranchID int, ActDivisionID int, ActDepartmentID int, Description varchar(255))
    INSERT INTO #GL (ActChartOfAcctID, Amount, Description) VALUES (@Bank_ActChartOfAcctID, -@Amount, @Description)
    INSERT INTO #GL (ActChartOfAcctID, Amount, ActBranchID, ActDivisionID, ActDepartmentID, Description)
    VALUES (@GL_ActChartOfAcctID, @Amount, @ActBranchID, @ActDivisionID, @ActDepartmentID, @Description)
    EXEC @rc = sACT_GL_Write @EntityID, 'MW', @TrnDt, @Description, @RefNo, @EmployeeID, 0, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    INSERT INTO ActBankTransaction (EntityID, Bank_ActChartOfAcctID, TrnTypeRef, TrnDt, RefNo, Description, Amount, ActGLTransactionID, EmployeeID)
    VALUES (@EntityID, @Bank_ActChartOfAcctID, 'MW', @TrnDt, @RefNo, @Description, -@Amount, @GLID, @EmployeeID)
END
GO

-- A transfer between two bank accounts: one posting and a bank transaction on each side.
CREATE PROCEDURE sACT_MiscBankTransfer_Post
    @EntityID int,
    @TrnDt datetime,
    @RefNo varchar(20),
    @FromBank_ActChartOfAcctID int,
    @Amount money,
    @Description varchar(20),
    @ToBank_ActChartOfAcctID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money, ActBranchID int, ActDivisionID int, ActDepartmentID int, Description varchar(255))
    INSERT INTO #GL (ActChartOfAcctID, Amount, Description) VALUES (@FromBank_ActChartOfAcctID, -@Amount, @Description)
    INSERT INTO #GL (ActChartOfAcctID, Amount, Description) VALUES (@ToBank_ActChartOfAcctID, @Amount, @Description)
    EXEC @rc = sACT_GL_Write @EntityID, 'BT', @TrnDt, @Description, @RefNo, @EmployeeID, 0, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    INSERT INTO ActBankTransaction (EntityID, Bank_ActChartOfAcctID, TrnTypeRef, TrnDt, RefNo, Description, Amount, ActGLTransactionID, EmployeeID)
    VALUES (@EntityID, @FromBank_ActChartOfAcctID, 'BT', @TrnDt, @RefNo, @Description, -@Amount, @GLID, @EmployeeID)
    INSERT INTO ActBankTransaction (EntityID, Bank_ActChartOfAcctID, TrnTypeRef, TrnDt, RefNo, Description, Amount, ActGLTransactionID, EmployeeID)
    VALUES (@EntityID, @ToBank_ActChartOfAcctID, 'BT', @TrnDt, @RefNo, @Description, @Amount, @GLID, @EmployeeID)
END
GO

-- Unposts a miscellaneous deposit, withdrawal or transfer: its posting is reversed on @TrnDt and its
-- bank transactions voided (with reversing bank transactions where a posted reconciliation cleared them).
CREATE PROCEDURE sACT_MiscTransaction_Unpost
    @EntityID int,
    @OrigGLTransactionID int,
    @EmployeeID int,
    @TrnDt datetime
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int
    IF NOT EXISTS (SELECT 1 FROM ActGLTransaction WHERE ActGLTransactionID = @OrigGLTransactionID AND EntityID = @EntityID AND TrnTypeRef IN ('MD', 'MW', 'BT'))
    BEGIN
        RAISERROR('Transaction %d is not a miscellaneous bank transaction.', 16, 1, @OrigGLTransactionID)
        RETURN 1
    END
    EXEC @rc = sACT_GL_Reverse @EntityID, @OrigGLTransactionID, @TrnDt, @EmployeeID, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    INSERT INTO ActBankTransaction (EntityID, Bank_ActChartOfAcctID, TrnTypeRef, TrnDt, RefNo, Description, Amount, ActGLTransactionID, VoidInd, EmployeeID)
    SELECT B.EntityID, B.Bank_ActChartOfAcctID, B.TrnTypeRef, @TrnDt, B.RefNo, 'Reversal: ' + ISNULL(B.Description, ''), -B.Amount, @GLID,
        CASE WHEN R.PostedInd = 1 THEN 0 ELSE 1 END, @EmployeeID
    FROM ActBankTransaction B LEFT JOIN ActBankRec R ON R.ActBankRecID = B.ActBankRecID
    WHERE B.ActGLTransactionID = @OrigGLTransactionID
    UPDATE ActBankTransaction SET VoidInd = 1 WHERE ActGLTransactionID = @OrigGLTransactionID
END
GO

-- A miscellaneous bank transaction: the bank side and the posting's other side (account and branch,
-- division, department), and whether it was voided or reconciled.
CREATE PROCEDURE sACT_frmBankTrn_SelMiscTrnDetails
    @EntityID int,
    @ActBankTransactionID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT B.ActBankTransactionID, B.TrnTypeRef, B.TrnDt, B.RefNo, B.Description, B.Amount, B.Bank_ActChartOfAcctID, A.AcctName AS BankAcctName,
        B.ActGLTransactionID, D.ActChartOfAcctID AS GL_ActChartOfAcctID, G.AcctNo AS GLAcctNo, G.AcctName AS GLAcctName, D.ActBranchID,
        D.ActDivisionID, D.ActDepartmentID, B.VoidInd, CAST(CASE WHEN R.PostedInd = 1 THEN 1 ELSE 0 END AS bit) AS ReconciledInd
    FROM ActBankTransaction B
    JOIN ActChartOfAcct A ON A.ActChartOfAcctID = B.Bank_ActChartOfAcctID
    LEFT JOIN ActGLDetail D ON D.ActGLDetailID = (SELECT MIN(D2.ActGLDetailID) FROM ActGLDetail D2
        WHERE D2.ActGLTransactionID = B.ActGLTransactionID AND D2.ActChartOfAcctID <> B.Bank_ActChartOfAcctID)
    LEFT JOIN ActChartOfAcct G ON G.ActChartOfAcctID = D.ActChartOfAcctID
    LEFT JOIN ActBankRec R ON R.ActBankRecID = B.ActBankRecID
    WHERE B.ActBankTransactionID = @ActBankTransactionID AND B.EntityID = @EntityID
END
GO

-- A direct advance: a client pays the agency a direct bill policy's premium (@Amount) and a fee, which
-- the agency advances to the policy's company. Posts, in one transaction, the client's sale ('DA') of
-- amount and fee (receivable against premium payable and fee income); unless @PymtNotReceivedInd, the
-- client's receipt (@RcptDocID) applied to it (undeposited funds against receivable); and with
-- @IssueCheckInd the check (@ChkDocID) to the company from @Bank_ActChartOfAcctID (premium payable
-- against the bank). Refuses a check number already used on the bank account and a closed period.
CREATE PROCEDURE sACT_DirectAdvance_Post
    @EntityID int,
    @ClientID int,
    @PolTrackingID int,
    @EmployeeID int,
    @TrnDt datetime,
    @Amount money,
    @Fee money,
    @Note varchar(50),
    @PymtNotReceivedInd bit,
    @RcptDocID varchar(20),
    @ActPayTypeListID int,
    @Deposit_ActChartOfAcctID int,
    @ActInvMessageListID int,
    @IssueCheckInd bit,
    @ChkDocID varchar(20),
    @PymtClassRef char(2),
    @Bank_ActChartOfAcctID int,
    @Memo varchar(100),
    @ActARSaleID int OUTPUT,
    @ActARPaymentID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int, @Total money, @CompanyID int, @PolicyNo varchar(25), @AROpenID int, @APPaymentID int
    SET @Total = @Amount + ISNULL(@Fee, 0)
    SELECT @CompanyID = N.ProfileID, @PolicyNo = P.PolicyNo
    FROM PolTracking T JOIN Policy P ON P.PolicyID = T.PolicyID LEFT JOIN CompanyNAIC N ON N.CompanyNAICID = P.CompanyNAICID
    WHERE T.PolTrackingID = @PolTrackingID
    IF @IssueCheckInd = 1 AND EXISTS (SELECT 1 FROM ActAPPayment WHERE EntityID = @EntityID AND Bank_ActChartOfAcctID = @Bank_ActChartOfAcctID AND CheckNo = @ChkDocID)
    BEGIN
        RAISERROR('Check number %s has already been used.', 16, 1, @ChkDocID)
        RETURN 1
    END
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money, ActBranchID int, ActDivisionID int, ActDepartmentID int, Description varchar(255))
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 1), @Total)
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 3), -@Amount)
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 11), -ISNULL(@Fee, 0))
    IF ISNULL(@PymtNotReceivedInd, 0) = 0
    BEGIN
        INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 7), @Total)
        INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 1), -@Total)
    END
    IF @IssueCheckInd = 1
    BEGIN
        INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 3), @Amount)
        INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (@Bank_ActChartOfAcctID, -@Amount)
    END
    EXEC @rc = sACT_GL_Write @EntityID, 'DA', @TrnDt, 'Direct advance', @PolicyNo, @EmployeeID, 0, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    INSERT INTO ActARSale (EntityID, InvTypeRef, ClientID, InvNo, TrnDt, DueDt, PostDt, Amount, CompanyID, PolTrackingID, InvMessageListID,
        InvDescription, Note, ActGLTransactionID, EmployeeID, EnteredDt)
    VALUES (@EntityID, 'DA', @ClientID, dbo.fACT_NextInvNo(@EntityID), @TrnDt, @TrnDt, @TrnDt, @Total, @CompanyID, NULLIF(@PolTrackingID, 0),
        NULLIF(@ActInvMessageListID, 0), 'Direct advance ' + ISNULL(@PolicyNo, ''), @Note, @GLID, @EmployeeID, GETDATE())
    SET @ActARSaleID = SCOPE_IDENTITY()
    INSERT INTO ActARSaleDetail (ActARSaleID, PolTrackingID, CompanyID, Description, Amount, CommAmt)
    VALUES (@ActARSaleID, NULLIF(@PolTrackingID, 0), @CompanyID, 'Premium', @Amount, 0)
    IF ISNULL(@Fee, 0) <> 0
        INSERT INTO ActARSaleDetail (ActARSaleID, Description, Amount, CommAmt) VALUES (@ActARSaleID, 'Fee', @Fee, 0)
    INSERT INTO ActAROpen (EntityID, ClientID, TypeRef, ActARSaleID, InvNo, TrnDt, DueDt, Amount, Description, PolTrackingID, ActGLTransactionID, EmployeeID, EnteredDt)
    SELECT @EntityID, @ClientID, 'IN', @ActARSaleID, InvNo, @TrnDt, @TrnDt, @Total, InvDescription, NULLIF(@PolTrackingID, 0), @GLID, @EmployeeID, GETDATE()
    FROM ActARSale WHERE ActARSaleID = @ActARSaleID
    SET @AROpenID = SCOPE_IDENTITY()
    SET @ActARPaymentID = NULL
    IF ISNULL(@PymtNotReceivedInd, 0) = 0
    BEGIN
        INSERT INTO ActARPayment (EntityID, TrnPartyID, TrnPartyType, CheckNo, TrnDt, ReceiptAmt, UnapplyAmt, Bank_ActChartOfAcctID, ActPayTypeListID,
            Note, ActGLTransactionID, EmployeeID, EnteredDt)
        VALUES (@EntityID, @ClientID, 'C', @RcptDocID, @TrnDt, @Total, 0, NULLIF(@Deposit_ActChartOfAcctID, 0), NULLIF(@ActPayTypeListID, 0),
            @Note, @GLID, @EmployeeID, GETDATE())
        SET @ActARPaymentID = SCOPE_IDENTITY()
        INSERT INTO ActARApply (EntityID, ActAROpenID, ActARPaymentID, Amount, ApplyDt) VALUES (@EntityID, @AROpenID, @ActARPaymentID, @Total, @TrnDt)
    END
    IF @IssueCheckInd = 1
    BEGIN
        INSERT INTO ActAPPayment (EntityID, Bank_ActChartOfAcctID, CheckNo, TrnPartyID, TrnPartyType, TrnDt, CheckAmt, PymtClassRef, Payee, Memo,
            BillMethodRef, ActGLTransactionID, EmployeeID, EnteredDt)
        SELECT @EntityID, @Bank_ActChartOfAcctID, @ChkDocID, @CompanyID, 'I', @TrnDt, @Amount, @PymtClassRef, FullName, @Memo, 'DB', @GLID, @EmployeeID, GETDATE()
        FROM (SELECT 1 AS One) X LEFT JOIN vACT_Profile P ON P.ProfileID = @CompanyID
        SET @APPaymentID = SCOPE_IDENTITY()
        INSERT INTO ActBankTransaction (EntityID, Bank_ActChartOfAcctID, TrnTypeRef, TrnDt, RefNo, Description, Amount, ActGLTransactionID, EmployeeID)
        VALUES (@EntityID, @Bank_ActChartOfAcctID, 'CK', @TrnDt, @ChkDocID, 'Direct advance ' + ISNULL(@PolicyNo, ''), -@Amount, @GLID, @EmployeeID)
        UPDATE ActAPPayment SET ActBankTransactionID = SCOPE_IDENTITY() WHERE ActAPPaymentID = @APPaymentID
    END
END
GO

-- ===== Checks, vendor bills, repeating bills and notes payable (CAccounting.ScreenInformation, .PrintingAndVendorPayables, .VendorBillsAndChartOfAccounts, .Postings, .InvoicesAndDirectAdvances, .Reconciliations) =====

-- Whether a check number is already used on a bank account.
CREATE FUNCTION dbo.fACT_CheckNoUsed (@EntityID int, @Bank_ActChartOfAcctID int, @CheckNo varchar(20)) RETURNS bit
AS
BEGIN
    DECLARE @Used bit
    SET @Used = 0
    IF EXISTS (SELECT 1 FROM ActAPPayment WHERE EntityID = @EntityID AND Bank_ActChartOfAcctID = @Bank_ActChartOfAcctID AND CheckNo = @CheckNo)
        SET @Used = 1
    RETURN @Used
END
GO

CREATE PROCEDURE sACT_HasCheckNumberAlreadyBeenUsed
    @EntityID int,
    @Bank_ActChartOfAcctID int,
    @CheckNo varchar(20),
    @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = dbo.fACT_CheckNoUsed(@EntityID, @Bank_ActChartOfAcctID, @CheckNo)
END
GO

-- Adds a check from a bank account to a party (@TrnPartyType). It pays the bills of @GridData1 (C1
-- ActAPOpenID, C2 Amount) and is distributed to the MVR, Misc, DBill and OI slots and to the lines of
-- @GridData2 (C1 ActChartOfAcctID, C2 Amount, C3 ActBranchID, C4 ActDivisionID, C5 ActDepartmentID,
-- C6 Description); the rest goes to the party's control account (client: receivable, vendor: payable,
-- company: premium payable, employee: producer commission payable, else miscellaneous expense). The
-- bank is credited with the check amount and its next check number moves on. An empty @CheckNo takes
-- the bank's next number; a number already used is refused, or with @Resequence replaced by the next
-- free one. A closed period is refused.
CREATE PROCEDURE sACT_Check_Add
    @EntityID int,
    @EmployeeID int,
    @CheckNo varchar(20),
    @TrnPartyID int,
    @TrnPartyType char(1),
    @TrnDt datetime,
    @CheckAmt money,
    @Bank_ActChartOfAcctID int,
    @PymtClassRefID int,
    @MVR_ActChartOfAcctID int,
    @MVRAmt money,
    @MVR_ActBranchID int,
    @MVR_ActDivisionID int,
    @MVR_ActDepartmentID int,
    @Misc_ActChartOfAcctID int,
    @MiscAmt money,
    @Misc_ActBranchID int,
    @Misc_ActDivisionID int,
    @Misc_ActDepartmentID int,
    @Payee varchar(100),
    @AltAddress varchar(255),
    @Memo varchar(100),
    @Note varchar(500),
    @BillMethodRef char(2),
    @DBill_ActChartOfAcctID int,
    @DBillAmt money,
    @DBill_ActBranchID int,
    @DBill_ActDivisionID int,
    @DBill_ActDepartmentID int,
    @OI_ActChartOfAcctID int,
    @OIAmt money,
    @OI_ActBranchID int,
    @OI_ActDivisionID int,
    @OI_ActDepartmentID int,
    @GridData1 text,
    @GridData2 text,
    @FromReconciliation bit,
    @Resequence bit,
    @ActAPPaymentID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int, @Next int, @Rest money
    SELECT @Next = ISNULL(NextChkNo, 1) FROM ActChartOfAcct WHERE ActChartOfAcctID = @Bank_ActChartOfAcctID AND EntityID = @EntityID
    IF @Next IS NULL
    BEGIN
        RAISERROR('Bank account %d was not found.', 16, 1, @Bank_ActChartOfAcctID)
        RETURN 1
    END
    SET @CheckNo = NULLIF(LTRIM(RTRIM(@CheckNo)), '')
    IF @CheckNo IS NOT NULL AND dbo.fACT_CheckNoUsed(@EntityID, @Bank_ActChartOfAcctID, @CheckNo) = 1 AND ISNULL(@Resequence, 0) = 0
    BEGIN
        RAISERROR('Check number %s has already been used.', 16, 1, @CheckNo)
        RETURN 1
    END
    IF @CheckNo IS NULL OR dbo.fACT_CheckNoUsed(@EntityID, @Bank_ActChartOfAcctID, @CheckNo) = 1
    BEGIN
        WHILE dbo.fACT_CheckNoUsed(@EntityID, @Bank_ActChartOfAcctID, CAST(@Next AS varchar(20))) = 1 SET @Next = @Next + 1
        SET @CheckNo = CAST(@Next AS varchar(20))
    END
    CREATE TABLE #Grid1 (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid1 EXEC sACT_GridRows @GridData1
    CREATE TABLE #Grid2 (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid2 EXEC sACT_GridRows @GridData2
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money, ActBranchID int, ActDivisionID int, ActDepartmentID int, Description varchar(255))
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (@Bank_ActChartOfAcctID, -@CheckAmt)
    INSERT INTO #GL (ActChartOfAcctID, Amount) SELECT dbo.fACT_DefaultAcct(@EntityID, 2), ISNULL(SUM(CAST(C2 AS money)), 0) FROM #Grid1
    INSERT INTO #GL VALUES (@MVR_ActChartOfAcctID, @MVRAmt, @MVR_ActBranchID, @MVR_ActDivisionID, @MVR_ActDepartmentID, 'MVR')
    INSERT INTO #GL VALUES (@Misc_ActChartOfAcctID, @MiscAmt, @Misc_ActBranchID, @Misc_ActDivisionID, @Misc_ActDepartmentID, 'Miscellaneous')
    INSERT INTO #GL VALUES (@DBill_ActChartOfAcctID, @DBillAmt, @DBill_ActBranchID, @DBill_ActDivisionID, @DBill_ActDepartmentID, 'Direct bill')
    INSERT INTO #GL VALUES (@OI_ActChartOfAcctID, @OIAmt, @OI_ActBranchID, @OI_ActDivisionID, @OI_ActDepartmentID, 'Other')
    INSERT INTO #GL SELECT CAST(C1 AS int), CAST(C2 AS money), CAST(C3 AS int), CAST(C4 AS int), CAST(C5 AS int), C6 FROM #Grid2
    SELECT @Rest = -SUM(ISNULL(Amount, 0)) FROM #GL
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID,
        CASE @TrnPartyType WHEN 'C' THEN 1 WHEN 'V' THEN 2 WHEN 'I' THEN 3 WHEN 'E' THEN 5 ELSE 13 END), @Rest)
    EXEC @rc = sACT_GL_Write @EntityID, 'CK', @TrnDt, @Payee, @CheckNo, @EmployeeID, 0, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    INSERT INTO ActAPPayment (EntityID, Bank_ActChartOfAcctID, CheckNo, TrnPartyID, TrnPartyType, TrnDt, CheckAmt, PymtClassRefID,
        MVR_ActChartOfAcctID, MVRAmt, MVR_ActBranchID, MVR_ActDivisionID, MVR_ActDepartmentID, Misc_ActChartOfAcctID, MiscAmt, Misc_ActBranchID,
        Misc_ActDivisionID, Misc_ActDepartmentID, Payee, AltAddress, Memo, Note, BillMethodRef, DBill_ActChartOfAcctID, DBillAmt, DBill_ActBranchID,
        DBill_ActDivisionID, DBill_ActDepartmentID, OI_ActChartOfAcctID, OIAmt, OI_ActBranchID, OI_ActDivisionID, OI_ActDepartmentID,
        FromReconciliationInd, ActGLTransactionID, EmployeeID, EnteredDt)
    VALUES (@EntityID, @Bank_ActChartOfAcctID, @CheckNo, NULLIF(@TrnPartyID, 0), @TrnPartyType, @TrnDt, @CheckAmt, NULLIF(@PymtClassRefID, 0),
        NULLIF(@MVR_ActChartOfAcctID, 0), @MVRAmt, NULLIF(@MVR_ActBranchID, 0), NULLIF(@MVR_ActDivisionID, 0), NULLIF(@MVR_ActDepartmentID, 0),
        NULLIF(@Misc_ActChartOfAcctID, 0), @MiscAmt, NULLIF(@Misc_ActBranchID, 0), NULLIF(@Misc_ActDivisionID, 0), NULLIF(@Misc_ActDepartmentID, 0),
        @Payee, @AltAddress, @Memo, @Note, @BillMethodRef, NULLIF(@DBill_ActChartOfAcctID, 0), @DBillAmt, NULLIF(@DBill_ActBranchID, 0),
        NULLIF(@DBill_ActDivisionID, 0), NULLIF(@DBill_ActDepartmentID, 0), NULLIF(@OI_ActChartOfAcctID, 0), @OIAmt, NULLIF(@OI_ActBranchID, 0),
        NULLIF(@OI_ActDivisionID, 0), NULLIF(@OI_ActDepartmentID, 0), ISNULL(@FromReconciliation, 0), @GLID, @EmployeeID, GETDATE())
    SET @ActAPPaymentID = SCOPE_IDENTITY()
    INSERT INTO ActAPApply (ActAPPaymentID, ActAPOpenID, Amount)
    SELECT @ActAPPaymentID, CAST(C1 AS int), CAST(ISNULL(C2, '0') AS money) FROM #Grid1 WHERE C1 IS NOT NULL
    INSERT INTO ActAPPaymentDetail (ActAPPaymentID, ActChartOfAcctID, Amount, ActBranchID, ActDivisionID, ActDepartmentID, Description)
    SELECT @ActAPPaymentID, CAST(C1 AS int), CAST(ISNULL(C2, '0') AS money), CAST(C3 AS int), CAST(C4 AS int), CAST(C5 AS int), C6 FROM #Grid2
    INSERT INTO ActBankTransaction (EntityID, Bank_ActChartOfAcctID, TrnTypeRef, TrnDt, RefNo, Description, Amount, ActGLTransactionID, EmployeeID)
    VALUES (@EntityID, @Bank_ActChartOfAcctID, 'CK', @TrnDt, @CheckNo, @Payee, -@CheckAmt, @GLID, @EmployeeID)
    UPDATE ActAPPayment SET ActBankTransactionID = SCOPE_IDENTITY() WHERE ActAPPaymentID = @ActAPPaymentID
    IF ISNUMERIC(@CheckNo) = 1 AND CHARINDEX('.', @CheckNo) = 0
        UPDATE ActChartOfAcct SET NextChkNo = CAST(@CheckNo AS int) + 1
        WHERE ActChartOfAcctID = @Bank_ActChartOfAcctID AND ISNULL(NextChkNo, 0) <= CAST(@CheckNo AS int)
END
GO

-- A new check to a party: the payee with its address and the bank account of the 'Checks' process with
-- its next number, and the amount (@FromRecAmount from a reconciliation, an employee's gross less the
-- template's withholdings, else what is preselected); then what it can pay: a vendor's unpaid bills, a
-- client's unapplied credits, a company's agency bill premium (@CompanyType 'AB'), or the withholding
-- lines of the employee's check template @ActAEListID. Items whose IDs are in @RecData (C1) are paid in full.
CREATE PROCEDURE sACT_frmCheck_NewCheckDetails
    @EntityID int,
    @TrnPartyType char(1),
    @TrnPartyID int,
    @CompanyType varchar(2),
    @EmployeeGrossAmt money,
    @ActAEListID int,
    @RecData varchar(8000),
    @FromReconciliation bit,
    @FromRecAmount money
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Bank int, @Amount money
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @RecData
    CREATE TABLE #Items (ItemID int, Reference varchar(50), TrnDt datetime, DueDt datetime, Description varchar(255), ItemAmt money, Balance money,
        PayAmt money, ActChartOfAcctID int, PromptInd bit)
    IF @TrnPartyType = 'V'
        INSERT INTO #Items (ItemID, Reference, TrnDt, DueDt, Description, ItemAmt, Balance)
        SELECT ActAPOpenID, InvNo, TrnDt, DueDt, Description, BillAmt, dbo.fACT_APOpenBalance(ActAPOpenID) FROM ActAPOpen
        WHERE EntityID = @EntityID AND VendorID = @TrnPartyID AND dbo.fACT_APOpenBalance(ActAPOpenID) <> 0
    ELSE IF @TrnPartyType = 'C'
        INSERT INTO #Items (ItemID, Reference, TrnDt, Description, ItemAmt, Balance)
        SELECT ActARPaymentID, CheckNo, TrnDt, Note, ReceiptAmt, UnapplyAmt FROM ActARPayment
        WHERE EntityID = @EntityID AND TrnPartyType = 'C' AND TrnPartyID = @TrnPartyID AND UnapplyAmt > 0 AND NSFInd = 0
    ELSE IF @TrnPartyType = 'I' AND @CompanyType = 'AB'
        INSERT INTO #Items (ItemID, Reference, TrnDt, DueDt, Description, ItemAmt, Balance)
        SELECT D.ActARSaleDetailID, S.InvNo, S.TrnDt, S.DueDt, D.Description, D.Amount, D.Amount - ISNULL(D.CommAmt, 0)
        FROM ActARSaleDetail D JOIN ActARSale S ON S.ActARSaleID = D.ActARSaleID
        WHERE S.EntityID = @EntityID AND D.CompanyID = @TrnPartyID AND S.InvTypeRef = 'IN' AND D.ACRecPostGrp IS NULL
    ELSE IF @TrnPartyType = 'E'
        INSERT INTO #Items (ItemID, Description, ActChartOfAcctID, PromptInd, Balance)
        SELECT D.ActAEDetailID, D.Description, D.ActChartOfAcctID, D.PromptInd,
            -CASE WHEN ISNULL(D.Pct, 0) <> 0 THEN ROUND(ISNULL(@EmployeeGrossAmt, 0) * D.Pct / 100, 2) ELSE ISNULL(D.Amount, 0) END
        FROM ActAEDetail D JOIN ActAEList L ON L.ActAEListID = D.ActAEListID
        WHERE L.ActAEListID = @ActAEListID AND L.EntityID = @EntityID
    UPDATE #Items SET PayAmt = CASE WHEN @TrnPartyType = 'E' OR ItemID IN (SELECT CAST(C1 AS int) FROM #Grid) THEN Balance ELSE 0 END
    SET @Amount = CASE WHEN @FromReconciliation = 1 THEN @FromRecAmount
        WHEN @TrnPartyType = 'E' THEN ISNULL(@EmployeeGrossAmt, 0) + ISNULL((SELECT SUM(PayAmt) FROM #Items), 0)
        ELSE ISNULL((SELECT SUM(PayAmt) FROM #Items), 0) END
    SELECT @Bank = Bank_ActChartOfAcctID FROM ActDefaultBankAcct WHERE EntityID = @EntityID AND Process = 'Checks'
    SELECT @TrnPartyType AS TrnPartyType, @TrnPartyID AS TrnPartyID, P.FullName AS Payee, A.Addr1, A.Addr2, A.City, A.State, A.ZipCode,
        @Bank AS Bank_ActChartOfAcctID, B.AcctName AS BankAcctName, B.NextChkNo, CAST(@Amount AS money) AS CheckAmt
    FROM (SELECT 1 AS One) X
    LEFT JOIN vACT_Profile P ON P.ProfileID = @TrnPartyID AND @TrnPartyType <> 'E'
    LEFT JOIN vACT_ProfileAddress A ON A.ProfileID = P.ProfileID
    LEFT JOIN ActChartOfAcct B ON B.ActChartOfAcctID = @Bank
    SELECT ItemID, Reference, TrnDt, DueDt, Description, ActChartOfAcctID, PromptInd, CAST(ItemAmt AS money) AS ItemAmt,
        CAST(Balance AS money) AS Balance, CAST(PayAmt AS money) AS PayAmt
    FROM #Items ORDER BY DueDt, TrnDt, ItemID
END
GO

-- A check: the check with its payee, bank and whether a posted reconciliation cleared it; the bills it
-- paid; its own distribution lines; and the lines of its posting (@ActGLTransactionID, or its own when 0).
CREATE PROCEDURE sACT_frmCheck_LoadCheckDetails
    @EntityID int,
    @TrnPartyType char(1),
    @TrnPartyID int,
    @ActAPPaymentID int,
    @ActGLTransactionID int,
    @BilMethodRef varchar(2)
AS
BEGIN
    SET NOCOUNT ON
    SELECT C.ActAPPaymentID, C.CheckNo, C.TrnPartyType, C.TrnPartyID, ISNULL(NULLIF(C.Payee, ''), P.FullName) AS Payee, C.TrnDt, C.CheckAmt,
        C.Bank_ActChartOfAcctID, A.AcctName AS BankAcctName, C.PymtClassRefID, C.MVR_ActChartOfAcctID, C.MVRAmt, C.Misc_ActChartOfAcctID,
        C.MiscAmt, C.DBill_ActChartOfAcctID, C.DBillAmt, C.OI_ActChartOfAcctID, C.OIAmt, C.AltAddress, C.Memo, C.Note, C.BillMethodRef,
        C.PrintedInd, C.VoidInd, C.VoidDt, C.ActGLTransactionID, CAST(CASE WHEN R.PostedInd = 1 THEN 1 ELSE 0 END AS bit) AS ReconciledInd
    FROM ActAPPayment C
    JOIN ActChartOfAcct A ON A.ActChartOfAcctID = C.Bank_ActChartOfAcctID
    LEFT JOIN vACT_Profile P ON P.ProfileID = C.TrnPartyID
    LEFT JOIN ActBankTransaction B ON B.ActBankTransactionID = C.ActBankTransactionID
    LEFT JOIN ActBankRec R ON R.ActBankRecID = B.ActBankRecID
    WHERE C.ActAPPaymentID = @ActAPPaymentID AND C.EntityID = @EntityID
    SELECT Y.ActAPApplyID, Y.ActAPOpenID, O.InvNo, O.Description, O.BillAmt, Y.Amount AS PaidAmt, CAST(dbo.fACT_APOpenBalance(O.ActAPOpenID) AS money) AS Balance
    FROM ActAPApply Y JOIN ActAPOpen O ON O.ActAPOpenID = Y.ActAPOpenID
    WHERE Y.ActAPPaymentID = @ActAPPaymentID AND O.EntityID = @EntityID
    ORDER BY Y.ActAPApplyID
    SELECT D.ActAPPaymentDetailID, D.ActChartOfAcctID, A.AcctNo, A.AcctName, D.Amount, D.ActBranchID, D.ActDivisionID, D.ActDepartmentID, D.Description
    FROM ActAPPaymentDetail D JOIN ActChartOfAcct A ON A.ActChartOfAcctID = D.ActChartOfAcctID
    WHERE D.ActAPPaymentID = @ActAPPaymentID AND A.EntityID = @EntityID
    ORDER BY D.ActAPPaymentDetailID
    SELECT D.ActGLDetailID, D.ActChartOfAcctID, A.AcctNo, A.AcctName, D.Amount, D.Description
    FROM ActGLDetail D JOIN ActChartOfAcct A ON A.ActChartOfAcctID = D.ActChartOfAcctID
    WHERE A.EntityID = @EntityID AND D.ActGLTransactionID = CASE WHEN ISNULL(@ActGLTransactionID, 0) = 0
        THEN (SELECT C.ActGLTransactionID FROM ActAPPayment C WHERE C.ActAPPaymentID = @ActAPPaymentID) ELSE @ActGLTransactionID END
    ORDER BY D.ActGLDetailID
END
GO

-- A check to print: the check with payee and address (its alternate address, else the party's), the
-- agency, the bank and the print preferences the client sent; then its stub (the bills it paid and its
-- distribution lines).
CREATE PROCEDURE sRPT_Check
    @EntityID int,
    @ActAPPaymentID int,
    @UserPref1 int,
    @UserPref2 int,
    @UserPref3 int
AS
BEGIN
    SET NOCOUNT ON
    SELECT C.ActAPPaymentID, C.CheckNo, C.TrnDt, C.CheckAmt, ISNULL(NULLIF(C.Payee, ''), P.FullName) AS Payee,
        CASE WHEN ISNULL(C.AltAddress, '') <> '' THEN C.AltAddress
            ELSE ISNULL(PA.Addr1, '') + ISNULL(CHAR(13) + PA.Addr2, '') + ISNULL(CHAR(13) + PA.City + ', ' + PA.State + ' ' + PA.ZipCode, '') END AS PayeeAddress,
        C.Memo, G.FullName AS AgencyName, GA.Addr1 AS AgencyAddr1, GA.City AS AgencyCity, GA.State AS AgencyState, GA.ZipCode AS AgencyZipCode,
        K.FullName AS BankName, A.BankAcctNo, A.TransitNo, A.AcctName AS BankAcctName, C.VoidInd,
        @UserPref1 AS UserPref1, @UserPref2 AS UserPref2, @UserPref3 AS UserPref3
    FROM ActAPPayment C
    JOIN ActChartOfAcct A ON A.ActChartOfAcctID = C.Bank_ActChartOfAcctID
    LEFT JOIN vACT_Profile K ON K.ProfileID = A.BankID
    LEFT JOIN vACT_Profile P ON P.ProfileID = C.TrnPartyID
    LEFT JOIN vACT_ProfileAddress PA ON PA.ProfileID = C.TrnPartyID
    LEFT JOIN Entity N ON N.EntityID = C.EntityID
    LEFT JOIN vACT_Profile G ON G.ProfileID = N.ProfileID
    LEFT JOIN vACT_ProfileAddress GA ON GA.ProfileID = N.ProfileID
    WHERE C.ActAPPaymentID = @ActAPPaymentID AND C.EntityID = @EntityID
    SELECT O.InvNo AS Reference, O.Description, Y.Amount
    FROM ActAPApply Y JOIN ActAPOpen O ON O.ActAPOpenID = Y.ActAPOpenID
    WHERE Y.ActAPPaymentID = @ActAPPaymentID AND O.EntityID = @EntityID
    UNION ALL
    SELECT CAST(A.AcctNo AS varchar(12)), ISNULL(D.Description, A.AcctName), D.Amount
    FROM ActAPPaymentDetail D JOIN ActChartOfAcct A ON A.ActChartOfAcctID = D.ActChartOfAcctID
    WHERE D.ActAPPaymentID = @ActAPPaymentID AND A.EntityID = @EntityID
END
GO

CREATE PROCEDURE sACT_frmCheckList_MarkCheckAsPrinted
    @EntityID int,
    @ActAPPaymentID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE ActAPPayment SET PrintedInd = 1 WHERE ActAPPaymentID = @ActAPPaymentID AND EntityID = @EntityID
END
GO

-- Adds a vendor bill with its expense lines (grid C1 ActChartOfAcctID, C2 Amount, C3 ActBranchID,
-- C4 ActDivisionID, C5 ActDepartmentID, C6 Description), posted on @TrnDt: the lines debited (what they
-- leave of the bill to miscellaneous expense), payable credited. A closed period is refused.
CREATE PROCEDURE sACT_Bill_Add
    @EntityID int,
    @TrnDt datetime,
    @DueDt datetime,
    @VendorID int,
    @InvNo varchar(50),
    @Description varchar(255),
    @Note varchar(500),
    @ActPymtTermListID int,
    @BillAmt money,
    @EmployeeID int,
    @GridData text,
    @ActAPOpenID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money, ActBranchID int, ActDivisionID int, ActDepartmentID int, Description varchar(255))
    INSERT INTO #GL SELECT CAST(C1 AS int), CAST(ISNULL(C2, '0') AS money), CAST(C3 AS int), CAST(C4 AS int), CAST(C5 AS int), C6 FROM #Grid
    INSERT INTO #GL (ActChartOfAcctID, Amount) SELECT dbo.fACT_DefaultAcct(@EntityID, 13), @BillAmt - ISNULL(SUM(Amount), 0) FROM #GL
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 2), -@BillAmt)
    EXEC @rc = sACT_GL_Write @EntityID, 'BL', @TrnDt, @Description, @InvNo, @EmployeeID, 0, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    INSERT INTO ActAPOpen (EntityID, VendorID, InvNo, TrnDt, DueDt, Description, Note, ActPymtTermListID, BillAmt, ActGLTransactionID, EmployeeID, EnteredDt)
    VALUES (@EntityID, @VendorID, @InvNo, @TrnDt, @DueDt, @Description, @Note, NULLIF(@ActPymtTermListID, 0), @BillAmt, @GLID, @EmployeeID, GETDATE())
    SET @ActAPOpenID = SCOPE_IDENTITY()
    INSERT INTO ActAPOpenDetail (ActAPOpenID, ActChartOfAcctID, Amount, ActBranchID, ActDivisionID, ActDepartmentID, Description)
    SELECT @ActAPOpenID, CAST(C1 AS int), CAST(ISNULL(C2, '0') AS money), CAST(C3 AS int), CAST(C4 AS int), CAST(C5 AS int), C6 FROM #Grid
END
GO

-- Edits a vendor bill with the fields and lines of sACT_Bill_Add, posting it anew. Refuses less than has
-- been paid on it and a bill or date in a closed period.
CREATE PROCEDURE sACT_Bill_Edit
    @EntityID int,
    @TrnDt datetime,
    @DueDt datetime,
    @VendorID int,
    @InvNo varchar(50),
    @Description varchar(255),
    @Note varchar(500),
    @ActPymtTermListID int,
    @BillAmt money,
    @EmployeeID int,
    @GridData text,
    @ActAPOpenID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int, @OldGLID int, @OldDt datetime
    SELECT @OldGLID = ActGLTransactionID, @OldDt = TrnDt FROM ActAPOpen WHERE ActAPOpenID = @ActAPOpenID AND EntityID = @EntityID
    IF @OldDt IS NULL
    BEGIN
        RAISERROR('Bill %d was not found.', 16, 1, @ActAPOpenID)
        RETURN 1
    END
    IF @BillAmt < (SELECT BillAmt FROM ActAPOpen WHERE ActAPOpenID = @ActAPOpenID) - dbo.fACT_APOpenBalance(@ActAPOpenID)
    BEGIN
        RAISERROR('More has been paid on the bill than its new amount.', 16, 1)
        RETURN 1
    END
    IF dbo.fACT_IsClosedDate(@EntityID, @OldDt) = 1
    BEGIN
        RAISERROR('The bill is posted in a closed accounting period.', 16, 1)
        RETURN 1
    END
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money, ActBranchID int, ActDivisionID int, ActDepartmentID int, Description varchar(255))
    INSERT INTO #GL SELECT CAST(C1 AS int), CAST(ISNULL(C2, '0') AS money), CAST(C3 AS int), CAST(C4 AS int), CAST(C5 AS int), C6 FROM #Grid
    INSERT INTO #GL (ActChartOfAcctID, Amount) SELECT dbo.fACT_DefaultAcct(@EntityID, 13), @BillAmt - ISNULL(SUM(Amount), 0) FROM #GL
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 2), -@BillAmt)
    EXEC @rc = sACT_GL_Write @EntityID, 'BL', @TrnDt, @Description, @InvNo, @EmployeeID, 0, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    EXEC sACT_GL_Delete @EntityID, @OldGLID
    UPDATE ActAPOpen SET VendorID = @VendorID, InvNo = @InvNo, TrnDt = @TrnDt, DueDt = @DueDt, Description = @Description, Note = @Note,
        ActPymtTermListID = NULLIF(@ActPymtTermListID, 0), BillAmt = @BillAmt, ActGLTransactionID = @GLID, EmployeeID = @EmployeeID
    WHERE ActAPOpenID = @ActAPOpenID
    DELETE FROM ActAPOpenDetail WHERE ActAPOpenID = @ActAPOpenID
    INSERT INTO ActAPOpenDetail (ActAPOpenID, ActChartOfAcctID, Amount, ActBranchID, ActDivisionID, ActDepartmentID, Description)
    SELECT @ActAPOpenID, CAST(C1 AS int), CAST(ISNULL(C2, '0') AS money), CAST(C3 AS int), CAST(C4 AS int), CAST(C5 AS int), C6 FROM #Grid
END
GO

-- Deletes a vendor bill with its lines, posting and repeating schedule. Refuses a bill a check paid and
-- one in a closed period.
CREATE PROCEDURE sACT_Bill_Del
    @EntityID int,
    @ActAPOpenID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int
    IF EXISTS (SELECT 1 FROM ActAPApply Y JOIN ActAPPayment P ON P.ActAPPaymentID = Y.ActAPPaymentID WHERE Y.ActAPOpenID = @ActAPOpenID AND P.VoidInd = 0)
    BEGIN
        RAISERROR('A check has paid the bill; it cannot be deleted.', 16, 1)
        RETURN 1
    END
    SELECT @GLID = ActGLTransactionID FROM ActAPOpen WHERE ActAPOpenID = @ActAPOpenID AND EntityID = @EntityID
    EXEC @rc = sACT_GL_Delete @EntityID, @GLID
    IF @rc <> 0 RETURN 1
    DELETE FROM ActRepeatingBill WHERE ActAPOpenID = @ActAPOpenID AND EntityID = @EntityID
    DELETE FROM ActAPOpenDetail WHERE ActAPOpenID IN (SELECT ActAPOpenID FROM ActAPOpen WHERE ActAPOpenID = @ActAPOpenID AND EntityID = @EntityID)
    DELETE FROM ActAPOpen WHERE ActAPOpenID = @ActAPOpenID AND EntityID = @EntityID
END
GO

-- A vendor bill: the bill with its vendor, terms, balance and repeating schedule; its lines; the checks
-- that paid it.
CREATE PROCEDURE sACT_frmVenBill_SelVenBillInfo
    @EntityID int,
    @ActAPOpenID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT O.ActAPOpenID, O.VendorID, V.FullName AS VendorName, O.InvNo, O.TrnDt, O.DueDt, O.Description, O.Note, O.ActPymtTermListID,
        T.Description AS PaymentTerm, O.BillAmt, CAST(dbo.fACT_APOpenBalance(O.ActAPOpenID) AS money) AS Balance,
        (SELECT MAX(R.ActRepeatingBillID) FROM ActRepeatingBill R WHERE R.ActAPOpenID = O.ActAPOpenID) AS ActRepeatingBillID, O.ActGLTransactionID
    FROM ActAPOpen O LEFT JOIN vACT_Profile V ON V.ProfileID = O.VendorID
    LEFT JOIN ActPymtTermList T ON T.ActPymtTermListID = O.ActPymtTermListID
    WHERE O.ActAPOpenID = @ActAPOpenID AND O.EntityID = @EntityID
    SELECT D.ActAPOpenDetailID, D.ActChartOfAcctID, A.AcctNo, A.AcctName, D.Amount, D.ActBranchID, D.ActDivisionID, D.ActDepartmentID, D.Description
    FROM ActAPOpenDetail D JOIN ActAPOpen O ON O.ActAPOpenID = D.ActAPOpenID
    LEFT JOIN ActChartOfAcct A ON A.ActChartOfAcctID = D.ActChartOfAcctID
    WHERE D.ActAPOpenID = @ActAPOpenID AND O.EntityID = @EntityID
    ORDER BY D.ActAPOpenDetailID
    SELECT P.ActAPPaymentID, P.CheckNo, P.TrnDt, Y.Amount, P.VoidInd
    FROM ActAPApply Y JOIN ActAPPayment P ON P.ActAPPaymentID = Y.ActAPPaymentID
    WHERE Y.ActAPOpenID = @ActAPOpenID AND P.EntityID = @EntityID
    ORDER BY P.TrnDt, P.ActAPPaymentID
END
GO

-- Makes a bill repeat on a pay plan from @EntryDt (until @EndDt), paid automatically when @AutoPayInd.
CREATE PROCEDURE sACT_RepeatingBill_Add
    @EntityID int,
    @EntryDt datetime,
    @ActAPOpenID int,
    @BillAmt money,
    @PayPlanID int,
    @ActiveInd bit,
    @EndDt datetime,
    @AutoPayInd bit,
    @BankAcctID int,
    @PymtClassID int,
    @ChkMemo varchar(100),
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    INSERT INTO ActRepeatingBill (EntityID, ActAPOpenID, EntryDt, BillAmt, PayPlanID, ActiveInd, EndDt, AutoPayInd, BankAcctID, PymtClassID, ChkMemo, EmployeeID)
    VALUES (@EntityID, @ActAPOpenID, @EntryDt, @BillAmt, NULLIF(@PayPlanID, 0), @ActiveInd, @EndDt, @AutoPayInd, NULLIF(@BankAcctID, 0),
        NULLIF(@PymtClassID, 0), @ChkMemo, @EmployeeID)
    UPDATE ActAPOpen SET ActRepeatingBillID = SCOPE_IDENTITY() WHERE ActAPOpenID = @ActAPOpenID AND EntityID = @EntityID
END
GO

-- Edits a repeating bill's schedule and payment (its bill and amount stay).
CREATE PROCEDURE sACT_RepeatingBill_Edit
    @EntityID int,
    @ActRepeatingBillID int,
    @PayPlanID int,
    @ActiveInd bit,
    @EndDt datetime,
    @AutoPayInd bit,
    @BankAcctID int,
    @PymtClassID int,
    @ChkMemo varchar(100),
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE ActRepeatingBill SET PayPlanID = NULLIF(@PayPlanID, 0), ActiveInd = @ActiveInd, EndDt = @EndDt, AutoPayInd = @AutoPayInd,
        BankAcctID = NULLIF(@BankAcctID, 0), PymtClassID = NULLIF(@PymtClassID, 0), ChkMemo = @ChkMemo, EmployeeID = @EmployeeID
    WHERE ActRepeatingBillID = @ActRepeatingBillID AND EntityID = @EntityID
END
GO

-- Adds a note payable to a vendor, posted on @CurrentSystemDt: the asset debited and the long-term
-- liability credited with the note's amount.
CREATE PROCEDURE sACT_NotePayable_Add
    @EntityID int,
    @VendorID int,
    @NCAssetAcctID int,
    @LTLiabilityAcctID int,
    @Description varchar(30),
    @NoteAmt money,
    @PaymentAmt money,
    @NoteNo varchar(20),
    @PayPlanID int,
    @NextDueDt datetime,
    @Remarks varchar(255),
    @AutoPayInd bit,
    @CurrentSystemDt datetime,
    @BankAcctID int,
    @PymtClassID int,
    @ChkMemo varchar(100),
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money, ActBranchID int, ActDivisionID int, ActDepartmentID int, Description varchar(255))
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (@NCAssetAcctID, @NoteAmt)
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (@LTLiabilityAcctID, -@NoteAmt)
    EXEC @rc = sACT_GL_Write @EntityID, 'NP', @CurrentSystemDt, @Description, @NoteNo, @EmployeeID, 0, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    INSERT INTO ActNotePayable (EntityID, VendorID, NCAssetAcctID, LTLiabilityAcctID, Description, NoteAmt, PaymentAmt, NoteNo, PayPlanID, NextDueDt,
        Remarks, AutoPayInd, BankAcctID, PymtClassID, ChkMemo, ActGLTransactionID, EmployeeID, EnteredDt)
    VALUES (@EntityID, @VendorID, @NCAssetAcctID, @LTLiabilityAcctID, @Description, @NoteAmt, @PaymentAmt, @NoteNo, NULLIF(@PayPlanID, 0), @NextDueDt,
        @Remarks, @AutoPayInd, NULLIF(@BankAcctID, 0), NULLIF(@PymtClassID, 0), @ChkMemo, @GLID, @EmployeeID, @CurrentSystemDt)
END
GO

-- Edits a note payable; its posting is written anew on its first date with the new amount and accounts.
-- Refuses an ended note and one posted in a closed period.
CREATE PROCEDURE sACT_NotePayable_Edit
    @EntityID int,
    @ActNotePayableID int,
    @VendorID int,
    @NCAssetAcctID int,
    @LTLiabilityAcctID int,
    @Description varchar(30),
    @NoteAmt money,
    @PaymentAmt money,
    @NoteNo varchar(20),
    @PayPlanID int,
    @NextDueDt datetime,
    @Remarks varchar(255),
    @AutoPayInd bit,
    @CurrentSystemDt datetime,
    @BankAcctID int,
    @PymtClassID int,
    @ChkMemo varchar(100),
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int, @OldGLID int, @PostDt datetime
    SELECT @OldGLID = N.ActGLTransactionID, @PostDt = ISNULL(T.TrnDt, N.EnteredDt) FROM ActNotePayable N
    LEFT JOIN ActGLTransaction T ON T.ActGLTransactionID = N.ActGLTransactionID
    WHERE N.ActNotePayableID = @ActNotePayableID AND N.EntityID = @EntityID AND N.EndDt IS NULL
    IF @PostDt IS NULL
    BEGIN
        RAISERROR('Note payable %d was not found or has ended.', 16, 1, @ActNotePayableID)
        RETURN 1
    END
    IF dbo.fACT_IsClosedDate(@EntityID, @PostDt) = 1
    BEGIN
        RAISERROR('The note is posted in a closed accounting period.', 16, 1)
        RETURN 1
    END
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money, ActBranchID int, ActDivisionID int, ActDepartmentID int, Description varchar(255))
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (@NCAssetAcctID, @NoteAmt)
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (@LTLiabilityAcctID, -@NoteAmt)
    EXEC @rc = sACT_GL_Write @EntityID, 'NP', @PostDt, @Description, @NoteNo, @EmployeeID, 0, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    EXEC sACT_GL_Delete @EntityID, @OldGLID
    UPDATE ActNotePayable SET VendorID = @VendorID, NCAssetAcctID = @NCAssetAcctID, LTLiabilityAcctID = @LTLiabilityAcctID, Description = @Description,
        NoteAmt = @NoteAmt, PaymentAmt = @PaymentAmt, NoteNo = @NoteNo, PayPlanID = NULLIF(@PayPlanID, 0), NextDueDt = @NextDueDt, Remarks = @Remarks,
        AutoPayInd = @AutoPayInd, BankAcctID = NULLIF(@BankAcctID, 0), PymtClassID = NULLIF(@PymtClassID, 0), ChkMemo = @ChkMemo,
        ActGLTransactionID = @GLID, EmployeeID = @EmployeeID
    WHERE ActNotePayableID = @ActNotePayableID
END
GO

-- Ends a note payable on @CurrentSystemDt; refuses one already ended.
CREATE PROCEDURE sACT_NotePayable_End
    @EntityID int,
    @ActNotePayableID int,
    @EmployeeID int,
    @CurrentSystemDt datetime
AS
BEGIN
    SET NOCOUNT ON
    IF NOT EXISTS (SELECT 1 FROM ActNotePayable WHERE ActNotePayableID = @ActNotePayableID AND EntityID = @EntityID AND EndDt IS NULL)
    BEGIN
        RAISERROR('Note payable %d was not found or has already ended.', 16, 1, @ActNotePayableID)
        RETURN 1
    END
    UPDATE ActNotePayable SET EndDt = @CurrentSystemDt, EmployeeID = @EmployeeID WHERE ActNotePayableID = @ActNotePayableID
END
GO

-- ===== Journal entries and the general ledger (CAccounting.Postings, .RecordInformation) =====

-- Posts a journal entry (grid C1 ActChartOfAcctID, C2 Debit, C3 Credit, C4 ActBranchID, C5 ActDivisionID,
-- C6 ActDepartmentID, C7 Description); lines on bank accounts also go to the bank's transactions. With
-- @ActGLTransactionID the entry replaces that journal entry. Refuses an entry that does not balance, a
-- closed period, and replacing an entry reversed or cleared by a posted bank reconciliation.
CREATE PROCEDURE sACT_JE_Post
    @EntityID int,
    @ActGLTransactionID int,
    @TrnDt datetime,
    @Description varchar(75),
    @Reference varchar(50),
    @EmployeeID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int, @OldDt datetime
    IF ISNULL(@ActGLTransactionID, 0) <> 0
    BEGIN
        SELECT @OldDt = TrnDt FROM ActGLTransaction
        WHERE ActGLTransactionID = @ActGLTransactionID AND EntityID = @EntityID AND TrnTypeRef = 'JE' AND ReversedInd = 0
        IF @OldDt IS NULL OR EXISTS (SELECT 1 FROM ActBankTransaction B JOIN ActBankRec R ON R.ActBankRecID = B.ActBankRecID
                                     WHERE B.ActGLTransactionID = @ActGLTransactionID AND R.PostedInd = 1)
        BEGIN
            RAISERROR('Journal entry %d cannot be changed: it is not a posted journal entry, or it has been reversed or reconciled.', 16, 1, @ActGLTransactionID)
            RETURN 1
        END
        IF dbo.fACT_IsClosedDate(@EntityID, @OldDt) = 1
        BEGIN
            RAISERROR('The journal entry is posted in a closed accounting period.', 16, 1)
            RETURN 1
        END
    END
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money, ActBranchID int, ActDivisionID int, ActDepartmentID int, Description varchar(255))
    INSERT INTO #GL SELECT CAST(C1 AS int), CAST(ISNULL(C2, '0') AS money) - CAST(ISNULL(C3, '0') AS money), CAST(C4 AS int), CAST(C5 AS int), CAST(C6 AS int), C7
    FROM #Grid ORDER BY RowNo
    EXEC @rc = sACT_GL_Write @EntityID, 'JE', @TrnDt, @Description, @Reference, @EmployeeID, 0, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    IF ISNULL(@ActGLTransactionID, 0) <> 0
    BEGIN
        DELETE FROM ActBankTransaction WHERE ActGLTransactionID = @ActGLTransactionID AND EntityID = @EntityID
        EXEC sACT_GL_Delete @EntityID, @ActGLTransactionID
    END
    INSERT INTO ActBankTransaction (EntityID, Bank_ActChartOfAcctID, TrnTypeRef, TrnDt, RefNo, Description, Amount, ActGLTransactionID, EmployeeID)
    SELECT @EntityID, D.ActChartOfAcctID, 'JE', @TrnDt, LEFT(@Reference, 20), ISNULL(D.Description, @Description), D.Amount, @GLID, @EmployeeID
    FROM ActGLDetail D JOIN ActChartOfAcct A ON A.ActChartOfAcctID = D.ActChartOfAcctID
    WHERE D.ActGLTransactionID = @GLID AND A.AssetTypeRef = 'BK'
END
GO

-- Unposts a journal entry: it is reversed on @TrnDt and its bank transactions voided (with reversing
-- bank transactions where a posted reconciliation cleared them).
CREATE PROCEDURE sACT_JE_UnPost
    @EntityID int,
    @OrigGLTransactionID int,
    @EmployeeID int,
    @TrnDt datetime
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int
    IF NOT EXISTS (SELECT 1 FROM ActGLTransaction WHERE ActGLTransactionID = @OrigGLTransactionID AND EntityID = @EntityID AND TrnTypeRef = 'JE')
    BEGIN
        RAISERROR('Transaction %d is not a journal entry.', 16, 1, @OrigGLTransactionID)
        RETURN 1
    END
    EXEC @rc = sACT_GL_Reverse @EntityID, @OrigGLTransactionID, @TrnDt, @EmployeeID, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    INSERT INTO ActBankTransaction (EntityID, Bank_ActChartOfAcctID, TrnTypeRef, TrnDt, RefNo, Description, Amount, ActGLTransactionID, VoidInd, EmployeeID)
    SELECT B.EntityID, B.Bank_ActChartOfAcctID, B.TrnTypeRef, @TrnDt, B.RefNo, 'Reversal: ' + ISNULL(B.Description, ''), -B.Amount, @GLID,
        CASE WHEN R.PostedInd = 1 THEN 0 ELSE 1 END, @EmployeeID
    FROM ActBankTransaction B LEFT JOIN ActBankRec R ON R.ActBankRecID = B.ActBankRecID
    WHERE B.ActGLTransactionID = @OrigGLTransactionID
    UPDATE ActBankTransaction SET VoidInd = 1 WHERE ActGLTransactionID = @OrigGLTransactionID
END
GO

-- One general ledger transaction: its header with who posted it, then its lines as debits and credits.
CREATE PROCEDURE sACT_frmEntryDetail_SelTransaction
    @EntityID int,
    @ActGLTransactionID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT T.ActGLTransactionID, T.TrnTypeRef, T.TrnDt, T.Description, T.Reference, T.OrigGLTransactionID, T.ReversedInd, T.EmployeeID,
        E.FullName AS EmployeeName, T.EnteredDt
    FROM ActGLTransaction T LEFT JOIN vSYS_Employee E ON E.EmployeeID = T.EmployeeID
    WHERE T.ActGLTransactionID = @ActGLTransactionID AND T.EntityID = @EntityID
    SELECT D.ActGLDetailID, D.ActChartOfAcctID, A.AcctNo, A.AcctName,
        CAST(CASE WHEN D.Amount > 0 THEN D.Amount ELSE 0 END AS money) AS Debit, CAST(CASE WHEN D.Amount < 0 THEN -D.Amount ELSE 0 END AS money) AS Credit,
        D.ActBranchID, D.ActDivisionID, D.ActDepartmentID, D.Description
    FROM ActGLDetail D JOIN ActGLTransaction T ON T.ActGLTransactionID = D.ActGLTransactionID
    JOIN ActChartOfAcct A ON A.ActChartOfAcctID = D.ActChartOfAcctID
    WHERE D.ActGLTransactionID = @ActGLTransactionID AND T.EntityID = @EntityID
    ORDER BY D.ActGLDetailID
END
GO

-- ===== Bank reconciliation (CAccounting.SetupListsAndBankReconciliation, .RecordInformation) =====

-- The reconciliation of a bank account as it stands: the account with its book balance, the last posted
-- statement and the saved (not posted) reconciliation; then the deposits and the withdrawals no posted
-- reconciliation has cleared (ClearedInd: cleared by the saved one).
CREATE PROCEDURE sACT_frmRecon_SelBankReconciliation
    @EntityID int,
    @ActChartOfAcctID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @SavedID int
    SELECT @SavedID = MAX(ActBankRecID) FROM ActBankRec WHERE EntityID = @EntityID AND Bank_ActChartOfAcctID = @ActChartOfAcctID AND PostedInd = 0
    SELECT A.ActChartOfAcctID, A.AcctNo, A.AcctName, CAST(dbo.fACT_AcctBalance(A.ActChartOfAcctID, '9000-12-31') AS money) AS BookBalance,
        L.ActBankRecID AS LastActBankRecID, L.StatementDt AS LastStatementDt, ISNULL(L.StatementBalance, 0) AS LastStatementBalance,
        S.ActBankRecID, S.StatementDt, S.StatementBalance
    FROM ActChartOfAcct A
    LEFT JOIN ActBankRec L ON L.ActBankRecID = (SELECT MAX(R.ActBankRecID) FROM ActBankRec R
        WHERE R.EntityID = @EntityID AND R.Bank_ActChartOfAcctID = @ActChartOfAcctID AND R.PostedInd = 1)
    LEFT JOIN ActBankRec S ON S.ActBankRecID = @SavedID
    WHERE A.ActChartOfAcctID = @ActChartOfAcctID AND A.EntityID = @EntityID
    SELECT B.ActBankTransactionID, B.TrnTypeRef, B.TrnDt, B.RefNo, B.Description, B.Amount,
        CAST(CASE WHEN B.ActBankRecID = @SavedID THEN 1 ELSE 0 END AS bit) AS ClearedInd
    FROM ActBankTransaction B LEFT JOIN ActBankRec R ON R.ActBankRecID = B.ActBankRecID
    WHERE B.EntityID = @EntityID AND B.Bank_ActChartOfAcctID = @ActChartOfAcctID AND B.Amount > 0 AND ISNULL(R.PostedInd, 0) = 0
        AND (B.VoidInd = 0 OR B.ActBankRecID IS NOT NULL)
    ORDER BY B.TrnDt, B.ActBankTransactionID
    SELECT B.ActBankTransactionID, B.TrnTypeRef, B.TrnDt, B.RefNo, B.Description, CAST(-B.Amount AS money) AS Amount,
        CAST(CASE WHEN B.ActBankRecID = @SavedID THEN 1 ELSE 0 END AS bit) AS ClearedInd
    FROM ActBankTransaction B LEFT JOIN ActBankRec R ON R.ActBankRecID = B.ActBankRecID
    WHERE B.EntityID = @EntityID AND B.Bank_ActChartOfAcctID = @ActChartOfAcctID AND B.Amount < 0 AND ISNULL(R.PostedInd, 0) = 0
        AND (B.VoidInd = 0 OR B.ActBankRecID IS NOT NULL)
    ORDER BY B.TrnDt, B.ActBankTransactionID
END
GO

-- A reconciliation (posted or saved): its statement and account, then the deposits and the withdrawals
-- it cleared.
CREATE PROCEDURE sACT_frmRecon_LoadBankReconciliation
    @EntityID int,
    @ActBankRecID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT R.ActBankRecID, R.Bank_ActChartOfAcctID, A.AcctNo, A.AcctName, R.StatementDt, R.StatementBalance, R.PostedInd, R.PostDt, R.EmployeeID,
        E.FullName AS EmployeeName
    FROM ActBankRec R JOIN ActChartOfAcct A ON A.ActChartOfAcctID = R.Bank_ActChartOfAcctID
    LEFT JOIN vSYS_Employee E ON E.EmployeeID = R.EmployeeID
    WHERE R.ActBankRecID = @ActBankRecID AND R.EntityID = @EntityID
    SELECT ActBankTransactionID, TrnTypeRef, TrnDt, RefNo, Description, Amount FROM ActBankTransaction
    WHERE ActBankRecID = @ActBankRecID AND EntityID = @EntityID AND Amount > 0 ORDER BY TrnDt, ActBankTransactionID
    SELECT ActBankTransactionID, TrnTypeRef, TrnDt, RefNo, Description, CAST(-Amount AS money) AS Amount FROM ActBankTransaction
    WHERE ActBankRecID = @ActBankRecID AND EntityID = @EntityID AND Amount < 0 ORDER BY TrnDt, ActBankTransactionID
END
GO

-- Saves the reconciliation of a bank account in progress: its statement, and which of the deposits
-- (@GridData1) and withdrawals (@GridData2) are cleared (grids: C1 ActBankTransactionID, C2 ClearedInd).
CREATE PROCEDURE sACT_BankReconciliation_Save
    @EntityID int,
    @Bank_ActChartOfAcctID int,
    @StatementDt datetime,
    @StatementBalance money,
    @GridData1 text,
    @GridData2 text
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @RecID int
    SELECT @RecID = MAX(ActBankRecID) FROM ActBankRec WHERE EntityID = @EntityID AND Bank_ActChartOfAcctID = @Bank_ActChartOfAcctID AND PostedInd = 0
    IF @RecID IS NULL
    BEGIN
        INSERT INTO ActBankRec (EntityID, Bank_ActChartOfAcctID, StatementDt, StatementBalance) VALUES (@EntityID, @Bank_ActChartOfAcctID, @StatementDt, @StatementBalance)
        SET @RecID = SCOPE_IDENTITY()
    END
    ELSE
        UPDATE ActBankRec SET StatementDt = @StatementDt, StatementBalance = @StatementBalance WHERE ActBankRecID = @RecID
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData1
    INSERT INTO #Grid EXEC sACT_GridRows @GridData2
    UPDATE B SET ActBankRecID = CASE WHEN dbo.fACT_Flag(G.C2) = 1 THEN @RecID ELSE NULL END
    FROM ActBankTransaction B JOIN #Grid G ON CAST(G.C1 AS int) = B.ActBankTransactionID
    WHERE B.EntityID = @EntityID AND B.Bank_ActChartOfAcctID = @Bank_ActChartOfAcctID
        AND (B.ActBankRecID IS NULL OR B.ActBankRecID = @RecID)
END
GO

-- Posts the reconciliation of a bank account: saved as sACT_BankReconciliation_Save does, then closed
-- (posted by @EmployeeID); what it cleared no longer shows as outstanding.
CREATE PROCEDURE sACT_BankReconciliation_Post
    @EntityID int,
    @Bank_ActChartOfAcctID int,
    @StatementDt datetime,
    @StatementBalance money,
    @EmployeeID int,
    @GridData1 text,
    @GridData2 text
AS
BEGIN
    SET NOCOUNT ON
    EXEC sACT_BankReconciliation_Save @EntityID, @Bank_ActChartOfAcctID, @StatementDt, @StatementBalance, @GridData1, @GridData2
    UPDATE ActBankRec SET PostedInd = 1, PostDt = GETDATE(), EmployeeID = @EmployeeID
    WHERE EntityID = @EntityID AND Bank_ActChartOfAcctID = @Bank_ActChartOfAcctID AND PostedInd = 0
END
GO

-- Drops the saved (not posted) reconciliation of a bank account and what it had cleared.
CREATE PROCEDURE sACT_BankReconciliation_Clear
    @EntityID int,
    @Bank_ActChartOfAcctID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE ActBankTransaction SET ActBankRecID = NULL WHERE EntityID = @EntityID AND ActBankRecID IN
        (SELECT ActBankRecID FROM ActBankRec WHERE EntityID = @EntityID AND Bank_ActChartOfAcctID = @Bank_ActChartOfAcctID AND PostedInd = 0)
    DELETE FROM ActBankRec WHERE EntityID = @EntityID AND Bank_ActChartOfAcctID = @Bank_ActChartOfAcctID AND PostedInd = 0
END
GO

-- ===== Direct bill (CAccounting.InvoicesAndDirectAdvances, .DirectBillsAndSetup, .ScreenInformation) =====

-- Adds a direct bill entry: the premium the company billed the client and the commission due to the
-- agency, with up to five producers' shares, posted on @TrnDt (direct bill commission receivable against
-- commission income, the producers' shares expensed against producer commission payable). The
-- downloaded statement line @PolDBillLineItemID, if any, is tied to it. A closed period is refused.
CREATE PROCEDURE sACT_DirectBill_Add
    @EntityID int,
    @TrnDt datetime,
    @SalesPersonID int,
    @ClientID int,
    @CompanyID int,
    @EmployeeID int,
    @ActTransactionListID int,
    @ActTrnSubTypeListID int,
    @DBPremiumAmt money,
    @PolTrackingID int,
    @Note varchar(500),
    @ActInvMessageListID int,
    @TotalCommAmt money,
    @ProducerID1 int,
    @ProducerAmt1 money,
    @ProducerID2 int,
    @ProducerAmt2 money,
    @ProducerID3 int,
    @ProducerAmt3 money,
    @ProducerID4 int,
    @ProducerAmt4 money,
    @ProducerID5 int,
    @ProducerAmt5 money,
    @PolLOBID smallint,
    @CoProduct varchar(4),
    @PolDBillLineItemID int,
    @BulkDB_ActBranchID int,
    @BulkDB_ActDivisionID int,
    @BulkDB_ActDepartmentID int,
    @TermType char(1)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int, @SaleID int
    CREATE TABLE #Prod (ProducerID int, Amount money)
    INSERT INTO #Prod VALUES (@ProducerID1, @ProducerAmt1)
    INSERT INTO #Prod VALUES (@ProducerID2, @ProducerAmt2)
    INSERT INTO #Prod VALUES (@ProducerID3, @ProducerAmt3)
    INSERT INTO #Prod VALUES (@ProducerID4, @ProducerAmt4)
    INSERT INTO #Prod VALUES (@ProducerID5, @ProducerAmt5)
    DELETE FROM #Prod WHERE ISNULL(ProducerID, 0) = 0 OR ISNULL(Amount, 0) = 0
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money, ActBranchID int, ActDivisionID int, ActDepartmentID int, Description varchar(255))
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 10), @TotalCommAmt)
    INSERT INTO #GL VALUES (dbo.fACT_DefaultAcct(@EntityID, 4), -@TotalCommAmt, @BulkDB_ActBranchID, @BulkDB_ActDivisionID, @BulkDB_ActDepartmentID, NULL)
    INSERT INTO #GL (ActChartOfAcctID, Amount) SELECT dbo.fACT_DefaultAcct(@EntityID, 6), ISNULL(SUM(Amount), 0) FROM #Prod
    INSERT INTO #GL (ActChartOfAcctID, Amount) SELECT dbo.fACT_DefaultAcct(@EntityID, 5), -ISNULL(SUM(Amount), 0) FROM #Prod
    EXEC @rc = sACT_GL_Write @EntityID, 'DB', @TrnDt, 'Direct bill', NULL, @EmployeeID, 0, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    INSERT INTO ActARSale (EntityID, InvTypeRef, ClientID, TrnDt, PostDt, Amount, SalesPersonID, CompanyID, PolTrackingID, Note, InvMessageListID,
        ActTransactionListID, ActTrnSubTypeListID, DBPremiumAmt, TotalCommAmt, PolLOBID, CoProduct, PolDBillLineItemID, BulkDB_ActBranchID,
        BulkDB_ActDivisionID, BulkDB_ActDepartmentID, TermType, ActGLTransactionID, EmployeeID, EnteredDt)
    VALUES (@EntityID, 'DB', @ClientID, @TrnDt, @TrnDt, ISNULL(@DBPremiumAmt, 0), NULLIF(@SalesPersonID, 0), @CompanyID, NULLIF(@PolTrackingID, 0), @Note,
        NULLIF(@ActInvMessageListID, 0), NULLIF(@ActTransactionListID, 0), NULLIF(@ActTrnSubTypeListID, 0), @DBPremiumAmt, @TotalCommAmt,
        NULLIF(@PolLOBID, 0), @CoProduct, NULLIF(@PolDBillLineItemID, 0), NULLIF(@BulkDB_ActBranchID, 0), NULLIF(@BulkDB_ActDivisionID, 0),
        NULLIF(@BulkDB_ActDepartmentID, 0), @TermType, @GLID, @EmployeeID, GETDATE())
    SET @SaleID = SCOPE_IDENTITY()
    INSERT INTO ActProducerComm (EntityID, ProducerID, ActARSaleID, Amount) SELECT @EntityID, ProducerID, @SaleID, Amount FROM #Prod
    UPDATE PolDBillLineItem SET ActARSaleID = @SaleID WHERE PolDBillLineItemID = @PolDBillLineItemID AND EntityID = @EntityID
END
GO

-- Edits a direct bill entry with the fields of sACT_DirectBill_Add, posting it anew. Refuses an entry
-- already reconciled with the company, one whose producer shares were reconciled, and a closed period.
CREATE PROCEDURE sACT_DirectBill_Edit
    @EntityID int,
    @TrnDt datetime,
    @SalesPersonID int,
    @ClientID int,
    @CompanyID int,
    @EmployeeID int,
    @ActTransactionListID int,
    @ActTrnSubTypeListID int,
    @DBPremiumAmt money,
    @PolTrackingID int,
    @Note varchar(500),
    @ActInvMessageListID int,
    @TotalCommAmt money,
    @ProducerID1 int,
    @ProducerAmt1 money,
    @ProducerID2 int,
    @ProducerAmt2 money,
    @ProducerID3 int,
    @ProducerAmt3 money,
    @ProducerID4 int,
    @ProducerAmt4 money,
    @ProducerID5 int,
    @ProducerAmt5 money,
    @PolLOBID smallint,
    @CoProduct varchar(4),
    @ActARSaleID int,
    @BulkDB_ActBranchID int,
    @BulkDB_ActDivisionID int,
    @BulkDB_ActDepartmentID int,
    @TermType char(1)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int, @OldGLID int, @OldDt datetime
    SELECT @OldGLID = ActGLTransactionID, @OldDt = PostDt FROM ActARSale
    WHERE ActARSaleID = @ActARSaleID AND EntityID = @EntityID AND InvTypeRef = 'DB' AND DBRecPostGrp IS NULL
    IF @OldDt IS NULL OR EXISTS (SELECT 1 FROM ActProducerComm WHERE ActARSaleID = @ActARSaleID AND PostGrp IS NOT NULL)
    BEGIN
        RAISERROR('Direct bill entry %d cannot be changed: it was not found or has been reconciled.', 16, 1, @ActARSaleID)
        RETURN 1
    END
    IF dbo.fACT_IsClosedDate(@EntityID, @OldDt) = 1
    BEGIN
        RAISERROR('The direct bill entry is posted in a closed accounting period.', 16, 1)
        RETURN 1
    END
    CREATE TABLE #Prod (ProducerID int, Amount money)
    INSERT INTO #Prod VALUES (@ProducerID1, @ProducerAmt1)
    INSERT INTO #Prod VALUES (@ProducerID2, @ProducerAmt2)
    INSERT INTO #Prod VALUES (@ProducerID3, @ProducerAmt3)
    INSERT INTO #Prod VALUES (@ProducerID4, @ProducerAmt4)
    INSERT INTO #Prod VALUES (@ProducerID5, @ProducerAmt5)
    DELETE FROM #Prod WHERE ISNULL(ProducerID, 0) = 0 OR ISNULL(Amount, 0) = 0
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money, ActBranchID int, ActDivisionID int, ActDepartmentID int, Description varchar(255))
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 10), @TotalCommAmt)
    INSERT INTO #GL VALUES (dbo.fACT_DefaultAcct(@EntityID, 4), -@TotalCommAmt, @BulkDB_ActBranchID, @BulkDB_ActDivisionID, @BulkDB_ActDepartmentID, NULL)
    INSERT INTO #GL (ActChartOfAcctID, Amount) SELECT dbo.fACT_DefaultAcct(@EntityID, 6), ISNULL(SUM(Amount), 0) FROM #Prod
    INSERT INTO #GL (ActChartOfAcctID, Amount) SELECT dbo.fACT_DefaultAcct(@EntityID, 5), -ISNULL(SUM(Amount), 0) FROM #Prod
    EXEC @rc = sACT_GL_Write @EntityID, 'DB', @TrnDt, 'Direct bill', NULL, @EmployeeID, 0, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    EXEC sACT_GL_Delete @EntityID, @OldGLID
    UPDATE ActARSale SET ClientID = @ClientID, TrnDt = @TrnDt, PostDt = @TrnDt, Amount = ISNULL(@DBPremiumAmt, 0), SalesPersonID = NULLIF(@SalesPersonID, 0),
        CompanyID = @CompanyID, PolTrackingID = NULLIF(@PolTrackingID, 0), Note = @Note, InvMessageListID = NULLIF(@ActInvMessageListID, 0),
        ActTransactionListID = NULLIF(@ActTransactionListID, 0), ActTrnSubTypeListID = NULLIF(@ActTrnSubTypeListID, 0), DBPremiumAmt = @DBPremiumAmt,
        TotalCommAmt = @TotalCommAmt, PolLOBID = NULLIF(@PolLOBID, 0), CoProduct = @CoProduct, BulkDB_ActBranchID = NULLIF(@BulkDB_ActBranchID, 0),
        BulkDB_ActDivisionID = NULLIF(@BulkDB_ActDivisionID, 0), BulkDB_ActDepartmentID = NULLIF(@BulkDB_ActDepartmentID, 0), TermType = @TermType,
        ActGLTransactionID = @GLID, EmployeeID = @EmployeeID
    WHERE ActARSaleID = @ActARSaleID
    DELETE FROM ActProducerComm WHERE ActARSaleID = @ActARSaleID
    INSERT INTO ActProducerComm (EntityID, ProducerID, ActARSaleID, Amount) SELECT @EntityID, ProducerID, @ActARSaleID, Amount FROM #Prod
END
GO

-- Deletes a direct bill entry with its producer shares and posting, freeing its downloaded statement
-- line. Refuses one reconciled with the company or its producers, or posted in a closed period.
CREATE PROCEDURE sACT_DirectBill_Del
    @EntityID int,
    @ActARSaleID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int
    SELECT @GLID = ActGLTransactionID FROM ActARSale
    WHERE ActARSaleID = @ActARSaleID AND EntityID = @EntityID AND InvTypeRef = 'DB' AND DBRecPostGrp IS NULL
    IF @GLID IS NULL OR EXISTS (SELECT 1 FROM ActProducerComm WHERE ActARSaleID = @ActARSaleID AND PostGrp IS NOT NULL)
    BEGIN
        RAISERROR('Direct bill entry %d cannot be deleted: it was not found or has been reconciled.', 16, 1, @ActARSaleID)
        RETURN 1
    END
    EXEC @rc = sACT_GL_Delete @EntityID, @GLID
    IF @rc <> 0 RETURN 1
    DELETE FROM ActProducerComm WHERE ActARSaleID = @ActARSaleID
    UPDATE PolDBillLineItem SET ActARSaleID = NULL WHERE ActARSaleID = @ActARSaleID
    DELETE FROM ActARSale WHERE ActARSaleID = @ActARSaleID
END
GO

-- A direct bill entry: the entry with its client, company, salesperson, policy and reconciliation;
-- then its producers' shares.
CREATE PROCEDURE sACT_frmCoDBEntry_SelDBEntryInfo
    @EntityID int,
    @ActARSaleID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT S.ActARSaleID, S.TrnDt, S.ClientID, C.FullName AS ClientName, S.CompanyID, N.FullName AS CompanyName, S.SalesPersonID,
        E.FullName AS SalesPersonName, S.PolTrackingID, P.PolicyNo, S.ActTransactionListID, S.ActTrnSubTypeListID, S.DBPremiumAmt, S.TotalCommAmt,
        S.Note, S.InvMessageListID AS ActInvMessageListID, S.PolLOBID, S.CoProduct, S.PolDBillLineItemID, S.BulkDB_ActBranchID, S.BulkDB_ActDivisionID,
        S.BulkDB_ActDepartmentID, S.TermType, S.DBRecAmt, S.DBRecPostGrp, S.DBRecPostDt, S.ActGLTransactionID
    FROM ActARSale S
    LEFT JOIN vACT_Profile C ON C.ProfileID = S.ClientID
    LEFT JOIN vACT_Profile N ON N.ProfileID = S.CompanyID
    LEFT JOIN vSYS_Employee E ON E.EmployeeID = S.SalesPersonID
    LEFT JOIN PolTracking T ON T.PolTrackingID = S.PolTrackingID
    LEFT JOIN Policy P ON P.PolicyID = T.PolicyID
    WHERE S.ActARSaleID = @ActARSaleID AND S.EntityID = @EntityID AND S.InvTypeRef = 'DB'
    SELECT M.ActProducerCommID, M.ProducerID, E.FullName AS ProducerName, M.Amount, M.PostGrp
    FROM ActProducerComm M LEFT JOIN vSYS_Employee E ON E.EmployeeID = M.ProducerID
    WHERE M.ActARSaleID = @ActARSaleID AND M.EntityID = @EntityID
    ORDER BY M.ActProducerCommID
END
GO

-- ===== Producer, direct bill and account current reconciliations (CAccounting.Reconciliations) =====
-- A reconciliation is saved (the selection kept) and posted under a post group, the next number of the
-- entity's groups; unposting a post group makes its items outstanding again.

-- Saves which of a producer's outstanding commissions are selected: grid C1 ActProducerCommID, C2 selected.
CREATE PROCEDURE sACT_ProdReconciliation_Save
    @EntityID int,
    @ProducerID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    UPDATE M SET RecSavedInd = dbo.fACT_Flag(G.C2)
    FROM ActProducerComm M JOIN #Grid G ON CAST(G.C1 AS int) = M.ActProducerCommID
    WHERE M.EntityID = @EntityID AND M.ProducerID = @ProducerID AND M.PostGrp IS NULL
END
GO

-- Posts the selected (C2) commissions of the grid (C1 ActProducerCommID) of a producer under the next
-- post group, which it returns; refuses a posting that selects nothing outstanding.
CREATE PROCEDURE sACT_ProdReconciliation_Post
    @EntityID int,
    @CurrentSystemDt datetime,
    @EmployeeID int,
    @ProducerID int,
    @GridData text,
    @NextPostGrp int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    IF NOT EXISTS (SELECT 1 FROM ActProducerComm M JOIN #Grid G ON CAST(G.C1 AS int) = M.ActProducerCommID
                   WHERE M.EntityID = @EntityID AND M.ProducerID = @ProducerID AND M.PostGrp IS NULL AND dbo.fACT_Flag(G.C2) = 1)
    BEGIN
        RAISERROR('The reconciliation selects no outstanding commission of the producer.', 16, 1)
        RETURN 1
    END
    SELECT @NextPostGrp = ISNULL(MAX(PostGrp), 0) + 1 FROM ActProducerComm WHERE EntityID = @EntityID
    UPDATE M SET PostGrp = @NextPostGrp, PostDt = @CurrentSystemDt, PostEmployeeID = @EmployeeID, RecSavedInd = 0
    FROM ActProducerComm M JOIN #Grid G ON CAST(G.C1 AS int) = M.ActProducerCommID
    WHERE M.EntityID = @EntityID AND M.ProducerID = @ProducerID AND M.PostGrp IS NULL AND dbo.fACT_Flag(G.C2) = 1
END
GO

-- Unposts a producer's post group: the commissions of the grid (C1), or all of the group when the grid
-- is empty, are outstanding again.
CREATE PROCEDURE sACT_ProdReconciliation_Unpost
    @EntityID int,
    @CurrentSystemDt datetime,
    @EmployeeID int,
    @ProducerID int,
    @GridData text,
    @PostGrp int
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    UPDATE ActProducerComm SET PostGrp = NULL, PostDt = NULL, PostEmployeeID = NULL
    WHERE EntityID = @EntityID AND ProducerID = @ProducerID AND PostGrp = @PostGrp
        AND (NOT EXISTS (SELECT 1 FROM #Grid) OR ActProducerCommID IN (SELECT CAST(C1 AS int) FROM #Grid))
END
GO

-- Drops the saved selection of a producer's reconciliation.
CREATE PROCEDURE sACT_ProdReconciliation_Clear
    @EntityID int,
    @ProducerID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE ActProducerComm SET RecSavedInd = 0 WHERE EntityID = @EntityID AND ProducerID = @ProducerID AND PostGrp IS NULL
END
GO

-- Saves a direct bill reconciliation: grid C1 ActARSaleID, C2 selected, C3 the commission the company's
-- statement shows (the entry's commission when empty).
CREATE PROCEDURE sACT_DBReconciliation_Save
    @EntityID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    UPDATE S SET DBRecSavedInd = dbo.fACT_Flag(G.C2), DBRecAmt = ISNULL(CAST(G.C3 AS money), S.TotalCommAmt)
    FROM ActARSale S JOIN #Grid G ON CAST(G.C1 AS int) = S.ActARSaleID
    WHERE S.EntityID = @EntityID AND S.InvTypeRef = 'DB' AND S.DBRecPostGrp IS NULL
END
GO

-- Posts the selected entries of a company's direct bill reconciliation (grid as in the save) under the
-- next post group; refuses a posting that selects nothing outstanding.
CREATE PROCEDURE sACT_DBReconciliation_Post
    @EntityID int,
    @EmployeeID int,
    @CompanyID int,
    @CurrentSystemDt datetime,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @PostGrp int
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    IF NOT EXISTS (SELECT 1 FROM ActARSale S JOIN #Grid G ON CAST(G.C1 AS int) = S.ActARSaleID
                   WHERE S.EntityID = @EntityID AND S.CompanyID = @CompanyID AND S.InvTypeRef = 'DB' AND S.DBRecPostGrp IS NULL AND dbo.fACT_Flag(G.C2) = 1)
    BEGIN
        RAISERROR('The reconciliation selects no outstanding direct bill entry of the company.', 16, 1)
        RETURN 1
    END
    SELECT @PostGrp = ISNULL(MAX(DBRecPostGrp), 0) + 1 FROM ActARSale WHERE EntityID = @EntityID
    UPDATE S SET DBRecPostGrp = @PostGrp, DBRecPostDt = @CurrentSystemDt, DBRecAmt = ISNULL(CAST(G.C3 AS money), S.TotalCommAmt), DBRecSavedInd = 0
    FROM ActARSale S JOIN #Grid G ON CAST(G.C1 AS int) = S.ActARSaleID
    WHERE S.EntityID = @EntityID AND S.CompanyID = @CompanyID AND S.InvTypeRef = 'DB' AND S.DBRecPostGrp IS NULL AND dbo.fACT_Flag(G.C2) = 1
END
GO

-- Unposts a company's direct bill post group: the entries of the grid (C1), or all of the group when
-- the grid is empty, are outstanding again.
CREATE PROCEDURE sACT_DBReconciliation_Unpost
    @EntityID int,
    @EmployeeID int,
    @CompanyID int,
    @CurrentSystemDt datetime,
    @GridData text,
    @PostGrp int
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    UPDATE ActARSale SET DBRecPostGrp = NULL, DBRecPostDt = NULL
    WHERE EntityID = @EntityID AND CompanyID = @CompanyID AND InvTypeRef = 'DB' AND DBRecPostGrp = @PostGrp
        AND (NOT EXISTS (SELECT 1 FROM #Grid) OR ActARSaleID IN (SELECT CAST(C1 AS int) FROM #Grid))
END
GO

-- Saves an account current (agency bill) reconciliation: grid C1 ActARSaleDetailID, C2 selected.
CREATE PROCEDURE sACT_ACReconciliation_Save
    @EntityID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    UPDATE D SET ACRecSavedInd = dbo.fACT_Flag(G.C2)
    FROM ActARSaleDetail D JOIN #Grid G ON CAST(G.C1 AS int) = D.ActARSaleDetailID
    WHERE D.ACRecPostGrp IS NULL AND D.ActARSaleID IN (SELECT S.ActARSaleID FROM ActARSale S WHERE S.EntityID = @EntityID)
END
GO

-- ===== The client ledger: beginning balances, transferred credits, client journal entries (CAccounting.Postings, .InvoicesAndDirectAdvances, .ScreenInformation, .RecordInformation) =====

-- A client's beginning balances (what it owed when the books started), one open item per grid row:
-- C1 InvNo, C2 TrnDt, C3 DueDt, C4 Amount, C5 Description, C6 PolTrackingID.
CREATE PROCEDURE sACT_ClientBegBalance_Add
    @EntityID int,
    @ClientID int,
    @GridData text,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    INSERT INTO ActAROpen (EntityID, ClientID, TypeRef, InvNo, TrnDt, DueDt, Amount, Description, PolTrackingID, EmployeeID, EnteredDt)
    SELECT @EntityID, @ClientID, 'BB', LEFT(C1, 10), CONVERT(datetime, C2), CONVERT(datetime, ISNULL(C3, C2)), CAST(C4 AS money), C5, CAST(C6 AS int),
        @EmployeeID, GETDATE()
    FROM #Grid ORDER BY RowNo
END
GO

-- Edits a beginning balance with the first grid row (as in the add); refuses less than has been paid on it.
CREATE PROCEDURE sACT_ClientBegBalance_Edit
    @EntityID int,
    @ActAROpenID int,
    @GridData text,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    IF (SELECT CAST(C4 AS money) FROM #Grid WHERE RowNo = 1) < (SELECT Amount FROM ActAROpen WHERE ActAROpenID = @ActAROpenID) - dbo.fACT_AROpenBalance(@ActAROpenID)
    BEGIN
        RAISERROR('More has been paid on the beginning balance than its new amount.', 16, 1)
        RETURN 1
    END
    UPDATE O SET InvNo = LEFT(G.C1, 10), TrnDt = CONVERT(datetime, G.C2), DueDt = CONVERT(datetime, ISNULL(G.C3, G.C2)), Amount = CAST(G.C4 AS money),
        Description = G.C5, PolTrackingID = CAST(G.C6 AS int), EmployeeID = @EmployeeID
    FROM ActAROpen O JOIN #Grid G ON G.RowNo = 1
    WHERE O.ActAROpenID = @ActAROpenID AND O.EntityID = @EntityID AND O.TypeRef = 'BB'
END
GO

-- Deletes a beginning balance; refuses one that has been paid on.
CREATE PROCEDURE sACT_ClientBegBalance_Del
    @EntityID int,
    @ActAROpenID int,
    @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    IF EXISTS (SELECT 1 FROM ActARApply WHERE ActAROpenID = @ActAROpenID)
    BEGIN
        RAISERROR('Payments have been applied to the beginning balance; it cannot be deleted.', 16, 1)
        RETURN 1
    END
    DELETE FROM ActAROpen WHERE ActAROpenID = @ActAROpenID AND EntityID = @EntityID AND TypeRef = 'BB'
END
GO

-- Applies the unapplied credit of a client's receipt to open items (grid C1 ActAROpenID, C2 Amount),
-- of this client or another one: one client journal entry and application per row. Refuses more than
-- the receipt's unapplied credit.
CREATE PROCEDURE sACT_TransferCredit_Post
    @EntityID int,
    @ClientID int,
    @ActARPaymentID int,
    @GridData text
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Total money
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    SELECT @Total = ISNULL(SUM(CAST(C2 AS money)), 0) FROM #Grid
    IF @Total > ISNULL((SELECT UnapplyAmt FROM ActARPayment WHERE ActARPaymentID = @ActARPaymentID AND EntityID = @EntityID AND NSFInd = 0), 0)
    BEGIN
        RAISERROR('The credit to transfer is more than the receipt''s unapplied credit.', 16, 1)
        RETURN 1
    END
    INSERT INTO ActClientJournalEntry (EntityID, FromClientID, FromTypeRef, FromID, ToClientID, ToTypeRef, ToTypeID, Amount, Description, PostDt)
    SELECT @EntityID, @ClientID, 'PY', @ActARPaymentID, O.ClientID, 'AO', O.ActAROpenID, CAST(G.C2 AS money), 'Transferred credit', GETDATE()
    FROM #Grid G JOIN ActAROpen O ON O.ActAROpenID = CAST(G.C1 AS int) AND O.EntityID = @EntityID
    WHERE CAST(ISNULL(G.C2, '0') AS money) <> 0
    INSERT INTO ActARApply (EntityID, ActAROpenID, ActARPaymentID, ActClientJournalEntryID, Amount, ApplyDt)
    SELECT @EntityID, J.ToTypeID, @ActARPaymentID, J.ActClientJournalEntryID, J.Amount, J.PostDt
    FROM ActClientJournalEntry J
    WHERE J.EntityID = @EntityID AND J.FromTypeRef = 'PY' AND J.FromID = @ActARPaymentID
        AND NOT EXISTS (SELECT 1 FROM ActARApply A WHERE A.ActClientJournalEntryID = J.ActClientJournalEntryID)
    UPDATE ActARPayment SET UnapplyAmt = UnapplyAmt - @Total WHERE ActARPaymentID = @ActARPaymentID
END
GO

-- Moving a client journal entry's credit to another client: the entry with its client and the
-- unapplied credit left on its receipt; then the other client's open items.
CREATE PROCEDURE sACT_frmTransferCredit_Load
    @EntityID int,
    @ActClientJournalEntryID int,
    @ToClientID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT J.ActClientJournalEntryID, J.FromClientID, F.FullName AS FromClientName, J.FromTypeRef, J.FromID, J.Amount, J.Description, J.PostDt,
        R.ActARPaymentID, R.UnapplyAmt
    FROM ActClientJournalEntry J
    LEFT JOIN vACT_Profile F ON F.ProfileID = J.FromClientID
    LEFT JOIN ActARPayment R ON R.ActARPaymentID = J.FromID AND J.FromTypeRef = 'PY'
    WHERE J.ActClientJournalEntryID = @ActClientJournalEntryID AND J.EntityID = @EntityID
    SELECT O.ActAROpenID, O.ClientID, C.FullName AS ClientName, O.TypeRef, O.InvNo, O.TrnDt, O.DueDt, O.Description, O.Amount,
        CAST(dbo.fACT_AROpenBalance(O.ActAROpenID) AS money) AS Balance
    FROM ActAROpen O LEFT JOIN vACT_Profile C ON C.ProfileID = O.ClientID
    WHERE O.EntityID = @EntityID AND O.ClientID = @ToClientID AND dbo.fACT_AROpenBalance(O.ActAROpenID) <> 0
    ORDER BY O.DueDt, O.ActAROpenID
END
GO

-- A client journal entry: the entry with its clients; then what it applied.
CREATE PROCEDURE sACT_frmCLJE_LoadClientJournalEntry
    @EntityID int,
    @ActClientJournalEntryID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT J.ActClientJournalEntryID, J.FromClientID, F.FullName AS FromClientName, J.FromTypeRef, J.FromID, J.ToClientID, T.FullName AS ToClientName,
        J.ToTypeRef, J.ToTypeID, J.Amount, J.Description, J.PostDt, J.EmployeeID
    FROM ActClientJournalEntry J
    LEFT JOIN vACT_Profile F ON F.ProfileID = J.FromClientID
    LEFT JOIN vACT_Profile T ON T.ProfileID = J.ToClientID
    WHERE J.ActClientJournalEntryID = @ActClientJournalEntryID AND J.EntityID = @EntityID
    SELECT A.ActARApplyID, A.ActAROpenID, O.InvNo, O.Description, A.Amount, CAST(dbo.fACT_AROpenBalance(O.ActAROpenID) AS money) AS Balance
    FROM ActARApply A JOIN ActAROpen O ON O.ActAROpenID = A.ActAROpenID
    WHERE A.ActClientJournalEntryID = @ActClientJournalEntryID AND A.EntityID = @EntityID
    ORDER BY A.ActARApplyID
END
GO

-- ===== Finance charges (CAccounting.ScreenInformation, .Postings) =====

-- The finance charges as of @FinChargeDt: each client's balance overdue by more than the grace days
-- (default 23) with its charge (the annual rate, default 21, for a month; at least the minimum, default
-- 22); then the items paid late during the month of @FinChargeDt, each with the late payment charge
-- (default 24). Finance charges themselves are not charged again.
CREATE PROCEDURE sACT_FinanceCharges_Calculate
    @EntityID int,
    @FinChargeDt datetime
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Rate money, @Minimum money, @Grace int, @LateCharge money, @MonthStart datetime
    SET @Rate = dbo.fACT_DefaultAmt(@EntityID, 21)
    SET @Minimum = dbo.fACT_DefaultAmt(@EntityID, 22)
    SET @Grace = CAST(dbo.fACT_DefaultAmt(@EntityID, 23) AS int)
    SET @LateCharge = dbo.fACT_DefaultAmt(@EntityID, 24)
    SET @MonthStart = DATEADD(day, 1 - DAY(@FinChargeDt), CONVERT(datetime, CONVERT(varchar(10), @FinChargeDt, 120)))
    SELECT O.ClientID, C.FullName AS ClientName, CAST(SUM(dbo.fACT_AROpenBalance(O.ActAROpenID)) AS money) AS OverdueBalance
    INTO #Overdue
    FROM ActAROpen O LEFT JOIN vACT_Profile C ON C.ProfileID = O.ClientID
    WHERE O.EntityID = @EntityID AND O.TypeRef <> 'FC' AND DATEADD(day, @Grace, O.DueDt) < @FinChargeDt
    GROUP BY O.ClientID, C.FullName
    SELECT ClientID, ClientName, OverdueBalance,
        CAST(CASE WHEN ROUND(OverdueBalance * @Rate / 1200, 2) < @Minimum THEN @Minimum ELSE ROUND(OverdueBalance * @Rate / 1200, 2) END AS money) AS ChargeAmt
    FROM #Overdue WHERE OverdueBalance > 0
    ORDER BY ClientName
    SELECT O.ClientID, C.FullName AS ClientName, O.ActAROpenID, O.InvNo, O.DueDt, A.ApplyDt, A.Amount AS AppliedAmt, CAST(@LateCharge AS money) AS ChargeAmt
    FROM ActARApply A JOIN ActAROpen O ON O.ActAROpenID = A.ActAROpenID
    LEFT JOIN vACT_Profile C ON C.ProfileID = O.ClientID
    WHERE O.EntityID = @EntityID AND O.TypeRef <> 'FC' AND A.ApplyDt >= @MonthStart AND A.ApplyDt < DATEADD(day, 1, @FinChargeDt)
        AND A.ApplyDt > DATEADD(day, @Grace, O.DueDt)
    ORDER BY C.FullName, O.ActAROpenID
END
GO

-- Posts the finance charges of a month end: those already posted for @MonthEndDt are taken back first,
-- then each row of the grids (C1 ClientID, C2 ChargeAmt) becomes a finance charge the client owes,
-- posted as one transaction (receivable against finance charge income). Refuses when a charge of that
-- month end has been paid, and a closed period.
CREATE PROCEDURE sACT_FinanceCharges_Post
    @EntityID int,
    @MonthEndDt datetime,
    @EmployeeID int,
    @OverdueBalanceData text,
    @LatePaymentsData text
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int, @Total money, @OldGLID int
    IF EXISTS (SELECT 1 FROM ActARApply A JOIN ActAROpen O ON O.ActAROpenID = A.ActAROpenID
               WHERE O.EntityID = @EntityID AND O.TypeRef = 'FC' AND O.TrnDt = @MonthEndDt)
    BEGIN
        RAISERROR('A finance charge of this month end has been paid; the month end cannot be posted again.', 16, 1)
        RETURN 1
    END
    IF dbo.fACT_IsClosedDate(@EntityID, @MonthEndDt) = 1
    BEGIN
        RAISERROR('The date falls in a closed accounting period.', 16, 1)
        RETURN 1
    END
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @OverdueBalanceData
    CREATE TABLE #Late (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Late EXEC sACT_GridRows @LatePaymentsData
    CREATE TABLE #Charge (ClientID int, Amount money, Description varchar(255))
    INSERT INTO #Charge SELECT CAST(C1 AS int), CAST(C2 AS money), 'Finance charge' FROM #Grid WHERE CAST(ISNULL(C2, '0') AS money) <> 0
    INSERT INTO #Charge SELECT CAST(C1 AS int), CAST(C2 AS money), 'Late payment charge' FROM #Late WHERE CAST(ISNULL(C2, '0') AS money) <> 0
    SELECT @Total = ISNULL(SUM(Amount), 0) FROM #Charge
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money, ActBranchID int, ActDivisionID int, ActDepartmentID int, Description varchar(255))
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 1), @Total)
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 8), -@Total)
    IF @Total <> 0
    BEGIN
        EXEC @rc = sACT_GL_Write @EntityID, 'FC', @MonthEndDt, 'Finance charges', NULL, @EmployeeID, 0, @GLID OUTPUT
        IF @rc <> 0 RETURN 1
    END
    SELECT @OldGLID = MIN(ActGLTransactionID) FROM ActAROpen WHERE EntityID = @EntityID AND TypeRef = 'FC' AND TrnDt = @MonthEndDt
    WHILE @OldGLID IS NOT NULL
    BEGIN
        EXEC sACT_GL_Delete @EntityID, @OldGLID
        DELETE FROM ActAROpen WHERE EntityID = @EntityID AND TypeRef = 'FC' AND TrnDt = @MonthEndDt AND ActGLTransactionID = @OldGLID
        SELECT @OldGLID = MIN(ActGLTransactionID) FROM ActAROpen WHERE EntityID = @EntityID AND TypeRef = 'FC' AND TrnDt = @MonthEndDt
    END
    INSERT INTO ActAROpen (EntityID, ClientID, TypeRef, TrnDt, DueDt, Amount, Description, ActGLTransactionID, EmployeeID, EnteredDt)
    SELECT @EntityID, ClientID, 'FC', @MonthEndDt, @MonthEndDt, Amount, Description, @GLID, @EmployeeID, GETDATE() FROM #Charge
END
GO

-- ===== Screens (CAccounting.PrintingAndVendorPayables, .ScreenInformation) =====

-- The counts of the daily processing screen as of @CurrentSystemDt.
CREATE PROCEDURE sACT_frmMain_SelDailyProcessingCounts
    @EntityID int,
    @CurrentSystemDt datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT
        (SELECT COUNT(*) FROM ActARSale WHERE EntityID = @EntityID AND InvTypeRef = 'IN' AND PrintedInd = 0) AS InvoicesToPrint,
        (SELECT COUNT(*) FROM ActAPPayment WHERE EntityID = @EntityID AND PrintedInd = 0 AND VoidInd = 0) AS ChecksToPrint,
        (SELECT COUNT(*) FROM ActARPayment WHERE EntityID = @EntityID AND ActBankTransactionID IS NULL AND NSFInd = 0) AS ReceiptsToDeposit,
        (SELECT COUNT(*) FROM ActAPOpen WHERE EntityID = @EntityID AND DueDt < DATEADD(day, 1, @CurrentSystemDt) AND dbo.fACT_APOpenBalance(ActAPOpenID) > 0) AS BillsDue,
        (SELECT COUNT(*) FROM ActAROpen WHERE EntityID = @EntityID AND DueDt < @CurrentSystemDt AND dbo.fACT_AROpenBalance(ActAROpenID) > 0) AS InvoicesPastDue,
        (SELECT COUNT(*) FROM ActRepeatingBill WHERE EntityID = @EntityID AND ActiveInd = 1 AND (EndDt IS NULL OR EndDt >= @CurrentSystemDt)) AS RepeatingBills,
        (SELECT COUNT(*) FROM ActNotePayable WHERE EntityID = @EntityID AND EndDt IS NULL AND NextDueDt < DATEADD(day, 1, @CurrentSystemDt)) AS NotesDue,
        (SELECT COUNT(*) FROM ActProducerComm WHERE EntityID = @EntityID AND PostGrp IS NULL) AS ProducerItemsToReconcile,
        (SELECT COUNT(*) FROM ActARSale WHERE EntityID = @EntityID AND InvTypeRef = 'DB' AND DBRecPostGrp IS NULL) AS DirectBillToReconcile
END
GO

-- The company screen: the company with what the agency owes it (agency bill premium not yet settled)
-- and what it owes the agency (direct bill commission not yet reconciled); then its transactions between
-- @StartDt and @EndDt: @Code 'AB' agency bill invoice lines, 'DB' direct bill entries, 'CK' checks
-- to it, anything else all of them.
CREATE PROCEDURE sACT_frmCompany_SelCoScreenInfo
    @EntityID int,
    @TrnPartyID int,
    @Code char(2),
    @StartDt datetime,
    @EndDt datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT P.ProfileID AS CompanyID, P.FullName AS CompanyName, A.Addr1, A.Addr2, A.City, A.State, A.ZipCode,
        CAST(ISNULL((SELECT SUM(D.Amount - ISNULL(D.CommAmt, 0)) FROM ActARSaleDetail D JOIN ActARSale S ON S.ActARSaleID = D.ActARSaleID
            WHERE S.EntityID = @EntityID AND S.InvTypeRef = 'IN' AND D.CompanyID = P.ProfileID AND D.ACRecPostGrp IS NULL), 0) AS money) AS AgencyBillOwed,
        CAST(ISNULL((SELECT SUM(S.TotalCommAmt) FROM ActARSale S
            WHERE S.EntityID = @EntityID AND S.InvTypeRef = 'DB' AND S.CompanyID = P.ProfileID AND S.DBRecPostGrp IS NULL), 0) AS money) AS DirectBillCommDue
    FROM vACT_Profile P LEFT JOIN vACT_ProfileAddress A ON A.ProfileID = P.ProfileID
    WHERE P.ProfileID = @TrnPartyID
    SELECT 'AB' AS Code, S.TrnDt, S.InvNo AS Reference, C.FullName AS ClientName, D.Description, D.Amount, D.CommAmt, S.ActARSaleID AS ID
    FROM ActARSaleDetail D JOIN ActARSale S ON S.ActARSaleID = D.ActARSaleID LEFT JOIN vACT_Profile C ON C.ProfileID = S.ClientID
    WHERE S.EntityID = @EntityID AND S.InvTypeRef = 'IN' AND D.CompanyID = @TrnPartyID AND @Code NOT IN ('DB', 'CK')
        AND S.TrnDt >= @StartDt AND S.TrnDt < DATEADD(day, 1, @EndDt)
    UNION ALL
    SELECT 'DB', S.TrnDt, P.PolicyNo, C.FullName, S.Note, S.DBPremiumAmt, S.TotalCommAmt, S.ActARSaleID
    FROM ActARSale S LEFT JOIN vACT_Profile C ON C.ProfileID = S.ClientID
    LEFT JOIN PolTracking T ON T.PolTrackingID = S.PolTrackingID LEFT JOIN Policy P ON P.PolicyID = T.PolicyID
    WHERE S.EntityID = @EntityID AND S.InvTypeRef = 'DB' AND S.CompanyID = @TrnPartyID AND @Code NOT IN ('AB', 'CK')
        AND S.TrnDt >= @StartDt AND S.TrnDt < DATEADD(day, 1, @EndDt)
    UNION ALL
    SELECT 'CK', K.TrnDt, K.CheckNo, NULL, K.Memo, K.CheckAmt, NULL, K.ActAPPaymentID
    FROM ActAPPayment K
    WHERE K.EntityID = @EntityID AND K.TrnPartyType = 'I' AND K.TrnPartyID = @TrnPartyID AND K.VoidInd = 0 AND @Code NOT IN ('AB', 'DB')
        AND K.TrnDt >= @StartDt AND K.TrnDt < DATEADD(day, 1, @EndDt)
    ORDER BY 2, 1
END
GO

-- ===== Part two: CAccounting.HandleCall.vb, CAccounting.ChecksAndReceipts.vb, .ReceiptsAndClientLedger.vb, .MonthEndAndScreens.vb, .ListsAndDetails.vb, .EntryData.vb, .FiscalCloseAndClientJournal.vb, .StatusQueries.vb, .Lookups.vb, .DefaultsAndProcessManager.vb, .ProcessManagerAndAllocations.vb, .MethodTypes.vb =====

-- The current fiscal year (see the conventions above).
CREATE FUNCTION dbo.fACT_FiscalYear (@EntityID int) RETURNS int
AS
BEGIN
    DECLARE @FY int
    SELECT @FY = MAX(FiscalYear) FROM ActPeriod WHERE EntityID = @EntityID
    RETURN @FY
END
GO

-- The current period: the earliest open one of the current fiscal year (its first when all are closed).
CREATE FUNCTION dbo.fACT_CurrentPeriod (@EntityID int) RETURNS int
AS
BEGIN
    DECLARE @ID int
    SELECT TOP 1 @ID = ActPeriodID FROM ActPeriod WHERE EntityID = @EntityID AND FiscalYear = dbo.fACT_FiscalYear(@EntityID)
    ORDER BY ClosedInd, StartDt
    RETURN @ID
END
GO

-- 1 when a posted bank reconciliation cleared the bank transaction.
CREATE FUNCTION dbo.fACT_Reconciled (@ActBankTransactionID int) RETURNS bit
AS
BEGIN
    DECLARE @R bit
    SET @R = 0
    IF EXISTS (SELECT 1 FROM ActBankTransaction B JOIN ActBankRec R ON R.ActBankRecID = B.ActBankRecID
               WHERE B.ActBankTransactionID = @ActBankTransactionID AND R.PostedInd = 1)
        SET @R = 1
    RETURN @R
END
GO

-- A party's name by its type (an employee's from the employee, else the profile's).
CREATE FUNCTION dbo.fACT_PartyName (@TrnPartyType char(1), @TrnPartyID int) RETURNS varchar(200)
AS
BEGIN
    DECLARE @Name varchar(200)
    IF @TrnPartyType = 'E'
        SELECT @Name = FullName FROM vSYS_Employee WHERE EmployeeID = @TrnPartyID
    ELSE
        SELECT @Name = FullName FROM vACT_Profile WHERE ProfileID = @TrnPartyID
    RETURN @Name
END
GO

-- 1 when @ID is one of a list of IDs separated by commas.
CREATE FUNCTION dbo.fACT_InList (@ID int, @List varchar(4000)) RETURNS bit
AS
BEGIN
    DECLARE @R bit
    SET @R = 0
    IF CHARINDEX(',' + CAST(@ID AS varchar(12)) + ',', ',' + REPLACE(ISNULL(@List, ''), ' ', '') + ',') > 0 SET @R = 1
    RETURN @R
END
GO

-- 1 when a system default or a process's default bank account names the account.
CREATE FUNCTION dbo.fACT_IsDefaultAcct (@EntityID int, @ActChartOfAcctID int) RETURNS bit
AS
BEGIN
    DECLARE @R bit
    SET @R = 0
    IF EXISTS (SELECT 1 FROM ActSystemDefault WHERE EntityID = @EntityID AND DefaultID < 21 AND DefaultValue = CAST(@ActChartOfAcctID AS varchar(12)))
        OR EXISTS (SELECT 1 FROM ActDefaultBankAcct WHERE EntityID = @EntityID AND Bank_ActChartOfAcctID = @ActChartOfAcctID)
        SET @R = 1
    RETURN @R
END
GO

-- 1 when a receipt can no longer be changed: returned NSF, its credit moved by a client journal entry,
-- or posted as part of another document (a direct advance).
CREATE FUNCTION dbo.fACT_ReceiptFixed (@ActARPaymentID int) RETURNS bit
AS
BEGIN
    DECLARE @R bit
    SET @R = 0
    IF EXISTS (SELECT 1 FROM ActARPayment R LEFT JOIN ActGLTransaction T ON T.ActGLTransactionID = R.ActGLTransactionID
               WHERE R.ActARPaymentID = @ActARPaymentID AND (R.NSFInd = 1 OR T.TrnTypeRef <> 'RC'))
        OR EXISTS (SELECT 1 FROM ActClientJournalEntry WHERE FromTypeRef = 'PY' AND FromID = @ActARPaymentID)
        SET @R = 1
    RETURN @R
END
GO

-- ----- Checks and receipts (CAccounting.ChecksAndReceipts, .ReceiptsAndClientLedger) -----

-- Edits a check with the fields and lines of sACT_Check_Add, posting it anew (an empty number keeps its own).
-- Refuses another check's number, a check that is void, reconciled or posted with another document (a direct
-- advance), and a check or date in a closed period.
CREATE PROCEDURE sACT_Check_Edit
    @EntityID int, @EmployeeID int, @CheckNo varchar(20), @TrnPartyID int, @TrnPartyType char(1), @TrnDt datetime, @CheckAmt money,
    @Bank_ActChartOfAcctID int, @PymtClassRefID int,
    @MVR_ActChartOfAcctID int, @MVRAmt money, @MVR_ActBranchID int, @MVR_ActDivisionID int, @MVR_ActDepartmentID int,
    @Misc_ActChartOfAcctID int, @MiscAmt money, @Misc_ActBranchID int, @Misc_ActDivisionID int, @Misc_ActDepartmentID int,
    @Payee varchar(100), @AltAddress varchar(255), @Memo varchar(100), @Note varchar(500), @BillMethodRef char(2),
    @DBill_ActChartOfAcctID int, @DBillAmt money, @DBill_ActBranchID int, @DBill_ActDivisionID int, @DBill_ActDepartmentID int,
    @OI_ActChartOfAcctID int, @OIAmt money, @OI_ActBranchID int, @OI_ActDivisionID int, @OI_ActDepartmentID int,
    @GridData1 text, @GridData2 text, @ActAPPaymentID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int, @OldGLID int, @OldDt datetime, @BankTrnID int, @Rest money, @OldNo varchar(20)
    SELECT @OldGLID = C.ActGLTransactionID, @OldDt = T.TrnDt, @BankTrnID = C.ActBankTransactionID, @OldNo = C.CheckNo
    FROM ActAPPayment C JOIN ActGLTransaction T ON T.ActGLTransactionID = C.ActGLTransactionID
    WHERE C.ActAPPaymentID = @ActAPPaymentID AND C.EntityID = @EntityID AND C.VoidInd = 0 AND T.TrnTypeRef = 'CK'
    IF @OldGLID IS NULL OR dbo.fACT_Reconciled(@BankTrnID) = 1
    BEGIN
        RAISERROR('Check %d cannot be changed: it is not a posted check, or it has been voided or reconciled.', 16, 1, @ActAPPaymentID)
        RETURN 1
    END
    SET @CheckNo = ISNULL(NULLIF(LTRIM(RTRIM(@CheckNo)), ''), @OldNo)
    IF EXISTS (SELECT 1 FROM ActAPPayment WHERE EntityID = @EntityID AND Bank_ActChartOfAcctID = @Bank_ActChartOfAcctID AND CheckNo = @CheckNo
               AND ActAPPaymentID <> @ActAPPaymentID) OR dbo.fACT_IsClosedDate(@EntityID, @OldDt) = 1
    BEGIN
        RAISERROR('Check number %s has been used by another check, or the check is posted in a closed period.', 16, 1, @CheckNo)
        RETURN 1
    END
    CREATE TABLE #Grid1 (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid1 EXEC sACT_GridRows @GridData1
    CREATE TABLE #Grid2 (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid2 EXEC sACT_GridRows @GridData2
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money, ActBranchID int, ActDivisionID int, ActDepartmentID int, Description varchar(255))
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (@Bank_ActChartOfAcctID, -@CheckAmt)
    INSERT INTO #GL (ActChartOfAcctID, Amount) SELECT dbo.fACT_DefaultAcct(@EntityID, 2), ISNULL(SUM(CAST(C2 AS money)), 0) FROM #Grid1
    INSERT INTO #GL VALUES (@MVR_ActChartOfAcctID, @MVRAmt, @MVR_ActBranchID, @MVR_ActDivisionID, @MVR_ActDepartmentID, 'MVR')
    INSERT INTO #GL VALUES (@Misc_ActChartOfAcctID, @MiscAmt, @Misc_ActBranchID, @Misc_ActDivisionID, @Misc_ActDepartmentID, 'Miscellaneous')
    INSERT INTO #GL VALUES (@DBill_ActChartOfAcctID, @DBillAmt, @DBill_ActBranchID, @DBill_ActDivisionID, @DBill_ActDepartmentID, 'Direct bill')
    INSERT INTO #GL VALUES (@OI_ActChartOfAcctID, @OIAmt, @OI_ActBranchID, @OI_ActDivisionID, @OI_ActDepartmentID, 'Other')
    INSERT INTO #GL SELECT CAST(C1 AS int), CAST(C2 AS money), CAST(C3 AS int), CAST(C4 AS int), CAST(C5 AS int), C6 FROM #Grid2
    SELECT @Rest = -SUM(ISNULL(Amount, 0)) FROM #GL
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID,
        CASE @TrnPartyType WHEN 'C' THEN 1 WHEN 'V' THEN 2 WHEN 'I' THEN 3 WHEN 'E' THEN 5 ELSE 13 END), @Rest)
    EXEC @rc = sACT_GL_Write @EntityID, 'CK', @TrnDt, @Payee, @CheckNo, @EmployeeID, 0, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    EXEC sACT_GL_Delete @EntityID, @OldGLID
    UPDATE ActAPPayment SET CheckNo = @CheckNo, TrnPartyID = NULLIF(@TrnPartyID, 0), TrnPartyType = @TrnPartyType, TrnDt = @TrnDt, CheckAmt = @CheckAmt,
        Bank_ActChartOfAcctID = @Bank_ActChartOfAcctID, PymtClassRefID = NULLIF(@PymtClassRefID, 0),
        MVR_ActChartOfAcctID = NULLIF(@MVR_ActChartOfAcctID, 0), MVRAmt = @MVRAmt, MVR_ActBranchID = NULLIF(@MVR_ActBranchID, 0),
        MVR_ActDivisionID = NULLIF(@MVR_ActDivisionID, 0), MVR_ActDepartmentID = NULLIF(@MVR_ActDepartmentID, 0),
        Misc_ActChartOfAcctID = NULLIF(@Misc_ActChartOfAcctID, 0), MiscAmt = @MiscAmt, Misc_ActBranchID = NULLIF(@Misc_ActBranchID, 0),
        Misc_ActDivisionID = NULLIF(@Misc_ActDivisionID, 0), Misc_ActDepartmentID = NULLIF(@Misc_ActDepartmentID, 0),
        Payee = @Payee, AltAddress = @AltAddress, Memo = @Memo, Note = @Note, BillMethodRef = @BillMethodRef,
        DBill_ActChartOfAcctID = NULLIF(@DBill_ActChartOfAcctID, 0), DBillAmt = @DBillAmt, DBill_ActBranchID = NULLIF(@DBill_ActBranchID, 0),
        DBill_ActDivisionID = NULLIF(@DBill_ActDivisionID, 0), DBill_ActDepartmentID = NULLIF(@DBill_ActDepartmentID, 0),
        OI_ActChartOfAcctID = NULLIF(@OI_ActChartOfAcctID, 0), OIAmt = @OIAmt, OI_ActBranchID = NULLIF(@OI_ActBranchID, 0),
        OI_ActDivisionID = NULLIF(@OI_ActDivisionID, 0), OI_ActDepartmentID = NULLIF(@OI_ActDepartmentID, 0),
        ActGLTransactionID = @GLID, EmployeeID = @EmployeeID
    WHERE ActAPPaymentID = @ActAPPaymentID
    DELETE FROM ActAPApply WHERE ActAPPaymentID = @ActAPPaymentID
    INSERT INTO ActAPApply (ActAPPaymentID, ActAPOpenID, Amount)
    SELECT @ActAPPaymentID, CAST(C1 AS int), CAST(ISNULL(C2, '0') AS money) FROM #Grid1 WHERE C1 IS NOT NULL
    DELETE FROM ActAPPaymentDetail WHERE ActAPPaymentID = @ActAPPaymentID
    INSERT INTO ActAPPaymentDetail (ActAPPaymentID, ActChartOfAcctID, Amount, ActBranchID, ActDivisionID, ActDepartmentID, Description)
    SELECT @ActAPPaymentID, CAST(C1 AS int), CAST(ISNULL(C2, '0') AS money), CAST(C3 AS int), CAST(C4 AS int), CAST(C5 AS int), C6 FROM #Grid2
    UPDATE ActBankTransaction SET Bank_ActChartOfAcctID = @Bank_ActChartOfAcctID, TrnDt = @TrnDt, RefNo = @CheckNo, Description = @Payee,
        Amount = -@CheckAmt, ActGLTransactionID = @GLID, ActBankRecID = NULL
    WHERE ActBankTransactionID = @BankTrnID
END
GO

-- Deletes a check with its payments, lines, bank transaction and posting. Refuses a check that is void,
-- reconciled or posted with another document, and one in a closed period.
CREATE PROCEDURE sACT_Check_Del
    @EntityID int, @ActAPPaymentID int, @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int, @BankTrnID int
    SELECT @GLID = C.ActGLTransactionID, @BankTrnID = C.ActBankTransactionID
    FROM ActAPPayment C JOIN ActGLTransaction T ON T.ActGLTransactionID = C.ActGLTransactionID
    WHERE C.ActAPPaymentID = @ActAPPaymentID AND C.EntityID = @EntityID AND C.VoidInd = 0 AND T.TrnTypeRef = 'CK'
    IF @GLID IS NULL OR dbo.fACT_Reconciled(@BankTrnID) = 1
    BEGIN
        RAISERROR('Check %d cannot be deleted: it is not a posted check, or it has been voided or reconciled.', 16, 1, @ActAPPaymentID)
        RETURN 1
    END
    EXEC @rc = sACT_GL_Delete @EntityID, @GLID
    IF @rc <> 0 RETURN 1
    DELETE FROM ActBankTransaction WHERE ActBankTransactionID = @BankTrnID
    DELETE FROM ActAPApply WHERE ActAPPaymentID = @ActAPPaymentID
    DELETE FROM ActAPPaymentDetail WHERE ActAPPaymentID = @ActAPPaymentID
    DELETE FROM ActAPPayment WHERE ActAPPaymentID = @ActAPPaymentID
END
GO

-- Voids a check on @VoidDt: its posting is reversed, what it paid on bills is owed again, and its bank
-- transaction voided (reversed by another when a posted reconciliation cleared it). Refuses a check that is
-- void or posted with another document, and a void date in a closed period.
CREATE PROCEDURE sACT_Check_Void
    @EntityID int, @ActAPPaymentID int, @EmployeeID int, @VoidDt datetime
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int, @OldGLID int, @BankTrnID int
    SELECT @OldGLID = C.ActGLTransactionID, @BankTrnID = C.ActBankTransactionID
    FROM ActAPPayment C JOIN ActGLTransaction T ON T.ActGLTransactionID = C.ActGLTransactionID
    WHERE C.ActAPPaymentID = @ActAPPaymentID AND C.EntityID = @EntityID AND C.VoidInd = 0 AND T.TrnTypeRef = 'CK'
    IF @OldGLID IS NULL
    BEGIN
        RAISERROR('Check %d is not a posted check or has been voided already.', 16, 1, @ActAPPaymentID)
        RETURN 1
    END
    EXEC @rc = sACT_GL_Reverse @EntityID, @OldGLID, @VoidDt, @EmployeeID, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    INSERT INTO ActBankTransaction (EntityID, Bank_ActChartOfAcctID, TrnTypeRef, TrnDt, RefNo, Description, Amount, ActGLTransactionID, EmployeeID)
    SELECT EntityID, Bank_ActChartOfAcctID, TrnTypeRef, @VoidDt, RefNo, 'Void: ' + ISNULL(Description, ''), -Amount, @GLID, @EmployeeID
    FROM ActBankTransaction WHERE ActBankTransactionID = @BankTrnID AND dbo.fACT_Reconciled(@BankTrnID) = 1
    UPDATE ActBankTransaction SET VoidInd = 1 WHERE ActBankTransactionID = @BankTrnID AND dbo.fACT_Reconciled(@BankTrnID) = 0
    UPDATE ActAPPayment SET VoidInd = 1, VoidDt = @VoidDt WHERE ActAPPaymentID = @ActAPPaymentID
END
GO

-- Adds a receipt from a party (@TrnPartyType) into the undeposited funds: it pays the client's open items of
-- @GridData1 (C1 ActAROpenID, C2 Amount) and a company's direct bill entries of @GridData2 (C1 ActARSaleID,
-- C2 Amount; direct bill commission receivable), the MVR, Misc, DBill and OI slots go to their accounts
-- and the rest to the party's control account (client: receivable, vendor: payable, company: direct bill
-- commission receivable, employee: producer commission payable, else fee income); @UnapplyAmt is the
-- credit it leaves the party. Refuses paying an item more than it owes, and a closed period.
-- sACT_Receipt_Edit runs it with @ActARPaymentID set: that receipt is then written anew.
CREATE PROCEDURE sACT_Receipt_Add
    @EntityID int, @EmployeeID int, @CheckNo varchar(20), @TrnPartyID int, @TrnPartyType char(1), @TrnDt datetime, @ReceiptAmt money,
    @UnapplyAmt money, @Bank_ActChartOfAcctID int, @Payer varchar(100), @ActPayTypeListID int, @AltAddress varchar(255),
    @MVR_ActChartOfAcctID int, @MVRAmt money, @MVR_ActBranchID int, @MVR_ActDivisionID int, @MVR_ActDepartmentID int,
    @Misc_ActChartOfAcctID int, @MiscAmt money, @Misc_ActBranchID int, @Misc_ActDivisionID int, @Misc_ActDepartmentID int,
    @DBill_ActChartOfAcctID int, @DBillAmt money, @DBill_ActBranchID int, @DBill_ActDivisionID int, @DBill_ActDepartmentID int,
    @OI_ActChartOfAcctID int, @OIAmt money, @OI_ActBranchID int, @OI_ActDivisionID int, @OI_ActDepartmentID int,
    @Note varchar(255), @GridData1 text, @GridData2 text, @ActARPaymentID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int, @OldID int, @OldGLID int, @Rest money
    SELECT @OldID = ActARPaymentID, @OldGLID = ActGLTransactionID FROM ActARPayment WHERE ActARPaymentID = @ActARPaymentID AND EntityID = @EntityID
    CREATE TABLE #Grid1 (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid1 EXEC sACT_GridRows @GridData1
    CREATE TABLE #Grid2 (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid2 EXEC sACT_GridRows @GridData2
    IF EXISTS (SELECT 1 FROM #Grid1 G LEFT JOIN ActAROpen O ON O.ActAROpenID = CAST(G.C1 AS int) AND O.EntityID = @EntityID
               WHERE O.ActAROpenID IS NULL OR CAST(ISNULL(G.C2, '0') AS money) > dbo.fACT_AROpenBalance(O.ActAROpenID)
                   + ISNULL((SELECT SUM(A.Amount) FROM ActARApply A WHERE A.ActAROpenID = O.ActAROpenID AND A.ActARPaymentID = @OldID), 0))
    BEGIN
        RAISERROR('An item the receipt pays is unknown or owes less than is paid on it.', 16, 1)
        RETURN 1
    END
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money, ActBranchID int, ActDivisionID int, ActDepartmentID int, Description varchar(255))
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID, 7), @ReceiptAmt)
    INSERT INTO #GL (ActChartOfAcctID, Amount) SELECT dbo.fACT_DefaultAcct(@EntityID, 1), -ISNULL(SUM(CAST(C2 AS money)), 0) FROM #Grid1
    INSERT INTO #GL (ActChartOfAcctID, Amount) SELECT dbo.fACT_DefaultAcct(@EntityID, 10), -ISNULL(SUM(CAST(C2 AS money)), 0) FROM #Grid2
    INSERT INTO #GL VALUES (@MVR_ActChartOfAcctID, -@MVRAmt, @MVR_ActBranchID, @MVR_ActDivisionID, @MVR_ActDepartmentID, 'MVR')
    INSERT INTO #GL VALUES (@Misc_ActChartOfAcctID, -@MiscAmt, @Misc_ActBranchID, @Misc_ActDivisionID, @Misc_ActDepartmentID, 'Miscellaneous')
    INSERT INTO #GL VALUES (@DBill_ActChartOfAcctID, -@DBillAmt, @DBill_ActBranchID, @DBill_ActDivisionID, @DBill_ActDepartmentID, 'Direct bill')
    INSERT INTO #GL VALUES (@OI_ActChartOfAcctID, -@OIAmt, @OI_ActBranchID, @OI_ActDivisionID, @OI_ActDepartmentID, 'Other')
    SELECT @Rest = -SUM(ISNULL(Amount, 0)) FROM #GL
    INSERT INTO #GL (ActChartOfAcctID, Amount) VALUES (dbo.fACT_DefaultAcct(@EntityID,
        CASE @TrnPartyType WHEN 'C' THEN 1 WHEN 'V' THEN 2 WHEN 'I' THEN 10 WHEN 'E' THEN 5 ELSE 11 END), @Rest)
    EXEC @rc = sACT_GL_Write @EntityID, 'RC', @TrnDt, @Payer, @CheckNo, @EmployeeID, 0, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    IF @OldID IS NULL
    BEGIN
        INSERT INTO ActARPayment (EntityID, TrnPartyType, TrnDt, ReceiptAmt, EnteredDt) VALUES (@EntityID, @TrnPartyType, @TrnDt, 0, GETDATE())
        SET @ActARPaymentID = SCOPE_IDENTITY()
    END
    ELSE
    BEGIN
        EXEC sACT_GL_Delete @EntityID, @OldGLID
        DELETE FROM ActARApply WHERE ActARPaymentID = @OldID
    END
    UPDATE ActARPayment SET TrnPartyID = NULLIF(@TrnPartyID, 0), TrnPartyType = @TrnPartyType, CheckNo = @CheckNo, TrnDt = @TrnDt,
        ReceiptAmt = @ReceiptAmt, UnapplyAmt = ISNULL(@UnapplyAmt, 0), Bank_ActChartOfAcctID = NULLIF(@Bank_ActChartOfAcctID, 0), Payer = @Payer,
        ActPayTypeListID = NULLIF(@ActPayTypeListID, 0), AltAddress = @AltAddress,
        MVR_ActChartOfAcctID = NULLIF(@MVR_ActChartOfAcctID, 0), MVRAmt = @MVRAmt, MVR_ActBranchID = NULLIF(@MVR_ActBranchID, 0),
        MVR_ActDivisionID = NULLIF(@MVR_ActDivisionID, 0), MVR_ActDepartmentID = NULLIF(@MVR_ActDepartmentID, 0),
        Misc_ActChartOfAcctID = NULLIF(@Misc_ActChartOfAcctID, 0), MiscAmt = @MiscAmt, Misc_ActBranchID = NULLIF(@Misc_ActBranchID, 0),
        Misc_ActDivisionID = NULLIF(@Misc_ActDivisionID, 0), Misc_ActDepartmentID = NULLIF(@Misc_ActDepartmentID, 0),
        DBill_ActChartOfAcctID = NULLIF(@DBill_ActChartOfAcctID, 0), DBillAmt = @DBillAmt, DBill_ActBranchID = NULLIF(@DBill_ActBranchID, 0),
        DBill_ActDivisionID = NULLIF(@DBill_ActDivisionID, 0), DBill_ActDepartmentID = NULLIF(@DBill_ActDepartmentID, 0),
        OI_ActChartOfAcctID = NULLIF(@OI_ActChartOfAcctID, 0), OIAmt = @OIAmt, OI_ActBranchID = NULLIF(@OI_ActBranchID, 0),
        OI_ActDivisionID = NULLIF(@OI_ActDivisionID, 0), OI_ActDepartmentID = NULLIF(@OI_ActDepartmentID, 0),
        Note = @Note, ActGLTransactionID = @GLID, EmployeeID = @EmployeeID
    WHERE ActARPaymentID = @ActARPaymentID
    INSERT INTO ActARApply (EntityID, ActAROpenID, ActARPaymentID, Amount, ApplyDt)
    SELECT @EntityID, CAST(C1 AS int), @ActARPaymentID, CAST(C2 AS money), @TrnDt FROM #Grid1 WHERE CAST(ISNULL(C2, '0') AS money) <> 0
END
GO

-- Edits a receipt with the fields and grids of sACT_Receipt_Add, posting it anew. Refuses a receipt that is
-- deposited or fixed (see fACT_ReceiptFixed), and one in a closed period.
CREATE PROCEDURE sACT_Receipt_Edit
    @EntityID int, @EmployeeID int, @CheckNo varchar(20), @TrnPartyID int, @TrnPartyType char(1), @TrnDt datetime, @ReceiptAmt money,
    @UnapplyAmt money, @Bank_ActChartOfAcctID int, @Payer varchar(100), @ActPayTypeListID int, @AltAddress varchar(255),
    @MVR_ActChartOfAcctID int, @MVRAmt money, @MVR_ActBranchID int, @MVR_ActDivisionID int, @MVR_ActDepartmentID int,
    @Misc_ActChartOfAcctID int, @MiscAmt money, @Misc_ActBranchID int, @Misc_ActDivisionID int, @Misc_ActDepartmentID int,
    @DBill_ActChartOfAcctID int, @DBillAmt money, @DBill_ActBranchID int, @DBill_ActDivisionID int, @DBill_ActDepartmentID int,
    @OI_ActChartOfAcctID int, @OIAmt money, @OI_ActBranchID int, @OI_ActDivisionID int, @OI_ActDepartmentID int,
    @Note varchar(255), @GridData1 text, @GridData2 text, @ActARPaymentID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @ID int, @Dt datetime
    SELECT @ID = ActARPaymentID, @Dt = TrnDt FROM ActARPayment
    WHERE ActARPaymentID = @ActARPaymentID AND EntityID = @EntityID AND ActBankTransactionID IS NULL AND dbo.fACT_ReceiptFixed(ActARPaymentID) = 0
    IF @ID IS NULL OR dbo.fACT_IsClosedDate(@EntityID, @Dt) = 1
    BEGIN
        RAISERROR('Receipt %d cannot be changed: it is deposited, returned, posted with another document, its credit has been moved, or it is in a closed period.', 16, 1, @ActARPaymentID)
        RETURN 1
    END
    EXEC @rc = sACT_Receipt_Add @EntityID, @EmployeeID, @CheckNo, @TrnPartyID, @TrnPartyType, @TrnDt, @ReceiptAmt, @UnapplyAmt, @Bank_ActChartOfAcctID,
        @Payer, @ActPayTypeListID, @AltAddress, @MVR_ActChartOfAcctID, @MVRAmt, @MVR_ActBranchID, @MVR_ActDivisionID, @MVR_ActDepartmentID,
        @Misc_ActChartOfAcctID, @MiscAmt, @Misc_ActBranchID, @Misc_ActDivisionID, @Misc_ActDepartmentID, @DBill_ActChartOfAcctID, @DBillAmt,
        @DBill_ActBranchID, @DBill_ActDivisionID, @DBill_ActDepartmentID, @OI_ActChartOfAcctID, @OIAmt, @OI_ActBranchID, @OI_ActDivisionID,
        @OI_ActDepartmentID, @Note, @GridData1, @GridData2, @ID OUTPUT
    RETURN @rc
END
GO

-- Deletes a receipt with what it paid and its posting. Refuses a receipt that is deposited or fixed, and
-- one in a closed period.
CREATE PROCEDURE sACT_Receipt_Del
    @EntityID int, @ActARPaymentID int, @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @ID int, @GLID int
    SELECT @ID = ActARPaymentID, @GLID = ActGLTransactionID FROM ActARPayment
    WHERE ActARPaymentID = @ActARPaymentID AND EntityID = @EntityID AND ActBankTransactionID IS NULL AND dbo.fACT_ReceiptFixed(ActARPaymentID) = 0
    IF @ID IS NULL
    BEGIN
        RAISERROR('Receipt %d cannot be deleted: it is deposited, returned, posted with another document or its credit has been moved.', 16, 1, @ActARPaymentID)
        RETURN 1
    END
    EXEC @rc = sACT_GL_Delete @EntityID, @GLID
    IF @rc <> 0 RETURN 1
    DELETE FROM ActARApply WHERE ActARPaymentID = @ID
    DELETE FROM ActARPayment WHERE ActARPaymentID = @ID
END
GO

-- Returns a receipt NSF on @NSFDt: its posting is reversed (taken from the bank it was deposited in, with a
-- bank transaction 'NS', else from the undeposited funds), what it paid is owed again and @Note is kept.
-- Refuses a receipt that is fixed (returned already ...), and a date in a closed period.
CREATE PROCEDURE sACT_Receipt_NSF
    @EntityID int, @ActARPaymentID int, @EmployeeID int, @Note varchar(255), @NSFDt datetime
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int, @OldGLID int, @Bank int, @Amount money, @CheckNo varchar(20)
    SELECT @OldGLID = R.ActGLTransactionID, @Bank = B.Bank_ActChartOfAcctID, @Amount = R.ReceiptAmt, @CheckNo = R.CheckNo
    FROM ActARPayment R LEFT JOIN ActBankTransaction B ON B.ActBankTransactionID = R.ActBankTransactionID
    WHERE R.ActARPaymentID = @ActARPaymentID AND R.EntityID = @EntityID AND dbo.fACT_ReceiptFixed(R.ActARPaymentID) = 0
    IF @OldGLID IS NULL
    BEGIN
        RAISERROR('Receipt %d cannot be returned: it is not a posted receipt, it has been returned already or its credit has been moved.', 16, 1, @ActARPaymentID)
        RETURN 1
    END
    EXEC @rc = sACT_GL_Reverse @EntityID, @OldGLID, @NSFDt, @EmployeeID, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    IF @Bank IS NOT NULL
    BEGIN
        UPDATE ActGLDetail SET ActChartOfAcctID = @Bank WHERE ActGLTransactionID = @GLID AND ActChartOfAcctID = dbo.fACT_DefaultAcct(@EntityID, 7)
        INSERT INTO ActBankTransaction (EntityID, Bank_ActChartOfAcctID, TrnTypeRef, TrnDt, RefNo, Description, Amount, ActGLTransactionID, EmployeeID)
        VALUES (@EntityID, @Bank, 'NS', @NSFDt, @CheckNo, 'NSF: ' + ISNULL(@Note, ''), -@Amount, @GLID, @EmployeeID)
    END
    DELETE FROM ActARApply WHERE ActARPaymentID = @ActARPaymentID
    UPDATE ActARPayment SET NSFInd = 1, NSFDt = @NSFDt, UnapplyAmt = 0, Note = ISNULL(NULLIF(@Note, ''), Note) WHERE ActARPaymentID = @ActARPaymentID
END
GO

-- ----- Lists and screens (CAccounting.ReceiptsAndClientLedger, .MonthEndAndScreens, .ListsAndDetails, .EntryData) -----

-- The checks of a bank account (0: of all) dated between two dates, with @OnlyChecksNeedingPrintedInd only
-- those still to print; each with its payee and whether void or reconciled.
CREATE PROCEDURE sACT_frmCheckList_SelIssdChkList
    @EntityID int, @Bank_ActChartOfAcctID int, @OnlyChecksNeedingPrintedInd bit, @StartDt datetime, @EndDt datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT C.ActAPPaymentID, C.Bank_ActChartOfAcctID, C.CheckNo, C.TrnDt, C.TrnPartyType, C.TrnPartyID,
        ISNULL(NULLIF(C.Payee, ''), dbo.fACT_PartyName(C.TrnPartyType, C.TrnPartyID)) AS Payee, C.CheckAmt, C.Memo, C.PrintedInd, C.VoidInd,
        CAST(dbo.fACT_Reconciled(C.ActBankTransactionID) AS bit) AS ReconciledInd
    FROM ActAPPayment C
    WHERE C.EntityID = @EntityID AND @Bank_ActChartOfAcctID IN (0, C.Bank_ActChartOfAcctID) AND C.TrnDt >= @StartDt AND C.TrnDt < DATEADD(day, 1, @EndDt)
        AND (@OnlyChecksNeedingPrintedInd = 0 OR (C.PrintedInd = 0 AND C.VoidInd = 0))
    ORDER BY C.TrnDt, C.ActAPPaymentID
END
GO

-- The receipts for a bank account (0: any) dated between two dates, with @OnlyNeedingDepositedInd only
-- those not yet deposited; returned (NSF) receipts are shown only without it.
CREATE PROCEDURE sACT_frmReceiptList_SelReceiptList
    @EntityID int, @BankAcctID int, @OnlyNeedingDepositedInd bit, @StartDt datetime, @EndDt datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT R.ActARPaymentID, R.TrnPartyType, R.TrnPartyID, ISNULL(NULLIF(R.Payer, ''), dbo.fACT_PartyName(R.TrnPartyType, R.TrnPartyID)) AS Payer,
        R.CheckNo, R.TrnDt, R.ReceiptAmt, R.UnapplyAmt, R.Bank_ActChartOfAcctID, R.ActBankTransactionID, R.NSFInd
    FROM ActARPayment R
    WHERE R.EntityID = @EntityID AND (@BankAcctID = 0 OR R.Bank_ActChartOfAcctID = @BankAcctID) AND R.TrnDt >= @StartDt AND R.TrnDt < DATEADD(day, 1, @EndDt)
        AND (@OnlyNeedingDepositedInd = 0 OR (R.ActBankTransactionID IS NULL AND R.NSFInd = 0))
    ORDER BY R.TrnDt, R.ActARPaymentID
END
GO

-- The miscellaneous (no party, 'M') checks dated between two dates.
CREATE PROCEDURE sACT_frmMisc_SelMiscChecks
    @EntityID int, @StartDt datetime, @EndDt datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT ActAPPaymentID, Bank_ActChartOfAcctID, CheckNo, TrnDt, Payee, CheckAmt, Memo, PrintedInd, VoidInd FROM ActAPPayment
    WHERE EntityID = @EntityID AND TrnPartyType = 'M' AND TrnDt >= @StartDt AND TrnDt < DATEADD(day, 1, @EndDt)
    ORDER BY TrnDt, ActAPPaymentID
END
GO

-- The miscellaneous ('M') receipts dated between two dates.
CREATE PROCEDURE sACT_frmMisc_SelMiscReceipts
    @EntityID int, @StartDt datetime, @EndDt datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT ActARPaymentID, Payer, CheckNo, TrnDt, ReceiptAmt, Note, ActBankTransactionID, NSFInd FROM ActARPayment
    WHERE EntityID = @EntityID AND TrnPartyType = 'M' AND TrnDt >= @StartDt AND TrnDt < DATEADD(day, 1, @EndDt)
    ORDER BY TrnDt, ActARPaymentID
END
GO

-- An employee's (payroll) checks dated between two dates.
CREATE PROCEDURE sACT_frmEmployee_SelEmployeeChecks
    @EntityID int, @EmployeeID int, @StartDt datetime, @EndDt datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT ActAPPaymentID, Bank_ActChartOfAcctID, CheckNo, TrnDt, CheckAmt, Memo, PrintedInd, VoidInd FROM ActAPPayment
    WHERE EntityID = @EntityID AND TrnPartyType = 'E' AND TrnPartyID = @EmployeeID AND TrnDt >= @StartDt AND TrnDt < DATEADD(day, 1, @EndDt)
    ORDER BY TrnDt, ActAPPaymentID
END
GO

-- The receipts of a deposit.
CREATE PROCEDURE sACT_frmGridView_SelDepDetails
    @EntityID int, @ActBankTransactionID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT R.ActARPaymentID, R.TrnDt, R.CheckNo, ISNULL(NULLIF(R.Payer, ''), dbo.fACT_PartyName(R.TrnPartyType, R.TrnPartyID)) AS Payer, R.ReceiptAmt, R.NSFInd
    FROM ActARPayment R WHERE R.EntityID = @EntityID AND R.ActBankTransactionID = @ActBankTransactionID
    ORDER BY R.ActARPaymentID
END
GO

-- A client's policies (its hopper account): each with its latest version, line of business, company and
-- what is still owed on it.
CREATE PROCEDURE sACT_frmClient_LoadClientPolicies
    @EntityID int, @ClientID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT P.PolicyID, (SELECT MAX(T.PolTrackingID) FROM PolTracking T WHERE T.PolicyID = P.PolicyID) AS PolTrackingID, P.PolicyNo, L.LOBCd,
        C.FullName AS CompanyName, P.EffDt, P.ExpDt, P.Premium, P.Status AS StatusCode,
        CAST(ISNULL((SELECT SUM(dbo.fACT_AROpenBalance(O.ActAROpenID)) FROM ActAROpen O JOIN PolTracking T ON T.PolTrackingID = O.PolTrackingID
            WHERE T.PolicyID = P.PolicyID AND O.EntityID = @EntityID), 0) AS money) AS Balance
    FROM Policy P LEFT JOIN PolLOB L ON L.PolLOBID = P.PolLOBID
    LEFT JOIN CompanyNAIC N ON N.CompanyNAICID = P.CompanyNAICID LEFT JOIN vACT_Profile C ON C.ProfileID = N.ProfileID
    WHERE P.Client_ProfileID = @ClientID
    ORDER BY P.PolicyNo
END
GO

-- The choices of the client ledger's filters: the kinds of entries the entity's ledgers hold (Filter
-- 'Type': the open items' TypeRef, 'RC' receipts) and the statuses of its clients' policies ('PolicyStatus').
CREATE PROCEDURE sACT_frmClient_LoadLedgerFilters
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT DISTINCT 'Type' AS Filter, TypeRef AS Code FROM ActAROpen WHERE EntityID = @EntityID
    UNION SELECT 'Type', 'RC' FROM ActARPayment WHERE EntityID = @EntityID AND TrnPartyType = 'C'
    UNION SELECT 'PolicyStatus', P.Status FROM Policy P WHERE P.Status IS NOT NULL
        AND P.Client_ProfileID IN (SELECT O.ClientID FROM ActAROpen O WHERE O.EntityID = @EntityID)
    ORDER BY 1, 2
END
GO

-- A client's ledger: its open items (charges, with what is still owed) and receipts (with their credit
-- left), filtered by @Types (codes separated by commas, e.g. 'IN,RC'), @PolicyNo, @PolicyStatus and
-- @DateRange ('yyyy-mm-dd,yyyy-mm-dd', either end may be empty); an empty filter takes all.
CREATE PROCEDURE sACT_frmClient_LoadClientLedger
    @EntityID int, @ClientID int, @Types varchar(20), @PolicyNo varchar(30), @PolicyStatus varchar(20), @DateRange varchar(50)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @From datetime, @To datetime, @At int
    SET @At = CHARINDEX(',', ISNULL(@DateRange, '') + ',')
    SET @From = ISNULL(CONVERT(datetime, NULLIF(LTRIM(LEFT(ISNULL(@DateRange, ''), @At - 1)), '')), '1900-01-01')
    SET @To = ISNULL(CONVERT(datetime, NULLIF(LTRIM(SUBSTRING(ISNULL(@DateRange, ''), @At + 1, 50)), '')), '9000-12-31')
    SELECT L.TypeRef, L.ID, L.TrnDt, L.Reference, L.Description, L.PolicyNo, L.PolicyStatus, L.Charge, L.Payment, L.Balance FROM (
        SELECT O.TypeRef, O.ActAROpenID AS ID, O.TrnDt, O.InvNo AS Reference, O.Description, P.PolicyNo, P.Status AS PolicyStatus,
            O.Amount AS Charge, CAST(0 AS money) AS Payment, CAST(dbo.fACT_AROpenBalance(O.ActAROpenID) AS money) AS Balance
        FROM ActAROpen O LEFT JOIN PolTracking T ON T.PolTrackingID = O.PolTrackingID LEFT JOIN Policy P ON P.PolicyID = T.PolicyID
        WHERE O.EntityID = @EntityID AND O.ClientID = @ClientID
        UNION ALL
        SELECT 'RC', R.ActARPaymentID, R.TrnDt, R.CheckNo, R.Note, NULL, NULL, 0, R.ReceiptAmt, -R.UnapplyAmt
        FROM ActARPayment R WHERE R.EntityID = @EntityID AND R.TrnPartyType = 'C' AND R.TrnPartyID = @ClientID AND R.NSFInd = 0) L
    WHERE (ISNULL(@Types, '') = '' OR CHARINDEX(',' + L.TypeRef + ',', ',' + REPLACE(@Types, ' ', '') + ',') > 0)
        AND (ISNULL(@PolicyNo, '') = '' OR L.PolicyNo = @PolicyNo) AND (ISNULL(@PolicyStatus, '') = '' OR L.PolicyStatus = @PolicyStatus)
        AND L.TrnDt >= @From AND L.TrnDt < DATEADD(day, 1, @To)
    ORDER BY L.TrnDt, L.ID
END
GO

-- What a client owes as of a date: its items dated by then, less what was paid on them by then and the
-- credit its receipts of then leave.
CREATE PROCEDURE sACT_GetClientBalance
    @EntityID int, @ClientID int, @CurrentSystemDt datetime, @Balance money OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @To datetime
    SET @To = DATEADD(day, 1, @CurrentSystemDt)
    SET @Balance = ISNULL((SELECT SUM(Amount) FROM ActAROpen WHERE EntityID = @EntityID AND ClientID = @ClientID AND TrnDt < @To), 0)
        - ISNULL((SELECT SUM(A.Amount) FROM ActARApply A JOIN ActAROpen O ON O.ActAROpenID = A.ActAROpenID
            WHERE O.EntityID = @EntityID AND O.ClientID = @ClientID AND O.TrnDt < @To AND A.ApplyDt < @To), 0)
        - ISNULL((SELECT SUM(UnapplyAmt) FROM ActARPayment WHERE EntityID = @EntityID AND TrnPartyType = 'C' AND TrnPartyID = @ClientID
            AND NSFInd = 0 AND TrnDt < @To), 0)
END
GO

-- A client for the accounting screens: its name, address, producer, CSR, terms and balance.
CREATE PROCEDURE sACT_GetClientInformation
    @EntityID int, @ClientID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Balance money, @Today datetime
    SET @Today = GETDATE()
    EXEC sACT_GetClientBalance @EntityID, @ClientID, @Today, @Balance OUTPUT
    SELECT P.ProfileID AS ClientID, P.Code, P.FullName AS ClientName, A.Addr1, A.Addr2, A.City, A.State, A.ZipCode, C.AccountNo,
        C.Prod_EmployeeID AS ProducerID, E.FullName AS ProducerName, C.CSR_EmployeeID, C.ActPayTermsListID, C.ActInvMessageListID, @Balance AS Balance
    FROM vACT_Profile P LEFT JOIN vACT_ProfileAddress A ON A.ProfileID = P.ProfileID LEFT JOIN Client C ON C.ProfileID = P.ProfileID
    LEFT JOIN vSYS_Employee E ON E.EmployeeID = C.Prod_EmployeeID
    WHERE P.ProfileID = @ClientID
END
GO

-- A client's open item with what is still owed on it.
CREATE PROCEDURE sACT_GetAROpenRecord
    @EntityID int, @ActAROpenID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT ActAROpenID, ClientID, TypeRef, ActARSaleID, InvNo, TrnDt, DueDt, Amount, CAST(dbo.fACT_AROpenBalance(ActAROpenID) AS money) AS Balance,
        Description, PolTrackingID, ActGLTransactionID
    FROM ActAROpen WHERE ActAROpenID = @ActAROpenID AND EntityID = @EntityID
END
GO

-- A receipt as stored.
CREATE PROCEDURE sACT_GetARPaymentRecord
    @EntityID int, @ActARPaymentID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT * FROM ActARPayment WHERE ActARPaymentID = @ActARPaymentID AND EntityID = @EntityID
END
GO

-- A receipt with its party, pay type and deposit, and how much of it was applied.
CREATE PROCEDURE sACT_frmReceipt_SelReceiptInfo
    @EntityID int, @ActARPaymentID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT R.ActARPaymentID, R.TrnPartyType, R.TrnPartyID, dbo.fACT_PartyName(R.TrnPartyType, R.TrnPartyID) AS PartyName, R.CheckNo, R.TrnDt,
        R.ReceiptAmt, R.UnapplyAmt, CAST(ISNULL((SELECT SUM(A.Amount) FROM ActARApply A WHERE A.ActARPaymentID = R.ActARPaymentID), 0) AS money) AS AppliedAmt,
        R.Bank_ActChartOfAcctID, R.Payer, T.Description AS PayType, R.Note, R.ActBankTransactionID, B.TrnDt AS DepositDt, R.NSFInd, R.NSFDt, R.ActGLTransactionID
    FROM ActARPayment R LEFT JOIN ActPayTypeList T ON T.ActPayTypeListID = R.ActPayTypeListID
    LEFT JOIN ActBankTransaction B ON B.ActBankTransactionID = R.ActBankTransactionID
    WHERE R.ActARPaymentID = @ActARPaymentID AND R.EntityID = @EntityID
END
GO

-- A check with its payee, bank account and whether it is reconciled.
CREATE PROCEDURE sACT_frmCheck_SelCheckInfo
    @EntityID int, @ActAPPaymentID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT C.ActAPPaymentID, C.CheckNo, C.TrnPartyType, C.TrnPartyID, ISNULL(NULLIF(C.Payee, ''), dbo.fACT_PartyName(C.TrnPartyType, C.TrnPartyID)) AS Payee,
        C.TrnDt, C.CheckAmt, C.Bank_ActChartOfAcctID, A.AcctName AS BankAcctName, C.Memo, C.Note, C.AltAddress, C.BillMethodRef, C.PrintedInd,
        C.VoidInd, C.VoidDt, C.ActGLTransactionID, CAST(dbo.fACT_Reconciled(C.ActBankTransactionID) AS bit) AS ReconciledInd
    FROM ActAPPayment C LEFT JOIN ActChartOfAcct A ON A.ActChartOfAcctID = C.Bank_ActChartOfAcctID
    WHERE C.ActAPPaymentID = @ActAPPaymentID AND C.EntityID = @EntityID
END
GO

-- Invoices with their clients and balances: with @PrintInd only those not printed, with @BalanceInd only
-- those still owed on.
CREATE PROCEDURE sACT_frmGridView_SelInvoices
    @EntityID int, @PrintInd bit, @BalanceInd bit
AS
BEGIN
    SET NOCOUNT ON
    SELECT S.ActARSaleID, O.ActAROpenID, S.InvNo, S.TrnDt, S.DueDt, S.ClientID, C.FullName AS ClientName, S.Amount,
        CAST(dbo.fACT_AROpenBalance(O.ActAROpenID) AS money) AS Balance, S.PrintedInd
    FROM ActARSale S LEFT JOIN ActAROpen O ON O.ActARSaleID = S.ActARSaleID LEFT JOIN vACT_Profile C ON C.ProfileID = S.ClientID
    WHERE S.EntityID = @EntityID AND S.InvTypeRef = 'IN' AND (@PrintInd = 0 OR S.PrintedInd = 0)
        AND (@BalanceInd = 0 OR dbo.fACT_AROpenBalance(O.ActAROpenID) <> 0)
    ORDER BY S.TrnDt, S.ActARSaleID
END
GO

-- The vendor bills still owed on: all, or (without @AllOutstandingInd) those due by @CurrentSystemDt.
CREATE PROCEDURE sACT_frmGridView_SelOutstandingVendorPayables
    @EntityID int, @AllOutstandingInd bit, @CurrentSystemDt datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT O.ActAPOpenID, O.VendorID, V.FullName AS VendorName, O.InvNo, O.TrnDt, O.DueDt, O.Description, O.BillAmt,
        CAST(dbo.fACT_APOpenBalance(O.ActAPOpenID) AS money) AS Balance
    FROM ActAPOpen O LEFT JOIN vACT_Profile V ON V.ProfileID = O.VendorID
    WHERE O.EntityID = @EntityID AND dbo.fACT_APOpenBalance(O.ActAPOpenID) <> 0
        AND (@AllOutstandingInd = 1 OR O.DueDt < DATEADD(day, 1, @CurrentSystemDt))
    ORDER BY O.DueDt, O.ActAPOpenID
END
GO

-- The direct advances whose premium has not been paid to the company (no check was issued with them).
CREATE PROCEDURE sACT_frmGridView_SelOutstandingDirectAdvancePayables
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT S.ActARSaleID, S.TrnDt, S.ClientID, C.FullName AS ClientName, S.CompanyID, N.FullName AS CompanyName, S.InvDescription AS Description,
        (SELECT D.Amount FROM ActARSaleDetail D WHERE D.ActARSaleDetailID = (SELECT MIN(D2.ActARSaleDetailID) FROM ActARSaleDetail D2
            WHERE D2.ActARSaleID = S.ActARSaleID)) AS PremiumAmt
    FROM ActARSale S LEFT JOIN vACT_Profile C ON C.ProfileID = S.ClientID LEFT JOIN vACT_Profile N ON N.ProfileID = S.CompanyID
    WHERE S.EntityID = @EntityID AND S.InvTypeRef = 'DA'
        AND NOT EXISTS (SELECT 1 FROM ActAPPayment K WHERE K.ActGLTransactionID = S.ActGLTransactionID AND K.VoidInd = 0)
    ORDER BY S.TrnDt, S.ActARSaleID
END
GO

-- The vendor screen: a vendor's bills ('BL', with what is still owed) and checks ('CK') dated between two
-- dates; @Code 'BL' or 'CK' shows only those.
CREATE PROCEDURE sACT_frmVendor_SelVenScreenInfo
    @EntityID int, @VendorID int, @Code char(2), @StartDt datetime, @EndDt datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT 'BL' AS Code, O.ActAPOpenID AS ID, O.TrnDt, O.InvNo AS Reference, O.Description, O.BillAmt AS Amount,
        CAST(dbo.fACT_APOpenBalance(O.ActAPOpenID) AS money) AS Balance
    FROM ActAPOpen O
    WHERE O.EntityID = @EntityID AND O.VendorID = @VendorID AND ISNULL(@Code, '') <> 'CK' AND O.TrnDt >= @StartDt AND O.TrnDt < DATEADD(day, 1, @EndDt)
    UNION ALL
    SELECT 'CK', C.ActAPPaymentID, C.TrnDt, C.CheckNo, C.Memo, C.CheckAmt, NULL
    FROM ActAPPayment C
    WHERE C.EntityID = @EntityID AND C.TrnPartyType = 'V' AND C.TrnPartyID = @VendorID AND C.VoidInd = 0 AND ISNULL(@Code, '') <> 'BL'
        AND C.TrnDt >= @StartDt AND C.TrnDt < DATEADD(day, 1, @EndDt)
    ORDER BY 3, 1, 2
END
GO

-- The bank screen: a bank account's transactions dated between two dates (@Code one kind, e.g. 'DP' or
-- 'CK'; anything else all), each with whether a posted reconciliation cleared it.
CREATE PROCEDURE sACT_frmBank_SelBankScreenInfo
    @EntityID int, @Bank_ActChartOfAcctID int, @Code char(2), @StartDt datetime, @EndDt datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT ActBankTransactionID, TrnTypeRef, TrnDt, RefNo, Description, Amount, VoidInd, CAST(dbo.fACT_Reconciled(ActBankTransactionID) AS bit) AS ReconciledInd
    FROM ActBankTransaction
    WHERE EntityID = @EntityID AND Bank_ActChartOfAcctID = @Bank_ActChartOfAcctID AND TrnDt >= @StartDt AND TrnDt < DATEADD(day, 1, @EndDt)
        AND (TrnTypeRef = @Code OR ISNULL(@Code, '') NOT IN ('DP', 'CK', 'MD', 'MW', 'BT', 'JE', 'NS'))
    ORDER BY TrnDt, ActBankTransactionID
END
GO

-- A company's reconciliation: with @BilTypeRef 'DB' its direct bill entries (RecAmt: the commission its
-- statement shows), else its agency bill invoice lines (RecAmt: what the agency owes for them). Shown are
-- the outstanding ones dated up to @ShowToDt (all with @ShowAllInd), SavedInd the saved selection, and
-- with @DisplayPostedInd also the posted ones between @StartDt and @EndDt.
CREATE PROCEDURE sACT_frmRecon_SelCoReconciliation
    @EntityID int, @CompanyID int, @BilTypeRef char(2), @DisplayPostedInd bit, @ShowToDt datetime, @ShowAllInd bit, @StartDt datetime, @EndDt datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT 'DB' AS BillType, S.ActARSaleID AS ID, S.TrnDt, C.FullName AS ClientName, P.PolicyNo, S.Note AS Description, S.DBPremiumAmt AS Amount,
        S.TotalCommAmt AS CommAmt, ISNULL(S.DBRecAmt, S.TotalCommAmt) AS RecAmt, S.DBRecSavedInd AS SavedInd, S.DBRecPostGrp AS PostGrp, S.DBRecPostDt AS PostDt
    FROM ActARSale S LEFT JOIN vACT_Profile C ON C.ProfileID = S.ClientID
    LEFT JOIN PolTracking T ON T.PolTrackingID = S.PolTrackingID LEFT JOIN Policy P ON P.PolicyID = T.PolicyID
    WHERE S.EntityID = @EntityID AND S.InvTypeRef = 'DB' AND S.CompanyID = @CompanyID AND @BilTypeRef = 'DB'
        AND ((S.DBRecPostGrp IS NULL AND (@ShowAllInd = 1 OR S.TrnDt < DATEADD(day, 1, @ShowToDt)))
            OR (@DisplayPostedInd = 1 AND S.DBRecPostDt >= @StartDt AND S.DBRecPostDt < DATEADD(day, 1, @EndDt)))
    UNION ALL
    SELECT 'AB', D.ActARSaleDetailID, S.TrnDt, C.FullName, P.PolicyNo, D.Description, D.Amount, D.CommAmt, D.Amount - ISNULL(D.CommAmt, 0),
        D.ACRecSavedInd, D.ACRecPostGrp, NULL
    FROM ActARSaleDetail D JOIN ActARSale S ON S.ActARSaleID = D.ActARSaleID LEFT JOIN vACT_Profile C ON C.ProfileID = S.ClientID
    LEFT JOIN PolTracking T ON T.PolTrackingID = D.PolTrackingID LEFT JOIN Policy P ON P.PolicyID = T.PolicyID
    WHERE S.EntityID = @EntityID AND S.InvTypeRef = 'IN' AND D.CompanyID = @CompanyID AND ISNULL(@BilTypeRef, '') <> 'DB'
        AND ((D.ACRecPostGrp IS NULL AND (@ShowAllInd = 1 OR S.TrnDt < DATEADD(day, 1, @ShowToDt)))
            OR (@DisplayPostedInd = 1 AND D.ACRecPostGrp IS NOT NULL AND S.TrnDt >= @StartDt AND S.TrnDt < DATEADD(day, 1, @EndDt)))
    ORDER BY 3, 2
END
GO

-- A producer's reconciliation: the producer's commissions on direct bill entries (with @RecProdDB) and on
-- invoices (with @RecProdAB): the outstanding ones (those dated between the dates, all with
-- @DisplayAllOpenInd), SavedInd the saved selection, and with @DisplayPostedInd those posted between the dates.
CREATE PROCEDURE sACT_frmRecon_SelProdReconciliation
    @EntityID int, @ProducerID int, @DisplayPostedInd bit, @DisplayAllOpenInd int, @RecProdDB int, @RecProdAB int, @StartDt datetime, @EndDt datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT M.ActProducerCommID, M.ActARSaleID, S.InvTypeRef, S.InvNo, S.TrnDt, C.FullName AS ClientName, M.Amount, M.RecSavedInd AS SavedInd,
        M.PostGrp, M.PostDt
    FROM ActProducerComm M JOIN ActARSale S ON S.ActARSaleID = M.ActARSaleID LEFT JOIN vACT_Profile C ON C.ProfileID = S.ClientID
    WHERE M.EntityID = @EntityID AND M.ProducerID = @ProducerID AND ((S.InvTypeRef = 'DB' AND @RecProdDB <> 0) OR (S.InvTypeRef <> 'DB' AND @RecProdAB <> 0))
        AND ((M.PostGrp IS NULL AND (@DisplayAllOpenInd <> 0 OR (S.TrnDt >= @StartDt AND S.TrnDt < DATEADD(day, 1, @EndDt))))
            OR (@DisplayPostedInd = 1 AND M.PostGrp IS NOT NULL AND M.PostDt >= @StartDt AND M.PostDt < DATEADD(day, 1, @EndDt)))
    ORDER BY S.TrnDt, M.ActProducerCommID
END
GO

-- Copies a producer's commission defaults to the employees of a list (IDs separated by commas), replacing theirs.
CREATE PROCEDURE sACT_CopyEmployeeCommissions
    @EntityID int, @FromEmployeeID int, @ToEmployeeIDList varchar(1000)
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM ActEmployeeCommDefault WHERE EntityID = @EntityID AND EmployeeID <> @FromEmployeeID AND dbo.fACT_InList(EmployeeID, @ToEmployeeIDList) = 1
    INSERT INTO ActEmployeeCommDefault (EntityID, EmployeeID, CompanyID, ActTransactionListID, PolLOBID, TermType, CommPct)
    SELECT @EntityID, E.EmployeeID, D.CompanyID, D.ActTransactionListID, D.PolLOBID, D.TermType, D.CommPct
    FROM ActEmployeeCommDefault D CROSS JOIN Employee E
    WHERE D.EntityID = @EntityID AND D.EmployeeID = @FromEmployeeID AND E.EmployeeID <> @FromEmployeeID AND dbo.fACT_InList(E.EmployeeID, @ToEmployeeIDList) = 1
END
GO

-- Copies an employee's check template with its withholdings to each employee of a list (IDs separated by commas).
CREATE PROCEDURE sACT_CopyEmployeeCheckWithholdings
    @EntityID int, @FromActAEListID int, @ToEmployeeIDList varchar(1000)
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Last int
    SELECT @Last = ISNULL(MAX(ActAEListID), 0) FROM ActAEList
    INSERT INTO ActAEList (EntityID, AETypeRef, Description, EmployeeID)
    SELECT @EntityID, 'WH', L.Description, E.EmployeeID FROM ActAEList L CROSS JOIN Employee E
    WHERE L.ActAEListID = @FromActAEListID AND L.EntityID = @EntityID AND E.EmployeeID <> L.EmployeeID AND dbo.fACT_InList(E.EmployeeID, @ToEmployeeIDList) = 1
    INSERT INTO ActAEDetail (ActAEListID, ActChartOfAcctID, Amount, Pct, PromptInd, ActBranchID, ActDivisionID, ActDepartmentID, Description)
    SELECT L.ActAEListID, D.ActChartOfAcctID, D.Amount, D.Pct, D.PromptInd, D.ActBranchID, D.ActDivisionID, D.ActDepartmentID, D.Description
    FROM ActAEList L CROSS JOIN ActAEDetail D WHERE L.ActAEListID > @Last AND L.EntityID = @EntityID AND D.ActAEListID = @FromActAEListID
END
GO

-- Copies a company's commission defaults to the companies of a list (IDs separated by commas), replacing theirs.
CREATE PROCEDURE sACT_CopyCompanyCommissions
    @EntityID int, @FromCompanyID int, @ToCompanyIDList varchar(4000)
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM ActCompanyCommDefault WHERE EntityID = @EntityID AND CompanyID <> @FromCompanyID AND dbo.fACT_InList(CompanyID, @ToCompanyIDList) = 1
    INSERT INTO ActCompanyCommDefault (EntityID, CompanyID, ActTransactionListID, ActTrnSubTypeListID, PolLOBID, BillType, CompanyProduct, CommPct)
    SELECT @EntityID, P.ProfileID, D.ActTransactionListID, D.ActTrnSubTypeListID, D.PolLOBID, D.BillType, D.CompanyProduct, D.CommPct
    FROM ActCompanyCommDefault D CROSS JOIN Profile P
    WHERE D.EntityID = @EntityID AND D.CompanyID = @FromCompanyID AND P.ProfileID <> @FromCompanyID AND dbo.fACT_InList(P.ProfileID, @ToCompanyIDList) = 1
END
GO

-- Changes the due dates of the installment invoices of a policy version: grid C1 ActARSaleID, C2 DueDt.
CREATE PROCEDURE sACT_Installment_Edit
    @EntityID int, @PolTrackingID int, @GridData text, @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    DELETE FROM #Grid WHERE CAST(C1 AS int) NOT IN (SELECT S.ActARSaleID FROM ActARSale S JOIN ActARSaleDetail D ON D.ActARSaleID = S.ActARSaleID
        WHERE S.EntityID = @EntityID AND D.PolTrackingID = @PolTrackingID)
    UPDATE S SET DueDt = CONVERT(datetime, G.C2) FROM ActARSale S JOIN #Grid G ON CAST(G.C1 AS int) = S.ActARSaleID
    UPDATE O SET DueDt = CONVERT(datetime, G.C2) FROM ActAROpen O JOIN #Grid G ON CAST(G.C1 AS int) = O.ActARSaleID
END
GO

-- A policy version for a direct bill entry: client, company, line, premium and producer, and the
-- company's direct bill commission percent.
CREATE PROCEDURE sACT_frmCoDBEntry_SelPolicyInfo
    @EntityID int, @PolTrackingID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT T.PolTrackingID, P.PolicyNo, P.Client_ProfileID AS ClientID, C.FullName AS ClientName, N.ProfileID AS CompanyID, K.FullName AS CompanyName,
        P.PolLOBID, P.Premium, P.Prod_EmployeeID AS ProducerID, P.EffDt, P.ExpDt,
        (SELECT MAX(D.CommPct) FROM ActCompanyCommDefault D WHERE D.EntityID = @EntityID AND D.CompanyID = N.ProfileID
            AND ISNULL(D.PolLOBID, 0) IN (0, ISNULL(P.PolLOBID, 0)) AND ISNULL(D.BillType, '') IN ('', 'DB')) AS CommPct
    FROM PolTracking T JOIN Policy P ON P.PolicyID = T.PolicyID LEFT JOIN vACT_Profile C ON C.ProfileID = P.Client_ProfileID
    LEFT JOIN CompanyNAIC N ON N.CompanyNAICID = P.CompanyNAICID LEFT JOIN vACT_Profile K ON K.ProfileID = N.ProfileID
    WHERE T.PolTrackingID = @PolTrackingID
END
GO

-- A client's policies for a direct bill entry, each by its latest version, and the version @PolTrackingID.
CREATE PROCEDURE sACT_UCDBEntry_LoadClientPolicies
    @EntityID int, @ClientID int, @PolTrackingID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT T.PolTrackingID, P.PolicyID, P.PolicyNo, P.PolLOBID, N.ProfileID AS CompanyID, P.EffDt, P.ExpDt, P.Premium
    FROM PolTracking T JOIN Policy P ON P.PolicyID = T.PolicyID LEFT JOIN CompanyNAIC N ON N.CompanyNAICID = P.CompanyNAICID
    WHERE P.Client_ProfileID = @ClientID
        AND (T.PolTrackingID = @PolTrackingID OR T.PolTrackingID = (SELECT MAX(T2.PolTrackingID) FROM PolTracking T2 WHERE T2.PolicyID = P.PolicyID))
    ORDER BY P.PolicyNo
END
GO

-- The invoice hopper: the versions of a client's policies that no invoice line names yet.
CREATE PROCEDURE sACT_frmCLInv_LoadPolicyList
    @EntityID int, @ClientID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT T.PolTrackingID, P.PolicyID, P.PolicyNo, T.TrnTS, T.TrnEffTS, P.Premium, N.ProfileID AS CompanyID
    FROM PolTracking T JOIN Policy P ON P.PolicyID = T.PolicyID LEFT JOIN CompanyNAIC N ON N.CompanyNAICID = P.CompanyNAICID
    WHERE P.Client_ProfileID = @ClientID AND NOT EXISTS (SELECT 1 FROM ActARSaleDetail D JOIN ActARSale S ON S.ActARSaleID = D.ActARSaleID
        WHERE D.PolTrackingID = T.PolTrackingID AND S.EntityID = @EntityID)
    ORDER BY P.PolicyNo, T.PolTrackingID
END
GO

-- An employee's check templates.
CREATE PROCEDURE sACT_frmCheck_SelEmpChkTemplates
    @EntityID int, @ChkEmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT ActAEListID, Description FROM ActAEList WHERE EntityID = @EntityID AND AETypeRef = 'WH' AND EmployeeID = @ChkEmployeeID ORDER BY Description
END
GO

-- A repeating bill with its bill and vendor.
CREATE PROCEDURE sACT_frmVenRepeatBill_SelVenRepeatBill
    @EntityID int, @ActRepeatingBillID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT R.ActRepeatingBillID, R.ActAPOpenID, O.VendorID, V.FullName AS VendorName, O.InvNo, O.Description, R.EntryDt, R.BillAmt, R.PayPlanID,
        R.ActiveInd, R.EndDt, R.AutoPayInd, R.BankAcctID, R.PymtClassID, R.ChkMemo
    FROM ActRepeatingBill R JOIN ActAPOpen O ON O.ActAPOpenID = R.ActAPOpenID LEFT JOIN vACT_Profile V ON V.ProfileID = O.VendorID
    WHERE R.ActRepeatingBillID = @ActRepeatingBillID AND R.EntityID = @EntityID
END
GO

-- A note payable with its vendor and accounts.
CREATE PROCEDURE sACT_frmVenNotePybl_SelVenNotePybl
    @EntityID int, @ActNotePayableID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT N.*, V.FullName AS VendorName, A.AcctName AS NCAssetAcctName, L.AcctName AS LTLiabilityAcctName
    FROM ActNotePayable N LEFT JOIN vACT_Profile V ON V.ProfileID = N.VendorID
    LEFT JOIN ActChartOfAcct A ON A.ActChartOfAcctID = N.NCAssetAcctID LEFT JOIN ActChartOfAcct L ON L.ActChartOfAcctID = N.LTLiabilityAcctID
    WHERE N.ActNotePayableID = @ActNotePayableID AND N.EntityID = @EntityID
END
GO

-- A client beginning balance with its client and what is still owed on it.
CREATE PROCEDURE sACT_frmBegBalance_LoadBegBalance
    @EntityID int, @ActAROpenID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT O.ActAROpenID, O.ClientID, C.FullName AS ClientName, O.InvNo, O.TrnDt, O.DueDt, O.Amount, O.Description, O.PolTrackingID,
        CAST(dbo.fACT_AROpenBalance(O.ActAROpenID) AS money) AS Balance
    FROM ActAROpen O LEFT JOIN vACT_Profile C ON C.ProfileID = O.ClientID
    WHERE O.ActAROpenID = @ActAROpenID AND O.EntityID = @EntityID AND O.TypeRef = 'BB'
END
GO

-- A client's open items a client journal entry can pay, each with what the receipt @FromID paid on it.
CREATE PROCEDURE sACT_frmCLJE_LoadInvoicesWithBalances
    @EntityID int, @FromID int, @ClientID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT O.ActAROpenID, O.TypeRef, O.InvNo, O.TrnDt, O.DueDt, O.Description, O.Amount, CAST(dbo.fACT_AROpenBalance(O.ActAROpenID) AS money) AS Balance,
        CAST(ISNULL((SELECT SUM(A.Amount) FROM ActARApply A WHERE A.ActAROpenID = O.ActAROpenID AND A.ActARPaymentID = @FromID), 0) AS money) AS AppliedAmt
    FROM ActAROpen O WHERE O.EntityID = @EntityID AND O.ClientID = @ClientID AND dbo.fACT_AROpenBalance(O.ActAROpenID) <> 0
    ORDER BY O.DueDt, O.ActAROpenID
END
GO

-- The MVR fee account and the miscellaneous expense account (system defaults 12 and 13).
CREATE PROCEDURE sACT_SelMVRAcctInfo
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT ActChartOfAcctID, AcctNo, AcctName FROM ActChartOfAcct WHERE ActChartOfAcctID = dbo.fACT_DefaultAcct(@EntityID, 12)
END
GO

CREATE PROCEDURE sACT_SelMiscExpenseAcctInfo
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT ActChartOfAcctID, AcctNo, AcctName FROM ActChartOfAcct WHERE ActChartOfAcctID = dbo.fACT_DefaultAcct(@EntityID, 13)
END
GO

-- The finance charge settings (system defaults 21 … 24), the income account and the last month end charged.
CREATE PROCEDURE sACT_frmFinChg_SelFinChgSettings
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT dbo.fACT_DefaultAmt(@EntityID, 21) AS AnnualRate, dbo.fACT_DefaultAmt(@EntityID, 22) AS MinimumCharge,
        CAST(dbo.fACT_DefaultAmt(@EntityID, 23) AS int) AS GraceDays, dbo.fACT_DefaultAmt(@EntityID, 24) AS LateCharge, A.ActChartOfAcctID, A.AcctNo,
        A.AcctName, (SELECT MAX(TrnDt) FROM ActAROpen WHERE EntityID = @EntityID AND TypeRef = 'FC') AS LastFinChargeDt
    FROM (SELECT 1 AS One) X LEFT JOIN ActChartOfAcct A ON A.ActChartOfAcctID = dbo.fACT_DefaultAcct(@EntityID, 8)
END
GO

-- ----- Vendor allocations (CAccounting.ProcessManagerAndAllocations, .EntryData) -----

-- Saves a vendor's terms and account number and one of its expense allocations ('VA' list @ActAEListID,
-- 0 adds one): grid C1 ActChartOfAcctID, C2 Pct, C3 ActBranchID, C4 ActDivisionID, C5 ActDepartmentID, C6 Description.
CREATE PROCEDURE sACT_VendorAllocationDetails_Post
    @EntityID int, @VendorID int, @ActPymtTermListID int, @AccountNo varchar(30), @ActAEListID int, @Description varchar(50), @GridData text
AS
BEGIN
    SET NOCOUNT ON
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    DELETE FROM ActVendorSetup WHERE EntityID = @EntityID AND VendorID = @VendorID
    INSERT INTO ActVendorSetup (EntityID, VendorID, ActPymtTermListID, AccountNo) VALUES (@EntityID, @VendorID, NULLIF(@ActPymtTermListID, 0), @AccountNo)
    IF ISNULL(@ActAEListID, 0) = 0
    BEGIN
        INSERT INTO ActAEList (EntityID, AETypeRef, Description, VendorID) VALUES (@EntityID, 'VA', @Description, @VendorID)
        SET @ActAEListID = SCOPE_IDENTITY()
    END
    ELSE
        UPDATE ActAEList SET Description = @Description WHERE ActAEListID = @ActAEListID AND EntityID = @EntityID
    DELETE FROM ActAEDetail WHERE ActAEListID = @ActAEListID
    INSERT INTO ActAEDetail (ActAEListID, ActChartOfAcctID, Pct, ActBranchID, ActDivisionID, ActDepartmentID, Description)
    SELECT @ActAEListID, CAST(C1 AS int), CAST(C2 AS money), CAST(C3 AS int), CAST(C4 AS int), CAST(C5 AS int), C6 FROM #Grid
END
GO

-- Deletes a vendor's expense allocation.
CREATE PROCEDURE sACT_VendorAllocationDetails_Del
    @EntityID int, @ActAEListID int
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM ActAEDetail WHERE ActAEListID IN (SELECT ActAEListID FROM ActAEList WHERE ActAEListID = @ActAEListID AND EntityID = @EntityID AND AETypeRef = 'VA')
    DELETE FROM ActAEList WHERE ActAEListID = @ActAEListID AND EntityID = @EntityID AND AETypeRef = 'VA'
END
GO

-- A vendor's expense allocations with their lines.
CREATE PROCEDURE sACT_GetVendorBillingAllocations
    @EntityID int, @VendorID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT L.ActAEListID, L.Description AS Allocation, D.ActChartOfAcctID, A.AcctNo, A.AcctName, D.Pct, D.ActBranchID, D.ActDivisionID,
        D.ActDepartmentID, D.Description
    FROM ActAEList L LEFT JOIN ActAEDetail D ON D.ActAEListID = L.ActAEListID LEFT JOIN ActChartOfAcct A ON A.ActChartOfAcctID = D.ActChartOfAcctID
    WHERE L.EntityID = @EntityID AND L.VendorID = @VendorID AND L.AETypeRef = 'VA'
    ORDER BY L.ActAEListID, D.ActAEDetailID
END
GO

-- A new bill's expense lines from a vendor's allocation (@ActAEListID, or the vendor's first): each account
-- with its share of @BillAmt.
CREATE PROCEDURE sACT_frmVenBill_SelDefaultExpenseAccts
    @EntityID int, @VendorID int, @ActAEListID int, @BillAmt money
AS
BEGIN
    SET NOCOUNT ON
    IF ISNULL(@ActAEListID, 0) = 0
        SELECT @ActAEListID = MIN(ActAEListID) FROM ActAEList WHERE EntityID = @EntityID AND VendorID = @VendorID AND AETypeRef = 'VA'
    SELECT D.ActChartOfAcctID, A.AcctNo, A.AcctName, D.Pct, CAST(ROUND(@BillAmt * ISNULL(D.Pct, 0) / 100, 2) AS money) AS Amount, D.ActBranchID,
        D.ActDivisionID, D.ActDepartmentID, D.Description
    FROM ActAEDetail D JOIN ActAEList L ON L.ActAEListID = D.ActAEListID LEFT JOIN ActChartOfAcct A ON A.ActChartOfAcctID = D.ActChartOfAcctID
    WHERE L.ActAEListID = @ActAEListID AND L.EntityID = @EntityID AND L.VendorID = @VendorID
    ORDER BY D.ActAEDetailID
END
GO

-- ----- The ledger and balances (CAccounting.ReceiptsAndClientLedger, .ListsAndDetails, .Lookups, .ProcessManagerAndAllocations) -----

-- The chart of accounts with each account's balance through @BalanceThruDt; inactive accounts only with
-- @IncludeInactiveInd, accounts of no balance not with @HideZeroBalances.
CREATE PROCEDURE sACT_frmTrn_LoadChartOfAcct
    @EntityID int, @IncludeInactiveInd bit, @BalanceThruDt datetime, @HideZeroBalances bit
AS
BEGIN
    SET NOCOUNT ON
    SELECT ActChartOfAcctID, AcctNo, AcctName, AssetTypeRef, BalTypeRef, ReportingGrp, ActiveInd, LockedInd,
        CAST(dbo.fACT_AcctBalance(ActChartOfAcctID, @BalanceThruDt) AS money) AS Balance
    FROM ActChartOfAcct
    WHERE EntityID = @EntityID AND (@IncludeInactiveInd = 1 OR ActiveInd = 1) AND (@HideZeroBalances = 0 OR dbo.fACT_AcctBalance(ActChartOfAcctID, @BalanceThruDt) <> 0)
    ORDER BY AcctNo
END
GO

-- An account's postings dated between two dates, each with the account's balance after it.
CREATE PROCEDURE sACT_frmCOATrn_SelCOATrx
    @EntityID int, @ActChartOfAcctID int, @StartDt datetime, @EndDt datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT T.ActGLTransactionID, T.TrnTypeRef, T.TrnDt, T.Reference, ISNULL(D.Description, T.Description) AS Description, D.Amount,
        CAST(dbo.fACT_AcctBalance(@ActChartOfAcctID, DATEADD(day, -1, @StartDt)) + (SELECT SUM(D2.Amount) FROM ActGLDetail D2
            JOIN ActGLTransaction T2 ON T2.ActGLTransactionID = D2.ActGLTransactionID WHERE D2.ActChartOfAcctID = @ActChartOfAcctID
            AND T2.TrnDt >= @StartDt AND (T2.TrnDt < T.TrnDt OR (T2.TrnDt = T.TrnDt AND D2.ActGLDetailID <= D.ActGLDetailID))) AS money) AS Balance
    FROM ActGLDetail D JOIN ActGLTransaction T ON T.ActGLTransactionID = D.ActGLTransactionID
    WHERE D.ActChartOfAcctID = @ActChartOfAcctID AND T.EntityID = @EntityID AND T.TrnDt >= @StartDt AND T.TrnDt < DATEADD(day, 1, @EndDt)
    ORDER BY T.TrnDt, D.ActGLDetailID
END
GO

-- The general journal entries ('JE') dated between two dates, with their totals.
CREATE PROCEDURE sACT_frmTrn_LoadGLTrx
    @EntityID int, @StartDt datetime, @EndDt datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT T.ActGLTransactionID, T.TrnDt, T.Reference, T.Description, T.ReversedInd, E.FullName AS EmployeeName,
        CAST((SELECT SUM(D.Amount) FROM ActGLDetail D WHERE D.ActGLTransactionID = T.ActGLTransactionID AND D.Amount > 0) AS money) AS Amount
    FROM ActGLTransaction T LEFT JOIN vSYS_Employee E ON E.EmployeeID = T.EmployeeID
    WHERE T.EntityID = @EntityID AND T.TrnTypeRef = 'JE' AND T.TrnDt >= @StartDt AND T.TrnDt < DATEADD(day, 1, @EndDt)
    ORDER BY T.TrnDt, T.ActGLTransactionID
END
GO

-- The lines of the postings of the kinds @Types (TrnTypeRefs separated by commas; empty: all) dated
-- between two dates.
CREATE PROCEDURE sACT_frmTrn_LoadJournalEntries
    @EntityID int, @Types varchar(1000), @StartDt datetime, @EndDt datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT T.ActGLTransactionID, T.TrnTypeRef, T.TrnDt, T.Reference, T.Description, A.AcctNo, A.AcctName, D.Amount, D.Description AS LineDescription
    FROM ActGLTransaction T JOIN ActGLDetail D ON D.ActGLTransactionID = T.ActGLTransactionID JOIN ActChartOfAcct A ON A.ActChartOfAcctID = D.ActChartOfAcctID
    WHERE T.EntityID = @EntityID AND T.TrnDt >= @StartDt AND T.TrnDt < DATEADD(day, 1, @EndDt)
        AND (ISNULL(@Types, '') = '' OR CHARINDEX(',' + T.TrnTypeRef + ',', ',' + REPLACE(@Types, ' ', '') + ',') > 0)
    ORDER BY T.TrnDt, T.ActGLTransactionID, D.ActGLDetailID
END
GO

-- An account's postings dated between two dates (debits less credits); year-end closing entries ('YE')
-- only with @IncludeYEInd.
CREATE PROCEDURE sACT_GetChartOfAcctBalance
    @EntityID int, @ActChartOfAcctID int, @StartDt datetime, @EndDt datetime, @IncludeYEInd bit, @Balance money OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @Balance = ISNULL(SUM(D.Amount), 0) FROM ActGLDetail D JOIN ActGLTransaction T ON T.ActGLTransactionID = D.ActGLTransactionID
    WHERE D.ActChartOfAcctID = @ActChartOfAcctID AND T.EntityID = @EntityID AND T.TrnDt >= @StartDt AND T.TrnDt < DATEADD(day, 1, @EndDt)
        AND (@IncludeYEInd = 1 OR T.TrnTypeRef <> 'YE')
END
GO

CREATE PROCEDURE sACT_GetChartOfAcctNo
    @EntityID int, @ActChartOfAcctID int, @ChartOfAcctNo varchar(9) OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @ChartOfAcctNo = CAST(AcctNo AS varchar(9)) FROM ActChartOfAcct WHERE ActChartOfAcctID = @ActChartOfAcctID AND EntityID = @EntityID
END
GO

CREATE PROCEDURE sACT_DoesChartOfAcctNoExist
    @EntityID int, @ChartOfAcctNo varchar(9), @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 0
    IF EXISTS (SELECT 1 FROM ActChartOfAcct WHERE EntityID = @EntityID AND CAST(AcctNo AS varchar(9)) = LTRIM(RTRIM(@ChartOfAcctNo))) SET @Result = 1
END
GO

CREATE PROCEDURE sACT_DoesGLAccountHaveActivity
    @EntityID int, @ActChartOfAcctID int, @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 0
    IF EXISTS (SELECT 1 FROM ActGLDetail D JOIN ActGLTransaction T ON T.ActGLTransactionID = D.ActGLTransactionID
               WHERE D.ActChartOfAcctID = @ActChartOfAcctID AND T.EntityID = @EntityID) SET @Result = 1
END
GO

-- Whether the account has a budget in the current fiscal year.
CREATE PROCEDURE sACT_DoesGLAccountHaveBudgetFiguresForCurrentYear
    @EntityID int, @ActChartOfAcctID int, @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 0
    IF EXISTS (SELECT 1 FROM ActBudget B JOIN ActPeriod P ON P.ActPeriodID = B.ActPeriodID
               WHERE B.EntityID = @EntityID AND B.ActChartOfAcctID = @ActChartOfAcctID AND P.FiscalYear = dbo.fACT_FiscalYear(@EntityID)) SET @Result = 1
END
GO

CREATE PROCEDURE sACT_IsAcctUsedAsADefaultAcct
    @EntityID int, @ActChartOfAcctID int, @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = dbo.fACT_IsDefaultAcct(@EntityID, @ActChartOfAcctID)
END
GO

-- Whether an account number may be altered: not when the entity's account of that number is locked.
CREATE PROCEDURE sACT_IsAcctNoInAnAlterableRange
    @EntityID int, @ChartOfAcctNo int, @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 1
    IF EXISTS (SELECT 1 FROM ActChartOfAcct WHERE EntityID = @EntityID AND AcctNo = @ChartOfAcctNo AND LockedInd = 1) SET @Result = 0
END
GO

CREATE PROCEDURE sACT_InactivateAccount
    @ActChartOfAcctID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE ActChartOfAcct SET ActiveInd = 0 WHERE ActChartOfAcctID = @ActChartOfAcctID
END
GO

CREATE PROCEDURE sACT_AnyGLEntriesInFiscalYear
    @EntityID int, @FiscalStartDt datetime, @FiscalEndDt datetime, @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 0
    IF EXISTS (SELECT 1 FROM ActGLTransaction WHERE EntityID = @EntityID AND TrnDt >= @FiscalStartDt AND TrnDt < DATEADD(day, 1, @FiscalEndDt)) SET @Result = 1
END
GO

-- Posts the general ledger beginning balances (grid C1 ActChartOfAcctID, C2 Amount, debit positive) as the
-- 'BB' transaction on @TrnDt, in place of one posted before, and keeps them as entered. Refuses balances
-- that do not balance, and a closed period.
CREATE PROCEDURE sACT_GLBegBalances_Post
    @EntityID int, @EmployeeID int, @TrnDt datetime, @GridData text
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int, @OldGLID int
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money, ActBranchID int, ActDivisionID int, ActDepartmentID int, Description varchar(255))
    INSERT INTO #GL (ActChartOfAcctID, Amount) SELECT CAST(C1 AS int), CAST(ISNULL(C2, '0') AS money) FROM #Grid
    SELECT @OldGLID = MAX(ActGLTransactionID) FROM ActGLTransaction WHERE EntityID = @EntityID AND TrnTypeRef = 'BB'
    EXEC @rc = sACT_GL_Write @EntityID, 'BB', @TrnDt, 'Beginning balances', NULL, @EmployeeID, 0, @GLID OUTPUT
    IF @rc <> 0 RETURN 1
    EXEC sACT_GL_Delete @EntityID, @OldGLID
    DELETE FROM ActGLBegBalance WHERE EntityID = @EntityID
    INSERT INTO ActGLBegBalance (EntityID, ActChartOfAcctID, Amount) SELECT @EntityID, ActChartOfAcctID, Amount FROM #GL
END
GO

CREATE PROCEDURE sACT_HasBeginningBalancesBeenPosted
    @EntityID int, @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 0
    IF EXISTS (SELECT 1 FROM ActGLTransaction WHERE EntityID = @EntityID AND TrnTypeRef = 'BB') SET @Result = 1
END
GO

-- The total of the clients' beginning balances.
CREATE PROCEDURE sACT_GetTotalAmountOfClientBeginningBalances
    @EntityID int, @Amount money OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @Amount = ISNULL(SUM(Amount), 0) FROM ActAROpen WHERE EntityID = @EntityID AND TypeRef = 'BB'
END
GO

-- ----- Month end and fiscal-year close (CAccounting.MonthEndAndScreens, .ListsAndDetails, .EntryData, .FiscalCloseAndClientJournal, .StatusQueries, .Lookups) -----

-- The period (ActPeriodID) a date falls in, 0 when none.
CREATE PROCEDURE sACT_GetPeriodByDate
    @EntityID int, @InputDt datetime, @PeriodByDt int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @PeriodByDt = ISNULL(MAX(ActPeriodID), 0) FROM ActPeriod WHERE EntityID = @EntityID AND @InputDt >= StartDt AND @InputDt < DATEADD(day, 1, EndDt)
END
GO

-- The current period with the first and last days of the current fiscal year.
CREATE PROCEDURE sACT_SelCurrentFiscalPeriodInfo
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT P.ActPeriodID, P.FiscalYear, P.PeriodNo, P.StartDt, P.EndDt, P.ClosedInd,
        (SELECT MIN(F.StartDt) FROM ActPeriod F WHERE F.EntityID = @EntityID AND F.FiscalYear = P.FiscalYear) AS FiscalStartDt,
        (SELECT MAX(F.EndDt) FROM ActPeriod F WHERE F.EntityID = @EntityID AND F.FiscalYear = P.FiscalYear) AS FiscalEndDt
    FROM ActPeriod P WHERE P.ActPeriodID = dbo.fACT_CurrentPeriod(@EntityID)
END
GO

CREATE PROCEDURE sACT_IsDateInAClosedPeriod
    @EntityID int, @InputDt datetime, @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = dbo.fACT_IsClosedDate(@EntityID, @InputDt)
END
GO

-- Closes a period (ActPeriodID): nothing may be posted in it after. Refuses a period unknown or closed.
CREATE PROCEDURE sACT_MonthEnd_Close
    @EntityID int, @PeriodToClose int
AS
BEGIN
    SET NOCOUNT ON
    IF NOT EXISTS (SELECT 1 FROM ActPeriod WHERE ActPeriodID = @PeriodToClose AND EntityID = @EntityID AND ClosedInd = 0)
    BEGIN
        RAISERROR('Period %d is not an open period.', 16, 1, @PeriodToClose)
        RETURN 1
    END
    UPDATE ActPeriod SET ClosedInd = 1 WHERE ActPeriodID = @PeriodToClose
END
GO

-- The automated entries of a month end: those not expired by @EndOfPeriodDt, with their amounts (the
-- debits) and whether they are posted for it.
CREATE PROCEDURE sACT_frmGridView_SelMEEntries
    @EntityID int, @EndOfPeriodDt datetime
AS
BEGIN
    SET NOCOUNT ON
    SELECT L.ActAEListID, L.Description, L.DurationDt,
        CAST(ISNULL((SELECT SUM(D.Amount) FROM ActAEDetail D WHERE D.ActAEListID = L.ActAEListID AND D.Amount > 0), 0) AS money) AS Amount,
        CAST(CASE WHEN EXISTS (SELECT 1 FROM ActGLTransaction T WHERE T.EntityID = @EntityID AND T.TrnTypeRef = 'ME' AND T.TrnDt = @EndOfPeriodDt
            AND T.Reference = CAST(L.ActAEListID AS varchar(12))) THEN 1 ELSE 0 END AS bit) AS PostedInd
    FROM ActAEList L WHERE L.EntityID = @EntityID AND L.AETypeRef = 'AE' AND (L.DurationDt IS NULL OR L.DurationDt >= @EndOfPeriodDt)
    ORDER BY L.Description
END
GO

-- The lines of the automated entries of a list (ActAEListIDs separated by commas).
CREATE PROCEDURE sACT_frmGridView_SelMEDetails
    @EntityID int, @ActAEListIDList varchar(1000)
AS
BEGIN
    SET NOCOUNT ON
    SELECT D.ActAEListID, L.Description AS Entry, D.ActChartOfAcctID, A.AcctNo, A.AcctName, D.Amount, D.Description
    FROM ActAEDetail D JOIN ActAEList L ON L.ActAEListID = D.ActAEListID LEFT JOIN ActChartOfAcct A ON A.ActChartOfAcctID = D.ActChartOfAcctID
    WHERE L.EntityID = @EntityID AND dbo.fACT_InList(L.ActAEListID, @ActAEListIDList) = 1
    ORDER BY D.ActAEListID, D.ActAEDetailID
END
GO

-- Posts automated entries for a month end (grid C1 ActAEListID): each an 'ME' transaction on @EOMDt with
-- its lines (those on bank accounts also go to the bank's transactions). Refuses an entry unknown, expired
-- or already posted for that month end, and a closed period.
CREATE PROCEDURE sACT_MonthEndEntries_Post
    @EntityID int, @EmployeeID int, @EOMDt datetime, @GridData text
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @GLID int, @ID int, @Ref varchar(12), @Desc varchar(50)
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    IF EXISTS (SELECT 1 FROM #Grid G LEFT JOIN ActAEList L ON L.ActAEListID = CAST(G.C1 AS int) AND L.EntityID = @EntityID AND L.AETypeRef = 'AE'
               WHERE L.ActAEListID IS NULL OR L.DurationDt < @EOMDt OR EXISTS (SELECT 1 FROM ActGLTransaction T WHERE T.EntityID = @EntityID
                   AND T.TrnTypeRef = 'ME' AND T.TrnDt = @EOMDt AND T.Reference = CAST(L.ActAEListID AS varchar(12))))
    BEGIN
        RAISERROR('An automated entry is unknown, expired or already posted for this month end.', 16, 1)
        RETURN 1
    END
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money, ActBranchID int, ActDivisionID int, ActDepartmentID int, Description varchar(255))
    SELECT @ID = MIN(CAST(C1 AS int)) FROM #Grid
    WHILE @ID IS NOT NULL
    BEGIN
        DELETE FROM #GL
        INSERT INTO #GL SELECT ActChartOfAcctID, Amount, ActBranchID, ActDivisionID, ActDepartmentID, Description FROM ActAEDetail WHERE ActAEListID = @ID
        SELECT @Ref = CAST(@ID AS varchar(12)), @Desc = Description FROM ActAEList WHERE ActAEListID = @ID
        EXEC @rc = sACT_GL_Write @EntityID, 'ME', @EOMDt, @Desc, @Ref, @EmployeeID, 0, @GLID OUTPUT
        IF @rc <> 0 RETURN 1
        INSERT INTO ActBankTransaction (EntityID, Bank_ActChartOfAcctID, TrnTypeRef, TrnDt, RefNo, Description, Amount, ActGLTransactionID, EmployeeID)
        SELECT @EntityID, D.ActChartOfAcctID, 'JE', @EOMDt, @Ref, ISNULL(D.Description, @Desc), D.Amount, @GLID, @EmployeeID
        FROM ActGLDetail D JOIN ActChartOfAcct A ON A.ActChartOfAcctID = D.ActChartOfAcctID WHERE D.ActGLTransactionID = @GLID AND A.AssetTypeRef = 'BK'
        SELECT @ID = MIN(CAST(C1 AS int)) FROM #Grid WHERE CAST(C1 AS int) > @ID
    END
END
GO

-- The reports to print at month end, each with whether they were marked printed for the current period.
CREATE PROCEDURE sACT_SelMonthEndReports
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT R.RptReportListID, R.ReportName, R.RPXName, CAST(ISNULL(P.MonthEndReportsInd, 0) AS bit) AS PrintedInd
    FROM RptReportList R LEFT JOIN ActPeriod P ON P.ActPeriodID = dbo.fACT_CurrentPeriod(@EntityID)
    WHERE R.MonthEndInd = 1 ORDER BY R.ReportName
END
GO

-- Marks the month end reports printed for the current period.
CREATE PROCEDURE sACT_UpdateMonthEndReportsFlag
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE ActPeriod SET MonthEndReportsInd = 1 WHERE ActPeriodID = dbo.fACT_CurrentPeriod(@EntityID)
END
GO

CREATE PROCEDURE sACT_HaveAllPeriodsBeenClosed
    @EntityID int, @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 0
    IF NOT EXISTS (SELECT 1 FROM ActPeriod WHERE EntityID = @EntityID AND FiscalYear = dbo.fACT_FiscalYear(@EntityID) AND ClosedInd = 0) SET @Result = 1
END
GO

-- Whether the periods of the fiscal years before the current one are all closed.
CREATE PROCEDURE sACT_IsPreviousFiscalYearClosed
    @EntityID int, @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 0
    IF NOT EXISTS (SELECT 1 FROM ActPeriod WHERE EntityID = @EntityID AND FiscalYear < dbo.fACT_FiscalYear(@EntityID) AND ClosedInd = 0) SET @Result = 1
END
GO

-- The periods of the current fiscal year with the dates the next year's periods will have.
CREATE PROCEDURE sACT_GetPeriodDates
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT ActPeriodID, FiscalYear, PeriodNo, StartDt, EndDt, ClosedInd, DATEADD(year, 1, StartDt) AS NextStartDt,
        DATEADD(day, -1, DATEADD(year, 1, DATEADD(day, 1, EndDt))) AS NextEndDt
    FROM ActPeriod WHERE EntityID = @EntityID AND FiscalYear = dbo.fACT_FiscalYear(@EntityID)
    ORDER BY StartDt
END
GO

-- Makes inactive, at the fiscal year's close, the accounts that do not close into retained earnings (all
-- but income and expense) that had no activity in the current fiscal year and have no balance at its end;
-- locked accounts and those a default names are kept.
CREATE PROCEDURE sACT_MarkAccountsInactive_Post
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Start datetime, @End datetime
    SELECT @Start = MIN(StartDt), @End = MAX(EndDt) FROM ActPeriod WHERE EntityID = @EntityID AND FiscalYear = dbo.fACT_FiscalYear(@EntityID)
    UPDATE A SET ActiveInd = 0 FROM ActChartOfAcct A
    WHERE @End IS NOT NULL AND A.EntityID = @EntityID AND A.AssetTypeRef NOT IN ('IN', 'EX') AND A.LockedInd = 0 AND dbo.fACT_AcctBalance(A.ActChartOfAcctID, @End) = 0
        AND dbo.fACT_IsDefaultAcct(@EntityID, A.ActChartOfAcctID) = 0
        AND NOT EXISTS (SELECT 1 FROM ActGLDetail D JOIN ActGLTransaction T ON T.ActGLTransactionID = D.ActGLTransactionID
            WHERE D.ActChartOfAcctID = A.ActChartOfAcctID AND T.TrnDt >= @Start AND T.TrnDt < DATEADD(day, 1, @End))
END
GO

-- Advances the fiscal year: the next year's periods are added (see sACT_GetPeriodDates), open.
CREATE PROCEDURE sACT_AdvanceFiscalYear_Post
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @FY int
    SET @FY = dbo.fACT_FiscalYear(@EntityID)
    IF @FY IS NULL
    BEGIN
        RAISERROR('No fiscal year has been set up.', 16, 1)
        RETURN 1
    END
    INSERT INTO ActPeriod (EntityID, FiscalYear, PeriodNo, StartDt, EndDt, ClosedInd)
    SELECT @EntityID, @FY + 1, PeriodNo, DATEADD(year, 1, StartDt), DATEADD(day, -1, DATEADD(year, 1, DATEADD(day, 1, EndDt))), 0
    FROM ActPeriod WHERE EntityID = @EntityID AND FiscalYear = @FY
END
GO

-- Closes the fiscal year before the current one into retained earnings (default 9): a 'YE' transaction on
-- its last day moves each income and expense account's balance of that year. It is written even when the
-- year's periods are closed. Refuses when there is no such year or account, or the year is closed so already.
CREATE PROCEDURE sACT_RetainedEarnings_Post
    @EntityID int, @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @GLID int, @RE int, @Start datetime, @End datetime
    SET @RE = dbo.fACT_DefaultAcct(@EntityID, 9)
    SELECT @Start = MIN(StartDt), @End = MAX(EndDt) FROM ActPeriod WHERE EntityID = @EntityID AND FiscalYear = dbo.fACT_FiscalYear(@EntityID) - 1
    IF @End IS NULL OR @RE IS NULL OR EXISTS (SELECT 1 FROM ActGLTransaction WHERE EntityID = @EntityID AND TrnTypeRef = 'YE' AND TrnDt = @End)
    BEGIN
        RAISERROR('There is no previous fiscal year or retained earnings account, or the year has been closed into retained earnings already.', 16, 1)
        RETURN 1
    END
    CREATE TABLE #GL (ActChartOfAcctID int, Amount money)
    INSERT INTO #GL SELECT D.ActChartOfAcctID, -SUM(D.Amount) FROM ActGLDetail D JOIN ActGLTransaction T ON T.ActGLTransactionID = D.ActGLTransactionID
        JOIN ActChartOfAcct A ON A.ActChartOfAcctID = D.ActChartOfAcctID
    WHERE T.EntityID = @EntityID AND A.AssetTypeRef IN ('IN', 'EX') AND T.TrnDt >= @Start AND T.TrnDt < DATEADD(day, 1, @End)
    GROUP BY D.ActChartOfAcctID
    INSERT INTO #GL SELECT @RE, -ISNULL(SUM(Amount), 0) FROM #GL
    INSERT INTO ActGLTransaction (EntityID, TrnTypeRef, TrnDt, Description, EmployeeID, EnteredDt) VALUES (@EntityID, 'YE', @End, 'Retained earnings', @EmployeeID, GETDATE())
    SET @GLID = SCOPE_IDENTITY()
    INSERT INTO ActGLDetail (ActGLTransactionID, ActChartOfAcctID, Amount) SELECT @GLID, ActChartOfAcctID, Amount FROM #GL WHERE Amount <> 0
END
GO

-- Closes the periods of the fiscal years before the current one.
CREATE PROCEDURE sACT_ClosePeriodsOnNextFiscalYear
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE ActPeriod SET ClosedInd = 1 WHERE EntityID = @EntityID AND FiscalYear < dbo.fACT_FiscalYear(@EntityID)
END
GO

-- ----- Reconciliations (CAccounting.StatusQueries, .ProcessManagerAndAllocations) -----

-- Whether the entity reconciles producer (direct bill) statements and has commissions (entries) outstanding.
CREATE PROCEDURE sACT_AnyProducerStatementsNeedingReconciled
    @EntityID int, @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 0
    IF EXISTS (SELECT 1 FROM ActEntitySetup WHERE EntityID = @EntityID AND ReconProd = 1)
        AND EXISTS (SELECT 1 FROM ActProducerComm WHERE EntityID = @EntityID AND PostGrp IS NULL) SET @Result = 1
END
GO

CREATE PROCEDURE sACT_AnyDirectBillStatementsNeedingReconciled
    @EntityID int, @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 0
    IF EXISTS (SELECT 1 FROM ActEntitySetup WHERE EntityID = @EntityID AND ReconDBill = 1)
        AND EXISTS (SELECT 1 FROM ActARSale WHERE EntityID = @EntityID AND InvTypeRef = 'DB' AND DBRecPostGrp IS NULL) SET @Result = 1
END
GO

CREATE PROCEDURE sACT_HasDirectBillBeenReconciled
    @EntityID int, @ActARSaleID int, @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 0
    IF EXISTS (SELECT 1 FROM ActARSale WHERE ActARSaleID = @ActARSaleID AND EntityID = @EntityID AND DBRecPostGrp IS NOT NULL) SET @Result = 1
END
GO

-- Whether a producer's commission on the sale has been posted in a reconciliation.
CREATE PROCEDURE sACT_HasProducerBeenReconciled
    @EntityID int, @ActARSaleID int, @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 0
    IF EXISTS (SELECT 1 FROM ActProducerComm WHERE ActARSaleID = @ActARSaleID AND EntityID = @EntityID AND PostGrp IS NOT NULL) SET @Result = 1
END
GO

CREATE PROCEDURE sACT_HasCheckBeenReconciled
    @EntityID int, @ActAPPaymentID int, @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @Result = dbo.fACT_Reconciled(ActBankTransactionID) FROM ActAPPayment WHERE ActAPPaymentID = @ActAPPaymentID AND EntityID = @EntityID
    SET @Result = ISNULL(@Result, 0)
END
GO

CREATE PROCEDURE sACT_HasJournalEntryBeenReconciled
    @EntityID int, @ActGLTransactionID int, @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 0
    IF EXISTS (SELECT 1 FROM ActBankTransaction WHERE ActGLTransactionID = @ActGLTransactionID AND EntityID = @EntityID
               AND dbo.fACT_Reconciled(ActBankTransactionID) = 1) SET @Result = 1
END
GO

-- Whether a posted bank reconciliation can be unposted: only the account's latest, while no other is in progress.
CREATE PROCEDURE sACT_CanBankRecBeUnreconciled
    @EntityID int, @Bank_ActChartOfAcctID int, @ActBankRecID int, @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 0
    IF @ActBankRecID = (SELECT MAX(ActBankRecID) FROM ActBankRec WHERE EntityID = @EntityID AND Bank_ActChartOfAcctID = @Bank_ActChartOfAcctID AND PostedInd = 1)
        AND NOT EXISTS (SELECT 1 FROM ActBankRec WHERE EntityID = @EntityID AND Bank_ActChartOfAcctID = @Bank_ActChartOfAcctID AND PostedInd = 0)
        SET @Result = 1
END
GO

-- Unposts a bank reconciliation: it is the saved reconciliation in progress again, clearing what it
-- cleared. Refuses one sACT_CanBankRecBeUnreconciled refuses.
CREATE PROCEDURE sACT_BankReconciliation_Unpost
    @EntityID int, @Bank_ActChartOfAcctID int, @ActBankRecID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @OK bit
    EXEC sACT_CanBankRecBeUnreconciled @EntityID, @Bank_ActChartOfAcctID, @ActBankRecID, @OK OUTPUT
    IF @OK = 0
    BEGIN
        RAISERROR('Bank reconciliation %d is not the latest posted one of the account, or another is in progress.', 16, 1, @ActBankRecID)
        RETURN 1
    END
    UPDATE ActBankRec SET PostedInd = 0, PostDt = NULL WHERE ActBankRecID = @ActBankRecID
END
GO

-- Whether a deposit holds a receipt returned NSF.
CREATE PROCEDURE sACT_AnyNSFChecksInDeposit
    @EntityID int, @ActBankTransactionID int, @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 0
    IF EXISTS (SELECT 1 FROM ActARPayment WHERE EntityID = @EntityID AND ActBankTransactionID = @ActBankTransactionID AND NSFInd = 1) SET @Result = 1
END
GO

-- ----- Client journal entries (CAccounting.EntryData, .FiscalCloseAndClientJournal, .Lookups) -----

-- Whether a client journal entry may still be changed: not when its date is in a closed period or its
-- refund check has been reconciled.
CREATE PROCEDURE sACT_frmCLJE_OkToEditOrDelete
    @EntityID int, @ActClientJournalEntryID int, @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 1
    IF EXISTS (SELECT 1 FROM ActClientJournalEntry J LEFT JOIN ActAPPayment C ON C.ActAPPaymentID = J.ToTypeID AND J.ToTypeRef = 'CK'
               WHERE J.ActClientJournalEntryID = @ActClientJournalEntryID AND J.EntityID = @EntityID
                   AND (dbo.fACT_IsClosedDate(@EntityID, J.PostDt) = 1 OR dbo.fACT_Reconciled(C.ActBankTransactionID) = 1))
        SET @Result = 0
END
GO

-- Posts client journal entries: credit taken from a receipt ('PY', @FromID its ActARPaymentID) or a credit
-- item ('AO', an ActAROpenID) of @FromClientID and moved to open items ('AO': the grid's rows, C1
-- ActAROpenID, C2 Amount, of any client; without rows @ToTypeID and @Amount) or to a refund check ('CK',
-- @ToTypeID its ActAPPaymentID); one entry per row. With @CurrentClientJournalEntryID they replace that
-- entry. Refuses more than the credit there is, an unknown item, and a date in a closed period.
CREATE PROCEDURE sACT_ClientJournalEntry_Post
    @EntityID int, @CurrentClientJournalEntryID int, @FromClientID int, @FromTypeRef char(2), @FromID int, @ToTypeRef char(2), @ToTypeID int,
    @Amount money, @Description varchar(255), @PostDt datetime, @EmployeeID int, @GridData text
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @rc int, @Credit money, @Total money, @Last int
    SELECT @Credit = CASE @FromTypeRef WHEN 'PY' THEN (SELECT UnapplyAmt FROM ActARPayment WHERE ActARPaymentID = @FromID AND EntityID = @EntityID AND NSFInd = 0)
        ELSE (SELECT -dbo.fACT_AROpenBalance(ActAROpenID) FROM ActAROpen WHERE ActAROpenID = @FromID AND EntityID = @EntityID AND ClientID = @FromClientID) END
        + ISNULL((SELECT Amount FROM ActClientJournalEntry WHERE ActClientJournalEntryID = @CurrentClientJournalEntryID AND FromTypeRef = @FromTypeRef AND FromID = @FromID), 0)
    CREATE TABLE #Grid (RowNo int, C1 varchar(255), C2 varchar(255), C3 varchar(255), C4 varchar(255), C5 varchar(255), C6 varchar(255), C7 varchar(255), C8 varchar(255), C9 varchar(255), C10 varchar(255))
    INSERT INTO #Grid EXEC sACT_GridRows @GridData
    CREATE TABLE #To (ToTypeID int, Amount money)
    INSERT INTO #To SELECT CAST(C1 AS int), CAST(C2 AS money) FROM #Grid WHERE CAST(ISNULL(C2, '0') AS money) <> 0
    IF NOT EXISTS (SELECT 1 FROM #To) INSERT INTO #To VALUES (@ToTypeID, @Amount)
    SELECT @Total = SUM(Amount) FROM #To
    IF @Total > ISNULL(@Credit, 0) OR dbo.fACT_IsClosedDate(@EntityID, @PostDt) = 1 OR (@ToTypeRef = 'AO' AND EXISTS (SELECT 1 FROM #To T
        LEFT JOIN ActAROpen O ON O.ActAROpenID = T.ToTypeID AND O.EntityID = @EntityID WHERE O.ActAROpenID IS NULL))
    BEGIN
        RAISERROR('The entry moves more than the credit there is, to an unknown item, or in a closed period.', 16, 1)
        RETURN 1
    END
    IF ISNULL(@CurrentClientJournalEntryID, 0) <> 0
    BEGIN
        EXEC @rc = sACT_ClientJournalEntry_Del @EntityID, @CurrentClientJournalEntryID, @EmployeeID
        IF @rc <> 0 RETURN 1
    END
    SELECT @Last = ISNULL(MAX(ActClientJournalEntryID), 0) FROM ActClientJournalEntry
    INSERT INTO ActClientJournalEntry (EntityID, FromClientID, FromTypeRef, FromID, ToClientID, ToTypeRef, ToTypeID, Amount, Description, PostDt, EmployeeID)
    SELECT @EntityID, @FromClientID, @FromTypeRef, @FromID, ISNULL((SELECT O.ClientID FROM ActAROpen O WHERE O.ActAROpenID = T.ToTypeID AND @ToTypeRef = 'AO'),
        @FromClientID), @ToTypeRef, T.ToTypeID, T.Amount, @Description, @PostDt, @EmployeeID
    FROM #To T
    INSERT INTO ActARApply (EntityID, ActAROpenID, ActARPaymentID, ActClientJournalEntryID, Amount, ApplyDt)
    SELECT @EntityID, ToTypeID, CASE WHEN @FromTypeRef = 'PY' THEN @FromID END, ActClientJournalEntryID, Amount, @PostDt
    FROM ActClientJournalEntry WHERE ActClientJournalEntryID > @Last AND EntityID = @EntityID AND @ToTypeRef = 'AO'
    INSERT INTO ActARApply (EntityID, ActAROpenID, ActClientJournalEntryID, Amount, ApplyDt)
    SELECT @EntityID, @FromID, ActClientJournalEntryID, -Amount, @PostDt FROM ActClientJournalEntry
    WHERE ActClientJournalEntryID > @Last AND EntityID = @EntityID AND @FromTypeRef = 'AO'
    UPDATE ActARPayment SET UnapplyAmt = UnapplyAmt - @Total WHERE ActARPaymentID = @FromID AND @FromTypeRef = 'PY'
END
GO

-- Deletes a client journal entry: what it paid is taken back and the credit returned where it came from.
-- Refuses one sACT_frmCLJE_OkToEditOrDelete refuses.
CREATE PROCEDURE sACT_ClientJournalEntry_Del
    @EntityID int, @ActClientJournalEntryID int, @EmployeeID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @OK bit, @Amount money, @FromTypeRef char(2), @FromID int
    EXEC sACT_frmCLJE_OkToEditOrDelete @EntityID, @ActClientJournalEntryID, @OK OUTPUT
    SELECT @Amount = Amount, @FromTypeRef = FromTypeRef, @FromID = FromID FROM ActClientJournalEntry
    WHERE ActClientJournalEntryID = @ActClientJournalEntryID AND EntityID = @EntityID
    IF @Amount IS NULL OR @OK = 0
    BEGIN
        RAISERROR('Client journal entry %d is unknown, or it is in a closed period or its refund check has been reconciled.', 16, 1, @ActClientJournalEntryID)
        RETURN 1
    END
    DELETE FROM ActARApply WHERE ActClientJournalEntryID = @ActClientJournalEntryID
    UPDATE ActARPayment SET UnapplyAmt = UnapplyAmt + @Amount WHERE ActARPaymentID = @FromID AND @FromTypeRef = 'PY'
    DELETE FROM ActClientJournalEntry WHERE ActClientJournalEntryID = @ActClientJournalEntryID
END
GO

CREATE PROCEDURE sACT_DoesReceiptHaveACJEAttached
    @EntityID int, @ActARPaymentID int, @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 0
    IF EXISTS (SELECT 1 FROM ActClientJournalEntry WHERE EntityID = @EntityID AND FromTypeRef = 'PY' AND FromID = @ActARPaymentID) SET @Result = 1
END
GO

-- Whether a refund check has been issued from a receipt's credit (@SourceType 'PY') or a credit item ('AO').
CREATE PROCEDURE sACT_HasARefundBeenIssued
    @EntityID int, @LookupID int, @SourceType char(2), @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 0
    IF EXISTS (SELECT 1 FROM ActClientJournalEntry WHERE EntityID = @EntityID AND FromTypeRef = @SourceType AND FromID = @LookupID AND ToTypeRef = 'CK')
        SET @Result = 1
END
GO

-- Whether anything has been paid on a sale's receivable.
CREATE PROCEDURE sACT_HasAPaymentBeenApplied
    @EntityID int, @ActARSaleID int, @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 0
    IF EXISTS (SELECT 1 FROM ActARApply A JOIN ActAROpen O ON O.ActAROpenID = A.ActAROpenID WHERE O.ActARSaleID = @ActARSaleID AND O.EntityID = @EntityID)
        SET @Result = 1
END
GO

-- ----- Direct bill commission downloads (CAccounting.MonthEndAndScreens, .ListsAndDetails, .FiscalCloseAndClientJournal, .ProcessManagerAndAllocations) -----

-- The companies with downloaded direct bill commission lines not yet processed: how many, and their totals.
CREATE PROCEDURE sACT_frmGridView_SelDBCommDLCompanies
    @EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT L.CompanyID, P.FullName AS CompanyName, COUNT(*) AS LineCount, CAST(SUM(ISNULL(L.PremiumAmt, 0)) AS money) AS PremiumAmt,
        CAST(SUM(ISNULL(L.CommAmt, 0)) AS money) AS CommAmt
    FROM PolDBillLineItem L LEFT JOIN vACT_Profile P ON P.ProfileID = L.CompanyID
    WHERE L.EntityID = @EntityID AND L.ProcessedInd = 0 GROUP BY L.CompanyID, P.FullName ORDER BY P.FullName
END
GO

-- A company's downloaded lines not yet processed: those matched to a client (@AssignedInd) or those not.
CREATE PROCEDURE sACT_frmGridView_SelDBCommAutomatedEntries
    @EntityID int, @CompanyID int, @AssignedInd bit
AS
BEGIN
    SET NOCOUNT ON
    SELECT L.PolDBillLineItemID, L.PolicyNo, L.ClientID, C.FullName AS ClientName, L.PolTrackingID, L.TrnDt, L.PremiumAmt, L.CommAmt, L.ActARSaleID
    FROM PolDBillLineItem L LEFT JOIN vACT_Profile C ON C.ProfileID = L.ClientID
    WHERE L.EntityID = @EntityID AND L.CompanyID = @CompanyID AND L.ProcessedInd = 0 AND CASE WHEN L.ClientID IS NULL THEN 0 ELSE 1 END = @AssignedInd
    ORDER BY L.PolicyNo, L.PolDBillLineItemID
END
GO

-- The companies a downloaded line can be assigned to: those with a NAIC code of the entity
-- @CompanyList_EntityID (or of none).
CREATE PROCEDURE sACT_GetCompanyListForDBAssignment
    @EntityID int, @CompanyList_EntityID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT DISTINCT P.ProfileID AS CompanyID, P.FullName AS CompanyName
    FROM CompanyNAIC N JOIN vACT_Profile P ON P.ProfileID = N.ProfileID
    WHERE N.EntityID = @CompanyList_EntityID OR N.EntityID IS NULL
    ORDER BY P.FullName
END
GO

-- Assigns a downloaded line to a company and to the client whose policy bears its number (latest version).
CREATE PROCEDURE sACT_AssignDBillLineItem
    @EntityID int, @PolDBillLineItemID int, @CompanyID int
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @PolicyID int
    SELECT @PolicyID = MAX(P.PolicyID) FROM Policy P JOIN PolDBillLineItem L ON L.PolicyNo = P.PolicyNo WHERE L.PolDBillLineItemID = @PolDBillLineItemID
    UPDATE PolDBillLineItem SET CompanyID = @CompanyID, ClientID = (SELECT Client_ProfileID FROM Policy WHERE PolicyID = @PolicyID),
        PolTrackingID = (SELECT MAX(PolTrackingID) FROM PolTracking WHERE PolicyID = @PolicyID)
    WHERE PolDBillLineItemID = @PolDBillLineItemID AND EntityID = @EntityID
END
GO

-- Takes a downloaded line's client back. Refuses a line already entered as a direct bill entry.
CREATE PROCEDURE sACT_UnassignDBillLineItem
    @EntityID int, @PolDBillLineItemID int
AS
BEGIN
    SET NOCOUNT ON
    IF EXISTS (SELECT 1 FROM PolDBillLineItem WHERE PolDBillLineItemID = @PolDBillLineItemID AND ActARSaleID IS NOT NULL)
    BEGIN
        RAISERROR('Line %d has been entered as a direct bill entry.', 16, 1, @PolDBillLineItemID)
        RETURN 1
    END
    UPDATE PolDBillLineItem SET ClientID = NULL, PolTrackingID = NULL WHERE PolDBillLineItemID = @PolDBillLineItemID AND EntityID = @EntityID
END
GO

CREATE PROCEDURE sACT_MarkDBCommItemsAsProcessed
    @EntityID int, @PolDBillLineItemID int
AS
BEGIN
    SET NOCOUNT ON
    UPDATE PolDBillLineItem SET ProcessedInd = 1 WHERE PolDBillLineItemID = @PolDBillLineItemID AND EntityID = @EntityID
END
GO

-- ----- Look-ups (CAccounting.ListsAndDetails, .FiscalCloseAndClientJournal, .StatusQueries, .Lookups, .DefaultsAndProcessManager, .ProcessManagerAndAllocations) -----

-- A system default's value (see the DefaultIDs above); @CurrentSystemDt is not needed for a stored value.
CREATE PROCEDURE sACT_GetSystemDefaults
    @EntityID int, @ValueRequested int, @CurrentSystemDt datetime, @Result varchar(50) OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @Result = DefaultValue FROM ActSystemDefault WHERE EntityID = @EntityID AND DefaultID = @ValueRequested
    SET @Result = ISNULL(@Result, '')
END
GO

CREATE PROCEDURE sACT_GetRefDescription
    @EntityID int, @CatCode varchar(25), @RefKey char(2), @RefDescription varchar(255) OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @RefDescription = RefDescription FROM ActRefCode WHERE CatCode = @CatCode AND RefKey = @RefKey
    SET @RefDescription = ISNULL(@RefDescription, '')
END
GO

-- The agency's account number with a vendor.
CREATE PROCEDURE sACT_GetVendorAccountNumber
    @EntityID int, @VendorID int, @VendorAccountNumber varchar(30) OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @VendorAccountNumber = AccountNo FROM ActVendorSetup WHERE EntityID = @EntityID AND VendorID = @VendorID
END
GO

-- Sets the bank account a process (e.g. 'Checks', 'Receipts') uses by default; 0 drops it.
CREATE PROCEDURE sACT_DefaultBankAcct_Save
    @EntityID int, @BankAcctID int, @BankAcctProcess varchar(15)
AS
BEGIN
    SET NOCOUNT ON
    DELETE FROM ActDefaultBankAcct WHERE EntityID = @EntityID AND Process = @BankAcctProcess
    IF ISNULL(@BankAcctID, 0) <> 0
        INSERT INTO ActDefaultBankAcct (EntityID, Process, Bank_ActChartOfAcctID) VALUES (@EntityID, @BankAcctProcess, @BankAcctID)
END
GO

-- The bank account a process uses by default, 0 when none.
CREATE PROCEDURE sACT_GetDefaultBankAcctID
    @EntityID int, @Process varchar(20), @BankAcctID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @BankAcctID = ISNULL(MAX(Bank_ActChartOfAcctID), 0) FROM ActDefaultBankAcct WHERE EntityID = @EntityID AND Process = @Process
END
GO

-- The next check number of a bank account: its next number, past those used.
CREATE PROCEDURE sACT_GetNextCheckNumber
    @EntityID int, @BankAcctID int, @NextCheckNumber bigint OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Next int
    SELECT @Next = ISNULL(NextChkNo, 1) FROM ActChartOfAcct WHERE ActChartOfAcctID = @BankAcctID AND EntityID = @EntityID
    IF @Next IS NULL
    BEGIN
        RAISERROR('Bank account %d was not found.', 16, 1, @BankAcctID)
        RETURN 1
    END
    WHILE dbo.fACT_CheckNoUsed(@EntityID, @BankAcctID, CAST(@Next AS varchar(20))) = 1 SET @Next = @Next + 1
    SET @NextCheckNumber = @Next
END
GO

-- The receipts not yet deposited (for the bank account @BankAcctID, 0: all).
CREATE PROCEDURE sACT_GetPendingDepositAmount
    @EntityID int, @BankAcctID int, @Amount money OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @Amount = ISNULL(SUM(ReceiptAmt), 0) FROM ActARPayment WHERE EntityID = @EntityID AND ActBankTransactionID IS NULL AND NSFInd = 0
        AND (ISNULL(@BankAcctID, 0) = 0 OR Bank_ActChartOfAcctID = @BankAcctID)
END
GO

-- The check layout's report name.
CREATE PROCEDURE sACT_GetDefaultCheckTemplateRPXName
    @EntityID int, @ActCheckTemplateID int, @RPXName varchar(50) OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @RPXName = RPXName FROM ActCheckTemplate WHERE ActCheckTemplateID = @ActCheckTemplateID AND EntityID = @EntityID
    SET @RPXName = ISNULL(@RPXName, '')
END
GO

-- The name of the account an employee's check template asks an amount for (its prompt line).
CREATE PROCEDURE sACT_GetEmployeeCheckPromptAcctName
    @EntityID int, @ActAEListID int, @AcctName varchar(30) OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 @AcctName = LEFT(A.AcctName, 30) FROM ActAEDetail D JOIN ActAEList L ON L.ActAEListID = D.ActAEListID
        JOIN ActChartOfAcct A ON A.ActChartOfAcctID = D.ActChartOfAcctID
    WHERE D.ActAEListID = @ActAEListID AND L.EntityID = @EntityID AND D.PromptInd = 1
    ORDER BY D.ActAEDetailID
END
GO

-- The repeating schedule of a bill, if any.
CREATE PROCEDURE sACT_GetRepeatingBillID
    @EntityID int, @ActAPOpenID int, @ActRepeatingBillID int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @ActRepeatingBillID = MAX(ActRepeatingBillID) FROM ActRepeatingBill WHERE EntityID = @EntityID AND ActAPOpenID = @ActAPOpenID
END
GO

-- The installment group a new pay plan's invoices get.
CREATE PROCEDURE sACT_GetNextInstallmentGroup
    @EntityID int, @NextInstallmentGroup int OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @NextInstallmentGroup = ISNULL(MAX(InstallmentGrp), 0) + 1 FROM ActARSale WHERE EntityID = @EntityID
END
GO

CREATE PROCEDURE sACT_HasInvoiceNumberBeenUsed
    @EntityID int, @InvNo varchar(10), @Result bit OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SET @Result = 0
    IF EXISTS (SELECT 1 FROM ActARSale WHERE EntityID = @EntityID AND InvNo = @InvNo) SET @Result = 1
END
GO

CREATE PROCEDURE sACT_GetProfileFullName
    @EntityID int, @ProfileID int, @FullName varchar(120) OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT @FullName = LEFT(FullName, 120) FROM vACT_Profile WHERE ProfileID = @ProfileID
END
GO

-- A profile's addresses of a type (0: all).
CREATE PROCEDURE sSYS_SelProfileAddress
    @EntityID int, @ProfileID int, @AddressTypeID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT AddressID, ProfileID, AddressTypeID, Addr1, Addr2, City, State, ZipCode, County, Description FROM Address
    WHERE ProfileID = @ProfileID AND (ISNULL(@AddressTypeID, 0) = 0 OR AddressTypeID = @AddressTypeID)
    ORDER BY AddressID
END
GO

-- An account of a company: @AcctType 'LH' its life and health commission account (else commission income),
-- 'AB' premium payable, 'DB' direct bill commission receivable; @InfoWanted 1 its ActChartOfAcctID, 2 its
-- number, 3 its name, else number and name.
CREATE PROCEDURE sACT_GetCompanyAcctInfo
    @EntityID int, @CompanyID int, @AcctType char(2), @InfoWanted int, @Result varchar(70) OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @ID int
    SET @ID = CASE @AcctType WHEN 'AB' THEN dbo.fACT_DefaultAcct(@EntityID, 3) WHEN 'DB' THEN dbo.fACT_DefaultAcct(@EntityID, 10)
        ELSE ISNULL((SELECT LifeAndHealth_ActChartOfAcctID FROM ActCompanySetup WHERE EntityID = @EntityID AND CompanyID = @CompanyID), dbo.fACT_DefaultAcct(@EntityID, 4)) END
    SELECT @Result = CASE @InfoWanted WHEN 1 THEN CAST(ActChartOfAcctID AS varchar(12)) WHEN 2 THEN CAST(AcctNo AS varchar(12)) WHEN 3 THEN AcctName
        ELSE CAST(AcctNo AS varchar(12)) + ' - ' + AcctName END
    FROM ActChartOfAcct WHERE ActChartOfAcctID = @ID
    SET @Result = ISNULL(@Result, '')
END
GO

-- A policy version: its policy with client, company, line, dates, premium, producer and status.
CREATE PROCEDURE sACT_GetPolicyInformation
    @EntityID int, @PolTrackingID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT T.PolTrackingID, P.PolicyID, P.PolicyNo, P.Client_ProfileID AS ClientID, N.ProfileID AS CompanyID, P.PolLOBID, P.EffDt, P.ExpDt, P.Premium,
        P.Prod_EmployeeID AS ProducerID, P.CSR_EmployeeID, P.Status AS StatusCode
    FROM PolTracking T JOIN Policy P ON P.PolicyID = T.PolicyID LEFT JOIN CompanyNAIC N ON N.CompanyNAICID = P.CompanyNAICID
    WHERE T.PolTrackingID = @PolTrackingID
END
GO

CREATE PROCEDURE sACT_GetTransactionTypeInformation
    @EntityID int, @ActTransactionListID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT ActTransactionListID, TrnType, Description, BillTypeRef, ActiveInd FROM ActTransactionList
    WHERE ActTransactionListID = @ActTransactionListID AND EntityID = @EntityID
END
GO

-- A transaction type's defaults: its bill type with each of its active sub types.
CREATE PROCEDURE sACT_SelTransactionDefaults
    @EntityID int, @ActTransactionListID int
AS
BEGIN
    SET NOCOUNT ON
    SELECT T.ActTransactionListID, T.TrnType, T.BillTypeRef, S.ActTrnSubTypeListID, S.Description AS SubType
    FROM ActTransactionList T LEFT JOIN ActTrnSubTypeList S ON S.ActTransactionListID = T.ActTransactionListID AND S.ActiveInd = 1
    WHERE T.ActTransactionListID = @ActTransactionListID AND T.EntityID = @EntityID
    ORDER BY S.Description
END
GO

-- The transaction type of a code: the entity's own TrnType, else the one an ACORD code is linked to.
CREATE PROCEDURE sACT_SelTransactionListRecord
    @EntityID int, @TrnType varchar(3)
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 T.ActTransactionListID, T.TrnType, T.Description, T.BillTypeRef FROM ActTransactionList T
    LEFT JOIN ActAcordTrnLink K ON K.ActTransactionListID = T.ActTransactionListID AND K.TrnType = @TrnType
    WHERE T.EntityID = @EntityID AND (T.TrnType = @TrnType OR K.ActAcordTrnLinkID IS NOT NULL)
    ORDER BY CASE WHEN T.TrnType = @TrnType THEN 0 ELSE 1 END
END
GO

-- A producer's share of @CommissionAmt by its commission defaults: the most specific row that matches
-- (company, transaction type, line of business, term type; a NULL or 0 matches any).
CREATE PROCEDURE sACT_GetDefaultEmployeeCommission
    @EntityID int, @CommEmployeeID int, @Company_ProfileID int, @ActTransactionListID int, @TermType char(1), @PolLOBID smallint,
    @PremiumAmt money, @CommissionAmt money, @EmpCommissionAmt money OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 @EmpCommissionAmt = ROUND(@CommissionAmt * CommPct / 100, 2) FROM ActEmployeeCommDefault
    WHERE EntityID = @EntityID AND EmployeeID = @CommEmployeeID AND ISNULL(CompanyID, 0) IN (0, ISNULL(@Company_ProfileID, 0))
        AND ISNULL(ActTransactionListID, 0) IN (0, ISNULL(@ActTransactionListID, 0)) AND ISNULL(PolLOBID, 0) IN (0, ISNULL(@PolLOBID, 0))
        AND ISNULL(TermType, '') IN ('', ISNULL(@TermType, ''))
    ORDER BY CASE WHEN ISNULL(CompanyID, 0) = 0 THEN 0 ELSE 8 END + CASE WHEN ISNULL(ActTransactionListID, 0) = 0 THEN 0 ELSE 4 END
        + CASE WHEN ISNULL(PolLOBID, 0) = 0 THEN 0 ELSE 2 END + CASE WHEN ISNULL(TermType, '') = '' THEN 0 ELSE 1 END DESC
END
GO

-- The agency's commission on @Amount by the company's commission defaults: the most specific row that
-- matches (transaction type, sub type, line of business, bill type, company product; a NULL or 0 matches any).
CREATE PROCEDURE sACT_GetDefaultAgencyCommission
    @EntityID int, @CompanyID int, @ActTransactionListID int, @ActTrnSubTypeListID int, @PolLOBID smallint, @BillType char(2),
    @CompanyProduct varchar(20), @Amount money, @AgencyCommissionAmt money OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    SELECT TOP 1 @AgencyCommissionAmt = ROUND(@Amount * CommPct / 100, 2) FROM ActCompanyCommDefault
    WHERE EntityID = @EntityID AND CompanyID = @CompanyID AND ISNULL(ActTransactionListID, 0) IN (0, ISNULL(@ActTransactionListID, 0))
        AND ISNULL(ActTrnSubTypeListID, 0) IN (0, ISNULL(@ActTrnSubTypeListID, 0)) AND ISNULL(PolLOBID, 0) IN (0, ISNULL(@PolLOBID, 0))
        AND ISNULL(BillType, '') IN ('', ISNULL(@BillType, '')) AND ISNULL(CompanyProduct, '') IN ('', ISNULL(@CompanyProduct, ''))
    ORDER BY CASE WHEN ISNULL(ActTransactionListID, 0) = 0 THEN 0 ELSE 16 END + CASE WHEN ISNULL(ActTrnSubTypeListID, 0) = 0 THEN 0 ELSE 8 END
        + CASE WHEN ISNULL(PolLOBID, 0) = 0 THEN 0 ELSE 4 END + CASE WHEN ISNULL(BillType, '') = '' THEN 0 ELSE 2 END
        + CASE WHEN ISNULL(CompanyProduct, '') = '' THEN 0 ELSE 1 END DESC
END
GO
