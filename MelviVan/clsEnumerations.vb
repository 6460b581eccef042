''' <summary>
''' Declares bit flags that are combined with Or to choose the steps of a policy save, plus numbered
''' identifiers for two method groups.
''' </summary>
Public Enum enumSavePolicyFlags As Integer
	None = &H0
	CreateNewTerm = &H1
	GenerateCompare = &H2
	UnlockPolicy = &H4
	GenerateAcordForm = &H8
	GenerateChangeRequest = &H10
	GenerateAutoIdCard = &H20
	PrepareForUplink = &H40
	''' <summary>
	''' These aliases share their targets' values, so testing UnlockWhenDone is the same as testing
	''' UnlockPolicy.
	''' </summary>
	UnlockWhenDone = UnlockPolicy
	epCompare = GenerateCompare
	epInsert = CreateNewTerm
	precSaveNewTranOnly = &H80
	epSystemUser = &H100
End Enum

Public Enum enumLEMethods As Integer
	efuncLE_Template = 1
	''' <summary>
	''' Later members count up from 1 to 7, so efuncMcpResolveIDList equals 4.
	''' </summary>
	efuncLE_CategoryList
	efuncLE_TemplateList
	efuncLE_ResolveList
	efuncLE_MergeStructure
	efuncLE_FinalStructure
	efuncLE_UniqueDataFields
	efuncMcpResolveIDList = efuncLE_ResolveList
End Enum

Public Enum enumAccountingMethods As Integer
	eGetBankScreenInformation = 1
	eGetVendorScreenInformation
	eGetCompanyScreenInformation

	''' <summary>
	''' Blank lines do not affect numbering, so the values run 1 through 13.
	''' </summary>
	eGetEmployeeChecks
	eGetMiscellaneousChecks
	eGetMiscellaneousReceipts
	eGetGeneralJournalEntries
	eGetJournalEntries

	eGetIssuedCheckList
	eGetReceiptList

	eGetProducerReconciliationData
	eGetCompanyReconciliationData
	eGetChartOfAccountTransactions
End Enum
