Option Explicit On
Imports Sis_XSet = TalleVo


''' <summary>
''' Fields are set once by the constructor and read by every later step, so one instance serves a
''' single company group, employee and activity. Process drives the flow: it parses the message,
''' builds one text and title, stores the text through SaveNote, optionally adds reminders, and
''' finally calls RecordActivityLog.
''' </summary>
<CLSCompliant(False)> Public Class CCompanyMessageImportLogic
    Implements IImportLogic

    Private mclsAgency As PhxLibS.CAgency
    Private miEmployeeID As Integer
    Private miCompanyGroupID As Integer
    ''' <summary>
    ''' When nonzero, RecordActivityLog links the policy activity to this ID instead of inserting a
    ''' new activity, and on failure it writes no new activity at all.
    ''' </summary>
    Private miActivityID As Integer
    Private mclsPolicy As CPolicy

    Public Sub New(ByVal clsPolicy As CPolicy, ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeID As Integer, ByVal iCompanyGroupID As Integer, ByVal iActivityID As Integer)
        mclsPolicy = clsPolicy
        mclsAgency = clsAgency
        miEmployeeID = iEmployeeID
        miCompanyGroupID = iCompanyGroupID
        miActivityID = iActivityID
    End Sub

    ''' <summary>
    ''' Returns ipSuccess only when parsing, saving and activity logging all succeed. Any exception
    ''' inside is caught, passed to RecordActivityLog with the exception, and reported as
    ''' ipProcessingError, so callers never see it thrown.
    ''' </summary>
    Public Function Process(ByVal clsPolicy As ZENNEZO.CAL3PolicyInfo, Optional ByVal iEntityID As Integer = 0, Optional ByVal iBranchID As Integer = 0, Optional ByVal eActivityStatus As enumPolActivity = enumPolActivity.paImport, Optional ByVal bIsDownload As Boolean = False) As enumImportAL3PolicyResults Implements IImportLogic.Process

        Dim clsAL3 As New ZenneZo.AL3
        Dim clsGPCfg As PHXPolicyCfg.CPolConfig = mclsAgency.PolicyConfig.getPolConfig()
        Dim bSaveNote As Boolean = False
        Dim iNext As Integer
        Dim bDataFound As Boolean
        Dim auAL3Struct As Byte()
        Dim sSaveNoteFlg As String = ""
        Dim sNoteText As String
        Dim asDownloadAssignToId() As String
        Dim sTitle As String = ""
        Dim lSeq As Long = 1
        Dim lSeqOld As Long = 0
        Dim sPrevText As String = ""
        Dim sRefNo As String = ""
        Dim lMessageNo As Long = 1
        Dim iNoteId As Integer = 0
        Dim iReminderId As Integer = 0
        Dim sNewKey As String
        Dim sSegName As String

        bDataFound = False

        Try
            ' The contract ID must be resolved first because GetEntityID on the next line takes
            ' it; an iEntityID passed in by the caller skips that lookup.
            clsPolicy.ContractID = mclsPolicy.GetContractIDFromNo(clsPolicy.ContractNo, clsPolicy.SubContractNo, _
                clsPolicy.NAICCode, miCompanyGroupID, enumPolActivity.paImport, True, iEntityID)

            If iEntityID = 0 Then iEntityID = mclsPolicy.GetEntityID(miEmployeeID, clsPolicy.ContractID)

            ' Order matters here: LOB is read from the buffer just assigned, the definition bytes
            ' for that LOB are loaded, and only then can the buffer be parsed into groups.
            clsAL3.DataBuffer = clsPolicy.AL3Data
            auAL3Struct = clsGPCfg.GetAL3Struct("AL3Struct", clsAL3.LOB)
            clsAL3.SetAL3DefinitionBytes(auAL3Struct)
            clsAL3.ParseAL3String()

            sNewKey = clsAL3.GetNextGroupKey

            ' Characters 3 to 6 of each group key hold the segment name that the Select below
            ' switches on.
            sSegName = sNewKey.Substring(2, 4)
            ' The loop ends when GetNextGroupKey returns a key of five characters or fewer, which
            ' sets sSegName to "".
            While Len(sSegName) > 0

                Select Case sSegName
                    Case "2TRG"
                        ' CLng throws on a non-numeric value, which lands in the Catch and fails
                        ' the whole import.
                        lMessageNo = CLng(clsAL3.ValueGet(sNewKey, "2TRG04"))
                        ' Default titles only fill an empty title, so a 6MEM or 5PSU title seen
                        ' earlier is kept, while one of those segments seen later overwrites the
                        ' default.
                        If lMessageNo = 1 Then
                            If Len(sTitle) = 0 Then sTitle = "Print Image Transaction from Company " & CStr(miCompanyGroupID)
                        ElseIf lMessageNo = 2 Then
                            If Len(sTitle) = 0 Then sTitle = "Electronic Memo from Company " & CStr(miCompanyGroupID)
                        End If
                    Case "6MEM"
                        ' 6MEM and 5PSU overwrite the title unconditionally, so the last one seen
                        ' wins.
                        sTitle = ReplaceNullValue(clsAL3.ValueGet(sNewKey, "6MEM04"))
                    Case "5PSU"
                        sTitle = ReplaceNullValue(clsAL3.ValueGet(sNewKey, "5PSU06"))
                    ' The three text segment kinds are handled identically: a reference number, a
                    ' line sequence number and one line of text appended to sPrevText.
                    Case "5ELG"
                        sRefNo = ReplaceNullValue(clsAL3.ValueGet(sNewKey, "5ELG00"))
                        lSeq = CLng(clsAL3.ValueGet(sNewKey, "5ELG01"))

                        If (lSeq - lSeqOld - 1) > 0 Then
                            sPrevText = PadString(sPrevText, lSeq - lSeqOld - 1, vbCrLf)
                        End If

                        sPrevText = sPrevText & ReplaceNullValue(clsAL3.ValueGet(sNewKey, "5ELG02")) & vbCrLf
                    Case "5PTS"
                        sRefNo = ReplaceNullValue(clsAL3.ValueGet(sNewKey, "5PTS00"))
                        lSeq = CLng(clsAL3.ValueGet(sNewKey, "5PTS01"))

                        If (lSeq - lSeqOld - 1) > 0 Then
                            sPrevText = PadString(sPrevText, lSeq - lSeqOld - 1, vbCrLf)
                        End If

                        sPrevText = sPrevText & ReplaceNullValue(clsAL3.ValueGet(sNewKey, "5PTS02")) & vbCrLf
                    Case "5PTL"
                        sRefNo = ReplaceNullValue(clsAL3.ValueGet(sNewKey, "5PTL00"))
                        lSeq = CLng(clsAL3.ValueGet(sNewKey, "5PTL01"))

                        If (lSeq - lSeqOld - 1) > 0 Then
                            sPrevText = PadString(sPrevText, lSeq - lSeqOld - 1, vbCrLf)
                        End If
                        sPrevText = sPrevText & ReplaceNullValue(clsAL3.ValueGet(sNewKey, "5PTL02")) & vbCrLf
                    ' Any other segment only marks the note for saving; nothing is written here,
                    ' text keeps accumulating, and everything is saved once after the loop.
                    Case Else
                        If sPrevText.Length > 0 Then
                            bSaveNote = True
                        End If
                End Select

                sNewKey = clsAL3.GetNextGroupKey
                If sNewKey.Length > 5 Then
                    sSegName = sNewKey.Substring(2, 4)
                Else
                    sSegName = ""
                End If

                ' lSeqOld is updated on every pass, including non-text segments where lSeq is
                ' unchanged, so gaps are always measured from the last text line seen.
                lSeqOld = lSeq

            End While
            ' Text that runs to the last group is also flagged, so bSaveNote ends up true exactly
            ' when some text was collected.
            If sPrevText.Length > 0 Then
                bSaveNote = True
            End If

            If bSaveNote Then
                sNoteText = sPrevText

                ' Text is split into pieces of at most 5000 characters, the size of @Content; for
                ' example 12,000 characters are saved as 5000, 5000 and then 2000. The ID returned
                ' by each call is passed into the next, starting from 0.
                While sNoteText.Length > 5000
                    iNoteId = SaveNote(clsPolicy, sTitle, Left(sNoteText, 5000), iNoteId, iEntityID)
                    sNoteText = Mid(sNoteText, 5000 + 1)
                End While

                iNoteId = SaveNote(clsPolicy, sTitle, sNoteText, iNoteId, iEntityID)

                ' Reminders are only considered after the note text has been stored.
                asDownloadAssignToId = GetDownloadAssignToID()
                'Save ReminderID if download AssignToID is defined in XSetting
                If asDownloadAssignToId.Length > 0 Then
                    ' When the assign feature is off, GetDownloadAssignToID returns a message text
                    ' as the first entry, which fails IsNumeric, so no reminders are made.
                    ' Otherwise each non-numeric entry is skipped individually and iReminderId
                    ' keeps only the last ID returned.
                    If IsNumeric(asDownloadAssignToId(0)) Then
                        For iNext = 0 To UBound(asDownloadAssignToId)
                            If IsNumeric(asDownloadAssignToId(iNext)) Then iReminderId = SaveReminder(CType(asDownloadAssignToId(iNext), Integer), miEmployeeID)
                        Next
                    End If
                End If

                sPrevText = ""
                bSaveNote = False

            End If

            ' The activity log is written even when no text was found, in which case iNoteId is
            ' still 0.
            If Not RecordActivityLog(iNoteId, clsPolicy, iEntityID) Then Return enumImportAL3PolicyResults.ipProcessingError
            Return enumImportAL3PolicyResults.ipSuccess
        Catch ex As Exception
            ' The result is ignored because the import is reported as failed either way.
            Call RecordActivityLog(iNoteId, clsPolicy, iEntityID, ex)
            Return enumImportAL3PolicyResults.ipProcessingError
        End Try

    End Function

    Private Function SaveNote(ByVal clsPolicy As ZenneZo.CAL3PolicyInfo, ByVal sTitle As String, ByVal sNoteText As String, ByVal iNoteId As Integer, ByVal iEntityID As Integer) As Integer
        Try

            Dim AccountCM As SqlClient.SqlCommand
            AccountCM = New SqlClient.SqlCommand()
            AccountCM = New SqlClient.SqlCommand
            With AccountCM
                .CommandType = CommandType.StoredProcedure
                .CommandText = "sNOTE_SaveCompanyMessage"
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters("@EntityID").Value = iEntityID
                .Parameters("@EntityID").Direction = ParameterDirection.Input
                .Parameters.Add("@Added_EmployeeID", SqlDbType.Int)
                .Parameters("@Added_EmployeeID").Value = miEmployeeID
                .Parameters("@Added_EmployeeID").Direction = ParameterDirection.Input
                .Parameters.Add("@OwnerID", SqlDbType.Int)
                .Parameters("@OwnerID").Value = miCompanyGroupID
                .Parameters("@OwnerID").Direction = ParameterDirection.Input
                .Parameters.Add("@Subtitle", SqlDbType.VarChar, 80)
                .Parameters("@Subtitle").Value = sTitle
                .Parameters("@Subtitle").Direction = ParameterDirection.Input
                .Parameters.Add("@Content", SqlDbType.VarChar, 5000)
                .Parameters("@Content").Value = sNoteText
                .Parameters("@Content").Direction = ParameterDirection.Input
                .Parameters.Add("@NoteID", SqlDbType.Int)
                .Parameters("@NoteID").Value = iNoteId
                .Parameters("@NoteID").Direction = ParameterDirection.InputOutput
            End With

            mclsAgency.DatabaseProxy.ExecuteNonQuery(AccountCM)
            ' CInt throws if the procedure leaves @NoteID as DBNull, and the rethrow below sends
            ' that to Process's Catch.
            iNoteId = CInt(AccountCM.Parameters("@NoteID").Value)
            AccountCM.Dispose()
            AccountCM = Nothing

            Return iNoteId

        Catch ex As Exception
            Throw
        End Try

    End Function

    Private Function SaveReminder(ByVal iEmployeeId As Integer, ByVal iCreatedBy As Integer) As Integer
        Try

            Dim iNoteID As Integer
            Dim AccountCM As SqlClient.SqlCommand
            AccountCM = New SqlClient.SqlCommand()
            AccountCM = New SqlClient.SqlCommand
            With AccountCM
                .CommandType = CommandType.StoredProcedure
                .CommandText = "sNOTE_SetCompanyMessageReminder"
                .Parameters.Add("@EmployeeID", SqlDbType.Int)
                .Parameters("@EmployeeID").Value = iEmployeeId
                .Parameters("@EmployeeID").Direction = ParameterDirection.Input
                .Parameters.Add("@CreatedBY", SqlDbType.Int)
                .Parameters("@CreatedBY").Value = iCreatedBy
                .Parameters("@EmployeeID").Direction = ParameterDirection.Input
                .Parameters.Add("@NoteID", SqlDbType.Int)
                .Parameters("@NoteID").Value = iNoteID
                .Parameters("@NoteID").Direction = ParameterDirection.Output
            End With

            mclsAgency.DatabaseProxy.ExecuteNonQuery(AccountCM)
            iNoteID = CInt(AccountCM.Parameters("@NoteID").Value)
            AccountCM.Dispose()
            AccountCM = Nothing

            Return iNoteID

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Writes the activity records for the import. With no exception it logs success and links the
    ''' saved note; with one it logs an error. It returns False only if something here throws, and
    ''' Process turns that into ipProcessingError.
    ''' </summary>
    Private Function RecordActivityLog(ByVal iNoteID As Integer, ByVal clsPolicy As ZenneZo.CAL3PolicyInfo, ByVal iEntityID As Integer, Optional ByVal e As Exception = Nothing) As Boolean

        Dim clsActList As PhxLibS.CActivities
        Dim iActivityID As Integer
        Dim iEntityCSETId As Integer
        Dim sContractId As String
        Dim sNameKey As String = ""
        Dim sCompanyName As String = ""
        Dim iCompanyId As Integer

        Try
            clsActList = mclsAgency.Activities
            ' The ID from the first call becomes the @Company value passed to SaveDLMessage below.
            sContractId = mclsPolicy.GetCompanyCSETID(miCompanyGroupID, iEntityID, sNameKey)
            mclsPolicy.GetCompanyNAICID(iEntityID, miCompanyGroupID, sNameKey, iEntityCSETId, iCompanyId, sCompanyName)
            If e Is Nothing Then
                If miActivityID = 0 Then
                    iActivityID = clsActList.InsertActivity(0, PhxLibS.CActivities.enumActivityTypes.atContractImported, Date.Now, Date.Now, miEmployeeID, PhxLibS.CActivities.enumActivityStatus.acASCompleted, "Saving the Company Messages", PhxLibS.CActivities.enumModuleTypes.mtPolicyImportWB, PhxLibS.CActivities.enumApplicationTypes.atIndividual, 0, 27, "")
                Else
                    iActivityID = miActivityID
                End If

                ' MessageNumber and SequenceNumber go through Int32.Parse, so an empty or
                ' non-numeric value throws and the method returns False.
                Dim iPolicyActivityID As Integer = clsActList.InsertPolicyActivity(iActivityID, _
                                                                                   "", _
                                                                                   "", _
                                                                                   "CMH", _
                                                                                   "N/A", _
                                                                                   Now(), _
                                                                                   0, _
                                                                                   Now(), _
                                                                                   iCompanyId, _
                                                                                   0, _
                                                                                   Nothing, _
                                                                                   "", _
                                                                                   PhxLibS.enumPolicyActivityType.CompanyMessages, _
                                                                                   miCompanyGroupID, _
                                                                                   "", _
                                                                                   Int32.Parse(clsPolicy.MessageNumber), _
                                                                                   Int32.Parse(clsPolicy.SequenceNumber), _
                                                                                   Date.MinValue, _
                                                                                   "", _
                                                                                    "")
                ' Links the new policy activity row to the saved note; iNoteID can be 0 when the
                ' message held no text.
                SaveDLMessage(iPolicyActivityID, iNoteID, sContractId, "Company Message")
            Else
                ' On the error path an error activity, including the full exception text, is
                ' inserted only when no activity ID was supplied. With a supplied ID nothing is
                ' written, yet True is still returned.
                If miActivityID = 0 Then
                    iActivityID = clsActList.InsertActivity(0, PhxLibS.CActivities.enumActivityTypes.atContractImported, Date.Now, Date.Now, miEmployeeID, PhxLibS.CActivities.enumActivityStatus.acASError, "Error Saving the Company Messages:" & e.ToString(), PhxLibS.CActivities.enumModuleTypes.mtPolicyImportWB, PhxLibS.CActivities.enumApplicationTypes.atIndividual, 0, 27, "")
                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the semicolon-separated employee IDs from the Download\AssignToID setting when the
    ''' Download\DLNotesAssign setting is on. When it is off, it returns a two-element array whose
    ''' first entry is a message text.
    ''' </summary>
    Private Function GetDownloadAssignToID() As String()

        Dim asDLAssingToId() As String
        Dim adrDLAssignStatus As SqlClient.SqlDataReader
        Dim adcDLAssignStatus As SqlClient.SqlCommand
        Dim i As Integer

        If Not (GetActiveDownloadAssignStatus()) Then
            Dim sMsg(1) As String
            sMsg(0) = "Assign Download messages to is not active"
            Return sMsg

        Else
            Try
                adcDLAssignStatus = New SqlClient.SqlCommand
                With adcDLAssignStatus
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "sXE_GetSetting"
                    .Parameters.Add("@ContextLevel", SqlDbType.Int)
                    .Parameters("@ContextLevel").Value = 4
                    .Parameters("@ContextLevel").Direction = ParameterDirection.Input
                    .Parameters.Add("@ContextKey", SqlDbType.Int)
                    .Parameters("@ContextKey").Value = 1
                    .Parameters("@ContextKey").Direction = ParameterDirection.Input
                    .Parameters.Add("@Path", SqlDbType.VarChar, 255)
                    .Parameters("@Path").Value = "Download\AssignToID"
                    .Parameters("@Path").Direction = ParameterDirection.Input
                End With

                adrDLAssignStatus = mclsAgency.DatabaseProxy.ExecuteReader(adcDLAssignStatus)

                Using (adrDLAssignStatus)
                    ' The array sized here is replaced by each row read, so only the last row's
                    ' Value is returned; for example "12;15" becomes {"12", "15"} and Process adds
                    ' one reminder for each.
                    ReDim asDLAssingToId(adrDLAssignStatus.RecordsAffected)
                    i = 0

                    While adrDLAssignStatus.Read()
                        asDLAssingToId = Split(CStr(adrDLAssignStatus.Item("Value")), ";")
                        i = i + 1
                    End While
                End Using

                adcDLAssignStatus.Dispose()
                adcDLAssignStatus = Nothing

                Return asDLAssingToId

            Catch ex As Exception
                Throw
            End Try

        End If

    End Function

    ''' <summary>
    ''' Reads the Download\DLNotesAssign setting as a number, where any nonzero value means on. No
    ''' row, a non-numeric value or any other failure gives False. If several rows come back, the
    ''' last one decides.
    ''' </summary>
    Private Function GetActiveDownloadAssignStatus() As Boolean
        Dim bIsActive As Boolean = False
        Dim adrDLAssign As SqlClient.SqlDataReader
        Dim cDLAssign As SqlClient.SqlCommand

        Try
            cDLAssign = New SqlClient.SqlCommand
            With cDLAssign
                .CommandType = CommandType.StoredProcedure
                .CommandText = "sXE_GetSetting"
                .Parameters.Add("@ContextLevel", SqlDbType.Int)
                .Parameters("@ContextLevel").Value = 4
                .Parameters("@ContextLevel").Direction = ParameterDirection.Input
                .Parameters.Add("@ContextKey", SqlDbType.Int)
                .Parameters("@ContextKey").Value = 1
                .Parameters("@ContextKey").Direction = ParameterDirection.Input
                .Parameters.Add("@Path", SqlDbType.VarChar, 255)
                .Parameters("@Path").Value = "Download\DLNotesAssign"
                .Parameters("@Path").Direction = ParameterDirection.Input
            End With

            adrDLAssign = mclsAgency.DatabaseProxy.ExecuteReader(cDLAssign)

            Using (adrDLAssign)
                While adrDLAssign.Read()
                    bIsActive = Convert.ToBoolean(Convert.ToInt16(adrDLAssign.Item("Value").ToString))
                End While
            End Using

            cDLAssign.Dispose()
            cDLAssign = Nothing

            Return bIsActive
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Appends sAdd lNumber times; for example PadString("a", 2, vbCrLf) gives "a" followed by two
    ''' CRLFs. A zero or negative count returns sOrig unchanged.
    ''' </summary>
    Private Function PadString(ByVal sOrig As String, ByVal lNumber As Long, ByVal sAdd As String) As String

        Dim lTemp As Long
        Dim sRet As String
        sRet = sOrig

        For lTemp = 0 To lNumber - 1
            sRet = sRet & sAdd
        Next

        Return sRet

    End Function


    ''' <summary>
    ''' Any failure here propagates to RecordActivityLog's Catch, which then returns False.
    ''' </summary>
    Private Sub SaveDLMessage(ByVal iPolicyActivityID As Integer, ByVal iNoteID As Integer, ByVal sCompany As String, ByVal sDescription As String)
        Using cDLSvr As New SqlClient.SqlCommand("sCMH_SaveDLMessage")
            With cDLSvr
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add(New SqlClient.SqlParameter("@PolicyActivityID", iPolicyActivityID))
                .Parameters.Add(New SqlClient.SqlParameter("@NoteID", iNoteID))
                .Parameters.Add(New SqlClient.SqlParameter("@Company", sCompany))
                .Parameters.Add(New SqlClient.SqlParameter("@Description", sDescription))
            End With
            mclsAgency.DatabaseProxy.ExecuteNonQuery(cDLSvr)
        End Using
    End Sub

    ''' <summary>
    ''' Turns DBNull or Nothing from ValueGet into "", so the title, reference and text
    ''' concatenations never see a null.
    ''' </summary>
    Private Function ReplaceNullValue(ByVal oValue As Object) As String
        If oValue Is DBNull.Value OrElse oValue Is Nothing Then
            Return ""
        Else
            Return oValue.ToString
        End If
    End Function

End Class
