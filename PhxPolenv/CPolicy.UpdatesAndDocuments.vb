' Keeps a policy's stored records in step with its in-memory data set, files generated documents,
' and runs the external AL3 import program. OverlayCopiedPolicy gives a copied data set and its
' header recordset a new policy identity. SaveXSetDataToHeader moves the premium and billing
' method from the data set into a header row. UpdatePolicyHeader then sends a header row to a
' stored procedure as 55 ordered parameters. The instance members read this object's mclsAgency,
' mclsAgencyDB and miEmployeeId. LaunchImportAL3PolicyFile starts ImportAL3.exe, polls it every
' three seconds for an abort request or a stall, and turns its exit code into an import result.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System
Imports System.Data.SqlTypes

Imports ADODB

Imports PhxLibS

Partial Public Class CPolicy

    ''' <summary>
    ''' Logger that LaunchImportAL3PolicyFile writes to: the command line, a failed start, a stall,
    ''' a wait exception and any non-success exit code.
    ''' </summary>
    Private mclsLog As MelviVan.CLog

    ''' <summary>
    ''' Gives a copied data set the new identity held in the copy-parameters row. The node gets the
    ''' number, NAIC code, dates, a recomputed status and an optional term amount. The header
    ''' recordset gets the same identity, with PolicyID and PolTrackingID set to 0 so it no longer
    ''' carries the source policy's keys.
    ''' </summary>
    Private Sub OverlayCopiedPolicy(ByVal clsNewXSet As TalleVo.CXSet, ByVal rsCopyPolicyParams As Recordset)

        Dim rsHeader As Recordset = clsNewXSet.PolicyHeader
        Dim sLOBCd As String
        Dim decCurTermAmt As Decimal
        Dim dEffDt As Date
        Dim dExpDt As Date
        Dim sPolicyStatusCd As String
        Dim sXSetNode As String

        ' The line-of-business code is upper-cased here so the GetLOBID lookup further down gets
        ' one consistent case.
        sLOBCd = CStr(rsCopyPolicyParams.Fields(RS_COPYPOLICY_NEWLOBCD).Value).ToUpper()
        ' The new term amount is optional. When it is DBNull, decCurTermAmt stays 0 and the later
        ' check leaves the node's existing CurTermAmt alone rather than writing that 0.
        If rsCopyPolicyParams.Fields(RS_COPYPOLICY_NEWCURTERMAMT).Value IsNot System.DBNull.Value Then
            decCurTermAmt = CDec(rsCopyPolicyParams.Fields(RS_COPYPOLICY_NEWCURTERMAMT).Value)
        End If
        ' The new dates are required: CDate on a DBNull field throws InvalidCastException, which
        ' ends the overlay before anything is written.
        dEffDt = CDate(rsCopyPolicyParams.Fields(RS_COPYPOLICY_NEWEFFDT).Value)
        dExpDt = CDate(rsCopyPolicyParams.Fields(RS_COPYPOLICY_NEWEXPDT).Value)

        'need to force a refresh in the policy status
        sPolicyStatusCd = DeterminePolicyStatus(dEffDt, dExpDt)

        'added support for Commercial CP3.0
        If clsNewXSet.LOBType = "P" Then
            ' Only LOBType "P" selects the personal node; any other value, empty included, writes
            ' to CommlPolicyInfo.
            sXSetNode = "PolicyInfo"
        Else
            sXSetNode = "CommlPolicyInfo"
        End If

        With clsNewXSet.Node(sXSetNode)
            .Fields("PolicyNo").Value = rsCopyPolicyParams.Fields(RS_COPYPOLICY_NEWPOLICYNO).Value
            ' The node stores the NAIC code returned by GetNAICCd, while the header below stores
            ' the raw company NAIC ID from the parameters row.
            .Fields("NAICCd").Value = GetNAICCd(CInt(rsCopyPolicyParams.Fields(RS_COPYPOLICY_NEWCOMPANYNAICID).Value))
            .Fields("EffDt").Value = dEffDt
            .Fields("ExpDt").Value = dExpDt
            .Fields("PolicyStatusCd").Value = sPolicyStatusCd
            If rsCopyPolicyParams.Fields(RS_COPYPOLICY_NEWCURTERMAMT).Value IsNot System.DBNull.Value Then
                .Fields("CurTermAmt").Value = decCurTermAmt
            End If
        End With

        With rsHeader
            .Fields("PolicyNo").Value = rsCopyPolicyParams.Fields(RS_COPYPOLICY_NEWPOLICYNO).Value
            .Fields("CompanyNAICID").Value = rsCopyPolicyParams.Fields(RS_COPYPOLICY_NEWCOMPANYNAICID).Value
            .Fields("EffDt").Value = dEffDt
            .Fields("ExpDt").Value = dExpDt
            .Fields("Status").Value = sPolicyStatusCd
            ' Both keys are cleared together so the header carries neither of the source policy's
            ' identifiers.
            .Fields("PolicyID").Value = 0
            .Fields("PolTrackingID").Value = 0
            .Fields("PolLOBID").Value = GetLOBID(sLOBCd)

        End With

    End Sub

    ''' <summary>
    ''' Builds a file-system document for a policy version and stores it through a file request
    ''' bound to the given agency. Being shared, it can be called without a loaded policy.
    ''' </summary>
    Public Shared Sub SavePolicyDocument(ByVal clsAgency As CAgency, ByVal iPolicyID As Integer, ByVal iPolTrackingID As Integer, ByVal iClientID As Integer, ByVal iEmployeeID As Integer, ByVal sFileNameTemplate As String, ByVal sExtension As String, ByVal sDescription As String, ByVal eDocumentType As CTFileSystem.enumTFObjectTypes, ByVal bytaData() As Byte)

        Dim sFilename As String
        Dim clsTFDocument As CTFDocument
        Dim clsTFFileReq As CTFileRequest

        ' The template receives the tracking ID as argument 0. For example, "App_{0}" with
        ' tracking ID 1234 gives "App_1234". A template without {0} is used unchanged, and one
        ' that uses {1} throws FormatException because only one argument is supplied.
        sFilename = String.Format(sFileNameTemplate, iPolTrackingID)
        clsTFDocument = New CTFDocument(clsAgency.TFileSystem)

        With clsTFDocument
            .OwnerID = iClientID
            .ObjectType = eDocumentType
            .ObjectTypeID = iPolicyID
            .VersionRefID = iPolTrackingID
            .EmployeeID = iEmployeeID
            .Filename = sFilename
            .Ext = sExtension
            .DocDesc = sDescription
            .Contents = bytaData
            ' The print date is stamped only for these two exact type and description pairs. For
            ' example, ACORDappfrm with the description "ACORD App" is saved without a
            ' LastPrintedDate.
            If (eDocumentType = CTFileSystem.enumTFObjectTypes.ACORDappfrm And sDescription = "ACORD Application") Or (eDocumentType = CTFileSystem.enumTFObjectTypes.IDCardsFileType And sDescription = "ID Cards") Then
                .LastPrintedDate = Now()
            End If
        End With

        clsTFFileReq = New CTFileRequest(clsAgency)
        clsTFFileReq.Add(clsTFDocument, True, "")

    End Sub

    ''' <summary>
    ''' Instance form that forwards to the shared overload, using this policy's agency.
    ''' </summary>
    Public Sub SavePolicyDocument(ByVal iPolicyID As Integer, ByVal iPolTrackingID As Integer, ByVal iClientID As Integer, ByVal iEmployeeID As Integer, ByVal sFileNameTemplate As String, ByVal sExtension As String, ByVal sDescription As String, ByVal eDocumentType As CTFileSystem.enumTFObjectTypes, ByVal bytaData() As Byte)
        SavePolicyDocument(mclsAgency, iPolicyID, iPolTrackingID, iClientID, iEmployeeID, sFileNameTemplate, sExtension, sDescription, eDocumentType, bytaData)
    End Sub

    ''' <summary>
    ''' Copies the premium and the billing method from the policy-info node into a header row. The
    ''' personal or commercial node is chosen the same way as in OverlayCopiedPolicy.
    ''' </summary>
    Private Sub SaveXSetDataToHeader(ByVal clsXSet As TalleVo.CXSet, ByVal rsPolicyHeader As Recordset)

        Dim sXSetNode As String
        Dim rsInfo As Recordset

        If clsXSet.LOBType = "P" Then
            sXSetNode = "PolicyInfo"
        Else
            sXSetNode = "CommlPolicyInfo"
        End If
        rsInfo = clsXSet.Node(sXSetNode)
        ' An empty node gets a new row through the data set before its fields are read. ADO raises
        ' an error when a field value is read with no current record.
        If rsInfo.RecordCount = 0 Then
            clsXSet.AddNew(sXSetNode)
        End If
        ' A null CurTermAmt becomes a premium of 0. BilMethodCd is copied as it is, so a null
        ' billing method stays null in the header.
        If rsInfo.Fields("CurTermAmt").Value IsNot DBNull.Value Then
            rsPolicyHeader.Fields("Premium").Value = rsInfo.Fields("CurTermAmt").Value
        Else
            rsPolicyHeader.Fields("Premium").Value = 0
        End If
        rsPolicyHeader.Fields("BillTypeCode").Value = rsInfo.Fields("BilMethodCd").Value
        rsInfo = Nothing

    End Sub

    ''' <summary>
    ''' Records an activity status for a policy through sPOL_SetActivityStatus. True is returned
    ''' whenever ExecuteNonQuery returns, so any failure shows up as an exception from that call and
    ''' never as False.
    ''' </summary>
    Public Function SetActivityStatus(ByVal iPolicyID As Integer, ByVal bytActivityID As Byte, ByVal sActivityStatus As String) As Boolean
        Dim cm As SqlClient.SqlCommand
        cm = New SqlClient.SqlCommand("sPOL_SetActivityStatus")
        With cm
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(New SqlClient.SqlParameter("@PolicyID", iPolicyID))
            .Parameters.Add(New SqlClient.SqlParameter("@ActivityID", bytActivityID))
            .Parameters.Add(New SqlClient.SqlParameter("@ActivityStatus", sActivityStatus))
        End With
        mclsAgencyDB.ExecuteNonQuery(cm)
        Return True
    End Function

    ''' <summary>
    ''' Sends every header column to sPOL_UpdatePolicyHeader and returns the recordset that
    ''' OpenADOSproc opens. The arguments are filled by array index (0 through 54, 55 slots). Adding
    ''' one means resizing theArgs and renumbering every later slot.
    ''' </summary>
    Private Function UpdatePolicyHeader(ByVal rsSource As Recordset, ByVal bUnlockPolicy As Boolean) As Recordset
        Dim theArgs(54) As ADODB.Parameter
        theArgs(0) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Entity_AgencyID"))
        ' EmployeeId comes from this object's miEmployeeId, not from the source row. PolFormat and
        ' KeepLock below are likewise built from fixed or passed values.
        theArgs(1) = CPolicyUtility.CreateADOParameter("EmployeeId", ADODB.DataTypeEnum.adInteger, 4, miEmployeeId)
        theArgs(2) = CPolicyUtility.CreateADOParameter(rsSource.Fields("PolicyID"))
        theArgs(3) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_EmployeeID"))
        theArgs(4) = CPolicyUtility.CreateADOParameter(rsSource.Fields("CompanyNAICID"))
        theArgs(5) = CPolicyUtility.CreateADOParameter(rsSource.Fields("ContractID"))
        theArgs(6) = CPolicyUtility.CreateADOParameter(rsSource.Fields("CoProductCode"))
        theArgs(7) = CPolicyUtility.CreateADOParameter(rsSource.Fields("ProdSubCode"))
        theArgs(8) = CPolicyUtility.CreateADOParameter(rsSource.Fields("CSR_EmployeeID"))
        theArgs(9) = CPolicyUtility.CreateADOParameter(rsSource.Fields("PolicyNo"))
        theArgs(10) = CPolicyUtility.CreateADOParameter(rsSource.Fields("EffDt"))
        theArgs(11) = CPolicyUtility.CreateADOParameter(rsSource.Fields("ExpDt"))
        theArgs(12) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Status"))
        theArgs(13) = CPolicyUtility.CreateADOParameter(rsSource.Fields("LOBSubCode"))
        theArgs(14) = CPolicyUtility.CreateADOParameter(rsSource.Fields("TrnEffTs"))
        theArgs(15) = CPolicyUtility.CreateADOParameter(rsSource.Fields("TrnStatus"))
        theArgs(16) = CPolicyUtility.CreateADOParameter(rsSource.Fields("InceptionDt"))
        theArgs(17) = CPolicyUtility.CreateADOParameter(rsSource.Fields("PolActivityStatus"))
        theArgs(18) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Premium"))
        theArgs(19) = CPolicyUtility.CreateADOParameter("PolFormat", ADODB.DataTypeEnum.adVarChar, 1, "P")
        theArgs(20) = CPolicyUtility.CreateADOParameter(rsSource.Fields("PolActivityID"))
        theArgs(21) = CPolicyUtility.CreateADOParameter(rsSource.Fields("ActivityDesc"))
        theArgs(22) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Client_ProfileID"))
        ' KeepLock is the inverse of the flag: bUnlockPolicy = True sends KeepLock = False.
        theArgs(23) = CPolicyUtility.CreateADOParameter("KeepLock", ADODB.DataTypeEnum.adBoolean, 1, Not bUnlockPolicy)
        theArgs(24) = CPolicyUtility.CreateADOParameter(rsSource.Fields("XSETHeaderID"))
        theArgs(25) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_EmployeeID2"))
        theArgs(26) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_EmployeeID3"))
        theArgs(27) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_EmployeeID4"))
        theArgs(28) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_EmployeeID5"))
        ' Null lock indicators are replaced with 0 in the caller's recordset itself, not only in
        ' the parameter, so rsSource is changed as a side effect. The same applies to the other
        ' lock and renewal indicators below.
        If IsDBNull(rsSource.Fields("Prod_LockInd2").Value) Then rsSource.Fields("Prod_LockInd2").Value = 0
        theArgs(29) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_LockInd2"))
        If IsDBNull(rsSource.Fields("Prod_LockInd3").Value) Then rsSource.Fields("Prod_LockInd3").Value = 0
        theArgs(30) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_LockInd3"))
        If IsDBNull(rsSource.Fields("Prod_LockInd4").Value) Then rsSource.Fields("Prod_LockInd4").Value = 0
        theArgs(31) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_LockInd4"))
        If IsDBNull(rsSource.Fields("Prod_LockInd5").Value) Then rsSource.Fields("Prod_LockInd5").Value = 0
        theArgs(32) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_LockInd5"))
        theArgs(33) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_Commission"))
        theArgs(34) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_Commission2"))
        theArgs(35) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_Commission3"))
        theArgs(36) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_Commission4"))
        theArgs(37) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_Commission5"))
        theArgs(38) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommType1"))
        theArgs(39) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommType2"))
        theArgs(40) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommType3"))
        theArgs(41) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommType4"))
        theArgs(42) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommType5"))
        If IsDBNull(rsSource.Fields("Prod_CommLockInd1").Value) Then rsSource.Fields("Prod_CommLockInd1").Value = 0
        theArgs(43) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommLockInd1"))
        If IsDBNull(rsSource.Fields("Prod_CommLockInd2").Value) Then rsSource.Fields("Prod_CommLockInd2").Value = 0
        theArgs(44) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommLockInd2"))
        If IsDBNull(rsSource.Fields("Prod_CommLockInd3").Value) Then rsSource.Fields("Prod_CommLockInd3").Value = 0
        theArgs(45) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommLockInd3"))
        If IsDBNull(rsSource.Fields("Prod_CommLockInd4").Value) Then rsSource.Fields("Prod_CommLockInd4").Value = 0
        theArgs(46) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommLockInd4"))
        If IsDBNull(rsSource.Fields("Prod_CommLockInd5").Value) Then rsSource.Fields("Prod_CommLockInd5").Value = 0
        theArgs(47) = CPolicyUtility.CreateADOParameter(rsSource.Fields("Prod_CommLockInd5"))
        theArgs(48) = CPolicyUtility.CreateADOParameter(rsSource.Fields("ActBranchID"))
        theArgs(49) = CPolicyUtility.CreateADOParameter(rsSource.Fields("ActDivisionID"))
        theArgs(50) = CPolicyUtility.CreateADOParameter(rsSource.Fields("ActDepartmentID"))
        theArgs(51) = CPolicyUtility.CreateADOParameter(rsSource.Fields("POLDescriptionID"))
        theArgs(52) = CPolicyUtility.CreateADOParameter(rsSource.Fields("POLDescription"))
        If IsDBNull(rsSource.Fields("POLDescRenewalInd").Value) Then rsSource.Fields("POLDescRenewalInd").Value = 0
        theArgs(53) = CPolicyUtility.CreateADOParameter(rsSource.Fields("POLDescRenewalInd"))
        If IsDBNull(rsSource.Fields("InceptionDtLock").Value) Then rsSource.Fields("InceptionDtLock").Value = 0
        theArgs(54) = CPolicyUtility.CreateADOParameter(rsSource.Fields("InceptionDtLock"))

        ' The function result is assigned through the function name, so the recordset returned by
        ' OpenADOSproc goes straight back to the caller.
        UpdatePolicyHeader = mclsAgencyDB.OpenADOSproc("sPOL_UpdatePolicyHeader", theArgs, True)

    End Function

    ''' <summary>
    ''' Runs ImportAL3.exe from the agency server directory with no window and at below-normal
    ''' priority. It waits on the process in three-second slices and returns its exit code as an
    ''' import result. A process that cannot start, or a wait that ends in an exception, returns
    ''' ipfProcessingError instead.
    ''' </summary>
    Public Function LaunchImportAL3PolicyFile(ByVal sInputFile As String, ByVal iGroupProfileID As Integer, ByVal clsTaskStatusNotify As MelviVan.ITaskStatusNotify, ByVal iPMRequestID As Integer, Optional ByVal iParentActivityID As Integer = 0, Optional ByVal sArchiveFolder As String = "", Optional ByVal sErrorFolder As String = "", Optional ByVal iEntityID As Integer = 0, Optional ByVal iBranchID As Integer = 0, Optional ByVal eActivityStatus As enumPolActivity = enumPolActivity.paImport, Optional ByVal bIsDownload As Boolean = False) As enumImportAL3PolicyFileResults

        ' The named mutex is created already owned, for example "AbortImport57" for request 57.
        ' Releasing it in the loop below is how this method responds to an abort request.
        Dim AbortMutex As System.Threading.Mutex = New System.Threading.Mutex(True, "AbortImport" & iPMRequestID)
        Dim importProcess As System.Diagnostics.Process
        Dim processInfo As System.Diagnostics.ProcessStartInfo
        Dim eReturnCode As enumImportAL3PolicyFileResults
        Dim importArgs As String
        Dim iActivityStatus As Integer
        Dim iIsDownload As Integer

        iActivityStatus = eActivityStatus
        ' CInt on a Boolean gives -1 for True and 0 for False, so a download is passed as
        ' "-isdownload -1".
        iIsDownload = CInt(bIsDownload)
        ' The file and folder paths are wrapped in quotes so spaces survive. Folders left at their
        ' defaults arrive as "" arguments.
        Dim ImportArgFormat As String = "-file ""{0}"" -agencyid {1} -employeeid {2} -groupprofileid {3} -pmrequestid {4} -parentactivityid {5} -archivefolder ""{6}"" -errorfolder ""{7}"" -entityid {8} -branchid {9} -activitystatus {10} -isdownload {11}"
        importArgs = String.Format(ImportArgFormat, sInputFile, mclsAgency.ID, miEmployeeId, iGroupProfileID, iPMRequestID, iParentActivityID, sArchiveFolder, sErrorFolder, iEntityID, iBranchID, iActivityStatus, iIsDownload)

        mclsLog.LogInfo("About to call ImportAL3.exe with command line: " & importArgs)
        processInfo = New ProcessStartInfo()
        processInfo.FileName = System.IO.Path.Combine(mclsAgency.ServerDirectory, "ImportAL3.exe")
        processInfo.Arguments = importArgs
        processInfo.UseShellExecute = False
        processInfo.CreateNoWindow = True
        ' A missing executable is thrown to the caller as FileNotFoundException instead of being
        ' reported through the return code.
        If Not System.IO.File.Exists(processInfo.FileName) Then Throw New System.IO.FileNotFoundException(String.Format("The program '{0}' does not exist.", processInfo.FileName))
        Try
            importProcess = System.Diagnostics.Process.Start(processInfo)
        Catch ex As Exception
            mclsLog.LogError("ImportAL3.exe failed to start due to an exception.", ex)
            Return enumImportAL3PolicyFileResults.ipfProcessingError
        End Try
        importProcess.PriorityClass = System.Diagnostics.ProcessPriorityClass.BelowNormal

        Try
            Dim LoopComplete As Boolean = True
            Dim LastUpdt As DateTime
            Dim AbortReleased As Boolean = False
            While LoopComplete
                ' A timeout from WaitForExit means the process is still running, so the abort and
                ' stall checks run once per three-second slice.
                If Not importProcess.WaitForExit(3000) Then
                    ' The mutex is released once: a second release would throw, as this thread
                    ' no longer owns it.
                    If clsTaskStatusNotify.AbortRequests = 1 And Not AbortReleased Then
                        AbortMutex.ReleaseMutex()
                        AbortReleased = True
                    End If
                    ' The stall test uses the request's last update time from the process manager.
                    ' For example, a request last updated 21 minutes ago is over the 20-minute
                    ' limit and is killed. The exception that follows is caught below and becomes
                    ' ipfProcessingError.
                    Dim TaskInfo As ObvaNex.CRequestInfo = mclsAgency.ProcessManager.GetRequestInfoById(iPMRequestID)
                    LastUpdt = TaskInfo.LastUpdateTimeUTC
                    Dim timeLimit As TimeSpan = New TimeSpan
                    timeLimit = DateTime.UtcNow - LastUpdt
                    Dim MAXTIME As TimeSpan = New TimeSpan(0, 20, 0)
                    If timeLimit > MAXTIME Then
                        LoopComplete = False
                        mclsLog.LogError("ImportAL3.exe was stalled with command line: " & importArgs)
                        importProcess.Kill()
                        Throw New ApplicationException("Import process has been stalled for at least 20 minutes and has been terminated.")
                    End If
                End If
                ' Ends the loop both after a successful WaitForExit and when the process exits
                ' between checks.
                If importProcess.HasExited Then
                    LoopComplete = False
                End If
            End While
        Catch ex As Exception
            mclsLog.LogError("Exception occurred while waiting for ImportAL3.exe to finish.", ex)
            Return enumImportAL3PolicyFileResults.ipfProcessingError
        End Try

        ' Any exit code is cast, even one with no matching enumeration member, and returned as it
        ' is.
        eReturnCode = CType(importProcess.ExitCode, enumImportAL3PolicyFileResults)
        If eReturnCode <> enumImportAL3PolicyFileResults.ipfSuccessAllProcessed _
                    And eReturnCode <> enumImportAL3PolicyFileResults.ipfSuccessAllProcessedHasWarnings _
                    And eReturnCode <> enumImportAL3PolicyFileResults.ipfSuccessSomeProcessed Then

            ' Only the three success results skip this warning. Any other code is logged by its
            ' number and still returned.
            mclsLog.LogWarn("Import process returned a non-successful return code of : " & CStr(eReturnCode))

        End If
        Return eReturnCode

    End Function

End Class
