' Builds CRequest objects that name a task class by its full string name and carry the agency,
' branch and employee ids, which every constructor call here receives in that order. Each shared
' function creates one request, appends that task's arguments to Parameters through typed Add
' calls, and returns it; nothing is sent or stored. The functions keep no shared state and can be
' called in any order. Because each Add call takes only a value, the sequence of Add calls alone
' fixes where each argument sits in the request. A few builders also set Priority to -1, and the
' rest leave the value the constructor gives.
Imports MelviVan
''' <summary>
''' Only Shared functions are declared, so callers use the class name directly and need no instance.
''' </summary>
Public Class CRequestBuilder
  ' PURPOSE: Create Task Item for Abortable Task testing
  Public Shared Function CreateAbortableRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer) As CRequest
    ' No Parameters are added, so the task is identified only by its class name string and the
    ' three ids.
    Dim oReq As New CRequest("SELRENORTasks.CAbortableTask", iAgencyId, iBranchId, iEmployeeId)
    Return oReq
  End Function

  ' PURPOSE: Create Task Item for Access Violation testing
  Public Shared Function CreateAccessViolationRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer) As CRequest
    ' Same shape as the abortable builder, with only the task class name string changed.
    Dim oReq As New CRequest("SELRENORTasks.CAccessViolationTask", iAgencyId, iBranchId, iEmployeeId)
    Return oReq
  End Function

  ' PURPOSE: Create Task Item for build individuals.
  Public Shared Function CreateBuildIndividualsRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer, _
                                                     ByVal iGroupProfileId As Integer) As CRequest

    ' The group profile id becomes the only Parameters entry, at position one.
    Dim oReq As New CRequest("SELRENORTasks.CBuildIndividualsTask", iAgencyId, iBranchId, iEmployeeId)
    oReq.Parameters.AddLong(iGroupProfileId)

    Return oReq
  End Function

  ' PURPOSE: Create the Client Assignment Task
  Public Shared Function CreateClientAssignmentRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer, _
                                              ByVal iGroupProfileId As Integer, ByVal iSortNameMatches As Integer, _
                                              ByVal iInsuredNameMatches As Integer, ByVal iAddressLineMatches As Integer, _
                                              ByVal bUpdateCapitalization As Boolean, ByVal dtTimestamp As Date) As CRequest

    ' Six entries follow in a fixed order: four Long values, then a Boolean, then a Date. Swapping
    ' two of the AddLong lines still compiles and quietly exchanges the meaning of those slots,
    ' because each one accepts any Integer argument.
    Dim oReq As New CRequest("SELRENORTasks.CClientAssignmentTask", iAgencyId, iBranchId, iEmployeeId)
    oReq.Parameters.AddLong(iGroupProfileId)
    oReq.Parameters.AddLong(iSortNameMatches)
    oReq.Parameters.AddLong(iInsuredNameMatches)
    oReq.Parameters.AddLong(iAddressLineMatches)
    ' The Boolean sits fifth, after the three match counts, which leaves the Date timestamp last.
    oReq.Parameters.AddBoolean(bUpdateCapitalization)
    oReq.Parameters.AddDate(dtTimestamp)

    Return oReq
  End Function

  ' PURPOSE: Create Task Item for Copy Policy
  Public Shared Function CreateCopyPolicyRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, _
    ByVal iEmployeeId As Integer, ByVal rsCopyPolicyParams As ADODB.Recordset, _
    ByVal rbPolicyRenewalFlag As Boolean) As CRequest

    ' The recordset is passed on as the first entry and the renewal flag as the second.
    Dim oReq As New CRequest("SELRENORTasks.CCopyPolicyTask", iAgencyId, iBranchId, iEmployeeId)
    oReq.Parameters.AddRecordSet(rsCopyPolicyParams)
    oReq.Parameters.AddBoolean(rbPolicyRenewalFlag)

    Return oReq
  End Function

  ''' <summary>
  ''' Builds a CCreateDSPTask request whose entries are the group profile id followed by the
  ''' bInsertCRLFs flag.
  ''' </summary>
  Public Shared Function CreateCreateDSPRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, _
                                       ByVal iEmployeeId As Integer, ByVal iGroupProfileId As Integer, _
                                       ByVal bInsertCRLFs As Boolean) As CRequest

    Dim oReq As New CRequest("SELRENORTasks.CCreateDSPTask", iAgencyId, iBranchId, iEmployeeId)
    oReq.Parameters.AddLong(iGroupProfileId)
    oReq.Parameters.AddBoolean(bInsertCRLFs)

    Return oReq
  End Function

  ''' <summary>
  ''' Takes no task arguments, so the only difference from the plain builders is its Priority.
  ''' </summary>
  Public Shared Function CreateDBBackupRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer) As CRequest
    Dim oReq As New CRequest("SELRENORTasks.CDBBackupTask", iAgencyId, iBranchId, iEmployeeId)
    ' Priority is set to -1 here and also in the download, process-download, AL3 import and
    ' message download builders. Every other builder keeps the Priority the constructor sets.
    oReq.Priority = -1
    Return oReq
  End Function

  ''' <summary>
  ''' The SQL text becomes a single String entry, stored exactly as given.
  ''' </summary>
  Public Shared Function CreateDesktopPMRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer, ByVal sSqlQuery As String) As CRequest
    Dim oReq As New CRequest("SELRENORTasks.CDesktopPMTask", iAgencyId, iBranchId, iEmployeeId)
    oReq.Parameters.AddString(sSqlQuery)
    Return oReq
  End Function

  ''' <summary>
  ''' Six entries in order: search type, entity id, search option, within option, sPara and the
  ''' override flag.
  ''' </summary>
  Public Shared Function CreateDesktopSearchRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer, ByVal eSearchType As enumTypeOfSearches, ByVal iEntityId As Integer, ByVal sSearchOption As String, ByVal iWithInOption As Integer, ByVal sPara As String, ByVal bOverride As Boolean) As CRequest

    Dim oReq As New CRequest("SELRENORTasks.CDesktopSearchTask", iAgencyId, iBranchId, iEmployeeId)
    ' The enum is passed to AddLong as its underlying number, so the task receives a numeric value
    ' and not the member name.
    oReq.Parameters.AddLong(eSearchType)
    oReq.Parameters.AddLong(iEntityId)
    oReq.Parameters.AddString(sSearchOption)
    oReq.Parameters.AddLong(iWithInOption)
    oReq.Parameters.AddString(sPara)
    oReq.Parameters.AddBoolean(bOverride)
    Return oReq
  End Function

  ''' <summary>
  ''' Takes no task arguments, so the Priority assignment is the only setting beyond the
  ''' constructor.
  ''' </summary>
  Public Shared Function CreateDownloadRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer) As CRequest
    Dim oReq As New CRequest("SELRENORTasks.CDownloadTask", iAgencyId, iBranchId, iEmployeeId)
    oReq.Priority = -1
    Return oReq
  End Function

  ''' <summary>
  ''' Unlike the plain download builder, this one carries an activity id as its only entry.
  ''' </summary>
  Public Shared Function CreateProcessDownloadFilesRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer, ByVal iActivityId As Integer) As CRequest
    Dim oReq As New CRequest("SELRENORTasks.CProcessDownloadTask", iAgencyId, iBranchId, iEmployeeId)
    oReq.Priority = -1
    oReq.Parameters.AddLong(iActivityId)
    Return oReq
  End Function

  ''' <summary>
  ''' Carries two sets of ids. The constructor receives iBranchId and iEmployeeId, while
  ''' iImportEmployeeId and iImportBranchId are stored separately as entries three and five.
  ''' </summary>
  Public Shared Function CreateImportAL3PolicyFileRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer, ByVal sFileName As String, ByVal iCompanyGroupProfileId As Integer, ByVal iImportEmployeeId As Integer, ByVal iEntityId As Integer, ByVal iImportBranchId As Integer, ByVal bIsDownload As Boolean) As CRequest
    Dim oReq As New CRequest("SELRENORTasks.CImportAL3PolicyFileTask", iAgencyId, iBranchId, iEmployeeId)
    oReq.Priority = -1
    ' The file name comes first, so the entries run String, four Longs, then a Boolean.
    oReq.Parameters.AddString(sFileName)
    oReq.Parameters.AddLong(iCompanyGroupProfileId)
    oReq.Parameters.AddLong(iImportEmployeeId)
    oReq.Parameters.AddLong(iEntityId)
    oReq.Parameters.AddLong(iImportBranchId)
    oReq.Parameters.AddBoolean(bIsDownload)
    Return oReq
  End Function

  ''' <summary>
  ''' eLEMethod is stored as its numeric enum value. The three string arguments keep the order
  ''' sReturnId, sIdListType, sIdList and sit between the entity id and the owner id.
  ''' </summary>
  Public Shared Function CreateLetterEditorRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer, ByVal eLEMethod As enumLEMethods, ByVal iEntityId As Integer, ByVal sReturnId As String, ByVal sIdListType As String, ByVal sIdList As String, ByVal iOwnerId As Integer) As CRequest
    Dim oReq As New CRequest("SELRENORTasks.CLetterEditorTask", iAgencyId, iBranchId, iEmployeeId)
    oReq.Parameters.AddLong(eLEMethod)
    oReq.Parameters.AddLong(iEntityId)
    oReq.Parameters.AddString(sReturnId)
    oReq.Parameters.AddString(sIdListType)
    oReq.Parameters.AddString(sIdList)
    oReq.Parameters.AddLong(iOwnerId)
    Return oReq
  End Function

  ''' <summary>
  ''' Follows the same pattern as CreateDownloadRequest, with a different task class name.
  ''' </summary>
  Public Shared Function CreateMessageDownloadRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer) As CRequest
    Dim oReq As New CRequest("SELRENORTasks.CMessageDownloadTask", iAgencyId, iBranchId, iEmployeeId)
    oReq.Priority = -1
    Return oReq
  End Function

  ''' <summary>
  ''' The byte array and the policy header recordset are added in that order, and the save builder
  ''' below starts with the same two entries.
  ''' </summary>
  Public Shared Function CreatePrintAcordRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer, ByVal bytaXSet() As Byte, ByVal rsPolicyHeader As ADODB.Recordset) As CRequest
    Dim oReq As New CRequest("SELRENORTasks.CPrintAcordTask", iAgencyId, iBranchId, iEmployeeId)
    oReq.Parameters.AddByteArray(bytaXSet)
    oReq.Parameters.AddRecordSet(rsPolicyHeader)
    Return oReq
  End Function

  ''' <summary>
  ''' Uses the print builder's first two entries and appends the save flags enum as a third, numeric
  ''' entry.
  ''' </summary>
  Public Shared Function CreateSavePolicyRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer, ByVal bytaXSet() As Byte, ByVal rsPolicyHeader As ADODB.Recordset, ByVal eSaveFlags As enumSavePolicyFlags) As CRequest
    Dim oReq As New CRequest("SELRENORTasks.CSavePolicyTask", iAgencyId, iBranchId, iEmployeeId)
    oReq.Parameters.AddByteArray(bytaXSet)
    oReq.Parameters.AddRecordSet(rsPolicyHeader)
    oReq.Parameters.AddLong(eSaveFlags)
    Return oReq
  End Function

  ''' <summary>
  ''' Packs five values into one String entry, so the request carries exactly one parameter.
  ''' </summary>
  Public Shared Function CreateSQLExecuteRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer, ByVal iActivityType As Integer, ByVal iModuleType As Integer, ByVal iApplicationType As Integer, ByVal sDescription As String, ByVal sSQL As String) As CRequest
    Dim oReq As New CRequest("SELRENORTasks.CSQLExecuteTask", iAgencyId, iBranchId, iEmployeeId)
    ' We create a delimited parameter, since we want to limit the number of parameters passed with the request
    Dim sParam As String = String.Format("{0}|{1}|{2}|{3}|{4}", iActivityType, iModuleType, iApplicationType, sDescription, sSQL)
    ' For example, activity 3, module 7, application 1, description Nightly and SQL "UPDATE T SET
    ' A=1" give "3|7|1|Nightly|UPDATE T SET A=1". Nothing is escaped, so a '|' inside the
    ' description or SQL text stays in the string as it is. A Nothing string formats as empty,
    ' which leaves two pipes side by side.
    oReq.Parameters.AddString(sParam)
    Return oReq
  End Function

  ' PURPOSE: Create Task Item for High Priority testing
  Public Shared Function CreateTestPriorityHighRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer) As CRequest
    ' Priority is not assigned here. This builder and the two below differ only in the class name
    ' string they pass.
    Dim oReq As New CRequest("SELRENORTasks.CTestPriorityHighTask", iAgencyId, iBranchId, iEmployeeId)
    Return oReq
  End Function

  ' PURPOSE: Create Task Item for Low Priority testing
  Public Shared Function CreateTestPriorityLowRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer) As CRequest
    ' Mirrors the high priority builder, with its own class name and no Parameters.
    Dim oReq As New CRequest("SELRENORTasks.CTestPriorityLowTask", iAgencyId, iBranchId, iEmployeeId)
    Return oReq
  End Function

  ' PURPOSE: Create Task Item for Normal Priority testing
  Public Shared Function CreateTestRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer) As CRequest
    Dim oReq As New CRequest("SELRENORTasks.CTestTask", iAgencyId, iBranchId, iEmployeeId)
    Return oReq
  End Function

  ' PURPOSE: Create any request by name and parameters.
  Public Shared Function CreateRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer, ByVal sFunctionName As String) As CRequest

    ' No parameters are added here. The caller must append them to oReq.Parameters afterwards, in
    ' the order the named task expects. sFunctionName takes the same form as the literals above,
    ' e.g. "SELRENORTasks.CTestTask".
    Dim oReq As New CRequest(sFunctionName, iAgencyId, iBranchId, iEmployeeId)

    ' Priority is also left at whatever value the CRequest constructor sets.
    Return oReq

  End Function

  ' PURPOSE: Create Task Item for getting Bank Screen Information.
  Public Shared Function CreateBankScreenInformationRequest(ByVal iAgencyID As Integer, ByVal iBranchID As Integer, ByVal iEmployeeID As Integer, ByVal iEntityID As Integer, _
                                                            ByVal iBank_ActChartOfAcctID As Integer, ByVal sCode As String, _
                                                            ByVal dtStartDt As Date, ByVal dtEndDt As Date) As CRequest

    ' Five entries: entity id, bank account id, code, start date and end date. The vendor and
    ' company screen builders use the same five-slot layout, each with its own id in slot two.
    Dim oReq As New CRequest("SELRENORTasks.CBankScreenInformationTask", iAgencyID, iBranchID, iEmployeeID)
    oReq.Parameters.AddLong(iEntityID)
    oReq.Parameters.AddLong(iBank_ActChartOfAcctID)
    oReq.Parameters.AddString(sCode)
    oReq.Parameters.AddDate(dtStartDt)
    oReq.Parameters.AddDate(dtEndDt)

    Return oReq

  End Function

  ' PURPOSE: Create Task Item for retireving Vendor Screen Information.
  Public Shared Function CreateVendorScreenInformationRequest(ByVal iAgencyID As Integer, ByVal iBranchID As Integer, ByVal iEmployeeID As Integer, ByVal iEntityID As Integer, _
                                                            ByVal iVendorID As Integer, ByVal sCode As String, _
                                                            ByVal dtStartDt As Date, ByVal dtEndDt As Date) As CRequest

    ' Same layout as the bank screen builder, with the vendor id in slot two.
    Dim oReq As New CRequest("SELRENORTasks.CVendorScreenInformationTask", iAgencyID, iBranchID, iEmployeeID)
    oReq.Parameters.AddLong(iEntityID)
    oReq.Parameters.AddLong(iVendorID)
    oReq.Parameters.AddString(sCode)
    oReq.Parameters.AddDate(dtStartDt)
    oReq.Parameters.AddDate(dtEndDt)

    Return oReq

  End Function

  ' PURPOSE: Create Task Item for retireving Company Screen Information.
  Public Shared Function CreateCompanyScreenInformationRequest(ByVal iAgencyID As Integer, ByVal iBranchID As Integer, ByVal iEmployeeID As Integer, ByVal iEntityID As Integer, _
                                                            ByVal iCompanyID As Integer, ByVal sCode As String, _
                                                            ByVal dtStartDt As Date, ByVal dtEndDt As Date) As CRequest

    ' The company id fills slot two; otherwise this matches the vendor and bank builders.
    Dim oReq As New CRequest("SELRENORTasks.CCompanyScreenInformationTask", iAgencyID, iBranchID, iEmployeeID)
    oReq.Parameters.AddLong(iEntityID)
    oReq.Parameters.AddLong(iCompanyID)
    oReq.Parameters.AddString(sCode)
    oReq.Parameters.AddDate(dtStartDt)
    oReq.Parameters.AddDate(dtEndDt)

    Return oReq

  End Function


  ' PURPOSE: Create Task Item for retireving Employee Checks report.
  Public Shared Function CreateEmployeeChecksRequest(ByVal iAgencyID As Integer, ByVal iBranchID As Integer, ByVal iEmployeeID As Integer, ByVal iEntityID As Integer, _
                                                            ByVal iChkEmployeeID As Integer, _
                                                            ByVal dtStartDt As Date, ByVal dtEndDt As Date) As CRequest

    ' Four entries: entity id, the checked employee id, then the date range. iChkEmployeeID is a
    ' Parameters entry, separate from the iEmployeeID given to the constructor.
    Dim oReq As New CRequest("SELRENORTasks.CEmployeeChecksTask", iAgencyID, iBranchID, iEmployeeID)
    oReq.Parameters.AddLong(iEntityID)
    oReq.Parameters.AddLong(iChkEmployeeID)
    oReq.Parameters.AddDate(dtStartDt)
    oReq.Parameters.AddDate(dtEndDt)

    Return oReq

  End Function

  ' PURPOSE: Create Task Item for retireving Miscellaneous Checks report.
  Public Shared Function CreateMiscellaneousChecksRequest(ByVal iAgencyID As Integer, ByVal iBranchID As Integer, ByVal iEmployeeID As Integer, ByVal iEntityID As Integer, _
                                                           ByVal dtStartDt As Date, ByVal dtEndDt As Date) As CRequest

    ' Three entries: the entity id followed by the start and end dates. The receipts and general
    ' journal builders use the same layout.
    Dim oReq As New CRequest("SELRENORTasks.CMiscellaneousChecksTask", iAgencyID, iBranchID, iEmployeeID)
    oReq.Parameters.AddLong(iEntityID)
    oReq.Parameters.AddDate(dtStartDt)
    oReq.Parameters.AddDate(dtEndDt)

    Return oReq

  End Function

  ' PURPOSE: Create Task Item for retireving Miscellaneous Receipts report.
  Public Shared Function CreateMiscellaneousReceiptsRequest(ByVal iAgencyID As Integer, ByVal iBranchID As Integer, ByVal iEmployeeID As Integer, ByVal iEntityID As Integer, _
                                                         ByVal dtStartDt As Date, ByVal dtEndDt As Date) As CRequest

    ' Matches the miscellaneous checks layout; only the task class name differs.
    Dim oReq As New CRequest("SELRENORTasks.CMiscellaneousReceiptsTask", iAgencyID, iBranchID, iEmployeeID)
    oReq.Parameters.AddLong(iEntityID)
    oReq.Parameters.AddDate(dtStartDt)
    oReq.Parameters.AddDate(dtEndDt)

    Return oReq

  End Function

  ' PURPOSE: Create Task Item for retireving General Journal Entries report.
  Public Shared Function CreateGeneralJournalEntriesRequest(ByVal iAgencyID As Integer, ByVal iBranchID As Integer, ByVal iEmployeeID As Integer, ByVal iEntityID As Integer,
                                                           ByVal dtStartDt As Date, ByVal dtEndDt As Date) As CRequest

    ' Again the entity id plus the date range, under its own task class name.
    Dim oReq As New CRequest("SELRENORTasks.CGeneralJournalEntriesTask", iAgencyID, iBranchID, iEmployeeID)
    oReq.Parameters.AddLong(iEntityID)
    oReq.Parameters.AddDate(dtStartDt)
    oReq.Parameters.AddDate(dtEndDt)

    Return oReq

  End Function

  ' PURPOSE: Create Task Item for retireving Journal Entries report.
  Public Shared Function CreateJournalEntriesRequest(ByVal iAgencyID As Integer, ByVal iBranchID As Integer, ByVal iEmployeeID As Integer, ByVal iEntityID As Integer,
                                                      ByVal sTypes As String, ByVal dtStartDt As Date, ByVal dtEndDt As Date) As CRequest

    ' sTypes goes between the entity id and the dates, which moves the dates to slots three and
    ' four compared with the general journal builder.
    Dim oReq As New CRequest("SELRENORTasks.CJournalEntriesTask", iAgencyID, iBranchID, iEmployeeID)
    oReq.Parameters.AddLong(iEntityID)
    oReq.Parameters.AddString(sTypes)
    oReq.Parameters.AddDate(dtStartDt)
    oReq.Parameters.AddDate(dtEndDt)

    Return oReq

  End Function

  ' PURPOSE: Create Task Item for retireving Issued Check List report.
  Public Shared Function CreateIssuedCheckListRequest(ByVal iAgencyID As Integer, ByVal iBranchID As Integer, ByVal iEmployeeID As Integer, ByVal iEntityID As Integer,
                                                     ByVal iBank_ActChartOfAcctID As Integer, ByVal bOnlyChecksNeedingPrintedInd As Boolean, ByVal dtStartDt As Date, ByVal dtEndDt As Date) As CRequest

    ' Five entries: entity id, bank account id, the only-needing-printed flag, then the date
    ' range.
    Dim oReq As New CRequest("SELRENORTasks.CIssuedCheckListTask", iAgencyID, iBranchID, iEmployeeID)
    oReq.Parameters.AddLong(iEntityID)
    oReq.Parameters.AddLong(iBank_ActChartOfAcctID)
    oReq.Parameters.AddBoolean(bOnlyChecksNeedingPrintedInd)
    oReq.Parameters.AddDate(dtStartDt)
    oReq.Parameters.AddDate(dtEndDt)

    Return oReq

  End Function

  ' PURPOSE: Create Task Item for retireving Receipt List report.
  Public Shared Function CreateReceiptListRequest(ByVal iAgencyID As Integer, ByVal iBranchID As Integer, ByVal iEmployeeID As Integer, ByVal iEntityID As Integer,
                                                  ByVal iBankAcctID As Integer, ByVal bOnlyNeedingDepositedInd As Boolean, ByVal dtStartDt As Date, ByVal dtEndDt As Date) As CRequest

    ' Uses the same Long, Long, Boolean, Date, Date layout as the issued check list, with the
    ' deposit flag in slot three.
    Dim oReq As New CRequest("SELRENORTasks.CReceiptListTask", iAgencyID, iBranchID, iEmployeeID)
    oReq.Parameters.AddLong(iEntityID)
    oReq.Parameters.AddLong(iBankAcctID)
    oReq.Parameters.AddBoolean(bOnlyNeedingDepositedInd)
    oReq.Parameters.AddDate(dtStartDt)
    oReq.Parameters.AddDate(dtEndDt)

    Return oReq

  End Function

  ' PURPOSE: Create Task Item for retireving Producer Reconciliation data.
  Public Shared Function CreateProducerReconciliationDataRequest(ByVal iAgencyID As Integer, ByVal iBranchID As Integer, ByVal iEmployeeID As Integer, ByVal iEntityID As Integer, _
                                                            ByVal iProducerID As Integer, ByVal bDisplayPostedInd As Boolean, ByVal bDisplayAllOpenInd As Boolean, _
                                                            ByVal iRecProdDB As Integer, ByVal iRecProdAB As Integer, _
                                                            ByVal dtStartDt As Date, ByVal dtEndDt As Date) As CRequest

    ' Eight entries in order: entity id, producer id, the two display flags, iRecProdDB,
    ' iRecProdAB, start date and end date. The two flags and the two Longs each form an adjacent
    ' pair of one type, so swapping either pair still compiles and exchanges their meaning.
    Dim oReq As New CRequest("SELRENORTasks.CProducerReconciliationDataTask", iAgencyID, iBranchID, iEmployeeID)
    oReq.Parameters.AddLong(iEntityID)
    oReq.Parameters.AddLong(iProducerID)
    oReq.Parameters.AddBoolean(bDisplayPostedInd)
    oReq.Parameters.AddBoolean(bDisplayAllOpenInd)
    oReq.Parameters.AddLong(iRecProdDB)
    oReq.Parameters.AddLong(iRecProdAB)
    oReq.Parameters.AddDate(dtStartDt)
    oReq.Parameters.AddDate(dtEndDt)

    Return oReq

  End Function

  ' PURPOSE: Create Task Item for retireving Company Reconciliation data.
  Public Shared Function CreateCompanyReconciliationDataRequest(ByVal iAgencyID As Integer, ByVal iBranchID As Integer, ByVal iEmployeeID As Integer, ByVal iEntityID As Integer,
                                                            ByVal iCompanyID As Integer, ByVal sBilTypeRef As String, ByVal bDisplayPostedInd As Boolean,
                                                            ByVal dtShowToDt As Date, ByVal bShowAllInd As Boolean, ByVal dtStartDt As Date, ByVal dtEndDt As Date) As CRequest

    ' Eight entries. dtShowToDt sits between the two Boolean flags, so the Date entries are not
    ' contiguous: slot five holds the show-to date and slots seven and eight hold the range.
    Dim oReq As New CRequest("SELRENORTasks.CCompanyReconciliationDataTask", iAgencyID, iBranchID, iEmployeeID)
    oReq.Parameters.AddLong(iEntityID)
    oReq.Parameters.AddLong(iCompanyID)
    oReq.Parameters.AddString(sBilTypeRef)
    oReq.Parameters.AddBoolean(bDisplayPostedInd)
    oReq.Parameters.AddDate(dtShowToDt)
    oReq.Parameters.AddBoolean(bShowAllInd)
    oReq.Parameters.AddDate(dtStartDt)
    oReq.Parameters.AddDate(dtEndDt)

    Return oReq

  End Function

  ' PURPOSE: Create Task Item for retireving Chart Of Account Transactions Report.
  Public Shared Function CreateChartOfAccountTransactionsRequest(ByVal iAgencyID As Integer, ByVal iBranchID As Integer, ByVal iEmployeeID As Integer, ByVal iEntityID As Integer,
                                                                 ByVal iActChartOfAcctID As Integer, ByVal dtStartDt As Date, ByVal dtEndDt As Date) As CRequest

    ' Entries are the entity id and the account id, followed by the date range.
    Dim oReq As New CRequest("SELRENORTasks.CChartOfAccountTransactionsTask", iAgencyID, iBranchID, iEmployeeID)
    oReq.Parameters.AddLong(iEntityID)
    oReq.Parameters.AddLong(iActChartOfAcctID)
    oReq.Parameters.AddDate(dtStartDt)
    oReq.Parameters.AddDate(dtEndDt)

    Return oReq

  End Function

  ''' <summary>
  ''' Twenty-one entries follow the constructor. Despite their prefixes, sEmployeeID is an Integer
  ''' and dtStartDt and dtEndDt are Strings. The first is added through AddInteger and the two dates
  ''' through AddString, while dtReminderDt is a real date.
  ''' </summary>
  Public Shared Function CreateNotesRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer, ByVal iTaskID As Integer, ByVal sOwnerIDList As String,
                                                   ByVal sEmployeeID As Integer, ByVal sEmployeeName As String, ByVal dtReminderDt As DateTime, ByVal sNoteSubType As String,
                                                   ByVal sNoteText As String, ByVal sSubTitle As String, ByVal sTaskType As String, ByVal sTitle As String,
                                                   ByVal dtStartDt As String, ByVal dtEndDt As String, ByVal iReoccurringInd As Boolean,
                                                   ByVal iPatternCde As Int16, ByVal iDayFlags As Byte, ByVal iIterationCde As Byte, ByVal iIntervalCde As Byte, ByVal iDayNo As Byte, ByVal iMonthNo As Byte, ByVal iEvery As Byte, ByVal sReminderDesc As String) As CRequest
    Dim oReq As New CRequest("SELRENORTasks.CCreateNotesTask", iAgencyId, iBranchId, iEmployeeId)

    ' The notes, to-do, email, text and letter builders add Integer arguments with AddInteger,
    ' whereas the earlier builders add the same kind of argument with AddLong, so the typed
    ' entries differ between the two groups.
    oReq.Parameters.AddInteger(iTaskID)
    oReq.Parameters.AddString(sOwnerIDList)
    oReq.Parameters.AddInteger(sEmployeeID)
    oReq.Parameters.AddString(sEmployeeName)
    ' DateTime and Date are the same type in Visual Basic, so AddDate receives the value as is.
    oReq.Parameters.AddDate(dtReminderDt)
    oReq.Parameters.AddString(sNoteSubType)
    oReq.Parameters.AddString(sNoteText)
    oReq.Parameters.AddString(sSubTitle)
    oReq.Parameters.AddString(sTaskType)
    oReq.Parameters.AddString(sTitle)
    ' The start and end values are already strings and are stored without any date conversion.
    oReq.Parameters.AddString(dtStartDt)
    oReq.Parameters.AddString(dtEndDt)
    ' iReoccurringInd is a Boolean despite its prefix and goes in through AddBoolean.
    oReq.Parameters.AddBoolean(iReoccurringInd)
    ' The Int16 pattern code goes through AddInteger, while each of the six Byte arguments after
    ' it gets its own AddByte entry.
    oReq.Parameters.AddInteger(iPatternCde)
    oReq.Parameters.AddByte(iDayFlags)
    oReq.Parameters.AddByte(iIterationCde)
    oReq.Parameters.AddByte(iIntervalCde)
    oReq.Parameters.AddByte(iDayNo)
    oReq.Parameters.AddByte(iMonthNo)
    oReq.Parameters.AddByte(iEvery)
    oReq.Parameters.AddString(sReminderDesc)

    Return oReq
  End Function

  ''' <summary>
  ''' Takes the same arguments as CreateNotesRequest plus lNoteTypeID, which is declared right after
  ''' sOwnerIDList.
  ''' </summary>
  Public Shared Function CreateToDoListsRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer, ByVal iTaskID As Integer, ByVal sOwnerIDList As String,
                                                   ByVal lNoteTypeID As Long, ByVal sEmployeeID As Integer, ByVal sEmployeeName As String, ByVal dtReminderDt As DateTime,
                                                   ByVal sNoteSubType As String, ByVal sNoteText As String, ByVal sSubTitle As String, ByVal sTaskType As String,
                                                   ByVal sTitle As String, ByVal dtStartDt As String, ByVal dtEndDt As String,
                                                   ByVal iReoccurringInd As Boolean, ByVal iPatternCde As Int16, ByVal iDayFlags As Byte, ByVal iIterationCde As Byte, ByVal iIntervalCde As Byte,
                                                   ByVal iDayNo As Byte, ByVal iMonthNo As Byte, ByVal iEvery As Byte, ByVal sReminderDesc As String) As CRequest


    Dim oReq As New CRequest("SELRENORTasks.CCreateToDoListsTask", iAgencyId, iBranchId, iEmployeeId)

    oReq.Parameters.AddInteger(iTaskID)
    oReq.Parameters.AddString(sOwnerIDList)
    oReq.Parameters.AddInteger(sEmployeeID)
    oReq.Parameters.AddString(sEmployeeName)
    ' lNoteTypeID is added fifth, after the employee name, even though it is declared before
    ' sEmployeeID. From here on, every entry sits one slot later than in the notes request, for
    ' twenty-two entries in all.
    oReq.Parameters.AddLong(lNoteTypeID)
    oReq.Parameters.AddDate(dtReminderDt)
    oReq.Parameters.AddString(sNoteSubType)
    oReq.Parameters.AddString(sNoteText)
    oReq.Parameters.AddString(sSubTitle)
    oReq.Parameters.AddString(sTaskType)
    oReq.Parameters.AddString(sTitle)
    oReq.Parameters.AddString(dtStartDt)
    oReq.Parameters.AddString(dtEndDt)
    oReq.Parameters.AddBoolean(iReoccurringInd)
    oReq.Parameters.AddInteger(iPatternCde)
    oReq.Parameters.AddByte(iDayFlags)
    oReq.Parameters.AddByte(iIterationCde)
    oReq.Parameters.AddByte(iIntervalCde)
    oReq.Parameters.AddByte(iDayNo)
    oReq.Parameters.AddByte(iMonthNo)
    oReq.Parameters.AddByte(iEvery)
    oReq.Parameters.AddString(sReminderDesc)

    Return oReq
  End Function

  ''' <summary>
  ''' Fourteen entries: task id, entity id, then eight strings from the name to the body, then the
  ''' adding employee id, task type, title and template id.
  ''' </summary>
  Public Shared Function CreateSendEmailRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer,
    ByVal iTaskID As Integer, ByVal iEntityID As Integer, ByVal sName As String,
    ByVal sToEmailList As String, ByVal sTFDocumentList As String, ByVal sSubject As String, ByVal sReplyToAddress As String,
     ByVal sCC As String, ByVal sBCC As String, ByVal sBody As String, ByVal iAdded_EmployeeID As Integer, ByVal sTaskType As String, ByVal sTitle As String, ByVal iTemplateID As Integer) As CRequest

    Dim oReq As New CRequest("SELRENORTasks.CSendEmailTask", iAgencyId, iBranchId, iEmployeeId)
    ' The recipient and document lists are single strings, stored with whatever separators the
    ' caller put in them.
    oReq.Parameters.AddInteger(iTaskID)
    oReq.Parameters.AddInteger(iEntityID)
    oReq.Parameters.AddString(sName)
    oReq.Parameters.AddString(sToEmailList)
    oReq.Parameters.AddString(sTFDocumentList)
    oReq.Parameters.AddString(sSubject)
    oReq.Parameters.AddString(sReplyToAddress)
    oReq.Parameters.AddString(sCC)
    oReq.Parameters.AddString(sBCC)
    oReq.Parameters.AddString(sBody)
    oReq.Parameters.AddInteger(iAdded_EmployeeID)
    oReq.Parameters.AddString(sTaskType)
    oReq.Parameters.AddString(sTitle)
    oReq.Parameters.AddInteger(iTemplateID)
    Return oReq
  End Function

  ''' <summary>
  ''' Seven entries: task id, message text, phone number list, iPhoneNo_EmployeeID,
  ''' iAdded_EmployeeID, task type and title.
  ''' </summary>
  Public Shared Function CreateSendTextMessageRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer,
                                                      ByVal iTaskID As Integer, ByVal sTextMessage As String,
                                                      ByVal sToPhoneNoList As String, ByVal iPhoneNo_EmployeeID As Integer,
                                                      ByVal iAdded_EmployeeID As Integer, ByVal sTaskType As String, ByVal sTitle As String) As CRequest

    Dim oReq As New CRequest("SELRENORTasks.CSendTextMessageTask", iAgencyId, iBranchId, iEmployeeId)
    oReq.Parameters.AddInteger(iTaskID)
    oReq.Parameters.AddString(sTextMessage)
    oReq.Parameters.AddString(sToPhoneNoList)
    ' The two employee ids are adjacent Integer entries, so only their order tells them apart.
    oReq.Parameters.AddInteger(iPhoneNo_EmployeeID)
    oReq.Parameters.AddInteger(iAdded_EmployeeID)
    oReq.Parameters.AddString(sTaskType)
    oReq.Parameters.AddString(sTitle)
    Return oReq
  End Function

  'Letter Editor
  Public Shared Function CreateCreateLetterRequest(ByVal iAgencyId As Integer, ByVal iBranchId As Integer, ByVal iEmployeeId As Integer,
                                                      ByVal iTaskID As Integer, ByVal iAdded_EmployeeID As Integer,
                                                      ByVal sOwnerIDList As String, ByVal sTaskType As String, ByVal sTitle As String, ByVal iTemplateID As Integer) As CRequest

    ' Six entries. Unlike the email builder, the adding employee id comes second, right after the
    ' task id, and the template id is last.
    Dim oReq As New CRequest("SELRENORTasks.CCreateLetterTask", iAgencyId, iBranchId, iEmployeeId)
    oReq.Parameters.AddInteger(iTaskID)
    oReq.Parameters.AddInteger(iAdded_EmployeeID)
    oReq.Parameters.AddString(sOwnerIDList)
    oReq.Parameters.AddString(sTaskType)
    oReq.Parameters.AddString(sTitle)
    oReq.Parameters.AddInteger(iTemplateID)
    Return oReq
  End Function


End Class
