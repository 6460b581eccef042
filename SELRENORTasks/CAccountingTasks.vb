''' <summary>
''' The accounting handler's screens, reports and reconciliations that its …UsingPM methods (214 to
''' 226) queue through CRequestBuilder: each task reads the request's parameters in the order the
''' factory adds them (the entity first) and answers what the handler's direct call of the same name
''' answers, through that call itself: CAccounting's public member, on a CAccounting made for the
''' request's agency, entity and employee. The request's results are the bag that the member
''' returns, byte for byte, as the client reads the direct call's result.
''' </summary>
Friend Module MAccountingTasks

    ''' <summary>
    ''' Reads the entity, calls the member (fnCall, which reads the rest of the parameters) on a
    ''' CAccounting of the request and makes its bag the request's results.
    ''' </summary>
    Friend Sub RunAccountingTask(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify, _
            ByVal sWhat As String, ByVal fnCall As Func(Of CAccounting, CRPCBag, CRPCBag))
        Dim iEntityID As Integer = clsRequest.Parameters.GetLong()
        clsNotify.UpdateStatus("Reading the " & sWhat)
        Dim clsBag As CRPCBag = fnCall(New CAccounting(clsAgency, iEntityID, clsRequest.EmployeeId), clsRequest.Parameters)
        Dim abtData() As Byte = Nothing
        clsBag.InternalData(abtData, CRPCBag.enumRPCBagModes.rpbModeRead)
        clsRequest.Results.InternalData(abtData, CRPCBag.enumRPCBagModes.rpbModeWrite)
        clsNotify.UpdateStatus("Read the " & sWhat)
    End Sub

End Module

''' <summary>CAccounting.GetBankScreenInformation: bank account, code, start and end date.</summary>
Public Class CBankScreenInformationTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        RunAccountingTask(clsRequest, clsAgency, clsNotify, "bank screen information", _
            Function(a, p) a.GetBankScreenInformation(p.GetLong(), p.GetString(), p.GetDate(), p.GetDate()))
    End Sub

End Class

''' <summary>CAccounting.GetVendorScreenInformation: vendor, code, start and end date.</summary>
Public Class CVendorScreenInformationTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        RunAccountingTask(clsRequest, clsAgency, clsNotify, "vendor screen information", _
            Function(a, p) a.GetVendorScreenInformation(p.GetLong(), p.GetString(), p.GetDate(), p.GetDate()))
    End Sub

End Class

''' <summary>CAccounting.GetCompanyScreenInformation: company, code, start and end date.</summary>
Public Class CCompanyScreenInformationTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        RunAccountingTask(clsRequest, clsAgency, clsNotify, "company screen information", _
            Function(a, p) a.GetCompanyScreenInformation(p.GetLong(), p.GetString(), p.GetDate(), p.GetDate()))
    End Sub

End Class

''' <summary>CAccounting.GetEmployeeChecks: the employee whose checks, start and end date.</summary>
Public Class CEmployeeChecksTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        RunAccountingTask(clsRequest, clsAgency, clsNotify, "employee checks", _
            Function(a, p) a.GetEmployeeChecks(p.GetLong(), p.GetDate(), p.GetDate()))
    End Sub

End Class

''' <summary>CAccounting.GetMiscellaneousChecks: start and end date.</summary>
Public Class CMiscellaneousChecksTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        RunAccountingTask(clsRequest, clsAgency, clsNotify, "miscellaneous checks", _
            Function(a, p) a.GetMiscellaneousChecks(p.GetDate(), p.GetDate()))
    End Sub

End Class

''' <summary>CAccounting.GetMiscellaneousReceipts: start and end date.</summary>
Public Class CMiscellaneousReceiptsTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        RunAccountingTask(clsRequest, clsAgency, clsNotify, "miscellaneous receipts", _
            Function(a, p) a.GetMiscellaneousReceipts(p.GetDate(), p.GetDate()))
    End Sub

End Class

''' <summary>CAccounting.GetGeneralJournalEntries: start and end date.</summary>
Public Class CGeneralJournalEntriesTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        RunAccountingTask(clsRequest, clsAgency, clsNotify, "general journal entries", _
            Function(a, p) a.GetGeneralJournalEntries(p.GetDate(), p.GetDate()))
    End Sub

End Class

''' <summary>CAccounting.GetJournalEntries: the types, start and end date.</summary>
Public Class CJournalEntriesTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        RunAccountingTask(clsRequest, clsAgency, clsNotify, "journal entries", _
            Function(a, p) a.GetJournalEntries(p.GetString(), p.GetDate(), p.GetDate()))
    End Sub

End Class

''' <summary>CAccounting.GetIssuedCheckList: bank account, only those to print, start and end date.</summary>
Public Class CIssuedCheckListTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        RunAccountingTask(clsRequest, clsAgency, clsNotify, "issued check list", _
            Function(a, p) a.GetIssuedCheckList(p.GetLong(), p.GetBoolean(), p.GetDate(), p.GetDate()))
    End Sub

End Class

''' <summary>CAccounting.GetReceiptList: bank account, only those to deposit, start and end date.</summary>
Public Class CReceiptListTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        RunAccountingTask(clsRequest, clsAgency, clsNotify, "receipt list", _
            Function(a, p) a.GetReceiptList(p.GetLong(), p.GetBoolean(), p.GetDate(), p.GetDate()))
    End Sub

End Class

''' <summary>
''' CAccounting.GetProducerReconciliationData: producer, display posted, display all open, the
''' direct bill and agency bill flags, start and end date.
''' </summary>
Public Class CProducerReconciliationDataTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        RunAccountingTask(clsRequest, clsAgency, clsNotify, "producer reconciliation data", _
            Function(a, p) a.GetProducerReconciliationData(p.GetLong(), p.GetBoolean(), p.GetBoolean(), p.GetLong(), p.GetLong(), p.GetDate(), p.GetDate()))
    End Sub

End Class

''' <summary>
''' CAccounting.GetCompanyReconciliationData: company, bill type, display posted, show-to date,
''' show all, start and end date.
''' </summary>
Public Class CCompanyReconciliationDataTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        RunAccountingTask(clsRequest, clsAgency, clsNotify, "company reconciliation data", _
            Function(a, p) a.GetCompanyReconciliationData(p.GetLong(), p.GetString(), p.GetBoolean(), p.GetDate(), p.GetBoolean(), p.GetDate(), p.GetDate()))
    End Sub

End Class

''' <summary>CAccounting.GetChartOfAccountTransactions: account, start and end date.</summary>
Public Class CChartOfAccountTransactionsTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        RunAccountingTask(clsRequest, clsAgency, clsNotify, "chart of account transactions", _
            Function(a, p) a.GetChartOfAccountTransactions(p.GetLong(), p.GetDate(), p.GetDate()))
    End Sub

End Class
