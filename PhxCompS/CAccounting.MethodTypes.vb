' Defines the method numbers for CAccounting as an IPhxHandler, one member per accounting
' operation. They cover reads of screen, report and lookup data, posting and unposting,
' reconciliations, checks and receipts, month-end close, and yes/no checks on existing records.
' The enum is private, so only code in CAccounting's partial class parts can see it. Every member
' after the first takes its value implicitly, one above the member before it, so a member's
' position in the list is its number. The 236 members run from 1 to 236.
Option Strict On
Option Explicit On 

Imports PhxLibS

Partial Public Class CAccounting
    Implements PhxLibS.IPhxHandler

    ''' <summary>
    ''' eGetDailyProcessingCounts is pinned to 1, and the rest count up from there. For example,
    ''' eGetReceiptPrintingInformation is 2, eLoadComboBoxList is 89 and eInactivateAccount is 236.
    ''' Inserting, deleting or reordering a member shifts the number of every member after it.
    ''' </summary>
    Private Enum enumMethodType
        'Public - Routines in tsAccounting
        eGetDailyProcessingCounts = 1
        eGetReceiptPrintingInformation
        eGetDepositPrintingInformation
        eGetCheckPrintingInformation
        eGetVendorBillInformation
        eGetBankReconciliationData
        eGetPreviousBankRecData
        eGetGLTransactionData
        eGetGLBudgetData
        eGetGLBalanceData
        eGetInvoicePrintingInformation
        eGetInvoiceInformation
        eGetPayPlanInformation
        eGetClientJournalEntryInformation
        eGetVendorInformation
        eGetEmployeeInformation
        eGetBankAccountInformation
        eGetCompanyInformation
        eGetTransferCreditInformation
        eGetDirectBillEntryInformation
        eGetReceiptDetails
        eGetNewInvoiceInformation
        eGetNewReceiptInformation
        eGetCheckDetails
        eGetNewCheckInformation
        eGetSetupDataInformation
        eGetCompanyScreenInformation
        eGetFinanceChargeInformation
        eGetAccountingToolsInformation
        eEndVendorNotePayable
        eAddVendorNotePayable
        eEditVendorNotePayable
        eAddVendorBill
        eEditVendorBill
        eDeleteVendorBill
        eAddVendorRepeatingBill
        eEditVendorRepeatingBill
        ePostAcordTransactionLinks
        eAddChartOfAccount
        eEditChartOfAccount
        eDeleteChartOfAccount
        ePostMiscDeposit
        ePostMiscWithdrawal
        ePostMiscBankTransfer
        eUnPostMiscTransaction
        ePostBudget
        eMarkCheckAsPrinted
        ePostJournalEntry
        eUnPostJournalEntry
        ePostFinanceCharges
        eMarkInvoiceAsPrinted
        ePostDeposit
        eUnPostDeposit
        eAddClientBeginningBalance
        eEditClientBeginningBalance
        eDeleteClientBeginningBalance
        ePostDirectAdvance
        eHasCheckNumberAlreadyBeenUsed
        ''' <summary>
        ''' The invoice add, edit and delete members are 59, 60 and 61.
        ''' eHasCheckNumberAlreadyBeenUsed just before them is 58.
        ''' </summary>
        eAddInvoice
        eEditInvoice
        eDeleteInvoice
        ePostTransferCredit
        eAddDirectBill
        eEditDirectBill
        eDeleteDirectBill
        ePostEmployeeCheckWithholdings
        eDeleteEmployeeCheckWithholdings
        ePostEmployeeCommissionDefaults
        ePostVendorAcctSetup
        ePostBankAcctSetup
        ePostCompanyGLAcctDefaults
        ePostCompanyCommissionDefaults
        eSaveAccountingPeriods
        eSaveGeneralDefaults
        eSaveSalesDefaults
        eSaveFinancials
        eSaveAutomatedEntries
        eSaveGLBegBalances
        ePostPaymentTerms
        ePostPaymentTypes
        ePostCampaignTypes
        ePostInvoiceMessageTypes
        ePostTransactionList
        ePostTrnSubTypeList
        eGetAcordTransactionLinks
        eDoesAcordTransactionLinkAlreadyExist
        eGetGLAccountInformation
        eGetMiscBankTransactionDetails
        ''' <summary>
        ''' eLoadComboBoxList is 89. The grouped sections below continue from 90 with
        ''' ePostBankReconciliation, because comments and blank lines take no value.
        ''' </summary>
        eLoadComboBoxList

        'Private - Routines in tsBankingRecon
        ePostBankReconciliation
        ''' <summary>
        ''' The reconciliation groups run from 90 to 100: banking 90 to 92, producer 93 to 96,
        ''' direct bill 97 to 99 and account current 100.
        ''' </summary>
        eSaveBankReconciliation
        eClearBankReconciliation

        'Private - Routines in tsProducerRecon
        ePostProducerReconciliation
        eUnpostProducerReconciliation
        eSaveProducerReconciliation
        eClearProducerReconciliation

        'Private - Routines in tsDirectBillRecon
        ePostDirectBillReconciliation
        eUnpostDirectBillReconciliation
        eSaveDirectBillReconciliation

        'Private - Routines in tsAcctCurrentRecon
        eSaveAccountCurrentReconciliation

        'Public - Functions in tsCheckScr
        eAddCheck
        ''' <summary>
        ''' Check operations are 101 to 104 (eAddCheck to eVoidCheck), and receipt operations are
        ''' 105 to 108 (eAddReceipt to eNSFReceipt).
        ''' </summary>
        eEditCheck
        eDeleteCheck
        eVoidCheck

        'Public - Functions in tsReceiptScr
        eAddReceipt
        eEditReceipt
        eDeleteReceipt
        eNSFReceipt

        'Public - Get Issued Check List
        eGetIssuedCheckList

        'Client Ledger
        eGetClientPolicyList
        ''' <summary>
        ''' The client ledger members are 110 to 112, and eGetIssuedCheckList before them is 109.
        ''' </summary>
        eGetClientLedgerFilters
        eGetClientLedger

        'Cashier Program - Public Routines in tsARBalance.cls
        eHasBeginningBalancesBeenPosted
        eGetClientBalance

        'Period Routines
        eGetCurrentFiscalPeriodInformation ' tsCurrentPeriodInfo.cls
        ''' <summary>
        ''' The period members are eGetCurrentFiscalPeriodInformation 115,
        ''' eGetChartOfAccountTransactions 116 and eGetPeriodByDate 117.
        ''' </summary>
        eGetChartOfAccountTransactions
        eGetPeriodByDate ' tsPeriod.cls

        eGetFinanceChargeSettings 'tsMonthEndEntries.cls
        ePostMonthEndEntries
        eGetDirectBillCommissionDownloadCompanies ' tsImportDirectBillCommission.cls

        eGetVendorScreenInformation

        'Public- Functions in tsCashMgtReports
        eGetMiscellaneousChecks
        eGetMiscellaneousReceipts

        'Public - Routines in tsEmplChkScr.cls
        eGetEmployeeChecks

        eGetBankScreenInformation

        ''' <summary>
        ''' eGetCompanyReconciliationData is 126, and the copy and installment members after it are
        ''' 127 to 130.
        ''' </summary>
        eGetCompanyReconciliationData
        'List Box Tools Functions

        eCopyEmployeeCommissions
        eCopyEmployeeCheckWithholdings
        eCopyCompanyCommissions
        eEditInstallment

        eGetReceiptInformation
        eGetCheckInformation
        eGetInvoiceList
        eGetVendorPayablesList
        eGetDirectAdvancePayablesList
        eGetDepositDetails
        eGetMonthEndEntries
        eGetMonthEndDetails
        eGetDirectBillCommissionDownloadAutomatedEntries

        eGetChartOfAccounts
        eGetGeneralJournalEntries
        eGetJournalEntries
        eGetReceiptList

        eGetNextCheckNumber
        eGetEmployeeCheckTemplates

        eGetInvoicePolicyList

        eGetVendorRepeatingBill
        eGetProducerReconciliationData
        eGetVendorNotePayable

        eGetDBEntryClientPolicies
        eGetDBEntryPolicyInfo
        eOkToEditOrDeleteClientJournalEntry
        eGetClientJournalEntryInvoicesWithBalances
        eGetBeginningBalanceData

        'TSMonthEndClose

        eGetMonthEndReportsList
        ''' <summary>
        ''' The month-end close block runs from eGetMonthEndReportsList at 155 to
        ''' eGetPendingDepositAmount at 168.
        ''' </summary>
        eGetMVRAcctInfo
        eGetMiscExpenseAcctInfo
        eGetVendorBillDefaultExpenseAccounts
        eGetPeriodDates
        eMarkAccountsInactive
        eAdvanceFiscalYear
        ePostRetainedEarnings
        eCloseMonth
        eUpdateMonthEndReportsFlag
        eClosePeriodsOnNextFiscalYear
        ePostGLBegBalances
        eSaveDefaultBankAcct
        eGetPendingDepositAmount


        eGetRepeatingBillID
        eGetNextInstallmentGroup
        eMarkDBCommItemsAsProcessed
        eAssignDBillLineItem
        eGetCompanyListForDBAssignment
        eDeleteClientJournalEntry
        ePostClientJournalEntry

        ''' <summary>
        ''' The yes/no query block runs from eAnyProducerStatementsNeedingReconciled at 176 to
        ''' eHasCheckBeenReconciled at 187.
        ''' </summary>
        eAnyProducerStatementsNeedingReconciled
        eAnyDirectBillStatementsNeedingReconciled
        eIsPreviousFiscalYearClosed
        eAnyNSFChecksInDeposit
        eIsDateInAClosedPeriod
        eDoesGLAccountHaveActivity
        eDoesGLAccountHaveBudgetFiguresForCurrentYear
        eGetTotalAmountOfClientBeginningBalances
        eGetSystemDefaults
        eHasDirectBillBeenReconciled
        eHasInvoiceNumberBeenUsed
        eHasCheckBeenReconciled

        eGetPolicyInformation
        eGetTransactionTypeInformation

        eGetAROpenRecord
        eGetARPaymentRecord
        eDoesReceiptHaveACJEAttached
        eHasARefundBeenIssued
        eGetRefDescription
        eGetVendorAccountNumber
        eGetDefaultBankAcctID
        eGetClientInformation
        eHaveAllPeriodsBeenClosed
        eGetChartOfAcctBalance
        eGetChartOfAcctNo
        eAnyGLEntriesInFiscalYear
        eDoesChartOfAcctNoExist
        eIsAcctUsedAsADefaultAcct
        eGetCompanyAcctInfo

        eGetProfileFullName
        eGetProfileAddress

        eHasAPaymentBeenApplied
        eGetEmployeeCheckPromptAcctName

        eGetTransactionDefaults
        eGetTransactionListRecord
        eIsAcctNoInAnAlterableRange
        eGetDefaultEmployeeCommission
        eGetDefaultAgencyCommission

        ''' <summary>
        ''' Each UsingPM member has a number separate from its counterpart. For example,
        ''' eGetBankScreenInformation is 125 but eGetBankScreenInformationUsingPM is 214, so the two
        ''' variants are distinct values.
        ''' </summary>
        eGetBankScreenInformationUsingPM
        eGetVendorScreenInformationUsingPM
        eGetCompanyScreenInformationUsingPM
        eGetEmployeeChecksUsingPM

        eGetMiscellaneousChecksUsingPM
        eGetMiscellaneousReceiptsUsingPM

        eGetGeneralJournalEntriesUsingPM
        eGetJournalEntriesUsingPM
        eGetIssuedCheckListUsingPM
        eGetReceiptListUsingPM
        eGetProducerReconciliationDataUsingPM
        eGetCompanyReconciliationDataUsingPM
        eGetChartOfAccountTransactionsUsingPM

        ''' <summary>
        ''' The last block runs from 227 to 236. New members added after eInactivateAccount take 237
        ''' onward without moving any existing number.
        ''' </summary>
        eDeleteVendorAllocationDetails
        ePostVendorAllocationDetails
        eGetVendorBillingAllocations
        eGetDefaultCheckTemplateRPXName
        eUnassignDBillLineItem
        eHasJournalEntryBeenReconciled
        eHasProducerBeenReconciled
        eCanBankRecBeUnreconciled
        eUnpostBankReconciliation
        eInactivateAccount
    End Enum


End Class
