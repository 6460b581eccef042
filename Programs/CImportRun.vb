Imports System.IO
Imports System.Threading
Imports ObvaNex
Imports PhxPolenv

''' <summary>
''' One run of an import program (ImportAL3, ClaimXMLImporter, AcordXMLImporter) as 009 CPolicy's
''' launchers start it, with the command line they build:
'''   -file "F" -agencyid N -employeeid N -groupprofileid N -pmrequestid N -parentactivityid N
'''   -archivefolder "A" -errorfolder "E" -entityid N -branchid N -activitystatus N -isdownload -1|0
''' It is the import's ITaskStatusNotify: a status goes to the Process Manager request's status text
''' (which also keeps the request's last update time, by which the launcher tells a stalled import);
''' an abort is the launcher's release of the mutex "AbortImport" &amp; the request's ID, which it holds
''' while the import runs. The program's exit code is the import's enumImportAL3PolicyFileResults.
''' </summary>
Public Class CImportRun
    Implements ITaskStatusNotify

    Public ReadOnly File As String
    Public ReadOnly AgencyID As Integer
    Public ReadOnly EmployeeID As Integer
    Public ReadOnly GroupProfileID As Integer
    Public ReadOnly PMRequestID As Integer
    Public ReadOnly ParentActivityID As Integer
    Public ReadOnly ArchiveFolder As String
    Public ReadOnly ErrorFolder As String
    Public ReadOnly EntityID As Integer
    Public ReadOnly BranchID As Integer
    Public ReadOnly ActivityStatus As enumPolActivity
    Public ReadOnly IsDownload As Boolean
    Public Agency As CAgency

    ''' <summary>The launcher's mutex, when this process can open it (under Mono it cannot).</summary>
    Private mclsAbortMutex As Mutex
    Private mbAborted As Boolean
    Private mclsLog As New CLog(GetType(CImportRun))

    Private Sub New(ByVal saArgs() As String)
        Dim clsArgs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To saArgs.Length - 2 Step 2
            clsArgs(saArgs(i).TrimStart("-"c)) = saArgs(i + 1)
        Next
        File = clsArgs("file")
        AgencyID = CInt(clsArgs("agencyid"))
        EmployeeID = CInt(clsArgs("employeeid"))
        GroupProfileID = CInt(clsArgs("groupprofileid"))
        PMRequestID = CInt(clsArgs("pmrequestid"))
        ParentActivityID = CInt(clsArgs("parentactivityid"))
        ArchiveFolder = clsArgs("archivefolder")
        ErrorFolder = clsArgs("errorfolder")
        EntityID = CInt(clsArgs("entityid"))
        BranchID = CInt(clsArgs("branchid"))
        ActivityStatus = CType(CInt(clsArgs("activitystatus")), enumPolActivity)
        IsDownload = CInt(clsArgs("isdownload")) <> 0
        Mutex.TryOpenExisting("AbortImport" & PMRequestID, mclsAbortMutex)
    End Sub

    ''' <summary>
    ''' Runs the import of the command line in the agency it names and returns its result as the
    ''' exit code; a failure is a processing error (the file, when still there, goes to the error
    ''' folder).
    ''' </summary>
    Public Shared Function Main(ByVal saArgs() As String, ByVal fnImport As Func(Of CImportRun, enumImportAL3PolicyFileResults)) As Integer
        Dim clsRun As CImportRun = Nothing
        Try
            clsRun = New CImportRun(saArgs)
            clsRun.Agency = MProgram.OpenAgency(clsRun.AgencyID)
            Return fnImport(clsRun)
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
            Try
                If clsRun IsNot Nothing Then
                    clsRun.mclsLog.LogError("The import of " & clsRun.File & " failed.", ex)
                    If clsRun.Agency IsNot Nothing Then clsRun.UpdateStatus("3|2|" & ex.Message)
                    If IO.File.Exists(clsRun.File) Then clsRun.MoveToErrorFolder()
                End If
            Catch exAfter As Exception
                ' The result stays the processing error that the launcher reads.
                Console.Error.WriteLine(exAfter.ToString())
            End Try
            Return enumImportAL3PolicyFileResults.ipfProcessingError
        End Try
    End Function

    ''' <summary>1 once the launcher has released the abort mutex (or died holding it).</summary>
    Public ReadOnly Property AbortRequests() As Integer Implements ITaskStatusNotify.AbortRequests
        Get
            If Not mbAborted AndAlso mclsAbortMutex IsNot Nothing Then
                Try
                    mbAborted = mclsAbortMutex.WaitOne(0)
                Catch ex As AbandonedMutexException
                    mbAborted = True
                End Try
            End If
            Return If(mbAborted, 1, 0)
        End Get
    End Property

    ''' <summary>Stores the status as the request's status text.</summary>
    Public Sub UpdateStatus(ByVal sStatus As String) Implements ITaskStatusNotify.UpdateStatus
        mclsLog.LogInfo("Request " & PMRequestID & ": " & sStatus)
        Dim clsRequest As CRequest = Agency.ProcessManager.Queue.GetRequest(PMRequestID)
        If clsRequest Is Nothing Then Return
        clsRequest.StatusText = sStatus
        Agency.ProcessManager.Queue.UpdateRequest(clsRequest)
    End Sub

    ''' <summary>
    ''' The result of a file whose items are counted as the AL3 file import counts its policies, with
    ''' its closing status (for the items named); the file then goes to the archive folder (deleted
    ''' when none is named) when all items were imported, else to the error folder (left where it is
    ''' when none is named).
    ''' </summary>
    Public Function Finish(ByVal iImported As Integer, ByVal iErrors As Integer, ByVal bAborted As Boolean, ByVal sItems As String) As enumImportAL3PolicyFileResults
        Dim eResult As enumImportAL3PolicyFileResults
        If bAborted Then
            eResult = enumImportAL3PolicyFileResults.ipfImportAborted
            UpdateStatus("3|4|Import aborted.")
        ElseIf iImported > 0 AndAlso iErrors = 0 Then
            eResult = enumImportAL3PolicyFileResults.ipfSuccessAllProcessed
            UpdateStatus("3|3|All " & sItems & " were imported successfully.")
        ElseIf iImported > 0 Then
            eResult = enumImportAL3PolicyFileResults.ipfSuccessSomeProcessed
            UpdateStatus("3|6|Processing errors were encountered during import.")
        ElseIf iErrors > 0 Then
            eResult = enumImportAL3PolicyFileResults.ipfProcessingError
            UpdateStatus("3|2|Processing errors were encountered during import.")
        Else
            eResult = enumImportAL3PolicyFileResults.ipfVerificationError
            UpdateStatus("3|1|The file holds no " & sItems & ".")
        End If

        If eResult = enumImportAL3PolicyFileResults.ipfSuccessAllProcessed Then
            If ArchiveFolder = "" Then
                IO.File.Delete(File)
            Else
                Directory.CreateDirectory(ArchiveFolder)
                MoveFile(File, Path.Combine(ArchiveFolder, Path.GetFileName(File)))
            End If
        Else
            MoveToErrorFolder()
        End If
        Return eResult
    End Function

    ''' <summary>Moves the file to the error folder, named as the AL3 import names it (".error").</summary>
    Private Sub MoveToErrorFolder()
        If ErrorFolder = "" Then Return
        Directory.CreateDirectory(ErrorFolder)
        MoveFile(File, Path.Combine(ErrorFolder, Path.GetFileName(File) & ".error"))
    End Sub

    Private Shared Sub MoveFile(ByVal sFrom As String, ByVal sTo As String)
        If IO.File.Exists(sTo) Then IO.File.Delete(sTo)
        IO.File.Move(sFrom, sTo)
    End Sub

End Class
