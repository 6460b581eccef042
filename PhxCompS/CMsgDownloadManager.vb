Imports PhxLibS
Imports System.IO
Imports System.Collections.Generic
Imports MelviVan
''' <summary>
''' Download messages via ftp
''' </summary>
Public Class CMsgDownloadManager

    ''' <summary>
    ''' This holds only the latest progress or error text, and each agency overwrites it.
    ''' </summary>
    Private mstrStatus As String
    ''' <summary>
    ''' This list is rebuilt on every Download call, so tasks from an earlier call are never run
    ''' again.
    ''' </summary>
    Private m_clsTasks As IList(Of IDownload)
    Private mclsLog As New CLog(Me.GetType, "ENTERPRISE")

    Private Const CST_DOWNLOAD_PATH As String = "Download"

    ''' <summary>
    ''' "SISTSK" - Source path on FTP where we will find Messages. This is a standard path and is kept in code.
    ''' </summary>
    Private Const MSG_SRC_PATH As String = "SISTSK"

    ''' <summary>
    ''' "Download\Messages" - Location for Message .msg files we download from FTP server
    ''' </summary>
    Private Const CST_MESSAGE_PATH As String = CST_DOWNLOAD_PATH & "\" & "Messages"

    Public ReadOnly Property Status() As String
        Get
            Return mstrStatus
        End Get
    End Property

    ''' <summary>
    ''' For the Supplied agency, download 
    '''     Message .msg files, (STATIC path on ftp "sistsk")
    '''             to ...\Download\Messages\Working (STATIC relative path on local client for all agencies)
    '''             (if .msg is needed by more than one agency, it will be downloaded to the Working foldermultiple times, one for each differently licensed agency that needs the file)
    ''' </summary>
    ''' <param name="clsAgency">
    ''' Can be null, in which case we use clsAgencies - a list of agencies that needs download
    ''' </param>
    ''' <param name="clsAgencies">
    ''' Can be Nothing/Null, in which case we use clsAgency - a single agency
    ''' </param>
    Public Function Download(ByVal clsAgency As CAgency, ByVal clsAgencies As IEnumerable(Of CAgency)) As enumDownloadResult
        Dim iRetVal As enumDownloadResult = enumDownloadResult.eDownloadSuccess

        Dim clsDownload As IDownload
        Dim colData As enumDownloadResult
        Try
            m_clsTasks = New List(Of IDownload)

            'If no single agency supplied, create tasks for each agency in the list
            If clsAgency Is Nothing Then
                ' The parameter is reused as the loop variable. If both arguments are Nothing, the
                ' loop throws, and the catch below turns that into a failure result.
                For Each clsAgency In clsAgencies
                    ' A False return only means this agency adds no tasks; the remaining agencies
                    ' still get theirs.
                    CreateMessageDownloadTasksForAgency(clsAgency)
                Next
            Else
                'if one agency was supplied, then we create tasks for that agency
                CreateMessageDownloadTasksForAgency(clsAgency)
            End If


            'Execute all tasks
            ' A task whose GetFiles does not return success makes the overall result a failure,
            ' and so does an exception.
            iRetVal = enumDownloadResult.eDownloadSuccess
            For Each clsDownload In m_clsTasks
                ' Tasks run in order. An exception from any task stops the rest, and the call
                ' returns the failure result.
                colData = clsDownload.GetFiles()
                If colData <> enumDownloadResult.eDownloadSuccess Then
                    iRetVal = colData
                    mstrStatus = clsDownload.Status
                End If
            Next

        Catch excError As Exception
            mstrStatus = "Error occured during download: " & excError.Message
            iRetVal = enumDownloadResult.eDownloadErrorDownloadFailure
        End Try
        Return iRetVal
    End Function

    ''' <summary>
    ''' Defines a task for downloading messages from FTP
    ''' </summary>
    ''' <param name="clsAgency">The agency being processed</param>
    ''' <returns>Boolean  Boolean success.</returns>
    Private Function CreateMessageDownloadTasksForAgency(ByVal clsAgency As CAgency) As Boolean
        Const strFTPAdd As String = "ftp.vendor.example"
        Dim iTemp As Integer
        Dim dtrServers As SqlClient.SqlDataReader = Nothing
        Dim clsDownload As IDownload
        Dim strDLLocalPath As String
        Dim strQuery As String = "exec dbo.sSYS_GetFTPCredentials"
        Dim strFTPUID As String
        Dim strFTPPwd As String
        Dim strFTPPath As String = ""
        Dim strDLRemotePath As String
        Dim strErrMsg As String

        ' The result starts as success, and only the catch sets it to False.
        CreateMessageDownloadTasksForAgency = True
        mstrStatus = "Getting FTP credentials for: " & clsAgency.AgencyName
        Try
            strErrMsg = "ERROR: could not execute stored procedure to return the FTP credentials for agency : " & clsAgency.AgencyName

            dtrServers = clsAgency.DatabaseProxy.ExecuteReader(strQuery)

            Using dtrServers
                ' Each returned row becomes one task. No rows means no task for this agency, and
                ' several rows give several tasks that write into the same Working folder.
                Do While dtrServers.Read
                    iTemp = dtrServers.GetOrdinal("FTP_UID")
                    ' A null credential becomes an empty string instead of failing the read.
                    If Not (dtrServers.IsDBNull(iTemp)) Then
                        strFTPUID = dtrServers.GetString(iTemp)
                    Else
                        strFTPUID = ""
                    End If
                    iTemp = dtrServers.GetOrdinal("FTP_PWD")
                    If Not (dtrServers.IsDBNull(iTemp)) Then
                        strFTPPwd = dtrServers.GetString(iTemp)
                    Else
                        strFTPPwd = ""
                    End If
                    ' The Messages folder is resolved per agency and created if missing, so the
                    ' download always has a local target; CFTPDownload moves the files into Working.
                    strDLLocalPath = clsAgency.ResolvePath(CST_MESSAGE_PATH)
                    If Not Directory.Exists(strDLLocalPath) Then
                        Directory.CreateDirectory(strDLLocalPath)
                    End If
                    ' The remote path is the same for every agency; only the credentials differ.
                    strDLRemotePath = MSG_SRC_PATH 'Static source path for messages on ftp server

                    clsDownload = New CFTPDownload(clsAgency, strFTPAdd, strFTPPath, strFTPUID, strFTPPwd, strDLRemotePath, strDLLocalPath, "*.msg")
                    m_clsTasks.Add(clsDownload)

                Loop
            End Using
        Catch excError As Exception
            mstrStatus = excError.Message
            mclsLog.LogError("CMsgDownloadManager error: ", excError)
            CreateMessageDownloadTasksForAgency = False
        End Try

        ' This runs after a failure too, replacing the error text in Status; the error is still in
        ' the log.
        mstrStatus = "Got FTP credentials agency : " & clsAgency.AgencyName

    End Function

End Class
