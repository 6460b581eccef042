Imports MelviVan
Imports PhxLibS
Imports System.Data.SqlClient

''' <summary>
''' Builds one download task per FTP company plus one IVANS task for each agency, then runs them in
''' sequence.
''' </summary>
Public Class CDownloadManager
    Private msStatus As String
    Public ReadOnly Property Status() As String
        Get
            Return msStatus
        End Get
    End Property
    Private mclsLog As New CLog(Me.GetType(), "Enterprise")
    Private Const CST_DOWNLOAD_PATH As String = "Download"
    ''' <summary>
    ''' Perform download for an agency or if the clsAgency argument is nothing, perform download for all agencies
    ''' </summary>
    ''' <param name="clsAgency">Agency to download for.  Must be nothing to download for all agencies</param>
    ''' <param name="clsAgencies">Agency collection to download for</param>
    ''' <param name="iActivityId">Activity used to record failed downloads</param>
    ''' <param name="clsTaskStatusNotify">Receives status updates</param>
    Public Function Download(ByVal clsAgency As CAgency, _
                                      ByVal clsAgencies As IEnumerable(Of CAgency), _
                                      ByVal iActivityId As Integer, _
                                      ByVal clsTaskStatusNotify As ITaskStatusNotify) As enumDownloadResult
        Dim enuReturnResult As enumDownloadResult = enumDownloadResult.eDownloadSuccess
        Try

            msStatus = "Download preparing download tasks to get files."
            mclsLog.LogInfo(msStatus)
            clsTaskStatusNotify.UpdateStatus(msStatus)
            Dim clsDownloadTasks As New List(Of IDownload)
            Dim clsTaskAgencies As New List(Of CAgency)

            ' The loop reuses clsAgency as its variable. Afterwards it points at the last agency,
            ' so the agency of each task is kept in clsTaskAgencies. If the collection is empty
            ' it stays Nothing, and no tasks are built.
            If clsAgency Is Nothing Then
                ' NOTE: This situation should never occur in production
                For Each clsAgency In clsAgencies
                    CreateFTPDownloadTasksForAgency(clsAgency, clsDownloadTasks)
                    CreateIvansDownloadTaskForAgency(clsAgency, clsDownloadTasks)
                    While clsTaskAgencies.Count < clsDownloadTasks.Count
                        clsTaskAgencies.Add(clsAgency)
                    End While
                Next
            Else
                CreateFTPDownloadTasksForAgency(clsAgency, clsDownloadTasks)
                CreateIvansDownloadTaskForAgency(clsAgency, clsDownloadTasks)
            End If
            While clsTaskAgencies.Count < clsDownloadTasks.Count
                clsTaskAgencies.Add(clsAgency)
            End While

            msStatus = "Download executing prepared download tasks."
            mclsLog.LogInfo(msStatus)
            clsTaskStatusNotify.UpdateStatus(msStatus)
            Dim bSuccess As Boolean = False
            Dim bFailure As Boolean = False
            ' An exception from one task is counted as a failure so the remaining tasks still run.
            For Each objDownload As IDownload In clsDownloadTasks
                Dim enuResult As enumDownloadResult
                Try
                    enuResult = objDownload.GetFiles()
                Catch ex As System.Exception
                    enuResult = enumDownloadResult.eDownloadErrorDownloadFailure
                End Try
                If enuResult <> enumDownloadResult.eDownloadSuccess Then
                    ' The activity text is the task's Status, which holds the last message the
                    ' task set before it failed.
                    clsTaskAgencies(clsDownloadTasks.IndexOf(objDownload)).Activities.InsertPolicyActivity(iActivityId, "", "", "", "", Nothing, 0, Nothing, 0, 0, Nothing, _
                                             objDownload.Status, enumPolicyActivityType.eFailure, 0, "", 0, 0, Nothing, "", "")
                    bFailure = True
                Else
                    bSuccess = True
                End If

            Next

            ' All tasks succeeded gives success, and a mix gives SomeFilesFailed. No success gives
            ' failure, including when there were no tasks at all, since then both flags stay
            ' False.
            If bSuccess And Not bFailure Then
                enuReturnResult = enumDownloadResult.eDownloadSuccess
                ' On full success, the "executing prepared download tasks" message is sent again.
                clsTaskStatusNotify.UpdateStatus(msStatus)
            ElseIf bSuccess And bFailure Then
                enuReturnResult = enumDownloadResult.eDownloadErrorSomeFilesFailed
                msStatus = "Some files failed to download. Please see communication history for details."
                clsTaskStatusNotify.UpdateStatus(msStatus)
            Else
                ' At this point bSuccess = false so bFailure should be true
                enuReturnResult = enumDownloadResult.eDownloadErrorDownloadFailure
                msStatus = "Download failed. Please see communication history for details."
                clsTaskStatusNotify.UpdateStatus(msStatus)
            End If
        Catch Ex As System.Exception

            ' Reached when preparing tasks fails, for example on a query or folder error. No task
            ' runs, and no activity is recorded.
            msStatus = "An Exception occured during download."
            mclsLog.LogError(msStatus, Ex)
            clsTaskStatusNotify.UpdateStatus(msStatus)
            enuReturnResult = enumDownloadResult.eDownloadErrorDownloadFailure

        End Try
        Return enuReturnResult
    End Function

    ''' <summary>
    ''' Grab all FTP info for an agency from enterprise database and build a set of download tasks for the agency
    ''' </summary>
    ''' <param name="clsAgency">The agency to get services for</param>
    ''' <param name="clsTasks">IList(Of IDownload) containing download tasks</param>
    Private Sub CreateFTPDownloadTasksForAgency(ByVal clsAgency As CAgency, ByVal clsTasks As IList(Of IDownload))
        Dim blnQueryStatus As Boolean = True
        Dim clsFTP As IDownload
        Dim iOrdinal As Integer

        ' Vars for charting dataset
        Dim iID As Integer
        Dim sCode As String
        Dim sAddress As String
        Dim sMethod As String
        Dim sLocal As String
        Dim sUserId As String
        Dim sPassword As String
        Dim sRemotePath As String

        Dim sSql As String = "exec dbo.sPOL_GetCompanyListForFTP"
        msStatus = "Getting list of FTP companies for agency : " & clsAgency.AgencyName
        mclsLog.LogInfo(msStatus)
        ' Each row becomes one FTP task. ProfileID, Code, FTPMethod and FTPAddress must not be
        ' null, because GetInt32 and GetString throw on DBNull. User, password and remote path
        ' fall back to empty strings.
        Using objDataReader As SqlDataReader = clsAgency.DatabaseProxy.ExecuteReader(sSql)

            With objDataReader
                While .Read()
                    iOrdinal = .GetOrdinal("ProfileID")
                    iID = .GetInt32(iOrdinal)
                    iOrdinal = .GetOrdinal("Code")
                    sCode = .GetString(iOrdinal)
                    iOrdinal = .GetOrdinal("FTPMethod")
                    sMethod = .GetString(iOrdinal)
                    iOrdinal = .GetOrdinal("FTPAddress")
                    sAddress = .GetString(iOrdinal)
                    iOrdinal = .GetOrdinal("FTPUID")
                    If Not .IsDBNull(iOrdinal) Then
                        sUserId = .GetString(iOrdinal)
                    Else
                        sUserId = ""
                    End If
                    iOrdinal = .GetOrdinal("FTPPWD")
                    If Not .IsDBNull(iOrdinal) Then
                        sPassword = .GetString(iOrdinal)
                    Else
                        sPassword = ""
                    End If
                    iOrdinal = .GetOrdinal("FTPDLPath")
                    If Not .IsDBNull(iOrdinal) Then
                        sRemotePath = .GetString(iOrdinal)
                    Else
                        sRemotePath = ""
                    End If

                    ' FTP Local settings
                    sLocal = clsAgency.ResolvePath("Download\" & sCode)

                    ' The agency's Download\<Code> folder is created up front so the FTP transfer
                    ' has a target.
                    If Not System.IO.Directory.Exists(sLocal) Then
                        System.IO.Directory.CreateDirectory(sLocal)
                    End If

                    clsFTP = New CFTPDownload(clsAgency, sAddress, sMethod, sUserId, sPassword, sRemotePath, sLocal, "*.*")
                    clsTasks.Add(clsFTP)
                End While
            End With
        End Using
        msStatus = "Got list of FTP companies for agency : " & clsAgency.AgencyName
        mclsLog.LogInfo(msStatus)
    End Sub
    
    ''' <summary>
    ''' Creates an IVANS download task for an agency.
    ''' </summary>
    ''' <param name="clsAgency">The agency to get services for</param>
    ''' <param name="clsTasks">IList(Of IDownload) containing download tasks</param>
    Private Sub CreateIvansDownloadTaskForAgency(ByVal clsAgency As CAgency, ByVal clsTasks As IList(Of IDownload))
        ' Added for every agency. When no IVANS accounts exist, the task returns success without
        ' doing anything.
        Dim clsIvans As IDownload = New CIVANSDownload(clsAgency)
        clsTasks.Add(clsIvans)
    End Sub

End Class
