Imports System.Text
Imports PhxLibS
Imports MelviVan
Imports ZENNEZO
Imports System.Data.SqlClient
Imports System.IO

Partial Public Class CPolicy

    ''' <summary>
    ''' This is instance state that the policy-object import passes on to primary processors. The
    ''' file import resets it to False and the message-string import sets it to True, so a later
    ''' call inherits whichever value was set last.
    ''' </summary>
    Private mbBypassDPA As Boolean
    ''' <summary>
    ''' Imports a single policy/contract from an AL3 file
    ''' </summary>
    ''' <param name="sInputFile">Path to the full AL3 input file</param>
    ''' <param name="iGroupProfileID">GroupProfileId of the parent company of the policy/contract in the input file</param>
    ''' <param name="clsTask">Allows progress reporting</param>
    ''' <param name="clsActivities">Log to be populated with information as the import is performed. Will only be used for errors in the parsing of the input file, not in the actual processing of the policy/contract</param>
    ''' <param name="iParentActivityID">Log entries may be inserted as children of another activity. This parameter allows the caller to indicate a parent actityID for this function</param>
    ''' <param name="sArchiveFolder">Folder to archive the input file in once the file has been processed (if Nothing or empty string the file will be deleted)</param>
    ''' <param name="sErrorFolder">Folder to archive the input file in if errors or warnings were detected during processing (if Nothing or empty string the file will not be moved)</param>
    ''' <param name="eActivityStatus">specifies whether to perform full import or partial import based on passed in action.</param>
    Public Function ImportAL3PolicyFile(ByVal sInputFile As String, _
                                        ByVal iGroupProfileID As Integer, _
                                        ByVal clsTask As ITaskStatusNotify, _
                                        Optional ByVal clsActivities As CActivities = Nothing, _
                                        Optional ByVal iParentActivityID As Integer = 0, _
                                        Optional ByVal sArchiveFolder As String = "", _
                                        Optional ByVal sErrorFolder As String = "", _
                                        Optional ByVal iEntityID As Integer = 0, _
                                        Optional ByVal iBranchID As Integer = 0, _
                                        Optional ByVal eActivityStatus As enumPolActivity = enumPolActivity.paImport, _
                                        Optional ByVal bIsDownload As Boolean = False) As enumImportAL3PolicyFileResults

        Dim clsAL3Archive As New CAL3ArchiveInfo
        Dim eResult As enumImportAL3PolicyFileResults
        Dim eLoadResults As CAL3ArchiveInfo.eAL3LoadResult

        Dim iParseErrors As Integer = 0     'Number of policies that could not be parsed
        Dim iProcessingErrors As Integer = 0 'Number of policies that encountered errors during processing (but were still imported with some transactions)
        Dim iImportedPolicies As Integer = 0    'Count of policies that processed successfully (no matter how many transactions imported)
        Dim iProcessedPolicies As Integer = 0   'Number of policies that have been processed (success or oherwise)
        Dim iNumWarnings As Integer = 0
        Dim bAborted As Boolean = False     'True if the file has been aborted by the user

        mbBypassDPA = False

        If clsActivities Is Nothing Then
            clsActivities = New CActivities(Me.mclsAgency)
        End If

        'If there's an output archive folder then archive the input file
        If Not String.IsNullOrEmpty(sArchiveFolder) Then

            'If there's an archive folder and it doesn't exist then create it
            If Not Directory.Exists(sArchiveFolder) Then
                Directory.CreateDirectory(sArchiveFolder)
            End If
            'Copy the input file to the archive file
            IO.File.Copy(sInputFile, IO.Path.Combine(sArchiveFolder, IO.Path.GetFileName(sInputFile)), True)
        End If

        'If there's an error folder and it doesn't exist then create it
        If Not String.IsNullOrEmpty(sErrorFolder) Then
            ' The error folder is created up front because ExamineImportFileValidity and the
            ' per-policy saves below write into it.
            If Not Directory.Exists(sErrorFolder) Then
                Directory.CreateDirectory(sErrorFolder)
            End If
        End If

        'Work in a temp directory so that we can leave the input file where we found it (it may be locked if the process manager is running via the control panel...)
        Dim sTempInput As String = System.IO.Path.Combine(System.IO.Path.GetTempPath, System.Guid.NewGuid.ToString & System.IO.Path.GetFileName(sInputFile))
        ' Parsing runs on a private copy of the input file. The GUID prefix keeps two imports of
        ' files with the same name from sharing one temp path. The copy is deleted right after
        ' loading, before any policy is imported.
        System.IO.File.Copy(sInputFile, sTempInput, True)
        ' Status text is pipe-delimited and starts with a phase number. Phase 1 is used while
        ' verifying, phase 2 carries processed and total counts while importing, and phase 3
        ' carries a result code at the end.
        SetTaskStatus(clsTask, "1|Verifying input file")
        eLoadResults = clsAL3Archive.Load(sTempInput)
        System.IO.File.Delete(sTempInput)

        ExamineImportFileValidity(iGroupProfileID, iParentActivityID, eLoadResults, clsAL3Archive, clsTask, clsActivities, sInputFile, sErrorFolder)

        Dim iPolicyCount As Integer = clsAL3Archive.PolicyCount

        'Import all policies (until there are no more"
        SetTaskStatus(clsTask, "2|" & iProcessedPolicies.ToString & "|" & iPolicyCount.ToString & "|Importing policies")
        For iFileCounter As Integer = 1 To clsAL3Archive.Files.Count
            Dim clsFile As CAL3FileInfo = clsAL3Archive.Files.Item(iFileCounter)
            For iPolicyCounter As Integer = 1 To clsFile.Policies.Count
                Dim clsPolicy As CAL3PolicyInfo = clsFile.Policies.Item(iPolicyCounter)

                ' The abort flag is checked before each policy. The policy in hand is skipped and
                ' logged as aborted, and the policies after it get no log entry. The file loop is
                ' exited as well, at its bottom.
                If Not clsTask Is Nothing Then
                    If clsTask.AbortRequests > 0 Then
                        bAborted = True
                    End If
                End If

                If bAborted Then
                    clsActivities.InsertPolicyActivity(iParentActivityID, "Abort", clsPolicy.PolicyNumber, clsPolicy.TransactionType, clsPolicy.InsuredFName, Al3DateToDate(clsPolicy.EffectiveDate), 0, Al3DateToDate(clsPolicy.TransactionEffectiveDate), 0, 0, Al3CurrencyToDecimal(clsPolicy.NetChangeAmount), "Import process aborted by user. Policy not imported", enumPolicyActivityType.ptWarning, iGroupProfileID, System.IO.Path.GetFileName(clsFile.FilePath), Integer.Parse(clsPolicy.MessageNumber), Integer.Parse(clsPolicy.SequenceNumber), Al3DateToDate(clsPolicy.ExpirationDate), clsPolicy.ContractNo, clsPolicy.ProducerSubCode)
                    Exit For
                End If
                'Report task status
                SetTaskStatus(clsTask, "2|" & iProcessedPolicies.ToString & "|" & iPolicyCount.ToString & "|" & GetCompanyGroupName(GetCompanyGroupCSET(iGroupProfileID)).Trim() & ": Processing policy #" & clsPolicy.PolicyNumber)

                ' Invalid policies were already logged in ExamineImportFileValidity. Here they are
                ' only counted, and their data is saved with an ".invalid" suffix.
                If clsPolicy.IsValid Then
                    'Verification of the AL3 file succeeded, so import away
                    Select Case ImportAL3Policy(clsPolicy, iGroupProfileID, clsActivities, iParentActivityID, Nothing, False, sInputFile, iEntityID, iBranchID, eActivityStatus, bIsDownload)
                        Case enumImportAL3PolicyResults.ipSuccess
                            iImportedPolicies += 1
                        Case enumImportAL3PolicyResults.ipSuccessWithWarnings
                            iImportedPolicies += 1
                            iNumWarnings += 1
                        Case Else
                            iProcessingErrors += 1
                            'Archive the erronous AL3 trxs to the error folder
                            Call SaveStringToFile(clsPolicy.AL3Data, System.IO.Path.Combine(sErrorFolder, System.IO.Path.GetFileName(clsFile.FilePath) & ".error"))
                    End Select
                Else
                    iParseErrors += 1
                    'Archive the erronous AL3 trxs to the error folder
                    Call SaveStringToFile(clsPolicy.AL3Data, System.IO.Path.Combine(sErrorFolder, System.IO.Path.GetFileName(clsFile.FilePath) & ".invalid"))
                End If

                ' Valid and invalid policies are counted alike. The aborted policy is not counted.
                iProcessedPolicies += 1
                SetTaskStatus(clsTask, "2|" & iProcessedPolicies.ToString & "|" & iPolicyCount.ToString & "|Processed policy #" & clsPolicy.PolicyNumber)
            Next iPolicyCounter

            If bAborted Then
                Exit For
            End If

        Next iFileCounter

        '*** Finally, delete the input file if there's no output archive folder, archive it after processing if requested
        If String.IsNullOrEmpty(sArchiveFolder) Then
            ' File.Delete does not throw when the file is already gone, which is the case if
            ' ExamineImportFileValidity moved it to the error folder.
            System.IO.File.Delete(sInputFile)
        Else
            ' The archive copy was made before parsing, so the original is removed here as well.
            ' Either way, the input file does not remain in its source folder.
            If File.Exists(sInputFile) Then
                File.Delete(sInputFile)
            End If
        End If

        'Count up warnings if no parse errors
        If iParseErrors = 0 Then
            For iExceptionCounter As Integer = 1 To clsAL3Archive.GetErrorMessages.Count
                Select Case clsAL3Archive.GetErrorMessages.Item(iExceptionCounter).Severity
                    Case CException.enumExceptionSeverity.Error, CException.enumExceptionSeverity.Critical
                        iProcessingErrors += 1
                    Case CException.enumExceptionSeverity.Warning
                        iNumWarnings += 1
                End Select
            Next iExceptionCounter
        End If

        ' The order of these tests matters, and an abort wins over any counts. For example, 5
        ' imported with 0 errors and 2 warnings gives ipfSuccessAllProcessedHasWarnings. 5
        ' imported with 1 parse error gives ipfSuccessSomeProcessed. 0 imported with only invalid
        ' policies gives ipfVerificationError. 0 imported with any processing error gives
        ' ipfProcessingError.
        If bAborted Then
            eResult = enumImportAL3PolicyFileResults.ipfImportAborted
        ElseIf iImportedPolicies > 0 AndAlso
            iProcessingErrors = 0 AndAlso
            iParseErrors = 0 AndAlso
            iNumWarnings = 0 Then
            eResult = enumImportAL3PolicyFileResults.ipfSuccessAllProcessed
        ElseIf iImportedPolicies > 0 AndAlso
            iProcessingErrors = 0 AndAlso
            iParseErrors = 0 AndAlso
            iNumWarnings > 0 Then
            eResult = enumImportAL3PolicyFileResults.ipfSuccessAllProcessedHasWarnings
        ElseIf iImportedPolicies > 0 Then
            eResult = enumImportAL3PolicyFileResults.ipfSuccessSomeProcessed
        ElseIf iProcessingErrors = 0 Then
            eResult = enumImportAL3PolicyFileResults.ipfVerificationError
        Else
            eResult = enumImportAL3PolicyFileResults.ipfProcessingError
        End If

        ' Downloads send no final phase 3 status; the result is only returned.
        If Not bIsDownload Then
            Select Case eResult
                Case enumImportAL3PolicyFileResults.ipfSuccessSomeProcessed
                    ' Partial imports and imports with warnings both report code 6.
                    SetTaskStatus(clsTask, "3|6|Processing errors were encountered during import.")
                Case enumImportAL3PolicyFileResults.ipfProcessingError
                    SetTaskStatus(clsTask, "3|2|Processing errors were encountered during import.")
                Case enumImportAL3PolicyFileResults.ipfSuccessAllProcessed
                    SetTaskStatus(clsTask, "3|3|All policies were imported successfully.")
                Case enumImportAL3PolicyFileResults.ipfSuccessAllProcessedHasWarnings
                    SetTaskStatus(clsTask, "3|6|Policies were imported with warnings. Please see communication history for details.")
                Case enumImportAL3PolicyFileResults.ipfVerificationError
                    SetTaskStatus(clsTask, "3|1|None of the policies were imported due to verification errors.")
                Case enumImportAL3PolicyFileResults.ipfImportAborted
                    SetTaskStatus(clsTask, "3|4|Import aborted.")
            End Select
        End If

        Return eResult
    End Function
    ''' <summary>
    ''' Examines the input file, logs any errors encountered to the PolicyActivities table, and moves the input file to an error folder if one was provided and the file was not valid
    ''' </summary>
    Private Sub ExamineImportFileValidity(ByVal nCompanyGroupProfileID As Integer,
                                          ByVal nParentActivityID As Integer,
                                          ByVal eLoadResult As CAL3ArchiveInfo.eAL3LoadResult,
                                          ByVal clsAL3Archive As CAL3ArchiveInfo,
                                          ByVal clsTask As ITaskStatusNotify,
                                          ByVal clsActivities As CActivities,
                                          ByVal strInputFile As String,
                                          ByVal strErrorFolder As String)
        Dim exErrors As ZENNEZO.CExceptionCollection
        Dim exException As ZENNEZO.CException
        Dim clsValidationErrors As ZENNEZO.CExceptionCollection
        Dim clsValidationError As ZENNEZO.CException

        ' A load result of zero means nothing is logged and the input file is not moved.
        If eLoadResult = 0 Then Exit Sub

        SetTaskStatus(clsTask, "1|Logging errors to communication history.")
        'Log any problems encountered while parsing the policy/contract to the PolicyActivities table
        exErrors = clsAL3Archive.GetErrorMessages()
        For iExceptionCounter As Integer = 1 To exErrors.Count
            ' Archive-level messages are not tied to a policy, so the policy fields in these
            ' entries are left empty.
            exException = exErrors.Item(iExceptionCounter)
            clsActivities.InsertPolicyActivity(nParentActivityID, _
                                               "Error", _
                                               "", _
                                               "", _
                                               "", _
                                               Nothing, _
                                               0, _
                                               Nothing, _
                                               0, _
                                               0, _
                                               0, _
                                               exException.Description, _
                                               TranslateSeverity(exException.Severity), _
                                               nCompanyGroupProfileID, _
                                               System.IO.Path.GetFileName(strInputFile))
        Next

        'Gather up any errors from valiadtion of the input file
        If clsAL3Archive.PolicyCount > 0 Then
            For iFileCounter As Integer = 1 To clsAL3Archive.Files.Count
                Dim clsFile As CAL3FileInfo = clsAL3Archive.Files.Item(iFileCounter)
                For iPolicyCounter As Integer = 1 To clsFile.Policies.Count
                    Dim clsPolicy As CAL3PolicyInfo = clsFile.Policies.Item(iPolicyCounter)
                    ' Only invalid policies are examined. Each of their validation errors becomes
                    ' its own activity row.
                    If Not clsPolicy.IsValid Then
                        clsValidationErrors = clsPolicy.ValidationErrors
                        For iValidationErrorCounter As Integer = 1 To clsValidationErrors.Count
                            clsValidationError = clsValidationErrors.Item(iValidationErrorCounter)
                            clsActivities.InsertPolicyActivity(nParentActivityID, _
                                             "Error", _
                                             clsPolicy.PolicyNumber, _
                                             clsPolicy.TransactionType, _
                                             clsPolicy.InsuredFName, _
                                             Al3DateToDate(clsPolicy.EffectiveDate), _
                                             0, _
                                             Al3DateToDate(clsPolicy.TransactionEffectiveDate), _
                                             0, _
                                             0, _
                                             Al3CurrencyToDecimal(clsPolicy.NetChangeAmount), _
                                             clsValidationError.Description, _
                                             TranslateSeverity(clsValidationError.Severity), _
                                             nCompanyGroupProfileID, _
                                             System.IO.Path.GetFileName(clsFile.FilePath), _
                                             Integer.Parse(clsPolicy.MessageNumber), _
                                             Integer.Parse(clsPolicy.SequenceNumber), _
                                             Al3DateToDate(clsPolicy.ExpirationDate), _
                                             clsPolicy.ContractNo, _
                                             clsPolicy.ProducerSubCode)
                        Next iValidationErrorCounter

                    End If
                Next iPolicyCounter
            Next iFileCounter
        End If

        'Move the input file to the error folder if specified
        If strErrorFolder <> "" Then
            ' The file is moved for any non-zero load result, even when only warnings were found.
            ' ".error" is appended to its name.
            TryMoveFile(strInputFile, strErrorFolder & "\" & System.IO.Path.GetFileName(strInputFile) & ".error")
        End If

    End Sub
    ''' <summary>
    ''' Translates between two different severity enums.
    ''' </summary>
    Private Function TranslateSeverity(ByVal enumSISExceptionSeverity As CException.enumExceptionSeverity) As enumPolicyActivityType

        ' Any severity not tested here falls through and returns the zero value of
        ' enumPolicyActivityType.
        If enumSISExceptionSeverity = CException.enumExceptionSeverity.Critical Then
            Return enumPolicyActivityType.ptCriticalError
        ElseIf enumSISExceptionSeverity = CException.enumExceptionSeverity.Error Then
            Return enumPolicyActivityType.ptError
        ElseIf enumSISExceptionSeverity = CException.enumExceptionSeverity.Warning Then
            Return enumPolicyActivityType.ptWarning
        End If

    End Function

    ''' <summary>Import a single policy from an AL3 message.  If required, a
    ''' test will be done to verify the NAIC Code matches the selected
    ''' carrier.</summary>
    ''' <param name="strData">AL3 message containing a single C11/C30 pair.</param>
    ''' <param name="nCompanyGroupProfileID">The profile ID of the selected 
    ''' carrier.</param>
    ''' <param name="clsActivities">The CActivities object to write entries to.
    ''' </param>
    ''' <param name="clsTask">The CTask object to write status to.</param>
    ''' <param name="bNAICCheck">If true checking of the carrier against the
    ''' NAIC Code will be done.</param>
    ''' <returns>The result of the import.</returns>
    ''' <remarks>Errors wil be logged to the CActivities object passed in.  If
    ''' missing the function will instantiate it's own.</remarks>
    Public Function ImportAL3Policy(ByVal strData As String, _
                             ByVal nCompanyGroupProfileID As Integer, _
                             Optional ByVal clsActivities As CActivities = Nothing, _
                             Optional ByVal nActivityId As Integer = 0, _
                             Optional ByVal clsTask As ITaskStatusNotify = Nothing, _
                             Optional ByVal bNAICCheck As Boolean = False, _
                             Optional ByVal iEntityID As Integer = 0, _
                             Optional ByVal iBranchID As Integer = 0, _
                             Optional ByVal eActivityStatus As enumPolActivity = enumPolActivity.paImport, _
                             Optional ByVal bIsDownload As Boolean = False) As enumImportAL3PolicyResults

        Dim clsPolicy As New CAL3PolicyInfo

        Dim bLoaded As Boolean
        Dim bParseError As Boolean

        ' This marks the call as a single-message import for primary processors (see the field
        ' note on mbBypassDPA).
        mbBypassDPA = True

        If clsActivities Is Nothing Then
            clsActivities = New CActivities(mclsAgency)
            ' A new import activity is created with status in progress. Its ID replaces
            ' nActivityId, so the status updates below are written to it.
            nActivityId = clsActivities.InsertActivity(0, _
                                                       CActivities.enumActivityTypes.atImport, _
                                                       Now, _
                                                       Now, _
                                                       miEmployeeId, _
                                                       CActivities.enumActivityStatus.asInProgress, _
                                                       "Importing AL3 policy", _
                                                       CActivities.enumModuleTypes.mtPolicy, _
                                                       CActivities.enumApplicationTypes.appPhx, _
                                                       0, _
                                                       enumObjectTypes.otPolicy, _
                                                       "")
        End If

        bLoaded = clsPolicy.Load(strData, bParseError)
        ' Either flag fails the load. The contract lookup and import are skipped, and the activity
        ' is marked failed.
        If bParseError Or Not bLoaded Then
            clsActivities.UpdateActivity(nActivityId, _
                                         Now, _
                                         CActivities.enumActivityStatus.asFailed, _
                                        "Import policy failed: Could not parse policy")
            Return enumImportAL3PolicyResults.ipVerificationError
        End If

        ' CompanyGroupID is passed ByRef. When a contract row is found, nCompanyGroupProfileID is
        ' replaced by the group stored with that contract, and the import below uses that group.
        ' When no row is found, the ID stays as passed and ContractID becomes -1.
        clsPolicy.ContractID = GetContractIDFromNo(clsPolicy.ContractNo, clsPolicy.SubContractNo, clsPolicy.NAICCode, nCompanyGroupProfileID, enumPolActivity.paImport, False, iEntityID)
        ' Assigning to the function name sets the return value that the Select below reads.
        ' Results not listed there, such as success with warnings, leave the activity in its
        ' current status.
        ImportAL3Policy = ImportAL3Policy(clsPolicy, nCompanyGroupProfileID, clsActivities, nActivityId, clsTask, bNAICCheck, , iEntityID, iBranchID, eActivityStatus, bIsDownload)
        Select Case ImportAL3Policy
            Case enumImportAL3PolicyResults.ipSuccess
                clsActivities.UpdateActivity(nActivityId, _
                                             Now, _
                                             CActivities.enumActivityStatus.asSucceeded, _
                                             "Imported policy #" & clsPolicy.PolicyNumber)
            Case enumImportAL3PolicyResults.ipProcessingError
                clsActivities.UpdateActivity(nActivityId, _
                                             Now, _
                                             CActivities.enumActivityStatus.asFailed, _
                                             "Import policy #" & clsPolicy.PolicyNumber & " failed due to processing errors")
            Case enumImportAL3PolicyResults.ipPolicyLockedError
                clsActivities.UpdateActivity(nActivityId, _
                                             Now, _
                                             CActivities.enumActivityStatus.asFailed, _
                                             "Import policy #" & clsPolicy.PolicyNumber & " failed as the policy was already locked")

        End Select
        clsPolicy = Nothing
    End Function

    ''' <summary>This funciton takes the contract number and gets the proper contract
    ''' id for that company.</summary>
    ''' <param name="ContractNo">EDI ContractNo field</param>
    ''' <param name="SubContractNo">EDI SubContractNo field</param>
    ''' <param name="NAICCode">EDI NAICCode field for this C11</param>
    ''' <param name="CompanyGroupID">Company Group ProfileID</param>
    Public Function GetContractIDFromNo(ByVal ContractNo As String, ByVal SubContractNo As String, ByVal NAICCode As String, _
                                        ByRef CompanyGroupID As Integer, Optional ByVal eActivityStatus As enumPolActivity = enumPolActivity.paImport, Optional ByVal isCompanyMessage As Boolean = False, _
                                        Optional ByVal iEntityID As Integer = 0) As Integer

        Dim strStep As String = String.Empty
        Try
            'Create a new command object
            Dim cmdCommand As New SqlCommand
            With cmdCommand
                strStep = "Building command object"
                .CommandText = "sCMH_GetCompanyContractID"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@ContractNo", SqlDbType.VarChar, 20)
                .Parameters(.Parameters.Count - 1).Value = ContractNo
                .Parameters.Add("@SubContractNo", SqlDbType.VarChar, 10)
                ' A null parameter value is not sent to the procedure, so a missing sub-contract
                ' number is sent as an empty string instead.
                .Parameters(.Parameters.Count - 1).Value = IIf(SubContractNo Is Nothing, String.Empty, SubContractNo)
                .Parameters.Add("@NAICCode", SqlDbType.VarChar, 10)
                .Parameters(.Parameters.Count - 1).Value = NAICCode
                .Parameters.Add("@CompanyGroupID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = CompanyGroupID
                .Parameters.Add("@PolActivity", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = eActivityStatus
                .Parameters.Add("@IsCompanyMessage", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = isCompanyMessage
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = iEntityID
            End With

            'Execute a datareader and get the data
            strStep = "Executing SQL"
            Try
                Using drData As SqlDataReader = mclsAgencyDB.ExecuteReader(cmdCommand)
                    If drData.Read Then
                        'Return the contractID
                        CompanyGroupID = CInt(drData.Item("CompanyGroupID"))
                        Return CInt(drData.Item("CompanyContractNoID"))
                    Else
                        Return -1
                    End If
                End Using
            Catch ex As Exception
                ' This adds the contract number and NAIC code to any lookup failure. The outer
                ' Catch rethrows the result unchanged.
                Throw New Exception("CPolicy.GetContractIDFromNo: " & _
                                    "Unable to find Contract ID for Contract No '" & ContractNo & _
                                    "', Company NAIC '" & NAICCode & "'" & vbCrLf & _
                                    ex.ToString, ex)
            End Try
        Catch ex As Exception

            'Rethrow the error
            Throw
        End Try

    End Function

    Public Function GetContractIDFromPolicyID(ByVal PolicyID As Integer) As Integer

        Dim strStep As String = String.Empty
        Try
            'Create a new command object
            Dim cmdCommand As New SqlCommand
            With cmdCommand
                strStep = "Building command object"
                .CommandText = "sPOL_GetContractID"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@PolicyID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = PolicyID

                strStep = "Executing SQL"
                Return CInt(CLng(mclsAgency.DatabaseProxy.ExecuteScalar(cmdCommand)))
            End With
        Catch ex As Exception

            'Rethrow the error
            Throw
        End Try
    End Function

    Public Function GetContractNoFromPolicyID(ByVal PolicyID As Integer) As String

        Dim strStep As String = String.Empty
        Try
            'Create a new command object
            Dim cmdCommand As New SqlCommand
            With cmdCommand
                strStep = "Building command object"
                .CommandText = "sPOL_GetContractNo"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@PolicyID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = PolicyID

                strStep = "Executing SQL"
                Return CType(mclsAgency.DatabaseProxy.ExecuteScalar(cmdCommand), String)
            End With
        Catch ex As Exception

            'Rethrow the error
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Joins together a set of exceptions (which contain severity info as well as description), 
    ''' i.e., Error: FName is required
    ''' </summary>
    Private Function ConcatenateExceptions(ByVal clsExceptions As CExceptionCollection) As String
        ' One line is produced per exception, each ending with a newline, e.g. "Error:FName is
        ' required" followed by a line break. An empty collection gives an empty string.
        If clsExceptions.Count = 0 Then
            Return ""
        Else
            Dim szExceptionText As New StringBuilder
            For i As Integer = 1 To clsExceptions.Count
                szExceptionText.Append(clsExceptions.Item(i).SeverityName)
                szExceptionText.Append(":")
                szExceptionText.Append(clsExceptions.Item(i))
                szExceptionText.AppendLine()
            Next
            Return szExceptionText.ToString
        End If
    End Function
    ''' <summary>Import a single policy from an AL3 Object.  If required, a
    ''' test will be done to verify the NAIC Code matches the selected
    ''' carrier.</summary>
    ''' <param name="clsPolicy">AL3Object containing A CAL3PolicyInfo.</param>
    ''' <param name="nCompanyGroupProfileID">The profile ID of the selected 
    ''' carrier.</param>
    ''' <param name="clsActivities">The CActivities object to write entries to.
    ''' </param>
    ''' <param name="clsTask">The CTask object to write status to.</param>
    ''' <param name="bNAICCheck">If true checking of the carrier against the
    ''' NAIC Code will be done.</param>
    ''' <returns>The result of the import.</returns>
    ''' <remarks>Errors wil be logged to the CActivities object passed in.  If
    ''' missing the function will instantiate it's own.</remarks>
    Public Function ImportAL3Policy(ByVal clsPolicy As CAL3PolicyInfo, _
                                    ByVal nCompanyGroupProfileID As Integer, _
                                    Optional ByVal clsActivities As CActivities = Nothing, _
                                    Optional ByVal nActivityId As Integer = 0, _
                                    Optional ByVal clsTask As ITaskStatusNotify = Nothing, _
                                    Optional ByVal bNAICCheck As Boolean = False, _
                                    Optional ByVal sFileName As String = "", _
                                    Optional ByVal iEntityId As Integer = 0, _
                                    Optional ByVal iBranchID As Integer = 0, _
                                    Optional ByVal eActivityStatus As enumPolActivity = enumPolActivity.paImport, _
                                    Optional ByVal bIsDownload As Boolean = False) As enumImportAL3PolicyResults

        Dim clsImport As IImportLogic
        Dim eResult As enumImportAL3PolicyResults = enumImportAL3PolicyResults.ipSuccess
        Dim strErrorMessage As String = ""
        Dim iMessageNumber As Integer
        Dim iTransactionNumber As Integer

        ' These are parsed outside the Try so the Catch can log them. As a result, a non-numeric
        ' message or sequence number throws to the caller instead of being logged.
        iMessageNumber = Integer.Parse(clsPolicy.MessageNumber)
        iTransactionNumber = Integer.Parse(clsPolicy.SequenceNumber)

        Try
            'Create the appropriate import object based on the type of information in the policy object:
            clsImport = GetPolicyProcessor(clsPolicy, nCompanyGroupProfileID, clsActivities, nActivityId, sFileName, eActivityStatus)

            SetTaskStatus(clsTask, "Importing policy " & clsPolicy.PolicyNumber)

            'Process the policy with it:
            If clsPolicy.ProcessorType = CAL3PolicyInfo.enumPolicyProcessorTypes.ptPrimary Then

                ' GetPolicyProcessor must return a CPolicyImportLogic for primary policies. Any
                ' other type makes this cast throw, and the Catch below reports that as a
                ' processing error.
                CType(clsImport, CPolicyImportLogic).mbBypassDPA = mbBypassDPA

            End If

            eResult = clsImport.Process(clsPolicy, iEntityId, iBranchID, eActivityStatus, bIsDownload)

            If eResult = enumImportAL3PolicyResults.ipPolicyLockedError Then
                strErrorMessage = "Import canceled, policy is locked"
            ElseIf eResult = enumImportAL3PolicyResults.ipQueryNaicConfirm Then
                strErrorMessage = "Import paused"
            ElseIf eResult = enumImportAL3PolicyResults.ipVerificationError Then
                strErrorMessage = "Import canceled, invalid file"
            ElseIf eResult = enumImportAL3PolicyResults.ipProcessingError Then
                strErrorMessage = "Import canceled, could not process AL3 file."
            End If

        Catch ex As Exception
            ' Callers must supply clsActivities, because this overload does not create one.
            ' Primary policies are logged with full policy details. Other processor types log only
            ' the transaction type, numbers and expiration date.
            strErrorMessage = ex.Message
            eResult = enumImportAL3PolicyResults.ipProcessingError
            SetTaskStatus(clsTask, "Error importing policy " & clsPolicy.PolicyNumber & " : " & ex.Message)
            'Log errors to PolicyActivities, but let the method return processing errors and allow PMAIL3Policy.Import
            'to determine how to log the error (to error/activity/retry log, error/import log, etc.):
            If clsPolicy.ProcessorType = CAL3PolicyInfo.enumPolicyProcessorTypes.ptPrimary Then
                clsActivities.InsertPolicyActivity(nActivityId, "", clsPolicy.PolicyNumber, clsPolicy.TransactionType, clsPolicy.InsuredFName, Al3DateToDate(clsPolicy.EffectiveDate), 0, Al3DateToDate(clsPolicy.TransactionEffectiveDate), 0, 0, Al3CurrencyToDecimal(clsPolicy.NetChangeAmount), strErrorMessage, enumPolicyActivityType.ptCriticalError, nCompanyGroupProfileID, sFileName, iMessageNumber, iTransactionNumber, Al3DateToDate(clsPolicy.ExpirationDate), clsPolicy.ContractNo, clsPolicy.ProducerSubCode)
            Else
                clsActivities.InsertPolicyActivity(nActivityId, "", "", clsPolicy.TransactionType, "", Nothing, 0, Nothing, 0, 0, 0, strErrorMessage, enumPolicyActivityType.ptCriticalError, nCompanyGroupProfileID, sFileName, iMessageNumber, iTransactionNumber, Al3DateToDate(clsPolicy.ExpirationDate))
            End If
        End Try

        Return eResult

    End Function
    Public Function CancelPolicyLock(ByVal nPolicyID As Integer, ByVal nEmployeeId As Integer, Optional ByVal bOverride As Boolean = False) As Boolean
        Dim sPolicyNo As String = ""
        'Create a command object to do the work
        Dim strCommand As String

        ' Only integers are formatted into the command text. The third argument is 1 when
        ' bOverride is set and 0 otherwise.
        strCommand = "exec dbo.sPOL_CancelPolicyLock " & nPolicyID.ToString & "," & nEmployeeId.ToString
        If bOverride Then
            strCommand &= ",1"
        Else
            strCommand &= ",0"
        End If

        Dim iResult As Integer

        'Execute a datareader and get the data
        Using drData As SqlDataReader = mclsAgencyDB.ExecuteReader(strCommand)
            If drData.Read Then
                sPolicyNo = CData.GetString(drData, "Message")
                iResult = CData.GetInteger(drData, "Result")
            Else
                sPolicyNo = ""
                iResult = 0
            End If
        End Using

        ' This returns True only when the procedure returns a row whose Result is 1. No row counts
        ' as failure.
        Return iResult = 1

    End Function
    Friend Function FindAlternateMatch(ByVal iEntityID As Integer, ByVal sPolicyNumber As String, _
                                      ByVal nCompanyNAICID As Integer, _
                                      ByVal sEffectiveDate As String, _
                                      ByVal sTransactionType As String, _
                                      ByVal sInsuredClientID As String, _
                                      ByVal sProductCode As String, _
                                      ByVal sInsuredName As String, _
                                      ByVal sInsuredAddr1 As String, _
                                      ByVal sPreviousPolicyNumber As String, _
                                      ByVal sPreviousExpirationDate As String, _
                                      ByVal sLOBCode As String, _
                                      ByVal bSmartMatchFlag As Boolean, _
                                      ByRef nMatchPolicyID As Integer, _
                                      ByRef nClientID As Integer, _
                                      ByRef eMatchType As enumPolicyMatchTypes, _
                                      Optional ByVal bEnableDPA As Boolean = False, _
                                      Optional ByVal sDPAErrorFile As String = "", _
                                      Optional ByRef sUpdateStatus As String = "") As Boolean


        Dim sStoredProc As String
        Dim sSQL As String
        Dim drMatch As SqlDataReader
        Dim cmdMatch As New SqlCommand

        sStoredProc = "exec dbo.sPOL_FindAlternateMatch "
        ' Arguments are positional and must follow the procedure's parameter order. Numbers, dates
        ' and flags are written inline, while strings go through the named parameters added below.
        sSQL = sStoredProc & iEntityID.ToString & ", @PolicyNumber," & _
                            nCompanyNAICID.ToString & "," & _
                            CPolicyUtility.Al3DateToSQLParameter(sEffectiveDate) & "," & _
                            "@TransactionType," & _
                            "@InsuredClientID," & _
                            "@ProductCode," & _
                            "@InsuredName," & _
                            "@InsuredAddr1,"
        AddMatchVarCharParameter(cmdMatch, "@PolicyNumber", sPolicyNumber)
        AddMatchVarCharParameter(cmdMatch, "@TransactionType", sTransactionType)
        ' Appending "" turns Nothing into an empty string, so these three values are sent as empty
        ' strings. A Nothing policy number, transaction type, product code or LOB code is sent as
        ' NULL instead.
        AddMatchVarCharParameter(cmdMatch, "@InsuredClientID", sInsuredClientID & "")
        AddMatchVarCharParameter(cmdMatch, "@ProductCode", sProductCode)
        AddMatchVarCharParameter(cmdMatch, "@InsuredName", sInsuredName & "")
        AddMatchVarCharParameter(cmdMatch, "@InsuredAddr1", sInsuredAddr1 & "")

        ' Nothing compares equal to "" here. A missing previous policy number therefore sends Null
        ' for both the number and its expiration date, and sPreviousExpirationDate is ignored.
        If sPreviousPolicyNumber <> "" Then
            sSQL += "@PreviousPolicyNumber,"
            AddMatchVarCharParameter(cmdMatch, "@PreviousPolicyNumber", sPreviousPolicyNumber)
            sSQL += CPolicyUtility.Al3DateToSQLParameter(sPreviousExpirationDate) & ","

        Else
            sSQL += "Null,Null,"
        End If
        sSQL += "@LOBCode," & _
                                  CPolicyUtility.BooleanToSQLParameter(bSmartMatchFlag) & "," & _
                                  CPolicyUtility.BooleanToSQLParameter(bEnableDPA) & "," & _
                                  "@DPAErrorFile"
        AddMatchVarCharParameter(cmdMatch, "@LOBCode", sLOBCode)
        AddMatchVarCharParameter(cmdMatch, "@DPAErrorFile", sDPAErrorFile & "")

        cmdMatch.CommandText = sSQL
        cmdMatch.CommandType = CommandType.Text

        drMatch = mclsAgencyDB.ExecuteReader(cmdMatch)

        Using drMatch
            ' The first row decides the match. With no row, every ByRef output is reset and False
            ' is returned.
            If drMatch.Read Then
                nMatchPolicyID = CData.GetInteger(drMatch, "PolicyId")
                nClientID = CData.GetInteger(drMatch, "ClientId")
                eMatchType = CType(CData.GetInteger(drMatch, "MatchType"), enumPolicyMatchTypes)
                FindAlternateMatch = True
                sUpdateStatus = CData.GetString(drMatch, "UpdateStatus")
            Else
                nMatchPolicyID = 0
                nClientID = 0
                eMatchType = enumPolicyMatchTypes.None
                FindAlternateMatch = False
                sUpdateStatus = ""
            End If
        End Using

    End Function
    Private Shared Sub AddMatchVarCharParameter(ByVal cmdCommand As SqlCommand, ByVal sName As String, ByVal sValue As String)
        ' CObj on both branches gives If a common Object type so that DBNull and String can share
        ' it. A Nothing value is sent as DBNull.
        cmdCommand.Parameters.Add(sName, SqlDbType.VarChar).Value = If(sValue Is Nothing, CObj(DBNull.Value), CObj(sValue))
    End Sub
    Friend Function MatchClient( _
           ByVal iEntityID As Integer, _
           ByVal sClientID As String, _
           ByVal sFullName As String, _
           Optional ByVal sAddress1 As String = "" _
    ) As Integer

        Dim cmdCommand As New SqlCommand("sPOL_MatchClient")

        With cmdCommand
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(New SqlParameter("@EntityId", iEntityID))
            .Parameters.Add(New SqlParameter("@Code", sClientID))
            .Parameters.Add(New SqlParameter("@FName", sFullName))
            .Parameters.Add(New SqlParameter("@Addr1", sAddress1))

            Return CType(mclsAgencyDB.ExecuteScalar(cmdCommand), Integer)
        End With

    End Function
End Class
