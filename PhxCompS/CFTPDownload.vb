' Downloads one remote FTP location into a local folder and then files each download twice: a copy
' goes to a dated archive folder and the original moves into a Working folder. GetFiles runs
' GetFilesFromFTP and then MoveFilesToCompanyDirectory in that order. Both steps share the
' normalised local path and update the status text as they go. Any failure is logged and rethrown
' to the caller.
Imports MelviVan
Imports PhxLibS
Imports SISFTP



Friend Class CFTPDownload
    Implements IDownload
    Private mclsLog As New CLog(Me.GetType(), "ENTERPRISE")
    Private mclsAgency As CAgency
    Private msFTPMethod As String
    Private msFTPAddress As String
    Private msFTPUserID As String
    Private msFTPPassword As String
    Private msFTPRemotePath As String
    Private msFTPLocalPath As String
    Private msStatus As String
    Private miPort As Integer = 21
    Private msMask As String


    Public ReadOnly Property Status() As String Implements IDownload.Status
        Get
            Return msStatus
        End Get
    End Property

    Public Sub New(ByVal clsAgency As CAgency, _
        ByVal strAddress As String, _
        ByVal strMethod As String, _
        ByVal strUserId As String, _
        ByVal strPassword As String, _
        ByVal strRemotePath As String, _
        ByVal strLocalPath As String, _
        Optional ByVal strMask As String = "*.*")
        mclsAgency = clsAgency
        msFTPAddress = strAddress
        msFTPMethod = strMethod
        msFTPLocalPath = strLocalPath
        msFTPPassword = strPassword
        msFTPRemotePath = strRemotePath
        msFTPUserID = strUserId
        msMask = strMask
        ' Drops one trailing backslash, so that C:\Dl\ABC\ becomes C:\Dl\ABC and the path is
        ' always held in one form.
        If Right(msFTPLocalPath, 1) = "\" Then
            msFTPLocalPath = msFTPLocalPath.Substring(0, msFTPLocalPath.Length - 1)
        End If
    End Sub

    ''' <summary>
    ''' Returns success whenever no exception escapes; every failure leaves through the rethrow,
    ''' never as a different result code.
    ''' </summary>
    Public Function GetFiles() As enumDownloadResult Implements IDownload.GetFiles
        Dim enuReturnCode As enumDownloadResult = enumDownloadResult.eDownloadSuccess

        msStatus = "FTP Download is starting to get files..."
        mclsLog.LogInfo(msStatus)
        Try

            GetFilesFromFTP()
            MoveFilesToCompanyDirectory()

        Catch e As Exception
            msStatus = String.Format("Exception occurred while getting FTP download files for Agency ID {0}.", mclsAgency.ID)
            mclsLog.LogError(msStatus, e)
            Throw
        End Try
        msStatus = "FTP Download finished getting files."
        mclsLog.LogInfo(msStatus)
        Return enuReturnCode
    End Function

    Private Sub GetFilesFromFTP()
        ' Passed as an empty remote directory; the remote path, when set, travels in the
        ' connection string instead.
        Dim Directory As String = ""
        Dim ftpPort As Integer = -1
        Dim objFTP As ITransportLayer = New CFTPLayer
        ' Semicolon-separated key=value pairs for CFTPLayer; the directory key is added only when
        ' a remote path is configured.
        Dim strConnString As String = _
            "move files=true" & _
            ";server=" & msFTPAddress & _
            ";username=" & msFTPUserID & _
            ";password=" & msFTPPassword

        If msFTPRemotePath <> "" Then
            strConnString = strConnString & _
                ";directory=" & msFTPRemotePath
        End If

        msStatus = "FTP Download Connecting to remote FTP server: " & msFTPAddress
        mclsLog.LogInfo(msStatus)
        ' A failed connect comes back as a return value, so it is turned into an exception here,
        ' which stops GetFiles before the move step.
        If Not objFTP.OpenConnection(strConnString) Then
            msStatus = "FTP Download Could not connect to " & msFTPAddress
            mclsLog.LogError(msStatus)
            Throw New ApplicationException(msStatus)
        End If

        ' Finally closes the connection even when the transfer throws; if closing also fails, that
        ' exception is the one that propagates.
        Try
            objFTP.GetFiles(Directory, msMask, msFTPLocalPath)
        Finally
            Try
                objFTP.CloseConnection()
            Catch ex As Exception
                msStatus = "FTP download could not close connection to " & msFTPAddress
                mclsLog.LogError(msStatus, ex)
                Throw
            End Try
        End Try

    End Sub

    Private Function MoveFilesToCompanyDirectory() As Boolean
        ' Move all files downloaded from FTP transfer to correct company directory for processing of file
        Dim iCtr As Integer
        Dim sWorkingFolderFile As String
        Dim sArchiveFolderFile As String
        Dim sMove As String
        Dim sArchive As String
        ' Only files directly in the local folder are listed, so the Working and Archive
        ' subfolders and their contents are not picked up again.
        Dim FileList As String() = System.IO.Directory.GetFiles(msFTPLocalPath)


        sMove = System.IO.Path.Combine(msFTPLocalPath, "Working")
        sArchive = System.IO.Path.Combine(msFTPLocalPath, "Archive")
        ' The archive folder is Archive\yyyyMMdd under the local path, one per calendar day of the
        ' run.
        sArchive = System.IO.Path.Combine(sArchive, Date.Today.ToString("yyyyMMdd"))

        If Not System.IO.Directory.Exists(sMove) Then
            System.IO.Directory.CreateDirectory(sMove)
        End If
        If Not System.IO.Directory.Exists(sArchive) Then
            System.IO.Directory.CreateDirectory(sArchive)
        End If

        msStatus = "FTP Download moving downloaded files..."
        mclsLog.LogInfo(msStatus)
        For iCtr = 0 To FileList.Length - 1
            Try


                ' Each target name passes through CFileUtility.MakeUniqueFile before the copy and
                ' the move.
                sWorkingFolderFile = System.IO.Path.Combine(sMove, System.IO.Path.GetFileName(FileList(iCtr)))
                sWorkingFolderFile = CFileUtility.MakeUniqueFile(sWorkingFolderFile)

                sArchiveFolderFile = System.IO.Path.Combine(sArchive, System.IO.Path.GetFileName(FileList(iCtr)))
                sArchiveFolderFile = CFileUtility.MakeUniqueFile(sArchiveFolderFile)
                ' The copy to the archive happens first, then the move; if the move fails, the
                ' archive copy already exists and the file remains in the root folder.
                System.IO.File.Copy(FileList(iCtr), sArchiveFolderFile)
                System.IO.File.Move(FileList(iCtr), sWorkingFolderFile)
            Catch e As Exception
                msStatus = "Exception while moving downloaded file '" & FileList(iCtr) & "'."
                mclsLog.LogError(msStatus, e)
                ' The rethrow stops the loop: files already handled stay moved, and later ones
                ' stay in the root folder.
                Throw
            End Try
        Next
        msStatus = "FTP Download finished moving downloaded files..."
        mclsLog.LogInfo(msStatus)
        ' Always returns False, and GetFiles ignores the result.
        Return False
    End Function

End Class
