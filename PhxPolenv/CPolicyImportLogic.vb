' Imports one parsed AL3 policy record into the agency database. Process resolves the owning
' entity, branch and writing company. It then looks for an existing term; a matched term is locked
' and its producer, commission, description, inception and organisation values are carried
' forward. Next it finds or creates the client, or hands the record to Download Policy Assignment.
' Finally it converts the AL3 text to an XSET, fills a policy header recordset, saves both through
' SavePolicy and records activity rows. Records whose entity cannot be settled go through
' ProcessMultipleEntityDownload, which moves the source file into a dated Error folder and stores
' an entity-assignment row. The constructor must run first because every method reads the agency,
' the activities logger and the company group fields it sets; Process may replace
' mnCompanyGroupID, and later helpers then use the new value.
Option Explicit On
Imports System.Data.SqlClient
Imports ZENNEZO
<CLSCompliant(False)> Public Class CPolicyImportLogic
    Implements IImportLogic

    ''' <summary>
    ''' Agency context: supplies the database proxy, the app settings, the agency directory and the
    ''' policy configuration used throughout.
    ''' </summary>
    Private mclsAgency As PhxLibS.CAgency
    ''' <summary>
    ''' Employee on whose behalf locks are taken, companies and clients are created and
    ''' download-manager reminders are flagged.
    ''' </summary>
    Private mnEmployeeID As Integer
    ''' <summary>
    ''' Company group being imported; Process may overwrite it with the group found for the entity,
    ''' and SaveMultipleEntityDownload and the activity rows then use that value.
    ''' </summary>
    Private mnCompanyGroupID As Integer
    ''' <summary>
    ''' Group code looked up once in the constructor; it stays empty when no positive group ID was
    ''' given.
    ''' </summary>
    Private msCompanyGroupCode As String
    ''' <summary>
    ''' Group display name, used only in the warning text that Process writes when it attaches or
    ''' creates a writing company.
    ''' </summary>
    Private msCompanyGroupName As String
    ''' <summary>
    ''' Activity batch ID that every InsertPolicyActivity call in the class files its row under.
    ''' </summary>
    Private mnActivityID As Integer
    ''' <summary>
    ''' Data-access object through which all policy lookups, locks, client creation and saving are
    ''' done.
    ''' </summary>
    Private mclsPolicy As CPolicy
    ''' <summary>
    ''' Progress callback passed straight to SavePolicy; it may be Nothing.
    ''' </summary>
    Private mclsTask As MelviVan.ITaskStatusNotify
    ''' <summary>
    ''' Activity logger that receives warning, failure, DPA and success rows for each imported
    ''' record.
    ''' </summary>
    Private mclsActivities As PhxLibS.CActivities
    ''' <summary>
    ''' Full path of the AL3 source file; when diverted, it is copied to an .error file and deleted.
    ''' </summary>
    Private msFileName As String
    ''' <summary>
    ''' Source file name without folder, stored on activity rows and used as the base of error and
    ''' client file names; ProcessMultipleEntityDownload fills it when empty.
    ''' </summary>
    Private msName As String
    ''' <summary>
    ''' Activity kind for this import; it decides the ActivityDesc text, the PolActivityID value and
    ''' whether download reminders are cleared.
    ''' </summary>
    Private meActivity As enumPolActivity
    ''' <summary>
    ''' Logger keyed to the runtime type; it is used only to note a missing contract ID.
    ''' </summary>
    Private mclsLog As MelviVan.CLog

    ''' <summary>
    ''' App-setting keys read as flags at the start of each Process call; Process reads each setting
    ''' once per record, not once per instance.
    ''' </summary>
    Private Const CST_APP_SETTING_CLIENT_LOWERCASE As String = "Download\ClientInfoCase"
    Private Const CST_APP_SETTING_UNPEND_POLICY As String = "Download\UnpendPolicy"
    Private Const CST_APP_SETTING_ENABLE_SMART_MATCH As String = "Download\SecProcess"
    Private Const CST_APP_SETTING_ENABLE_DPA As String = "Download\EnableDPA"
    Private Const CST_APP_SETTING_ENABLE_CLIENTMATCH As String = "Download\EnableClientMatch"
    Private Const CST_APP_SETTING_ASSIGN_PREV_PREMIUM As String = "Download\DLPremAsZero"

    ''' <summary>
    ''' AL3 transaction type codes compared with the record's TransactionType by Process and
    ''' GetPolicyStatus.
    ''' </summary>
    Private Const CST_TRANSACTION_TYPE_CANCELLATION As String = "XLC"
    Private Const CST_TRANSACTION_TYPE_NCANCELLATION As String = "XLN"
    Private Const CST_TRANSACTION_TYPE_NEW_BUSINESS_QUOTE As String = "NBQ"
    Private Const CST_TRANSACTION_TYPE_POLICY_CHANGE_QUOTE As String = "PCQ"
    Private Const CST_TRANSACTION_TYPE_RENEWAL_QUOTE As String = "RWQ"
    Private Const CST_TRANSACTION_TYPE_NEW_BUSINESS As String = "NBS"
    Private Const CST_TRANSACTION_TYPE_RENEWAL As String = "RWL"
    Private Const CST_TRANSACTION_TYPE_REINSTATEMENT As String = "REI"

    ''' <summary>
    ''' One-letter status codes written to the header's Status column by GetPolicyStatus; PN is
    ''' compared with the tracking row's activity status.
    ''' </summary>
    Private Const CST_POLICY_STATUS_CANCELLED As String = "C"
    Private Const CST_POLICY_STATUS_ACTIVE As String = "A"
    Private Const CST_POLICY_STATUS_FUTURE As String = "F"
    Private Const CST_POLICY_STATUS_INACTIVE As String = "I"
    Private Const CST_POLICY_STATUS_NEW_BUSINESS_QUOTE As String = "Q"
    Private Const CST_POLICY_STATUS_POLICY_CHANGE_QUOTE As String = "G"
    Private Const CST_POLICY_STATUS_RENEWAL_QUOTE As String = "R"
    Private Const CST_POLICY_ACTIVITY_STATUS_PENDING As String = "PN"

    ''' <summary>
    ''' Stored procedure names used by the reminder, multiple-entity, reminder-clearing and
    ''' protected-XSET helpers.
    ''' </summary>
    Private Const CST_SP_SET_DOWNLOAD_MGR_REMINDER As String = "sNOTE_SetDownloadManagerReminder"
    Private Const CST_SP_GET_DOWNLOAD_MGRS As String = "sSec_GetDownloadManager"
    Private Const CST_SP_SAVE_MULT_ENTITY_DL As String = "sPOL_SaveMultipleEntityDownload"
    Private Const CST_SP_CLEAR_REMINDER_NOTE As String = "sNOTE_ClearReminderOnDownload"
    Private Const CST_SP_GET_LOB_XSETIDS As String = "sPOL_GetLOBXSetIDs"

    ''' <summary>
    ''' Public switch that callers set before Process; when it is True the DPA flag from settings is
    ''' ignored, so an unmatched client is created directly instead of being sent to assignment.
    ''' </summary>
    Public mbBypassDPA As Boolean = False

    ''' <summary>
    ''' Stores the collaborators and then derives the group code and name; the group code must be
    ''' looked up before the name, because the name lookup is keyed on the code.
    ''' </summary>
    Public Sub New(ByVal sFileName As String, _
                    ByVal clsPolicy As CPolicy, _
                    ByVal clsAgency As PhxLibS.CAgency, _
                    ByVal nEmployeeID As Integer, _
                    ByVal nCompanyGroupID As Integer, _
                    ByVal clsActivities As PhxLibS.CActivities, _
                    ByVal nActivityID As Integer, _
                    Optional ByVal clsTask As MelviVan.ITaskStatusNotify = Nothing, _
                    Optional ByVal eActivity As enumPolActivity = enumPolActivity.paImport)

        mclsPolicy = clsPolicy
        mclsAgency = clsAgency
        mnEmployeeID = nEmployeeID
        mnCompanyGroupID = nCompanyGroupID
        mnActivityID = nActivityID
        mclsTask = clsTask
        mclsActivities = clsActivities
        mclsLog = New MelviVan.CLog(Me.GetType())

        ' A zero or negative group ID skips the database lookup, which leaves both the code and
        ' the name empty.
        If mnCompanyGroupID > 0 Then
            msCompanyGroupCode = mclsPolicy.GetCompanyGroupCSET(mnCompanyGroupID)
        Else : msCompanyGroupCode = String.Empty
        End If
        ' An empty code also skips the name lookup, so the warning messages then end with an empty
        ' group name.
        If msCompanyGroupCode.Length > 0 Then
            msCompanyGroupName = mclsPolicy.GetCompanyGroupName(msCompanyGroupCode)
        Else : msCompanyGroupName = String.Empty
        End If

        msFileName = sFileName
        ' Only the leaf name is kept; for example, a source of In\batch.al3 gives batch.al3, and
        ' the error copies and activity rows use that.
        msName = System.IO.Path.GetFileName(msFileName)
        meActivity = eActivity
    End Sub
    ''' <summary>
    ''' Imports one AL3 record and returns ipSuccess, ipSuccessWithWarnings, ipPolicyLockedError,
    ''' ipProcessingError, or whatever ProcessMultipleEntityDownload returns when the entity or
    ''' branch cannot be settled. iEntityID and iBranchID, when positive, skip the entity lookup.
    ''' eActivityStatus is passed to the contract and company lookups. bIsDownload chooses between
    ''' the Download and Import wording and activity ID.
    ''' </summary>
    Public Function Process(ByVal clsPolicy As ZENNEZO.CAL3PolicyInfo, _
                            Optional ByVal iEntityID As Integer = 0, _
                            Optional ByVal iBranchID As Integer = 0, _
                            Optional ByVal eActivityStatus As enumPolActivity = enumPolActivity.paImport, _
                            Optional ByVal bIsDownload As Boolean = False) As enumImportAL3PolicyResults Implements IImportLogic.Process

        Dim nEntityID As Integer
        Dim nInsertClient As Integer = 0
        Dim nCompanyNAICID As Integer = 0

        Dim nTermID As Integer = 0
        Dim bLocked As Boolean = False
        Dim nBranchID As Integer
        Dim nActBranchID As Integer = 0
        Dim nDivisionID As Integer = 0
        Dim nDepartmentID As Integer = 0
        Dim nClientBranchID As Integer
        Dim nClientDivisionID As Integer
        Dim nClientDepartmentID As Integer
        Dim nCreateClient As Integer
        Dim nTrackingID As Integer = 0
        Dim nUpdatePolicy As Integer = 0
        Dim bNewClientCreated As Boolean = False
        Dim bNewCompanyCreated As Boolean = False
        Dim bLockFound As Boolean = False
        Dim enMatchType As enumPolicyMatchTypes = enumPolicyMatchTypes.None
        Dim nWarnings As Integer = 0
        Dim nErrors As Integer = 0
        Dim nDebug As Integer = 0
        Dim sExceptionMessage As String = ""
        Dim iUserID As Integer = 0
        Dim sStatus As String
        Dim sEmpty As String = ""
        Dim sImportWarning As String = ""
        Dim nCompanyGroupID As Integer
        Dim nEntityGroupID As Integer
        ' These parses run before the Try block, so a non-numeric message or sequence number
        ' throws to the caller and no activity row is written.
        Dim iMessageNo As Integer = Integer.Parse(clsPolicy.MessageNumber)
        Dim iSequenceNo As Integer = Integer.Parse(clsPolicy.SequenceNumber)
        Dim nDeleteTermID As Integer = 0
        Dim sSMARTMatch As String = ""

        Dim nCSREmployeeID As Integer = 0
        Dim nProdEmployeeID As Integer = 0
        Dim sProdSubcode As String = ""
        Dim sSpecialOccourance As String = ""

        Dim bDescRenewalInd As Boolean
        Dim sDescription As String = ""
        Dim nDescriptionID As Integer = 0

        Dim bLock2 As Boolean
        Dim bLock3 As Boolean
        Dim bLock4 As Boolean
        Dim bLock5 As Boolean

        Dim XmlData As Byte()
        Dim bCommLockInd1 As Boolean
        Dim bCommLockInd2 As Boolean
        Dim bCommLockInd3 As Boolean
        Dim bCommLockInd4 As Boolean
        Dim bCommLockInd5 As Boolean


        Dim sCommission1 As String = ""
        Dim sCommission2 As String = ""
        Dim sCommission3 As String = ""
        Dim sCommission4 As String = ""
        Dim sCommission5 As String = ""

        Dim nProd2EmployeeID As Integer = 0
        Dim nProd3EmployeeID As Integer = 0
        Dim nProd4EmployeeID As Integer = 0
        Dim nProd5EmployeeID As Integer = 0

        Dim sCommType1 As String = ""
        Dim sCommType2 As String = ""
        Dim sCommType3 As String = ""
        Dim sCommType4 As String = ""
        Dim sCommType5 As String = ""
        Dim dtInceptionDt As String = ""
        Dim bInceptionDtLock As Boolean = False
        Dim flagDPAEnabled As Boolean = False
        ' The header recordset stays Nothing unless a term is matched; for unmatched records it is
        ' created later from GetPolicyHeader with tracking ID 0.
        Dim rsExisting As ADODB.Recordset = Nothing
        Dim rsNew As ADODB.Recordset
        ' Receives either the converted XSET or, for a cancellation on a matched term, the term's
        ' own stored XSET.
        Dim clsConvert As TalleVo.CXSet = Nothing
        Try

            ' Each setting object is bound to the agency before FlagValue is read; the SMART-match
            ' instance is reused for the DPA and client-match flags.
            Dim lsClientLowerCase As PhxLibS.CAppSettings = New PhxLibS.CAppSettings()
            lsClientLowerCase.Agency = mclsAgency
            Dim flagClientLowerCase As Boolean = lsClientLowerCase.FlagValue _
                (CST_APP_SETTING_CLIENT_LOWERCASE)

            Dim lsSMARTMatch As PhxLibS.CAppSettings = New PhxLibS.CAppSettings()
            lsSMARTMatch.Agency = mclsAgency
            Dim flagSMARTMatchingEnabled As Boolean = lsSMARTMatch.FlagValue _
                (CST_APP_SETTING_ENABLE_SMART_MATCH)

            ' DPA decides whether an unmatched client is created here or handed to Download Policy
            ' Assignment later in this method.
            flagDPAEnabled = lsSMARTMatch.FlagValue _
                (CST_APP_SETTING_ENABLE_DPA)
            If mbBypassDPA Then flagDPAEnabled = False 'disable DPA if event is assigned from DPA process.

            Dim flagCMATCHEnabled As Boolean = lsSMARTMatch.FlagValue _
                (CST_APP_SETTING_ENABLE_CLIENTMATCH)

            Dim lsAssignPreviousPremium As PhxLibS.CAppSettings = New PhxLibS.CAppSettings()
            lsAssignPreviousPremium.Agency = mclsAgency
            ' When set, a cancellation takes its current-term amount from the latest stored
            ' premium for the policy number instead of from the AL3 text.
            Dim flagDL_AssignPrevPrem As Boolean = lsAssignPreviousPremium.FlagValue _
                (CST_APP_SETTING_ASSIGN_PREV_PREMIUM)

            Dim lsUnpend As PhxLibS.CAppSettings = New PhxLibS.CAppSettings()
            lsUnpend.Agency = mclsAgency
            ' When the matched term is pending, this flag decides whether the pending mark is kept
            ' or cleared.
            Dim flagUnpend As Boolean = lsUnpend.FlagValue _
                (CST_APP_SETTING_UNPEND_POLICY)

            'Determine if client and policy information already exists in OPUS
            clsPolicy.ContractID = mclsPolicy.GetContractIDFromNo(clsPolicy.ContractNo, clsPolicy.SubContractNo, clsPolicy.NAICCode, mnCompanyGroupID, eActivityStatus, False, iEntityID)
            ' A missing contract ID is only logged; later the header gets a null ContractID, and
            ' the contract-based entity lookups still run with it.
            If clsPolicy.ContractID <= 0 Then
                mclsLog.LogInfo("While fetching ContractID and gets values as 0, parameter passed: GetContractIDFromNo(" & clsPolicy.ContractNo & "," & clsPolicy.SubContractNo & "," & clsPolicy.NAICCode & "," & mnCompanyGroupID & ")")
            End If

            ' The entity is settled in one of three ways: both IDs supplied are used as given; an
            ' entity alone gets its default branch plus a company lookup; otherwise the entity and
            ' branch are searched by contract number and then by policy number.
            If (iEntityID > 0 And iBranchID > 0) Then
                nCreateClient = iEntityID
                nBranchID = iBranchID
            ElseIf (iEntityID > 0 And iBranchID = 0) Then
                nCreateClient = iEntityID
                nBranchID = mclsPolicy.GetDefaultBranchForEntity(iEntityID)
                ' Enhancement change for company group based download which may find entity with company group
                mclsPolicy.sPOL_NAICCompany_DownloadInfo(nCreateClient, clsPolicy.NAICCode, mnCompanyGroupID, clsPolicy.ContractID, nEntityID, nCompanyGroupID, sSpecialOccourance, nCompanyNAICID, (eActivityStatus = enumPolActivity.paImport))
                ' A nonzero group returned for the entity replaces the instance's group, so every
                ' later lookup and activity row uses the entity's group.
                If nCompanyGroupID <> 0 Then mnCompanyGroupID = nCompanyGroupID
            Else
                mclsPolicy.GetEntityIDWithContractNo(mnEmployeeID, mnCompanyGroupID, clsPolicy.ContractNo, nCreateClient, nBranchID, nEntityGroupID)
                ' A -1 entity means the contract number found nothing, so the policy number and
                ' group code are tried next.
                If nCreateClient = -1 Then mclsPolicy.GetEntityIDWithPolicyNo(clsPolicy.PolicyNumber, msCompanyGroupCode, nCreateClient, nBranchID, nEntityGroupID)
                ' The group recorded on the entity found by the search wins over the constructor's
                ' group.
                If nEntityGroupID <> 0 Then mnCompanyGroupID = nEntityGroupID
                ' The company lookup runs only when both the entity and the branch were found;
                ' otherwise the -1 values reach the divert check further down.
                If nCreateClient <> -1 And nBranchID <> -1 Then
                    mclsPolicy.sPOL_NAICCompany_DownloadInfo(nCreateClient, clsPolicy.NAICCode, mnCompanyGroupID, clsPolicy.ContractID, nEntityID, nCompanyGroupID, sSpecialOccourance, nCompanyNAICID, (eActivityStatus = enumPolActivity.paImport))
                    ' Two sentinel group values stop the import here. -2 means no company group
                    ' was found on the entity for the contract, and -1 means download is not
                    ' active or set up for the group. Both go to entity assignment with a warning
                    ' instead of an import.
                    If nCompanyGroupID = -2 Then
                        Return ProcessMultipleEntityDownload(clsPolicy, nCreateClient, "Warning: Cannot find company group on the Entity for given ContractNo:" & clsPolicy.ContractNo & ".")
                    ElseIf nCompanyGroupID = -1 Then
                        Return ProcessMultipleEntityDownload(clsPolicy, nCreateClient, "Warning: Download is not active or setup for the Company Group: " & sSpecialOccourance & ".")
                    End If
                    ' Despite its name, this flag marks that the company lookup has already run,
                    ' so the separate GetCompanyNAICID lookup further down is skipped.
                    bNewCompanyCreated = True
                    If nCompanyGroupID > 0 Then mnCompanyGroupID = nCompanyGroupID
                    ' The NAIC result is folded into nCompanyGroupID so the company check that
                    ' follows creates a company. For example, NAIC -1 sets the group to 0, and
                    ' NAIC 0 sets it to -1 while the NAIC stays 0; in both cases the
                    ' unknown-company branch runs.
                    If nCompanyNAICID = -1 Then
                        nCompanyGroupID = 0
                    ElseIf nCompanyNAICID = 0 Then
                        nCompanyGroupID = -1
                    End If
                End If
            End If
            ' Question marks are placeholders in AL3 fields, so a contract number made only of '?'
            ' and spaces counts as missing; for example, "?????" becomes empty.
            If clsPolicy.ContractNo.Replace("?", "").Trim.Length = 0 Then
                sImportWarning = "Contract Number is missing on AL3 file for Policy #" & clsPolicy.PolicyNumber & "."
            End If
            ' For groups that sAdm_IsProgressive reports, a missing sub-contract number is also
            ' warned about, and an unresolved entity is looked up again by contract ID.
            If IsProgressive(mnCompanyGroupID) Then
                If clsPolicy.SubContractNo.Replace("?", "").Trim.Length = 0 Then
                    If sImportWarning.Length = 0 Then
                        sImportWarning = "Sub Contract Number is missing on AL3 file for Policy #" & clsPolicy.PolicyNumber & "."
                    Else
                        sImportWarning = "Contract Number and Sub Contract Number fields are missing on AL3 file for Policy #" & clsPolicy.PolicyNumber & "."
                    End If
                End If
                ' This fallback runs only while the entity or branch is still below 1, and it
                ' clears any missing-number warning built just above, because the contract ID
                ' lookup now supplies the entity.
                If nCreateClient < 1 Or nBranchID < 1 Then
                    nCreateClient = mclsPolicy.GetEntityID(mnEmployeeID, clsPolicy.ContractID)
                    nBranchID = mclsPolicy.GetBranchID(mnEmployeeID, clsPolicy.ContractID)
                    sImportWarning = String.Empty
                    If nCreateClient <> -1 And nBranchID <> -1 Then
                        ' This repeats the entity company lookup and its sentinel handling for the
                        ' entity found by contract ID.
                        mclsPolicy.sPOL_NAICCompany_DownloadInfo(nCreateClient, clsPolicy.NAICCode, mnCompanyGroupID, clsPolicy.ContractID, nEntityID, nCompanyGroupID, sSpecialOccourance, nCompanyNAICID, (eActivityStatus = enumPolActivity.paImport))
                        If nCompanyGroupID = -2 Then
                            Return ProcessMultipleEntityDownload(clsPolicy, nCreateClient, "Warning: Cannot find company group on the Entity for given ContractNo:" & clsPolicy.ContractNo & ".")
                        ElseIf nCompanyGroupID = -1 Then
                            Return ProcessMultipleEntityDownload(clsPolicy, nCreateClient, "Warning: Download is not active or setup for the Company Group: " & sSpecialOccourance & ".")
                        End If
                        bNewCompanyCreated = True
                        If nCompanyGroupID > 0 Then mnCompanyGroupID = nCompanyGroupID
                        If nCompanyNAICID = -1 Then
                            nCompanyGroupID = 0
                        ElseIf nCompanyNAICID = 0 Then
                            nCompanyGroupID = -1
                        End If

                    End If

                End If
            End If
            ' Only the -1 sentinel diverts the record here; other non-positive values carry on.
            ' The pending missing-number warning becomes the failure reason, or, when it is empty,
            ' the default reason set in ProcessMultipleEntityDownload.
            If nCreateClient = -1 Or nBranchID = -1 Then
                Return ProcessMultipleEntityDownload(clsPolicy, nCreateClient, sImportWarning)
            End If


            ' A missing-number warning gets its own activity row, adds to the count, and is
            ' cleared so the later warning row does not repeat it.
            If sImportWarning.Length > 0 Then
                mclsActivities.InsertPolicyActivity(mnActivityID, _
                                                 sEmpty, _
                                                 clsPolicy.PolicyNumber, _
                                                 clsPolicy.TransactionType, _
                                                 clsPolicy.InsuredFName, _
                                                CPolicyUtility.Al3DateToDate(clsPolicy.EffectiveDate), _
                                                 0, _
                                                CPolicyUtility.Al3DateToDate(clsPolicy.TransactionEffectiveDate), _
                                                 nCompanyNAICID, _
                                                 nTrackingID, _
                                            CPolicyUtility.Al3CurrencyToDecimal(clsPolicy.NetChangeAmount), _
                                                sImportWarning, _
                                                  PhxLibS.enumPolicyActivityType.ipWarn, _
                                                  mnCompanyGroupID, _
                                                   msName, _
                                                   iMessageNo, _
                                                   iSequenceNo, _
                                                CPolicyUtility.Al3DateToDate(clsPolicy.ExpirationDate), _
                                                clsPolicy.ContractNo, _
                                                clsPolicy.ProducerSubCode)
                nWarnings = nWarnings + 1
                sImportWarning = String.Empty
            End If

            'Policy Company check
            If bNewCompanyCreated = False Then
                ' This looks up the group and NAIC company that the entity already holds for this
                ' NAIC code; it is only needed when the entity company lookup above did not run.
                mclsPolicy.GetCompanyNAICID(nCreateClient, mnCompanyGroupID, clsPolicy.NAICCode, nCompanyGroupID, nCompanyNAICID, sSpecialOccourance)
            End If
            ' A zero group or zero NAIC ID means the company is unknown, so a NAIC company profile
            ' is created under the current group and a warning is counted.
            If nCompanyGroupID = 0 OrElse nCompanyNAICID = 0 Then
                sImportWarning = "Creating an unknown insurance company " & clsPolicy.NAICCode & _
                    " and attaching to company group " & msCompanyGroupName

                nCompanyNAICID = mclsPolicy.CreateNewNAICCompanyProfile _
                                (mnEmployeeID, nCreateClient, _
                                mnCompanyGroupID, clsPolicy.NAICCode)

                nWarnings = nWarnings + 1
            ElseIf nCompanyGroupID <> mnCompanyGroupID Then
                sImportWarning = "Attaching Writing Company " & sSpecialOccourance & " " & clsPolicy.NAICCode & " to " & msCompanyGroupName

                nCompanyNAICID = mclsPolicy.CreateNewNAICCompanyProfile _
                                (mnEmployeeID, nCreateClient, _
                                mnCompanyGroupID, clsPolicy.NAICCode)
                nWarnings = nWarnings + 1
            End If

            'Locate an exists policy
            mclsPolicy.FindAlternateMatch(nCreateClient, _
                                        clsPolicy.PolicyNumber, _
                                        nCompanyNAICID, _
                                        clsPolicy.EffectiveDate, _
                                        clsPolicy.TransactionType,
                                            clsPolicy.InsuredClientID, clsPolicy.ProductCode, clsPolicy.InsuredFName,
                                            clsPolicy.InsuredAddr1, clsPolicy.PreviousPolicyNumber, clsPolicy.PreviousExpirationDate,
                                        clsPolicy.LOBCode, flagSMARTMatchingEnabled, nTermID, nInsertClient, enMatchType, flagDPAEnabled, msFileName, sSMARTMatch)

            ' Any of the three SMART outcomes is treated as SmartMatch1, which later gives the
            ' record a fresh header rather than updating the matched one. Only DeleteOldPolicy
            ' keeps the term ID so that term can be replaced after the save.
            If sSMARTMatch = "DoNotDeleteOldPolicy" Or sSMARTMatch = "DeleteOldPolicy" Or sSMARTMatch = "Link" Then
                If sSMARTMatch = "DeleteOldPolicy" Then
                    nDeleteTermID = nTermID
                End If
                enMatchType = enumPolicyMatchTypes.SmartMatch1
            End If


            If nTermID > 0 Then 'Open existing policy for continued creation with new policy, renewal, or cancel the existing policy.

                ' The header is read at the term's latest tracking row, so the values carried
                ' forward are the most recent ones.
                nTrackingID = mclsPolicy.GetLatestPolTrackingID(nTermID)
                rsExisting = mclsPolicy.GetPolicyHeader(nBranchID, nInsertClient, nTrackingID)
                ' The lock is taken before anything is changed; when the lock fails, the record is
                ' rejected with a failure row and no data is touched.
                bLocked = mclsPolicy.LockPolicy(CInt(rsExisting("PolicyID").Value), mnEmployeeID, _
                    sExceptionMessage, iUserID)
                If bLocked = False Then
                    'Insert Activity Record For Failed Policy  
                    mclsActivities.InsertPolicyActivity(mnActivityID, _
                                                        sEmpty, _
                                                        clsPolicy.PolicyNumber, _
                                                        clsPolicy.TransactionType, _
                                                        clsPolicy.InsuredFName, _
                                                        CPolicyUtility.Al3DateToDate(clsPolicy.EffectiveDate), _
                                                        0, _
                                                        CPolicyUtility.Al3DateToDate(clsPolicy.TransactionEffectiveDate), _
                                                        nCompanyNAICID, _
                                                        nTrackingID, _
                                                        CPolicyUtility.Al3CurrencyToDecimal(clsPolicy.NetChangeAmount), _
                                                        "Matched Policy is already locked!", _
                                                        PhxLibS.enumPolicyActivityType.ipFail, _
                                                        mnCompanyGroupID, _
                                                        msName, _
                                                        iMessageNo, _
                                                        iSequenceNo, _
                                                        CPolicyUtility.Al3DateToDate(clsPolicy.ExpirationDate), _
                                                        clsPolicy.ContractNo, _
                                                        clsPolicy.ProducerSubCode)
                    Return enumImportAL3PolicyResults.ipPolicyLockedError
                End If
                ' Remembering the locked term lets the conversion-error, success and exception
                ' paths release the lock through CancelPolicyLock.
                nUpdatePolicy = nTermID
                If IsDBNull(rsExisting("ProdSubCode").Value) = False Then
                    ' This existing ProducerSubCode is used when new policy producer not set or it is '?'
                    sProdSubcode = CStr(rsExisting("ProdSubCode").Value)
                End If
                If IsDBNull(rsExisting("Prod_EmployeeID").Value) = False Then
                    nProdEmployeeID = CInt(rsExisting("Prod_EmployeeID").Value)
                End If
                If IsDBNull(rsExisting("CSR_EmployeeID").Value) = False Then
                    nCSREmployeeID = CInt(rsExisting("CSR_EmployeeID").Value)
                End If
                ' The first producer's commission and type are carried forward only when its
                ' commission lock is set; otherwise the new policy's values stand.
                If IsDBNull(rsExisting("Prod_CommLockInd1").Value) = False Then 'Commission Lock Value
                    bCommLockInd1 = CBool(rsExisting("Prod_CommLockInd1").Value)
                End If
                If bCommLockInd1 = True Then 'policy with commission Lock, Consider Commission and CommType
                    If IsDBNull(rsExisting("Prod_Commission").Value) = False Then '1st Producer Commission
                        sCommission1 = CStr(rsExisting("Prod_Commission").Value)
                    End If
                    If IsDBNull(rsExisting("Prod_CommType1").Value) = False Then '1st Producer Commission Type
                        sCommType1 = CStr(rsExisting("Prod_CommType1").Value)
                    End If
                End If
                ' Producers two to five follow the same rule: the employee is carried only under
                ' the producer lock, and the commission and type only when the commission lock is
                ' also set.
                If IsDBNull(rsExisting("Prod_LockInd2").Value) = False Then
                    bLock2 = CBool(rsExisting("Prod_LockInd2").Value)
                End If
                If bLock2 = True Then 'policy data with 2nd producer Lock
                    If IsDBNull(rsExisting("Prod_EmployeeID2").Value) = False Then
                        nProd2EmployeeID = CInt(rsExisting("Prod_EmployeeID2").Value)
                    End If
                    If IsDBNull(rsExisting("Prod_CommLockInd2").Value) = False Then 'Commission Lock Value
                        bCommLockInd2 = CBool(rsExisting("Prod_CommLockInd2").Value)
                    End If
                    If bCommLockInd2 = True Then 'policy with commission Lock, Consider Commission and CommType
                        If IsDBNull(rsExisting("Prod_Commission2").Value) = False Then '2nd Producer Commission
                            sCommission2 = CStr(rsExisting("Prod_Commission2").Value)
                        End If
                        If IsDBNull(rsExisting("Prod_CommType2").Value) = False Then '2nd Producer Commission Type
                            sCommType2 = CStr(rsExisting("Prod_CommType2").Value)
                        End If
                    End If
                End If
                If IsDBNull(rsExisting("Prod_LockInd3").Value) = False Then
                    bLock3 = CBool(rsExisting("Prod_LockInd3").Value)
                End If
                If bLock3 = True Then 'policy with 3rd producer Lock
                    If IsDBNull(rsExisting("Prod_EmployeeID3").Value) = False Then
                        nProd3EmployeeID = CInt(rsExisting("Prod_EmployeeID3").Value)
                    End If

                    If IsDBNull(rsExisting("Prod_CommLockInd3").Value) = False Then 'Commission Lock Value
                        bCommLockInd3 = CBool(rsExisting("Prod_CommLockInd3").Value)
                    End If
                    If bCommLockInd3 = True Then 'policy with commission Lock, Consider Commission and CommType
                        If IsDBNull(rsExisting("Prod_Commission3").Value) = False Then '3rd Producer Commission
                            sCommission3 = CStr(rsExisting("Prod_Commission3").Value)
                        End If
                        If IsDBNull(rsExisting("Prod_CommType3").Value) = False Then '3rd Producer Commission Type
                            sCommType3 = CStr(rsExisting("Prod_CommType3").Value)
                        End If
                    End If
                End If
                If IsDBNull(rsExisting("Prod_LockInd4").Value) = False Then
                    bLock4 = CBool(rsExisting("Prod_LockInd4").Value)
                End If
                If bLock4 = True Then 'policy with 4th producer Lock
                    If IsDBNull(rsExisting("Prod_EmployeeID4").Value) = False Then
                        nProd4EmployeeID = CInt(rsExisting("Prod_EmployeeID4").Value)
                    End If


                    If IsDBNull(rsExisting("Prod_CommLockInd4").Value) = False Then 'Commission Lock Value
                        bCommLockInd4 = CBool(rsExisting("Prod_CommLockInd4").Value)
                    End If
                    If bCommLockInd4 = True Then 'policy with commission Lock, Consider Commission and CommType
                        If IsDBNull(rsExisting("Prod_Commission4").Value) = False Then '4th Producer Commission
                            sCommission4 = CStr(rsExisting("Prod_Commission4").Value)
                        End If
                        If IsDBNull(rsExisting("Prod_CommType4").Value) = False Then '4th Producer Commission Type
                            sCommType4 = CStr(rsExisting("Prod_CommType4").Value)
                        End If
                    End If
                End If
                If IsDBNull(rsExisting("Prod_LockInd5").Value) = False Then
                    bLock5 = CBool(rsExisting("Prod_LockInd5").Value)
                End If
                If bLock5 = True Then 'policy with 5th producer Lock
                    If IsDBNull(rsExisting("Prod_EmployeeID5").Value) = False Then
                        nProd5EmployeeID = CInt(rsExisting("Prod_EmployeeID5").Value)
                    End If

                    If IsDBNull(rsExisting("Prod_CommLockInd5").Value) = False Then 'Commission Lock Value
                        bCommLockInd5 = CBool(rsExisting("Prod_CommLockInd5").Value)
                    End If
                    If bCommLockInd5 = True Then 'policy with commission Lock, Consider Commission and CommType
                        If IsDBNull(rsExisting("Prod_Commission5").Value) = False Then '5th Producer Commission
                            sCommission5 = CStr(rsExisting("Prod_Commission5").Value)
                        End If
                        If IsDBNull(rsExisting("Prod_CommType5").Value) = False Then '5th Producer Commission Type
                            sCommType5 = CStr(rsExisting("Prod_CommType5").Value)
                        End If
                    End If
                End If

                ' The description and its renewal indicator are read here but written back only
                ' for renewals whose indicator is set.
                If IsDBNull(rsExisting("POLDescriptionID").Value) = False Then 'Policy Description ID
                    nDescriptionID = CInt(rsExisting("POLDescriptionID").Value)
                End If
                If IsDBNull(rsExisting("POLDescription").Value) = False Then 'Policy Description
                    sDescription = CStr(rsExisting("POLDescription").Value)
                End If
                If IsDBNull(rsExisting("POLDescRenewalInd").Value) = False Then 'Policy Description renewal indicator
                    bDescRenewalInd = CBool(rsExisting("POLDescRenewalInd").Value)
                End If
                ' The inception date and its lock are kept so a locked inception date survives the
                ' new header values.
                If IsDBNull(rsExisting("InceptionDtLock").Value) = False Then
                    bInceptionDtLock = CBool(rsExisting("InceptionDtLock").Value)
                End If
                If IsDBNull(rsExisting("InceptionDt").Value) = False Then
                    dtInceptionDt = CStr(rsExisting("InceptionDt").Value)
                End If

                'Extracting existing policy Dept, Branch and Division.
                If IsDBNull(rsExisting("ActBranchID").Value) = False Then
                    nActBranchID = CInt(rsExisting("ActBranchID").Value)
                End If
                If IsDBNull(rsExisting("ActDivisionID").Value) = False Then
                    nDivisionID = CInt(rsExisting("ActDivisionID").Value)
                End If
                If IsDBNull(rsExisting("ActDepartmentID").Value) = False Then
                    nDepartmentID = CInt(rsExisting("ActDepartmentID").Value)
                End If
            End If


            ' At this point the warning can only hold the company text from the check above,
            ' because the missing-number warning was already logged and cleared.
            If sImportWarning <> "" Then
                'Insert Activity Record For Succeeded Policy With No Client Creation Warning.
                mclsActivities.InsertPolicyActivity(mnActivityID, _
                                                       sEmpty, _
                                                       clsPolicy.PolicyNumber, _
                                                       clsPolicy.TransactionType, _
                                                       clsPolicy.InsuredFName, _
                                                        CPolicyUtility.Al3DateToDate(clsPolicy.EffectiveDate), _
                                                       0, _
                                                       CPolicyUtility.Al3DateToDate(clsPolicy.TransactionEffectiveDate), _
                                                       nCompanyNAICID, _
                                                       nTrackingID, _
                                                        CPolicyUtility.Al3CurrencyToDecimal(clsPolicy.NetChangeAmount), _
                                                        sImportWarning, _
                                                         PhxLibS.enumPolicyActivityType.ipWarn, _
                                                         mnCompanyGroupID, _
                                                         msName, _
                                                         iMessageNo, _
                                                         iSequenceNo, _
                                                        CPolicyUtility.Al3DateToDate(clsPolicy.ExpirationDate), _
                                                        clsPolicy.ContractNo, _
                                                        clsPolicy.ProducerSubCode)
                nWarnings = nWarnings + 1
            End If

            If nTermID > 0 Then
                ' A pending tracking row is rewritten at once on the matched header: with unpend
                ' off its status becomes empty, and with it on PN is written back.
                sStatus = mclsPolicy.GetPolTrackingActivityStatus(nTrackingID).Trim()
                If sStatus = CST_POLICY_ACTIVITY_STATUS_PENDING Then
                    If flagUnpend = False Then
                        rsExisting("PolActivityStatus").Value = sEmpty
                    Else
                        rsExisting("PolActivityStatus").Value = CST_POLICY_ACTIVITY_STATUS_PENDING
                    End If
                    rsExisting.Update()
                End If
                ' For delete-old and keep-old SMART outcomes the record is imported as a new term.
                ' Zeroing the term and tracking IDs stops the base XSET fetch and the header
                ' update, while nUpdatePolicy still holds the lock to release.
                If sSMARTMatch = "DeleteOldPolicy" Or sSMARTMatch = "DoNotDeleteOldPolicy" Then
                    nTermID = 0
                    nTrackingID = 0
                End If
            End If

            ' Client assignment when DPA is off; otherwise the client check of DPA
            If flagDPAEnabled = False Then
                'The below is the assigment routine by CMATCH is enabled and a client is not found by BigMatch.
                If flagCMATCHEnabled = True AndAlso nInsertClient = 0 Then
                    ' The lower-case setting passes names and addresses through
                    ' ConvertStringToPCase before matching and creating; state, zip code, phone
                    ' and e-mail values stay as received.
                    If flagClientLowerCase = False Then
                        nInsertClient = mclsPolicy.MatchClient(nCreateClient, clsPolicy.InsuredClientID, clsPolicy.InsuredFName, clsPolicy.InsuredAddr1)
                    Else
                        nInsertClient = mclsPolicy.MatchClient(nCreateClient, clsPolicy.InsuredClientID, CPolicyUtility.ConvertStringToPCase(clsPolicy.InsuredFName), CPolicyUtility.ConvertStringToPCase(clsPolicy.InsuredAddr1))
                    End If
                End If

                If nInsertClient = 0 Then 'Client not found by big match or client match (if applicable)
                    'create client insert for new client inserts.
                    nClientBranchID = mclsPolicy.GetDefaultBranch(nCreateClient, nInsertClient)
                    nClientDivisionID = mclsPolicy.GetDefaultDivision(nCreateClient, nInsertClient)
                    nClientDepartmentID = mclsPolicy.GetDefaultDepartment(nCreateClient, nInsertClient)

                    If flagClientLowerCase = False Then
                        nInsertClient = mclsPolicy.CreateNewClientProfile _
                       (mnEmployeeID, nCreateClient, _
                        flagCMATCHEnabled, _
                        clsPolicy.InsuredClientID, _
                        clsPolicy.InsuredFName, _
                        nClientBranchID, nClientDivisionID, nClientDepartmentID, _
                        clsPolicy.InsuredSortName, _
                        clsPolicy.InsuredAddr1, _
                        clsPolicy.InsuredAddr2, _
                        clsPolicy.InsuredCity, _
                        clsPolicy.InsuredState, _
                        clsPolicy.InsuredZipCode, _
                        clsPolicy.InsuredCounty, _
                        clsPolicy.InsuredPhone1, _
                        clsPolicy.InsuredPhone1Ext, _
                        clsPolicy.InsuredPhone2, _
                        clsPolicy.InsuredPhone2Ext, _
                        clsPolicy.InsuredEmail, _
                        clsPolicy.InsuredFax, _
                        clsPolicy.InsuredFaxExt, _
                        clsPolicy.InsuredWebAddress)
                    Else
                        nInsertClient = mclsPolicy.CreateNewClientProfile _
                      (mnEmployeeID, nCreateClient, _
                       flagCMATCHEnabled, _
                       clsPolicy.InsuredClientID, _
                       CPolicyUtility.ConvertStringToPCase(clsPolicy.InsuredFName), _
                       nClientBranchID, nClientDivisionID, nClientDepartmentID, _
                       CPolicyUtility.ConvertStringToPCase(clsPolicy.InsuredSortName), _
                       CPolicyUtility.ConvertStringToPCase(clsPolicy.InsuredAddr1), _
                       CPolicyUtility.ConvertStringToPCase(clsPolicy.InsuredAddr2), _
                       CPolicyUtility.ConvertStringToPCase(clsPolicy.InsuredCity), _
                       clsPolicy.InsuredState, _
                       clsPolicy.InsuredZipCode, _
                       CPolicyUtility.ConvertStringToPCase(clsPolicy.InsuredCounty), _
                       clsPolicy.InsuredPhone1, _
                       clsPolicy.InsuredPhone1Ext, _
                       clsPolicy.InsuredPhone2, _
                       clsPolicy.InsuredPhone2Ext, _
                       clsPolicy.InsuredEmail, _
                       clsPolicy.InsuredFax, _
                       clsPolicy.InsuredFaxExt, _
                       clsPolicy.InsuredWebAddress)
                    End If
                    ' This flag makes the conversion-error and exception paths roll the new client
                    ' back, but only when DPA is off.
                    bNewClientCreated = True
                End If

            ElseIf nInsertClient = 0 Then 'DPA is ON and client is not matched by BigMatch.
                ' Files for the assignment queue go under the agency's Error folder in a subfolder
                ' named for today's date as yyyyMMdd.
                Dim sCurrPath As String = ""

                sCurrPath = System.IO.Path.GetFullPath(System.IO.Path.Combine(mclsAgency.AgencyDirectory, "Error\" & Date.Today.ToString("yyyyMMdd")))
                ' CombineFileName turns invalid characters into underscores, and GetNextFileName
                ' then gives a free name; for example, batch.al3 with policy AB/12 becomes
                ' batch.al3.client.AB_12 before the uniqueness step.
                Dim sClientfilename As String = CPolicyUtility.GetNextFileName(CombineFileName(sCurrPath, msName & ".client." & clsPolicy.PolicyNumber))

                If flagClientLowerCase = False Then
                    ' With DPA on, the client is checked rather than created; the call also gets
                    ' the file and policy details so an unmatched record can be queued, and 0
                    ' means no client was found.
                    nInsertClient = mclsPolicy.ClientProfileCheck(mnEmployeeID, nCreateClient, _
        flagCMATCHEnabled, _
        clsPolicy.InsuredClientID, _
        clsPolicy.InsuredFName, _
        clsPolicy.InsuredSortName, _
        clsPolicy.InsuredAddr1, _
        clsPolicy.InsuredAddr2, _
        clsPolicy.InsuredCity, _
        clsPolicy.InsuredState, _
        clsPolicy.InsuredZipCode, _
        clsPolicy.InsuredCounty, _
        clsPolicy.InsuredPhone1, _
        clsPolicy.InsuredPhone1Ext, _
        clsPolicy.InsuredPhone2, _
        clsPolicy.InsuredPhone2Ext, _
        clsPolicy.InsuredEmail, _
        clsPolicy.InsuredFax, _
        clsPolicy.InsuredFaxExt, _
        clsPolicy.InsuredWebAddress, _
        mnCompanyGroupID, _
        msCompanyGroupCode, _
        clsPolicy.ContractNo, _
        clsPolicy.InsuredName, _
        clsPolicy.TransactionType, _
        clsPolicy.PolicyNumber, _
        sClientfilename, _
        CPolicyUtility.Al3DateToDate(clsPolicy.EffectiveDate), _
        CPolicyUtility.Al3DateToDate(clsPolicy.ExpirationDate), _
    msFileName, clsPolicy.LOBCode, 0)
                Else
                    nInsertClient = mclsPolicy.ClientProfileCheck(mnEmployeeID, nCreateClient, _
        flagCMATCHEnabled, _
        clsPolicy.InsuredClientID, _
        CPolicyUtility.ConvertStringToPCase(clsPolicy.InsuredFName), _
        CPolicyUtility.ConvertStringToPCase(clsPolicy.InsuredSortName), _
        CPolicyUtility.ConvertStringToPCase(clsPolicy.InsuredAddr1), _
        CPolicyUtility.ConvertStringToPCase(clsPolicy.InsuredAddr2), _
        CPolicyUtility.ConvertStringToPCase(clsPolicy.InsuredCity), _
        clsPolicy.InsuredState, _
        clsPolicy.InsuredZipCode, _
        CPolicyUtility.ConvertStringToPCase(clsPolicy.InsuredCounty), _
        clsPolicy.InsuredPhone1, _
        clsPolicy.InsuredPhone1Ext, _
        clsPolicy.InsuredPhone2, _
        clsPolicy.InsuredPhone2Ext, _
        clsPolicy.InsuredEmail, _
        clsPolicy.InsuredFax, _
        clsPolicy.InsuredFaxExt, _
        clsPolicy.InsuredWebAddress, _
        mnCompanyGroupID, _
        msCompanyGroupCode, _
        clsPolicy.ContractNo, _
        CPolicyUtility.ConvertStringToPCase(clsPolicy.InsuredName), _
        clsPolicy.TransactionType, _
        clsPolicy.PolicyNumber, _
        sClientfilename, _
        CPolicyUtility.Al3DateToDate(clsPolicy.EffectiveDate), _
        CPolicyUtility.Al3DateToDate(clsPolicy.ExpirationDate), _
    msFileName, clsPolicy.LOBCode, 0)
                End If

                ' An unmatched client stops the import. The source file is moved aside as an
                ' .error copy, the AL3 text is saved to the client file, a DPA activity row is
                ' written, and a processing error is returned.
                If nInsertClient = 0 Then

                    ' The wording follows the client-match setting: with it on, the record failed
                    ' client matching; with it off, it failed policy matching.
                    If flagCMATCHEnabled = True Then
                        sImportWarning = "Client Not Found, Download sent to Download Policy Assignment"
                    Else : sImportWarning = "Policy Not Found, Policy sent to Download Policy Assignment"
                    End If

                    If sCurrPath <> "" Then
                        If IO.Directory.Exists(sCurrPath) = False Then IO.Directory.CreateDirectory(sCurrPath)
                        If System.IO.File.Exists(msFileName) Then
                            ' Copy, then delete, moves the file; the overwrite flag replaces an
                            ' .error copy left by an earlier run the same day.
                            System.IO.File.Copy(msFileName, sCurrPath & "\" & msName & ".error", True)
                            System.IO.File.Delete(msFileName)
                        End If
                        ' Save the ERROR-XXX.xxx file with a unique name.
                        CPolicyUtility.SaveStringToFile(clsPolicy.AL3Data, sClientfilename)
                    End If
                    'Insert activity record for client insert failure
                    mclsActivities.InsertPolicyActivity(mnActivityID, _
                                    sEmpty, _
                                    clsPolicy.PolicyNumber, _
                                    clsPolicy.TransactionType, _
                                    clsPolicy.InsuredFName, _
                                    CPolicyUtility.Al3DateToDate(clsPolicy.EffectiveDate), _
                                    0, _
                                    CPolicyUtility.Al3DateToDate(clsPolicy.TransactionEffectiveDate), _
                                    nCompanyNAICID, _
                                    nTrackingID, _
                                    CPolicyUtility.Al3CurrencyToDecimal(clsPolicy.NetChangeAmount), _
                                    sImportWarning, _
                                    PhxLibS.enumPolicyActivityType.ipDPA, _
                                    mnCompanyGroupID, _
                                    msName, _
                                    iMessageNo, _
                                    iSequenceNo, _
                                    CPolicyUtility.Al3DateToDate(clsPolicy.ExpirationDate), _
                                    clsPolicy.ContractNo, _
                                    clsPolicy.ProducerSubCode)

                    nErrors = nErrors + 1
                    Return enumImportAL3PolicyResults.ipProcessingError
                End If

            End If

            'Convert from AL3 to XSET
            Dim clsConvertToXSET As GalbeNia.IAL3ToXSetConverter = New GalbeNia.CPhxAL3ToXSet()
            ' The QM setting comes from the entity and group download configuration; when no row
            ' exists it defaults to True.
            clsConvertToXSET.QMProcessing = GetQMProcessing(nCreateClient, mnCompanyGroupID)
            Dim clsConverter As CConversion = New CConversion()

            Dim polConfig As PHXPolicyCfg.CPolConfig
            polConfig = mclsAgency.PolicyConfig.getPolConfig

            'XSET's base info needs for base info's protected node 'LimitDetail' elements, base PolicyNumber
            Dim clsPolicyXSET As TalleVo.CXSet = Nothing
            ' The stored XSET of the matched tracking row feeds the conversion as its base, for
            ' protected LimitDetail elements and the base policy number.
            If nTrackingID > 0 Then
                Try
                    clsPolicyXSET = mclsPolicy.FetchPolicyXSET(nTrackingID)
                    ' The header ID on the base XSET comes from the matched header, so the
                    ' protected-ID lookups below use the stored XSET header.
                    If Not rsExisting.EOF Then
                        clsPolicyXSET.XSETHeaderID = CInt(rsExisting("XSETHeaderID").Value)
                    End If
                    ' For EDP and EQPFL package nodes that have rows, the protected XSET IDs for
                    ' that LOB are loaded onto the base so the conversion can keep them.
                    If Not clsPolicyXSET.Node("CommlPackageInfo", "LOBCd='EDP'") Is Nothing Then
                        If Not clsPolicyXSET.Node("CommlPackageInfo", "LOBCd='EDP'").EOF Then
                            clsPolicyXSET.ProtectedEDPXSetIDs = GetProtectedXSetIDs(clsPolicyXSET.XSETHeaderID, "EDP")
                        End If
                    End If

                    If Not clsPolicyXSET.Node("CommlPackageInfo", "LOBCd='EQPFL'") Is Nothing Then
                        If Not clsPolicyXSET.Node("CommlPackageInfo", "LOBCd='EQPFL'").EOF Then
                            clsPolicyXSET.ProtectedEQPFLXSetIDs = GetProtectedXSetIDs(clsPolicyXSET.XSETHeaderID, "EQPFL")
                        End If
                    End If

                Catch clsEx As Exception
                    ' A failed base fetch becomes an error-severity exception; LogPolicyExceptions
                    ' counts it as an error, so the record is rejected after conversion.
                    clsConvertToXSET.Exceptions.AddNew(CException.enumExceptionSeverity.exError, _
                        "Could not retrieve base XSET information for policy " & clsPolicy.PolicyNumber)
                End Try
            End If
            ' A top-level INMRC LOB is never converted: a fatal exception is added, which counts
            ' toward nDebug and rejects the record.
            If clsPolicy.LOBCode = "INMRC" Then
                clsConvertToXSET.Exceptions.AddNew(CException.enumExceptionSeverity.exFatal, "INMRC LOB is not supported for download. Policy was not imported.")
            Else
                Try
                    Select Case clsPolicy.TransactionType
                        ' The renewal codes RRQ, RWL, RWQ and RWR convert as a renewal binding on
                        ' top of the base XSET.
                        Case "RRQ", CST_TRANSACTION_TYPE_RENEWAL, CST_TRANSACTION_TYPE_RENEWAL_QUOTE, "RWR"
                            clsConvert = clsConverter.ConvertAL3ToXSet(clsConvertToXSET, clsPolicy.AL3Data, clsPolicy.LOBCode, _
                                polConfig, mclsAgency, msCompanyGroupCode, mnCompanyGroupID, CAL3Config.enumTransactionType.RenewalBinding, clsPolicyXSET)
                        Case Else
                            ' A cancellation on a matched term is not converted. The stored XSET
                            ' is reused, and only its net change and current term amounts are
                            ' patched from the AL3 text.
                            If nTermID > 0 AndAlso clsPolicy.TransactionType = CST_TRANSACTION_TYPE_CANCELLATION Then
                                'xlc update xset in pending status
                                clsConvert = clsPolicyXSET
                                Dim sPolInfoName As String
                                ' Personal lines (LOBType P) keep their policy data in the
                                ' PolicyInfo node; every other type uses CommlPolicyInfo.
                                If clsConvert.LOBType = "P" Then
                                    sPolInfoName = "PolicyInfo"
                                Else
                                    sPolInfoName = "CommlPolicyInfo"
                                End If
                                If CType(clsConvert.Node(sPolInfoName), ADODB.Recordset).RecordCount > 0 Then
                                    ' Both amounts are read as 12-character slices at fixed
                                    ' offsets from where the 5BPI group starts in the AL3 text,
                                    ' and then trimmed.
                                    Dim sNetChangeAmt As String = Trim(clsPolicy.AL3Data.Substring(clsPolicy.AL3Data.IndexOf("5BPI") + 124 - 1, 12))
                                    Dim sCurTermAmt As String
                                    If flagDL_AssignPrevPrem = True Then
                                        sCurTermAmt = GetPolPremium(clsPolicy.PolicyNumber).ToString()
                                    Else
                                        sCurTermAmt = Trim(clsPolicy.AL3Data.Substring(clsPolicy.AL3Data.IndexOf("5BPI") + 112 - 1, 12))
                                    End If
                                    ' An amount containing '?' is treated as not supplied, so the
                                    ' stored value is left unchanged.
                                    If sNetChangeAmt.IndexOf("?") < 0 Then
                                        CType(clsConvert.Node(sPolInfoName), ADODB.Recordset).Fields("NetChangeAmt").Value = CPolicyUtility.Al3CurrencyToDecimal(sNetChangeAmt)
                                    End If
                                    If sCurTermAmt.IndexOf("?") < 0 Then
                                        If flagDL_AssignPrevPrem = True Then
                                            ' The stored premium is already a decimal string, so
                                            ' it is written directly; the AL3 slice needs currency
                                            ' conversion first.
                                            CType(clsConvert.Node(sPolInfoName), ADODB.Recordset).Fields("CurTermAmt").Value = sCurTermAmt
                                        Else
                                            CType(clsConvert.Node(sPolInfoName), ADODB.Recordset).Fields("CurTermAmt").Value = CPolicyUtility.Al3CurrencyToDecimal(sCurTermAmt)
                                        End If
                                    End If
                                End If
                            Else
                                ' A SMART Link match converts as a renewal binding on the base
                                ' XSET; any other non-renewal record converts as new business.
                                If sSMARTMatch = "Link" Then
                                    clsConvert = clsConverter.ConvertAL3ToXSet(clsConvertToXSET, clsPolicy.AL3Data, clsPolicy.LOBCode, _
                                    polConfig, mclsAgency, msCompanyGroupCode, mnCompanyGroupID, CAL3Config.enumTransactionType.RenewalBinding, clsPolicyXSET)
                                Else
                                    clsConvert = clsConverter.ConvertAL3ToXSet(clsConvertToXSET, clsPolicy.AL3Data, clsPolicy.LOBCode, _
                                polConfig, mclsAgency, msCompanyGroupCode, mnCompanyGroupID, CAL3Config.enumTransactionType.NewBusiness, clsPolicyXSET)
                                End If

                            End If

                    End Select
                Catch clsEx As Exception
                    ' Any unexpected conversion failure is turned into a fatal exception, so it is
                    ' reported and counted instead of reaching the outer Catch.
                    clsConvertToXSET.Exceptions.AddNew(CException.enumExceptionSeverity.exFatal, _
                        "Unhandled exception occured during AL3 to XSET conversion: " & clsEx.Message)
                End Try
            End If

            ' From here the warning text is only the generic note; detailed warnings were already
            ' written as separate rows by LogPolicyExceptions.
            sImportWarning = ""
            If clsConvertToXSET.Exceptions.Count > 0 Then
                ' The counters are passed ByRef and added to the running totals. For example, one
                ' company warning plus one conversion warning gives nWarnings 2, while any error
                ' or fatal exception stops the import.
                LogPolicyExceptions(clsConvertToXSET.Exceptions, clsPolicy, nCompanyNAICID, nErrors, nWarnings, nDebug)
                If nErrors + nDebug > 0 Then
                    'release policy lock
                    If nUpdatePolicy > 0 Then mclsPolicy.CancelPolicyLock(nUpdatePolicy, mnEmployeeID, False)
                    If bNewClientCreated And flagDPAEnabled = False Then
                        mclsPolicy.RollbackClientInsert(nInsertClient)
                    End If

                    Return enumImportAL3PolicyResults.ipProcessingError
                Else
                    ' The generic note is set only when exceptions were logged; a record whose
                    ' warnings came from the company check alone still returns
                    ' ipSuccessWithWarnings, with an empty note on its success row.
                    If nWarnings > 0 Then
                        sImportWarning = "Policy imported with warnings"
                    End If
                End If

            End If


            'update import update header 
            Select Case clsConvert.LOBType
                ' The new header values are read from the converted XSET's policy node, which is
                ' the commercial node for type C.
                Case "C"
                    rsNew = clsConvert.Node("CommlPolicyInfo")
                Case Else
                    rsNew = clsConvert.Node("PolicyInfo")
            End Select

            'Updating the Termination policy record on PolicySummary tab if enable
            If enMatchType = enumPolicyMatchTypes.ExactMatch OrElse enMatchType = enumPolicyMatchTypes.AssignLogicMatch Then
                ' Exact and assign-logic matches update the locked header in place; every other
                ' outcome, including SmartMatch1 and no match, builds a fresh header below.
                rsExisting("Company").Value = mnCompanyGroupID
                If meActivity = enumPolActivity.paRating Then
                    rsExisting("ActivityDesc").Value = "Policy updated from external source"
                Else
                    If bIsDownload = True Then
                        rsExisting("ActivityDesc").Value = "Policy Download"
                    Else
                        rsExisting("ActivityDesc").Value = "Policy Import"
                    End If
                End If

            Else
                ' The fresh header is blank, with PolicyID and PolTrackingID 0, so SavePolicy
                ' creates a new record; Term_PolicyID keeps nTermID, which is still the matched
                ' term for a Link outcome and 0 after the delete or keep reset.
                rsExisting = mclsPolicy.GetPolicyHeader(nBranchID, nInsertClient, 0)
                rsExisting("PolicyID").Value = 0
                rsExisting("Term_PolicyID").Value = nTermID
                rsExisting("PolTrackingID").Value = 0
                rsExisting("Entity_AgencyID").Value = nCreateClient
                rsExisting("Branch_AgencyID").Value = nBranchID
                rsExisting("Client_ProfileID").Value = nInsertClient
                If meActivity = enumPolActivity.paRating Then
                    rsExisting("ActivityDesc").Value = "Policy updated from external source"
                Else
                    If bIsDownload = True Then
                        rsExisting("ActivityDesc").Value = "Policy Download"
                    Else
                        rsExisting("ActivityDesc").Value = "Policy Import"
                    End If
                End If

            End If
            rsExisting("CompanyNAICID").Value = nCompanyNAICID

            ' A cancellation on a matched term keeps the AL3 policy number, because rsNew then
            ' comes from the stored XSET rather than from a conversion.
            rsExisting("PolicyNo").Value = IIf(nTermID > 0 AndAlso clsPolicy.TransactionType = CST_TRANSACTION_TYPE_CANCELLATION, clsPolicy.PolicyNumber, rsNew("PolicyNo").Value)
            rsExisting("EffDt").Value = rsNew("EffDt").Value
            rsExisting("ExpDt").Value = rsNew("ExpDt").Value
            ' A missing or unassignable inception value in the converted data is ignored, so the
            ' header keeps whatever it already had.
            Try
                rsExisting("InceptionDt").Value = rsNew("InceptionDt").Value
            Catch ex As Exception
            End Try
            ' A download activity is stored as an import when the caller marks the call as not a
            ' download; every other activity is stored as given.
            If meActivity = enumPolActivity.paDownload Then
                If bIsDownload = True Then
                    rsExisting("PolActivityID").Value = meActivity
                Else
                    rsExisting("PolActivityID").Value = enumPolActivity.paImport
                End If
            Else
                rsExisting("PolActivityID").Value = meActivity
            End If
            ' The status is computed from today's date against the converted term dates and the
            ' AL3 transaction effective date.
            rsExisting("Status").Value = GetPolicyStatus(clsPolicy.TransactionType, rsNew("EffDt").Value, rsNew("ExpDt").Value, StringToDate(clsPolicy.TransactionEffectiveDate))
            rsExisting("Premium").Value = rsNew("CurTermAmt").Value
            rsExisting("TrnEffTs").Value = StringToDate(clsPolicy.TransactionEffectiveDate)
            ' A contract ID of zero or less is stored as null rather than as a number.
            If clsPolicy.ContractID > 0 Then
                rsExisting("ContractID").Value = clsPolicy.ContractID
            Else : rsExisting("ContractID").Value = System.DBNull.Value
            End If
            rsExisting("ContractNo").Value = clsPolicy.ContractNo
            rsExisting("CoProductCode").Value = clsPolicy.ProductCode
            ' A producer sub-code that is blank or starts with '?' falls back to the matched
            ' header's sub-code, and to null when that is also blank or '?'.
            If clsPolicy.ProducerSubCode.Trim.Length = 0 OrElse clsPolicy.ProducerSubCode.Substring(0, 1) = "?" Then
                ' existing 'ProducerSubCode by bigmatch or cmatch
                If sProdSubcode.Trim = "" OrElse sProdSubcode.Substring(0, 1) = "?" Then
                    rsExisting("ProdSubCode").Value = System.DBNull.Value
                Else
                    rsExisting("ProdSubCode").Value = sProdSubcode
                End If
            Else
                rsExisting("ProdSubCode").Value = clsPolicy.ProducerSubCode 'Policy (.xxx) file
            End If
            ' A FLOOD LOB code is split by line type into FLDP or FLDC before its LOB ID is looked
            ' up.
            If rsNew("LOBCd").Value.ToString.ToUpper.Equals("FLOOD") Then
                If clsConvert.LOBType.Equals("P") Then
                    rsNew("LOBCd").Value = "FLDP"
                Else
                    rsNew("LOBCd").Value = "FLDC"
                End If
            End If
            rsExisting("PolLOBID").Value = mclsPolicy.GetLOBID(CStr(rsNew("LOBCd").Value))
            rsExisting("LOBSubCode").Value = rsNew("LOBSubCd").Value
            rsExisting("PolState").Value = clsConvert.ControllingState
            rsExisting("TrnStatus").Value = clsPolicy.TransactionType
            ' For new business without an inception date, the effective date is used as the
            ' inception date on both the XSET and the header.
            If clsPolicy.TransactionType.Equals(CST_TRANSACTION_TYPE_NEW_BUSINESS) AndAlso IsDBNull(rsExisting("InceptionDt").Value) Then
                rsNew("InceptionDt").Value = rsNew("EffDt").Value
                rsExisting("InceptionDt").Value = rsNew("EffDt").Value
            End If
            ' Without a usable sub-code, the producer is the matched one or the client's. With
            ' one, the producer looked up from the group, contract and sub-code wins, then the
            ' matched producer, then the client's.
            If clsPolicy.ProducerSubCode.Trim.Length = 0 OrElse clsPolicy.ProducerSubCode.Substring(0, 1) = "?" Then
                If nProdEmployeeID > 0 Then ' existing producer employee id by bigmatch or cmatch
                    rsExisting("Prod_EmployeeID").Value = nProdEmployeeID
                Else
                    rsExisting("Prod_EmployeeID").Value = mclsPolicy.GetClientProducerEmployeeID(CInt(rsExisting("Client_ProfileID").Value))
                End If
            Else
                'Assign Producer from new policy SubProducer Code
                If mclsPolicy.GetProdEmployeeID(mnCompanyGroupID, clsPolicy.ContractID, clsPolicy.ProducerSubCode, nTermID) > 0 Then
                    rsExisting("Prod_EmployeeID").Value = mclsPolicy.GetProdEmployeeID(mnCompanyGroupID, clsPolicy.ContractID, clsPolicy.ProducerSubCode, nTermID)
                ElseIf nProdEmployeeID > 0 Then
                    rsExisting("Prod_EmployeeID").Value = nProdEmployeeID
                Else : rsExisting("Prod_EmployeeID").Value = mclsPolicy.GetClientProducerEmployeeID(CInt(rsExisting("Client_ProfileID").Value))
                End If
            End If
            ' The matched CSR is kept; otherwise the client's CSR is used.
            If nCSREmployeeID > 0 Then
                rsExisting("CSR_EmployeeID").Value = nCSREmployeeID
            Else
                rsExisting("CSR_EmployeeID").Value = mclsPolicy.GetClientCSREmployeeID(CInt(rsExisting("Client_ProfileID").Value))
            End If
            If clsPolicy.TransactionType = CST_TRANSACTION_TYPE_RENEWAL Or clsPolicy.TransactionType = CST_TRANSACTION_TYPE_RENEWAL_QUOTE Then
                ' The description carries over only on renewal or renewal quote and only when the
                ' renewal indicator was set on the matched header.
                If bDescRenewalInd = True Then
                    rsExisting("POLDescRenewalInd").Value = bDescRenewalInd
                    If nDescriptionID > 0 Then rsExisting("POLDescriptionID").Value = nDescriptionID
                    If sDescription <> "" Then rsExisting("POLDescription").Value = sDescription
                End If
            End If
            Try
                ' A locked inception date is restored from the matched header, or set to null when
                ' it was empty. A new term that has an inception date gets locked. Assignment
                ' errors are swallowed.
                If bInceptionDtLock = True Then
                    rsExisting("InceptionDtLock").Value = bInceptionDtLock
                    If dtInceptionDt <> "" Then
                        rsExisting("InceptionDt").Value = Convert.ToDateTime(dtInceptionDt)
                    Else
                        rsExisting("InceptionDt").Value = DBNull.Value
                    End If
                ElseIf nTermID = 0 And Not IsDBNull(rsExisting("InceptionDt").Value) Then
                    rsExisting("InceptionDtLock").Value = True
                End If
            Catch ex As Exception
            End Try
            'Assigning Secondary 2,3,4 or 5 Producer(s) if provided by the new policy file
            If IsDBNull(rsExisting("Prod_EmployeeID").Value) = False Then
                ' Lookups that return 0 or a negative ID are stored as null; for example, a client
                ' with no producer gives 0, which becomes a null producer.
                If rsExisting("Prod_EmployeeID").Value <= 0 Then
                    rsExisting("Prod_EmployeeID").Value = System.DBNull.Value
                End If
            End If
            If IsDBNull(rsExisting("CSR_EmployeeID").Value) = False Then
                If rsExisting("CSR_EmployeeID").Value <= 0 Then
                    rsExisting("CSR_EmployeeID").Value = System.DBNull.Value
                End If
            End If

            ' Locked producer and commission values from the matched term are written back over
            ' the new header, so a fresh header for a SMART or Link outcome still inherits them.
            If bCommLockInd1 = True Then
                rsExisting("Prod_CommLockInd1").Value = bCommLockInd1
                If sCommission1 <> "" Then
                    rsExisting("Prod_Commission").Value = sCommission1
                End If
                If sCommType1 <> "" Then
                    rsExisting("Prod_CommType1").Value = sCommType1
                End If
            End If

            If bLock2 = True Then
                rsExisting("Prod_LockInd2").Value = bLock2
                If nProd2EmployeeID > 0 Then
                    rsExisting("Prod_EmployeeID2").Value = nProd2EmployeeID
                End If

                If bCommLockInd2 = True Then
                    rsExisting("Prod_CommLockInd2").Value = bCommLockInd2
                    If sCommission2 <> "" Then
                        rsExisting("Prod_Commission2").Value = sCommission2
                    End If
                    If sCommType2 <> "" Then
                        rsExisting("Prod_CommType2").Value = sCommType2
                    End If
                End If
            End If

            If bLock3 = True Then
                rsExisting("Prod_LockInd3").Value = bLock3
                If nProd3EmployeeID > 0 Then
                    rsExisting("Prod_EmployeeID3").Value = nProd3EmployeeID
                End If

                If bCommLockInd3 = True Then
                    rsExisting("Prod_CommLockInd3").Value = bCommLockInd3
                    If sCommission3 <> "" Then
                        rsExisting("Prod_Commission3").Value = sCommission3
                    End If
                    If sCommType3 <> "" Then
                        rsExisting("Prod_CommType3").Value = sCommType3
                    End If
                End If
            End If

            If bLock4 = True Then
                rsExisting("Prod_LockInd4").Value = bLock4
                If nProd4EmployeeID > 0 Then
                    rsExisting("Prod_EmployeeID4").Value = nProd4EmployeeID
                End If

                If bCommLockInd4 = True Then
                    rsExisting("Prod_CommLockInd4").Value = bCommLockInd4
                    If sCommission4 <> "" Then
                        rsExisting("Prod_Commission4").Value = sCommission4
                    End If
                    If sCommType4 <> "" Then
                        rsExisting("Prod_CommType4").Value = sCommType4
                    End If
                End If
            End If

            If bLock5 = True Then
                rsExisting("Prod_LockInd5").Value = bLock5
                If nProd5EmployeeID > 0 Then
                    rsExisting("Prod_EmployeeID5").Value = nProd5EmployeeID
                End If

                If bCommLockInd5 = True Then
                    rsExisting("Prod_CommLockInd5").Value = bCommLockInd5
                    If sCommission5 <> "" Then
                        rsExisting("Prod_Commission5").Value = sCommission5
                    End If
                    If sCommType5 <> "" Then
                        rsExisting("Prod_CommType5").Value = sCommType5
                    End If
                End If
            End If

            ' Branch, division and department come from the matched header when positive;
            ' otherwise they come from the defaults for the entity and the header's client.
            If nActBranchID > 0 Then
                rsExisting("ActBranchID").Value = nActBranchID
            Else
                rsExisting("ActBranchID").Value = mclsPolicy.GetDefaultBranch( _
                    nCreateClient, CInt(rsExisting("Client_ProfileID").Value))
            End If

            If nDivisionID > 0 Then
                rsExisting("ActDivisionID").Value = nDivisionID
            Else
                rsExisting("ActDivisionID").Value = mclsPolicy.GetDefaultDivision( _
                    nCreateClient, CInt(rsExisting("Client_ProfileID").Value))
            End If

            If nDepartmentID > 0 Then
                rsExisting("ActDepartmentID").Value = nDepartmentID
            Else
                rsExisting("ActDepartmentID").Value = mclsPolicy.GetDefaultDepartment( _
                    nCreateClient, CInt(rsExisting("Client_ProfileID").Value))
            End If

            ' The header changes are committed to the recordset before SavePolicy reads it
            ' together with the XSET.
            rsExisting.Update()

            ' An INMRC package node inside a commercial policy is recoded IMRCX before
            ' serialising; only a top-level INMRC LOB is rejected.
            If Not clsConvert.Node("CommlPackageInfo", "LOBCd='INMRC'") Is Nothing AndAlso _
                Not clsConvert.Node("CommlPackageInfo", "LOBCd='INMRC'").EOF Then
                clsConvert.Node("CommlPackageInfo", "LOBCd='INMRC'").Fields("LOBCd").Value = "IMRCX"
            End If
            XmlData = CPolicyUtility.SerializeXSet(mclsAgency.PolicyConfig.getPolConfig, clsConvert)
            Dim nSaveFlags As MelviVan.enumSavePolicyFlags = 0
            ' UnlockWhenDone is the only save flag set here.
            nSaveFlags = nSaveFlags Or MelviVan.enumSavePolicyFlags.UnlockWhenDone
            Dim clsFields As Collection = mclsPolicy.SavePolicy(XmlData, rsExisting, nSaveFlags, mclsTask, False, False, False)
            ' The first item returned by SavePolicy is the saved header; the success row, the
            ' remark copy, the inception copy and the replace step all read the new
            ' PolicyTrackingID or PolicyID from it.
            rsExisting = CType(clsFields(1), ADODB.Recordset)

            If nUpdatePolicy > 0 Then
                ' The matched term's lock is released only after the save has finished.
                mclsPolicy.CancelPolicyLock(nUpdatePolicy, mnEmployeeID, False)
            End If

            'Insert Activity Record For Succeeded Policy
            mclsActivities.InsertPolicyActivity(mnActivityID, _
                                                "A", _
                                                clsPolicy.PolicyNumber, _
                                                clsPolicy.TransactionType, _
                                                clsPolicy.InsuredFName, _
                                                 CDate(rsNew("EffDt").Value), _
                                                 CInt(IIf(bNewClientCreated, -1, nTermID)), _
                                                 clsConvert.TransDTS, _
                                                 nCompanyNAICID, _
                                                 CInt(rsExisting("PolTrackingID").Value), _
                                                 CData.GetDecimal(rsNew, "NetChangeAmt"), _
                                                 sImportWarning, _
                                                 PhxLibS.enumPolicyActivityType.ipSuccess, _
                                                 mnCompanyGroupID, _
                                                 msName, _
                                                 iMessageNo, _
                                                 iSequenceNo, _
                                                 CPolicyUtility.Al3DateToDate(clsPolicy.ExpirationDate), _
                                                 clsPolicy.ContractNo, _
                                                 clsPolicy.ProducerSubCode)
            If meActivity = enumPolActivity.paDownload Then
                ' Reminder notes are cleared only for download activity on a matched term.
                If nUpdatePolicy > 0 Then
                    ClearReminderOnDownload(nUpdatePolicy)
                End If
            End If
            'CopyInternalRemarks
            If nTrackingID > 0 Then
                ' Remarks are copied from the matched tracking row to the new one; the final
                ' argument is True only for exact and assign-logic matches.
                If enMatchType = enumPolicyMatchTypes.ExactMatch OrElse enMatchType = enumPolicyMatchTypes.AssignLogicMatch Then
                    mclsPolicy.CopyInternalRemarks(nTrackingID, CInt(rsExisting("PolTrackingID").Value), True)
                Else
                    mclsPolicy.CopyInternalRemarks(nTrackingID, CInt(rsExisting("PolTrackingID").Value), False)
                End If
            End If
            'CopyInceptionDt
            mclsPolicy.CopyInceptionDt(CInt(rsExisting("PolTrackingID").Value))
            'Delete the Old Policy
            If sSMARTMatch = "DeleteOldPolicy" And nDeleteTermID > 0 Then
                bLockFound = mclsPolicy.LockPolicy(nDeleteTermID, mnEmployeeID, _
                    sExceptionMessage, iUserID)
                If bLockFound = False Then
                    'Insert Activity Record For Failed Policy 
                    'This check only needed for policy delete process, can not  check this check at the beginning
                    mclsActivities.InsertPolicyActivity(mnActivityID, _
                                                        sEmpty, _
                                                        clsPolicy.PolicyNumber, _
                                                        clsPolicy.TransactionType, _
                                                        clsPolicy.InsuredFName, _
                                                        CPolicyUtility.Al3DateToDate(clsPolicy.EffectiveDate), _
                                                        0, _
                                                        CPolicyUtility.Al3DateToDate(clsPolicy.TransactionEffectiveDate), _
                                                        nCompanyNAICID, _
                                                        nTrackingID, _
                                                        CPolicyUtility.Al3CurrencyToDecimal(clsPolicy.NetChangeAmount), _
                                                        "Matched Policy is already locked! Could not process delete. New Policy was still able to import.", _
                                                        PhxLibS.enumPolicyActivityType.ipFail, _
                                                        mnCompanyGroupID, _
                                                        msName, _
                                                        iMessageNo, _
                                                        iSequenceNo, _
                                                        CPolicyUtility.Al3DateToDate(clsPolicy.ExpirationDate), _
                                                        clsPolicy.ContractNo, _
                                                        clsPolicy.ProducerSubCode)
                Else
                    nUpdatePolicy = nDeleteTermID
                    ' The locked old term is replaced by the newly saved policy ID and then
                    ' unlocked.
                    mclsPolicy.ReplacePolicy(nUpdatePolicy, CInt(rsExisting("PolicyID").Value), 1)
                    mclsPolicy.CancelPolicyLock(nUpdatePolicy, mnEmployeeID, False)
                End If
            End If
            ' Warnings counted anywhere in the run, including the missing-number and company
            ' warnings, turn success into success with warnings.
            If nWarnings = 0 Then
                Return enumImportAL3PolicyResults.ipSuccess
            Else
                Return enumImportAL3PolicyResults.ipSuccessWithWarnings
            End If
        Catch clsEx As Exception
            ' Unexpected errors undo what this call holds: the term lock and, with DPA off, the
            ' new client. They are then logged as a failure with the exception text and a tracking
            ' ID of 0.
            If nUpdatePolicy > 0 Then
                mclsPolicy.CancelPolicyLock(nUpdatePolicy, mnEmployeeID, False)
            End If
            If bNewClientCreated And flagDPAEnabled = False Then
                mclsPolicy.RollbackClientInsert(nInsertClient)
            End If
            'Insert Activity Record For Failed Policy
            mclsActivities.InsertPolicyActivity(mnActivityID, _
                                                "A", _
                                                clsPolicy.PolicyNumber, _
                                                clsPolicy.TransactionType, _
                                                clsPolicy.InsuredFName, _
                                                CPolicyUtility.Al3DateToDate(clsPolicy.EffectiveDate), _
                                                0, _
                                                CPolicyUtility.Al3DateToDate(clsPolicy.TransactionEffectiveDate), _
                                                nCompanyNAICID, _
                                                0, _
                                                CPolicyUtility.Al3CurrencyToDecimal(clsPolicy.NetChangeAmount), _
                                                clsEx.Message, _
                                                PhxLibS.enumPolicyActivityType.ipFail, _
                                                mnCompanyGroupID, _
                                                msName, _
                                                iMessageNo, _
                                                iSequenceNo, _
                                                CPolicyUtility.Al3DateToDate(clsPolicy.ExpirationDate), _
                                                clsPolicy.ContractNo, _
                                                clsPolicy.ProducerSubCode)
            Return enumImportAL3PolicyResults.ipProcessingError

        End Try


    End Function
    ''' <summary>
    ''' Reads the QMProcessing column from the company download procedure for the entity, with a
    ''' filter text such as GROUP_ProfileID = 12 for group 12. The first row decides, and no rows
    ''' means True. Errors are rethrown.
    ''' </summary>
    Public Function GetQMProcessing(ByVal entityID As Integer, ByVal groupID As Integer) As Boolean
        Dim sTask As String = String.Empty
        Dim clsCmd As New SqlCommand
        Dim oDB As MelviVan.CDatabase = mclsAgency.DatabaseProxy
        Dim sFilter As String = "GROUP_ProfileID = " & groupID.ToString
        With clsCmd
            sTask = "Building command object"
            .CommandText = "sADM_CompanyDownload_GET"
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@EntityID", SqlDbType.Int)
            .Parameters(.Parameters.Count - 1).Value = entityID
            .Parameters.Add("@sFilter", SqlDbType.VarChar, 500)
            .Parameters(.Parameters.Count - 1).Value = sFilter

        End With

        sTask = "Executing SQL"
        Try
            Using clsRdr As SqlDataReader = oDB.ExecuteReader(clsCmd)
                If (clsRdr.Read()) Then
                    Return CBool(clsRdr("QMProcessing"))
                Else
                    Return True
                End If
            End Using

        Catch ex As Exception
            Throw ex

        End Try
    End Function
    ''' <summary>
    ''' Runs the reminder-clearing procedure for the policy; any failure is rethrown with the method
    ''' name added to the message.
    ''' </summary>
    Private Sub ClearReminderOnDownload(ByVal nPolicyID As Integer)
        Try
            Using clsCmd As New SqlCommand(CST_SP_CLEAR_REMINDER_NOTE)
                With clsCmd
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add(New SqlParameter("@PolicyID", nPolicyID))
                    mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCmd)
                End With
            End Using
        Catch ex As Exception
            Throw New Exception("CPolicyImportLogic.ClearReminderOnDownload: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Diverts a record to Download Entity Assignment. It writes a failure activity row, flags
    ''' every download manager, moves the source file to a dated Error folder, saves the AL3 text as
    ''' an .entity file, and stores the assignment row. It returns ipVerificationError when all of
    ''' this succeeds and ipProcessingError on any failure.
    ''' </summary>
    Public Function ProcessMultipleEntityDownload(ByVal clsPolicy As ZENNEZO.CAL3PolicyInfo, _
                                                  ByVal iEntityID As Integer, _
                                                  Optional ByVal sFailedReason As String = "") As enumImportAL3PolicyResults

        Dim iMessageNo As Integer = Integer.Parse(clsPolicy.MessageNumber)
        Dim iSequenceNo As Integer = Integer.Parse(clsPolicy.SequenceNumber)
        Dim sCSETID As String
        Dim sWriterCompCode As String
        Dim sWriterCompCSET As String
        Dim nWriterCompBranchID As Integer
        Dim sMultipleEntityFilename As String
        Dim sDirectory As String = ""
        Dim sSubdir As String = ""

        ' With no source file, the Error\yyyyMMdd folder sits under the agency directory.
        ' Otherwise it sits beside the source folder through ..\Error, so a file in Download\In
        ' goes to Download\Error\ followed by today's date.
        If msFileName = "" Then
            sSubdir = "Error\" & Date.Today.ToString("yyyyMMdd")
            sMultipleEntityFilename = System.IO.Path.GetFullPath(System.IO.Path.Combine(mclsAgency.AgencyDirectory, sSubdir))
        Else
            sDirectory = System.IO.Path.GetDirectoryName(msFileName)
            sSubdir = "..\Error\" & Date.Today.ToString("yyyyMMdd")
            sMultipleEntityFilename = System.IO.Path.GetFullPath(System.IO.Path.Combine(sDirectory, sSubdir))
        End If
        ' A missing name is generated from the time (hh is the 12-hour field), the group ID and
        ' _Import. It is written back to the field, so later activity rows from this instance use
        ' it too.
        If msName = "" Then
            msName = Date.Now.ToString("yyyyMMddhhmmss") & "_" & mnCompanyGroupID.ToString & "_Import"
        End If

        sWriterCompCode = ""
        sWriterCompCSET = ""
        Dim nEntityID As Integer
        Try

            ' The writer company's code and branch ID come from these two lookups; the branch ID
            ' is what the activity row below receives.
            sCSETID = mclsPolicy.GetCompanyCSETID(mnCompanyGroupID, iEntityID, _
                                                          sWriterCompCSET)

            mclsPolicy.GetCompanyNAICID(iEntityID, mnCompanyGroupID, _
                                        sWriterCompCSET, _
                                        nEntityID, nWriterCompBranchID, _
                                        sWriterCompCode)

            ' With no reason from Process, the generic unknown entity or branch reason is used.
            If sFailedReason = "" Then
                sFailedReason = "Policy has an unknown Entity or Branch."
            End If

            mclsActivities.InsertPolicyActivity(mnActivityID, _
                                             "A", _
                                             clsPolicy.PolicyNumber, _
                                             clsPolicy.TransactionType, _
                                             clsPolicy.InsuredFName, _
                                             CPolicyUtility.Al3DateToDate(clsPolicy.EffectiveDate), _
                                             0, _
                                             CPolicyUtility.Al3DateToDate(clsPolicy.TransactionEffectiveDate), _
                                             nWriterCompBranchID, _
                                             0, _
                                             CPolicyUtility.Al3CurrencyToDecimal(clsPolicy.NetChangeAmount), _
                                             sFailedReason & " This policy is moved to Download Entity Assignment.", _
                                             PhxLibS.enumPolicyActivityType.ipFail, _
                                             mnCompanyGroupID, _
                                             msName, _
                                             iMessageNo, _
                                             iSequenceNo, _
                                             CPolicyUtility.Al3DateToDate(clsPolicy.ExpirationDate), _
                                             clsPolicy.ContractNo, _
                                             clsPolicy.ProducerSubCode)
            Try
                ' A reminder failure is rethrown and then caught by the outer handler, so the
                ' activity row already exists while the file move and assignment row are skipped.
                Me.SetDownloadManagerReminder(mnEmployeeID)
            Catch ex As Exception
                Throw New Exception("Download Manager Reminder creation failed.", ex)
            End Try
            ' CombineFileName replaces invalid characters in the policy number, so the policy
            ' number cannot break the folder or file name.
            Dim sMultipleEntityFilew As String = CombineFileName(sMultipleEntityFilename, msName & ".entity." & clsPolicy.PolicyNumber)
            If sMultipleEntityFilename <> "" Then
                If IO.Directory.Exists(sMultipleEntityFilename) = False Then IO.Directory.CreateDirectory(sMultipleEntityFilename)
                If IO.File.Exists(msFileName) Then
                    IO.File.Copy(msFileName, sMultipleEntityFilename & "\" & msName & ".error", True)
                    IO.File.Delete(msFileName)

                End If
                CPolicyUtility.SaveStringToFile(clsPolicy.AL3Data, sMultipleEntityFilew)
            End If
            ' ipVerificationError is returned only when the assignment procedure reports success.
            If Not Me.SaveMultipleEntityDownload(clsPolicy, sMultipleEntityFilew) Then
                Return enumImportAL3PolicyResults.ipProcessingError
            End If
            Return enumImportAL3PolicyResults.ipVerificationError
        Catch ex As Exception
            Return enumImportAL3PolicyResults.ipProcessingError
        End Try

    End Function
    ''' <summary>
    ''' Replaces every character that is invalid in a file name with an underscore, then joins the
    ''' result to the folder; for example, folder E and name a.entity.X/1 give E\a.entity.X_1.
    ''' </summary>
    Private Shared Function CombineFileName(ByVal sFolder As String, ByVal sFileName As String) As String
        For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
            sFileName = sFileName.Replace(c, "_"c)
        Next
        Return System.IO.Path.Combine(sFolder, sFileName)
    End Function
    ''' <summary>
    ''' One command object is reused for every manager. Only the EmployeeID value changes per row
    ''' read from the manager procedure, and CreatedBy stays the importing employee.
    ''' </summary>
    Private Sub SetDownloadManagerReminder(ByVal iCreatedBy As Integer)
        Using clsCmd1 As New SqlCommand(CST_SP_SET_DOWNLOAD_MGR_REMINDER)
            Dim param1 As New SqlParameter("@EmployeeID", SqlDbType.Int)
            Dim param2 As New SqlParameter("@NoteID", SqlDbType.Int)
            param2.Direction = ParameterDirection.Output
            With clsCmd1
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(param1)
                .Parameters.Add(New SqlParameter("@CreatedBy", iCreatedBy))
                .Parameters.Add(param2)
            End With
            Using clsCmd2 As New SqlCommand(CST_SP_GET_DOWNLOAD_MGRS)
                clsCmd2.CommandType = CommandType.StoredProcedure

                Dim rdr As SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(clsCmd2)
                Using rdr
                    While rdr.Read()
                        'get the list of download managers and set the Note for them
                        param1.Value = CInt(CData.GetShort(rdr, "EmployeeID"))
                        mclsAgency.DatabaseProxy.ExecuteNonQuery(clsCmd1)
                    End While
                End Using
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Runs the LOB XSET ID procedure for a stored XSET header. Each result set replaces the
    ''' previous one, so the recordset returned holds the last result set. Any error returns the
    ''' empty recordset created at the start.
    ''' </summary>
    Private Function GetProtectedXSetIDs(ByVal XSETHeaderID As Integer, ByVal sLOB As String) As ADODB.Recordset
        Dim rs As New ADODB.Recordset
        Try
            Dim clsCmd As SqlClient.SqlCommand
            clsCmd = New SqlClient.SqlCommand
            With clsCmd
                .CommandType = CommandType.StoredProcedure
                .CommandText = CST_SP_GET_LOB_XSETIDS
                .Parameters.Add("@XSETHeaderID", SqlDbType.Int)
                .Parameters("@XSETHeaderID").Value = XSETHeaderID

                .Parameters.Add("@LOB", SqlDbType.VarChar, 10)
                .Parameters("@LOB").Value = sLOB
            End With

            Dim rdr As SqlClient.SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader(clsCmd)
            Using dr As IDataReader = rdr
                Do
                    rs = MelviVan.CADOConverter.DataReaderToRecordset(dr)
                Loop While dr.NextResult
            End Using
            clsCmd.Dispose()
            clsCmd = Nothing
            rdr.Close()
            rdr = Nothing
        Catch ex As Exception
        End Try
        Return rs

    End Function

    ''' <summary>
    ''' Stores the diverted record for entity assignment with the group, contract, insured, policy,
    ''' file and term details. The Success column of the last row read decides the result: 1 gives
    ''' True, and no rows, any other value or any exception gives False.
    ''' </summary>
    Private Function SaveMultipleEntityDownload(ByVal clsPolicy As ZENNEZO.CAL3PolicyInfo, ByVal sFilename As String) As Boolean

        Dim iSuccess As Integer
        Dim bReturn As Boolean
        Dim rdr As SqlClient.SqlDataReader
        Try
            Dim clsCmd As SqlClient.SqlCommand
            clsCmd = New SqlClient.SqlCommand
            With clsCmd
                .CommandType = CommandType.StoredProcedure
                .CommandText = CST_SP_SAVE_MULT_ENTITY_DL
                .Parameters.Add("@Group_ProfileID", SqlDbType.Int)
                .Parameters("@Group_ProfileID").Value = mnCompanyGroupID
                .Parameters("@Group_ProfileID").Direction = ParameterDirection.Input

                .Parameters.Add("@CompanyGroupCode", SqlDbType.VarChar, 20)
                .Parameters("@CompanyGroupCode").Value = msCompanyGroupCode
                .Parameters("@CompanyGroupCode").Direction = ParameterDirection.Input

                .Parameters.Add("@ContractNumber", SqlDbType.VarChar, 15)
                .Parameters("@ContractNumber").Value = clsPolicy.ContractNo
                .Parameters("@ContractNumber").Direction = ParameterDirection.Input

                .Parameters.Add("@InsuredName", SqlDbType.VarChar, 60)
                .Parameters("@InsuredName").Value = clsPolicy.InsuredFName
                .Parameters("@InsuredName").Direction = ParameterDirection.Input

                .Parameters.Add("@PolicyNumber", SqlDbType.VarChar, 30)
                .Parameters("@PolicyNumber").Value = clsPolicy.PolicyNumber
                .Parameters("@PolicyNumber").Direction = ParameterDirection.Input

                .Parameters.Add("@FileName", SqlDbType.VarChar, 255)
                .Parameters("@FileName").Value = sFilename
                .Parameters("@FileName").Direction = ParameterDirection.Input

                .Parameters.Add("@EffectiveDate", SqlDbType.DateTime)
                .Parameters("@EffectiveDate").Value = CPolicyUtility.Al3DateToDate(clsPolicy.EffectiveDate)
                .Parameters("@EffectiveDate").Direction = ParameterDirection.Input

                .Parameters.Add("@ExpirationDate", SqlDbType.DateTime)
                .Parameters("@ExpirationDate").Value = CPolicyUtility.Al3DateToDate(clsPolicy.ExpirationDate)
                .Parameters("@ExpirationDate").Direction = ParameterDirection.Input

                .Parameters.Add("@ProducerSubCode", SqlDbType.VarChar, 30)
                .Parameters("@ProducerSubCode").Value = clsPolicy.ProducerSubCode
                .Parameters("@ProducerSubCode").Direction = ParameterDirection.Input

            End With

            rdr = mclsAgency.DatabaseProxy.ExecuteReader(clsCmd)
            While rdr.Read()
                'after saving get the result
                iSuccess = CInt(rdr("Success"))
            End While
            clsCmd.Dispose()
            clsCmd = Nothing
            rdr.Close()
            rdr = Nothing
            If iSuccess = 1 Then
                bReturn = True
            Else
                bReturn = False
            End If
        Catch ex As Exception
            bReturn = False
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' The transaction type decides first: XLC is always cancelled; XLN and REI take their status
    ''' only once today reaches the transaction effective date; and the three quote types map to
    ''' their quote codes. Anything else is dated from the term: for example, today past expiry
    ''' gives I, today inside the term gives A, and today before the effective date gives F.
    ''' </summary>
    Public Function GetPolicyStatus(ByVal sTransactionType As String, ByVal dtEffectiveDate As DateTime, ByVal dtExpirationDate As DateTime, ByVal dtTransEffDate As DateTime) As String
        If sTransactionType = CST_TRANSACTION_TYPE_CANCELLATION Then
            Return CST_POLICY_STATUS_CANCELLED
        ElseIf sTransactionType = CST_TRANSACTION_TYPE_NCANCELLATION And Date.Today >= dtTransEffDate Then
            Return CST_POLICY_STATUS_CANCELLED
        ElseIf sTransactionType = CST_TRANSACTION_TYPE_NEW_BUSINESS_QUOTE Then
            Return CST_POLICY_STATUS_NEW_BUSINESS_QUOTE
        ElseIf sTransactionType = CST_TRANSACTION_TYPE_POLICY_CHANGE_QUOTE Then
            Return CST_POLICY_STATUS_POLICY_CHANGE_QUOTE
        ElseIf sTransactionType = CST_TRANSACTION_TYPE_RENEWAL_QUOTE Then
            Return CST_POLICY_STATUS_RENEWAL_QUOTE
        ElseIf sTransactionType = CST_TRANSACTION_TYPE_REINSTATEMENT And Date.Today >= dtTransEffDate Then
            Return CST_POLICY_STATUS_ACTIVE
        Else : If Date.Today > dtExpirationDate Then
                Return CST_POLICY_STATUS_INACTIVE
            ElseIf Date.Today >= dtEffectiveDate AndAlso Date.Today <= dtExpirationDate Then
                Return CST_POLICY_STATUS_ACTIVE
            ElseIf Date.Today < dtEffectiveDate Then
                Return CST_POLICY_STATUS_FUTURE
            Else : Return ""
            End If
        End If
    End Function
    ''' <summary>
    ''' Writes one activity row per exception in the one-based collection and adds to the caller's
    ''' ByRef counters. Warnings become warn rows, fatal exceptions become debug rows, and errors
    ''' become fail rows. It returns False if writing stops with an exception.
    ''' </summary>
    Private Function LogPolicyExceptions(ByVal colExceptions As CExceptionCollection, ByVal clsPolicy As CAL3PolicyInfo, ByVal nCompanyNAICId As Integer, ByRef nErrors As Integer, ByRef nWarning As Integer, ByRef nDebug As Integer) As Boolean
        'Insert an activity for each exception object in the collection.
        Try

            Dim clsException As CException
            Dim eActivityType As enumPolicyActivityType

            Dim iMessageNo As Integer = Integer.Parse(clsPolicy.MessageNumber)
            Dim iSequenceNo As Integer = Integer.Parse(clsPolicy.SequenceNumber)

            For i As Integer = 1 To colExceptions.Count
                clsException = colExceptions.Item(i)


                Select Case clsException.Severity
                    Case CException.enumExceptionSeverity.exWarning
                        eActivityType = PhxLibS.enumPolicyActivityType.ipWarn
                        nWarning = nWarning + 1
                    Case CException.enumExceptionSeverity.exFatal
                        eActivityType = PhxLibS.enumPolicyActivityType.ipDebug
                        nDebug = nDebug + 1
                    Case CException.enumExceptionSeverity.exError
                        eActivityType = PhxLibS.enumPolicyActivityType.ipFail
                        nErrors = nErrors + 1
                End Select


                mclsActivities.InsertPolicyActivity(mnActivityID, _
                                                    "", _
                                                    clsPolicy.PolicyNumber, _
                                                    clsPolicy.TransactionType, _
                                                    clsPolicy.InsuredFName, _
                                                    CPolicyUtility.Al3DateToDate(clsPolicy.EffectiveDate), _
                                                    0, _
                                                    CPolicyUtility.Al3DateToDate(clsPolicy.TransactionEffectiveDate), _
                                                    nCompanyNAICId, _
                                                    0, _
                                                    CPolicyUtility.Al3CurrencyToDecimal(clsPolicy.NetChangeAmount), _
                                                    clsException.Description, _
                                                    eActivityType, _
                                                    mnCompanyGroupID, _
                                                    msName, _
                                                    iMessageNo, _
                                                    iSequenceNo, _
                                                    CPolicyUtility.Al3DateToDate(clsPolicy.ExpirationDate), _
                                                    clsPolicy.ContractNo, _
                                                    clsPolicy.ProducerSubCode)
            Next

            Return True 'success
        Catch clsEx As Exception
            Return False 'failure
        End Try

    End Function

    ''' <summary>
    ''' Accepts YYMMDD or YYYYMMDD and rebuilds it as month/day/year, parsed with the invariant
    ''' culture; for example, YYMMDD becomes MM/DD/YY. Any other length, including empty, gives today.
    ''' </summary>
    Public Shared Function StringToDate(ByVal sDate As String) As Date
        If Len(sDate) = 6 Then
            Return Date.Parse(Mid(sDate, 3, 2) & "/" & Mid(sDate, 5, 2) & "/" & Mid(sDate, 1, 2), Globalization.CultureInfo.InvariantCulture)
        ElseIf Len(sDate) = 8 Then
            Return Date.Parse(Mid(sDate, 5, 2) & "/" & Mid(sDate, 7, 2) & "/" & Mid(sDate, 1, 4), Globalization.CultureInfo.InvariantCulture)
        Else
            Return Date.Today
        End If
    End Function

    ''' <summary>
    ''' Runs sADM_IsProgressive for the profile; a scalar greater than 0 means true. A failure is
    ''' rethrown with the step that was running and the original exception.
    ''' </summary>
    Private Function IsProgressive(ByVal CompanyProfileID As Long) As Boolean
        Dim sTask As String = String.Empty

        Try
            Dim clsCmd As New SqlCommand
            With clsCmd

                sTask = "Building command object"
                .CommandText = "sADM_IsProgressive"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@ProfileID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = CompanyProfileID
            End With

            sTask = "Executing SQL"
            Dim entityID As Long = CLng(mclsAgency.DatabaseProxy.ExecuteScalar(clsCmd))
            Return (entityID > 0)
        Catch clsEx As Exception
            Throw New Exception("CPolicyImportLogic.IsProgressive: Unable to determine if a policy is Progressive:" & vbCrLf & _
                sTask & vbCrLf & clsEx.ToString(), clsEx)
        End Try
    End Function

    ''' <summary>
    ''' Returns the premium from the policy joined to its tracking rows for the policy number,
    ''' sorted newest first by TrnTS, so the first row read is the latest. No rows gives 0, and
    ''' lookup errors are rethrown.
    ''' </summary>
    Private Function GetPolPremium(ByVal sPolNumber As String) As Decimal

        Dim sparameters(0) As String
        Dim vParameters(0) As Object

        sparameters(0) = "@sPolNumber"
        vParameters(0) = sPolNumber


        Try
            Using rdr As SqlDataReader = mclsAgency.DatabaseProxy.ExecuteReader("select Premium from Policy P Inner Join PolTracking PT on P.PolicyID = PT.PolicyID where PolicyNo = @sPolNumber Order by PT.TrnTS desc", sparameters, vParameters)
                If rdr.Read Then
                    Return CType(rdr.Item("Premium"), Decimal)
                Else
                    Return 0D
                End If
            End Using
        Catch ex As Exception
            Throw New Exception("Unable to find premium for PolNumber ''" & vbCrLf & ex.ToString, ex)
        End Try

    End Function
End Class
