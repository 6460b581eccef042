' Runs an external transfer program to fetch mailbox downloads for every stored account, then
' sorts the received files into per-company folders. GetFiles drives the sequence: it resolves the
' agency download folder, loads the accounts and finds the program through the registry. It then
' rewrites the program's configuration file, runs the program to completion and distributes the
' files. msStatus names the current step and is reused in the error text if a step throws.
Imports MelviVan
Imports PhxLibS
Imports System.Text
''' <summary>
''' Handles getting files from IVANS
''' </summary>
Friend Class CIVANSDownload
    Implements IDownload

    Private mclsLog As New CLog(Me.GetType(), "ENTERPRISE")
    Private mclsAgency As CAgency

    Private msStatus As String
    ''' <summary>
    ''' Executable file name, looked up in the folder read from the registry.
    ''' </summary>
    Private Const CST_EXE_NAME As String = "Transman.exE"
    Private Const CST_DOWNLOAD_PATH As String = "Download"
    Private Const CST_TMNET_KEY As String = "HKEY_LOCAL_MACHINE\Software\IVANS\TM.NET"
    Private Const CST_PATH_VALUE As String = "Path"
    ''' <summary>
    ''' Subfolder names created under each company folder for received files.
    ''' </summary>
    Private Const CST_WORKING_FOLDER As String = "Working"
    Private Const CST_Archive_FOLDER As String = "Archive"

    Public ReadOnly Property Status() As String Implements IDownload.Status
        Get
            Return msStatus
        End Get
    End Property
    Public Sub New(ByVal clsAgency As CAgency)
        mclsAgency = clsAgency
    End Sub
    ''' <summary>
    ''' Returns success or throws; no other result is produced. An empty account list ends the run
    ''' early with success, before the registry or the external program is touched.
    ''' </summary>
    Public Function GetFiles() As enumDownloadResult Implements IDownload.GetFiles
        Dim enuReturnCode As enumDownloadResult = enumDownloadResult.eDownloadSuccess
        msStatus = "IVANS Download is starting to get files..."
        mclsLog.LogInfo(msStatus)
        Try
            Dim sLocalPath As String = mclsAgency.ResolvePath(CST_DOWNLOAD_PATH)
            ' The trailing backslash matters because this path is written verbatim into the
            ' configuration's LocalPath entries.
            If Not sLocalPath.EndsWith("\") Then
                sLocalPath &= "\"
            End If

            msStatus = "IVANS Download getting list of IVANS accounts."
            mclsLog.LogInfo(msStatus)
            Dim clsAcountCollection As New CEntityIvansAccountCollection
            clsAcountCollection.Load(mclsAgency.DatabaseProxy)
            If clsAcountCollection.Count = 0 Then
                msStatus = "IVANS Download found no IVANS Accounts, nothing to do."
                mclsLog.LogInfo(msStatus)
                Return enumDownloadResult.eDownloadSuccess
            End If

            msStatus = "IVANS Download creating TM.Net configuration."
            mclsLog.LogInfo(msStatus)
            Dim sTMPath As String = GetTransferManagerPath()
            CreateTransferManagerConfigFile(clsAcountCollection, sLocalPath, sTMPath)

            msStatus = "IVANS Download preparing to execute TM.Net."
            mclsLog.LogInfo(msStatus)
            ExecuteTransferManager(clsAcountCollection, sTMPath)

            msStatus = "IVANS Download moving files to company folders."
            mclsLog.LogInfo(msStatus)
            MoveFilesToCompanyDirectories(sLocalPath)
        Catch ex As Exception
            ' msStatus still holds the message of the step that was running, so the logged text
            ' names the failing step; the original exception is rethrown unchanged.
            msStatus = String.Format("Error occurred while getting IVANS Download files for Agency ID {0} while processing '{1}'", mclsAgency.ID, msStatus)
            mclsLog.LogError(msStatus, ex)
            Throw
        End Try
        mclsLog.LogInfo("IVANS Download finished getting files.")
        Return enuReturnCode
    End Function
    ''' <summary>
    ''' Registry.GetValue yields Nothing when the key is absent and the default empty string when
    ''' the value is absent, and both cases end in the 'was empty' exception. Read errors, such as
    ''' denied access, are wrapped together with the underlying exception. The returned path always
    ''' ends with a backslash.
    ''' </summary>
    Private Function GetTransferManagerPath() As String
        Dim sTMPath As String
        Try
            sTMPath = CType(Microsoft.Win32.Registry.GetValue(CST_TMNET_KEY, CST_PATH_VALUE, ""), String)
        Catch ex As Exception
            Throw New InvalidOperationException("Could not read registry value 'HKEY_LOCAL_MACHINE\Software\IVANS\TM.NET\Path'. Is TM.Net installed?", ex)
        End Try
        If sTMPath IsNot Nothing AndAlso sTMPath.Length > 0 Then
            If Not sTMPath.EndsWith("\") Then
                sTMPath &= "\"
            End If
        Else
            Throw New InvalidOperationException("Registry value 'HKEY_LOCAL_MACHINE\Software\IVANS\TM.NET\Path' was empty. Is TM.Net installed?")
        End If
        Return sTMPath

    End Function
    ''' <summary>
    ''' Overwrites the configuration file in the program's Data\Config folder on each run. Every
    ''' account produces two mailbox sections with identical credentials, one for each of the two
    ''' site codes defined at the end. Both receive classes write into the same local download path.
    ''' </summary>
    Private Sub CreateTransferManagerConfigFile(ByVal clsAccountsCollection As CEntityIvansAccountCollection, ByVal sLocalPath As String, ByVal sTMPath As String)
        Dim sPartnerXERelease As String = "1.1.0"
        Try
            sPartnerXERelease = Me.GetType().Assembly.GetName.Version.Major.ToString & "." & _
                                Me.GetType().Assembly.GetName.Version.Minor.ToString & "." & _
                                Me.GetType().Assembly.GetName.Version.Revision.ToString
        Catch ex As Exception
            ' default to 1.1.0 for should not happen cases
        End Try
        Dim sPartnerXEPath As String = System.IO.Path.Combine(sTMPath, "Data\Config\PartnerXE.tmc")
        Using swriter As New System.IO.StreamWriter(sPartnerXEPath)
            swriter.WriteLine("[MANAGEMENT]")
            swriter.WriteLine("Company=Contoso Ltd")
            swriter.WriteLine("Product=Partner XE")
            swriter.Write("Version=")
            swriter.WriteLine(sPartnerXERelease)
            For Each clsAccount As CEntityIvansAccount In clsAccountsCollection
                swriter.WriteLine("[MAILBOX]")
                swriter.Write("Account = ")
                swriter.WriteLine(clsAccount.Account)
                swriter.Write("UserID = ")
                swriter.WriteLine(clsAccount.UserId)
                swriter.Write("Password = ")
                swriter.WriteLine(clsAccount.Password)
                swriter.WriteLine("SiteCode = IE-INT")
                swriter.WriteLine("Online = True")
                swriter.WriteLine("")
                swriter.WriteLine("[MAILBOX]")
                swriter.Write("Account = ")
                swriter.WriteLine(clsAccount.Account)
                swriter.Write("UserID = ")
                swriter.WriteLine(clsAccount.UserId)
                swriter.Write("Password = ")
                swriter.WriteLine(clsAccount.Password)
                swriter.WriteLine("SiteCode = IVANS3")
                swriter.WriteLine("Online = True")
                swriter.WriteLine("")
            Next
            ' The local file name patterns decide the received names;
            ' MoveFilesToCompanyDirectories later treats the text before the first dot as the
            ' company folder.
            swriter.WriteLine("[RECVCLASS]")
            swriter.WriteLine("ClassCode = AIDOWN")
            swriter.WriteLine("Name=Agency Interface Download")
            swriter.Write("LocalPath=")
            swriter.WriteLine(sLocalPath)
            swriter.WriteLine("LocalFileName=%a.%f.dat")
            swriter.WriteLine("Group = PTNDOWN")
            swriter.WriteLine("ProcessCode = 0")
            swriter.WriteLine("BatchMode = A")
            swriter.WriteLine("SaveBehavior = I")
            swriter.WriteLine("ReceiveBinary = True")
            swriter.WriteLine("DefaultIEClass = True")
            swriter.WriteLine("")
            swriter.WriteLine("[RECVCLASS]")
            swriter.WriteLine("ClassCode = CLMDWN")
            swriter.WriteLine("Name=Claims Download")
            swriter.Write("LocalPath=")
            swriter.WriteLine(sLocalPath)
            swriter.WriteLine("LocalFileName=%a.%f")
            swriter.WriteLine("Group = PTNDOWN")
            swriter.WriteLine("ProcessCode = 0")
            swriter.WriteLine("BatchMode = A")
            swriter.WriteLine("SaveBehavior = I")
            swriter.WriteLine("")
            swriter.WriteLine("[SITE]")
            swriter.WriteLine("SiteCode = IVANS3")
            swriter.WriteLine("Name=IVANS ECS Internet")
            swriter.WriteLine("ServerAddress = api.ws.ivansinsurance.com")
            swriter.WriteLine("DialRequired = False")
            swriter.WriteLine("SSL = True")
            swriter.WriteLine("Private=False")
            swriter.WriteLine("Active = True")
            swriter.WriteLine("ECS = True")
            swriter.WriteLine("")
            swriter.WriteLine("[SITE]")
            swriter.WriteLine("SiteCode = IE-INT")
            swriter.WriteLine("Name=Information Exchange Internet")
            swriter.WriteLine("ServerAddress = api.ws.ivansinsurance.com")
            swriter.WriteLine("DialRequired = False")
            swriter.WriteLine("SSL = True")
            swriter.WriteLine("Private=False")
            swriter.WriteLine("Active = True")
            swriter.WriteLine("ECS = False")
            swriter.WriteLine("")
        End Using
    End Sub

    ''' <summary>
    ''' Builds the argument list from fixed switches plus one Account.UserId pair per account; for
    ''' example, accounts A1/U1 and A2/U2 give /A /R:AIDOWN;CLMDWN /UI- /X:A1.U1;A2.U2. GetFiles
    ''' only calls this with a non-empty list, so the /X: switch is always present.
    ''' </summary>
    Private Sub ExecuteTransferManager(ByVal clsAccountsCollection As CEntityIvansAccountCollection, ByVal sTMPath As String)
        Dim nAccountCtr As Integer = 0
        Dim sTMExePath As String = System.IO.Path.Combine(sTMPath, CST_EXE_NAME)
        ' Checked before the arguments are built, so a missing install fails with this message
        ' rather than with a process start error.
        If Not System.IO.File.Exists(sTMExePath) Then
            Throw New InvalidOperationException("Could not find '" & sTMExePath & "'. Is TM.Net Installed?")
        End If

        Dim sbCommandLine As StringBuilder = New StringBuilder("/A /R:AIDOWN;CLMDWN /UI- ")
        For Each clsAccount As CEntityIvansAccount In clsAccountsCollection
            If nAccountCtr > 0 Then
                sbCommandLine.Append(";")
            Else
                sbCommandLine.Append("/X:")
            End If
            sbCommandLine.Append(clsAccount.Account & "." & clsAccount.UserId)
            nAccountCtr = nAccountCtr + 1

        Next
        Dim sCommandLine As String = sbCommandLine.ToString()

        msStatus = "IVANS Download Executing Transfer Manager Command Line: " & sTMExePath & " " & sCommandLine

        mclsLog.LogInfo(msStatus)
        ' Blocks until the program exits, with no timeout; its exit code is not read, so the move
        ' step that follows runs however the transfer ended.
        Using pProcess As New Process
            With pProcess
                .StartInfo.FileName = sTMExePath
                .StartInfo.Arguments = sCommandLine
                .Start()
                .WaitForExit()
            End With
        End Using


    End Sub

    ''' <summary>
    ''' Looks at the second-to-last extension, not the last: x.tmc.bak yields .tmc and is ignored,
    ''' while x.tmc yields an empty extension and is kept. A file named readme.txt, in any letter
    ''' case, is also ignored.
    ''' </summary>
    Private Function IgnoreFile(ByVal strFileName As String) As Boolean

        Dim IgnoreExtensions() As String = {".tmc"}
        Dim sExtension As String = System.IO.Path.GetExtension(System.IO.Path.GetFileNameWithoutExtension(strFileName))

        If Array.IndexOf(IgnoreExtensions, sExtension.ToLower) >= 0 Then Return True
        If System.IO.Path.GetFileName(strFileName).ToLowerInvariant = "readme.txt" Then _
            Return True

        Return False

    End Function

    Private Sub MoveFilesToCompanyDirectories(ByVal sLocalPath As String)
        Dim iCtr As Integer
        Dim fi As System.IO.FileInfo
        Dim sCompanyCode As String
        Dim sCompanyDirectory As String
        Dim sWorkingFolderFile As String
        Dim sArchiveFolderFile As String
        Dim sMove As String
        Dim sArchive As String

        ' Only files directly in the download folder are listed; company subfolders created by
        ' earlier runs are not revisited.
        Dim FileList As String() = System.IO.Directory.GetFiles(sLocalPath)

        For iCtr = 0 To FileList.Length - 1
            Try
                ' Ignored files are deleted rather than left behind, so they do not pile up in the
                ' download folder.
                If Not IgnoreFile(FileList(iCtr)) Then
                    fi = New System.IO.FileInfo(FileList(iCtr))

                    ' Without a dot there is no company code, so the file is left where it is.
                    If fi.Name.IndexOf(".") < 0 Then
                        mclsLog.LogInfo("Skipping downloaded file without a company code '" & FileList(iCtr) & "'.")
                        Continue For
                    End If
                    ' The company code is the text before the first dot, so ABC.123.dat goes to
                    ' <download>\ABC\Archive\yyyyMMdd and to <download>\ABC\Working.
                    sCompanyCode = fi.Name.Substring(0, fi.Name.IndexOf("."))
                    sCompanyDirectory = System.IO.Path.Combine(sLocalPath, sCompanyCode)

                    sArchive = System.IO.Path.Combine(sCompanyDirectory, CST_Archive_FOLDER)
                    sArchive = System.IO.Path.Combine(sArchive, Date.Today.ToString("yyyyMMdd"))
                    If Not System.IO.Directory.Exists(sArchive) Then
                        System.IO.Directory.CreateDirectory(sArchive)
                    End If
                    sArchiveFolderFile = System.IO.Path.Combine(sArchive, fi.Name)
                    sArchiveFolderFile = CFileUtility.MakeUniqueFile(sArchiveFolderFile)
                    ' The archive copy comes before the move; the overwrite flag only matters if
                    ' the name returned by MakeUniqueFile already exists.
                    System.IO.File.Copy(FileList(iCtr), sArchiveFolderFile, True)

                    sMove = System.IO.Path.Combine(sCompanyDirectory, CST_WORKING_FOLDER)
                    If Not System.IO.Directory.Exists(sMove) Then
                        System.IO.Directory.CreateDirectory(sMove)
                    End If

                    sWorkingFolderFile = System.IO.Path.Combine(sMove, fi.Name)
                    sWorkingFolderFile = CFileUtility.MakeUniqueFile(sWorkingFolderFile)

                    ' The move takes the file out of the download folder, so the next listing does
                    ' not include it.
                    System.IO.File.Move(FileList(iCtr), sWorkingFolderFile)
                Else
                    ' Ignore this file so delete it
                    System.IO.File.Delete(FileList(iCtr))
                End If

            Catch e As Exception
                ' The rethrow stops the loop, and the remaining files stay in the download folder.
                mclsLog.LogError("Exception while moving downloaded file '" & FileList(iCtr) & "'.", e)
                Throw
            End Try
        Next

    End Sub
End Class
