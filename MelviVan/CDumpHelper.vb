' Writes a minidump of the current process, plus a text file holding the exception, into a shared
' dump folder. Both files are named with the same timestamp. The folder defaults to
' CServerSettings.ServerFolder in the shared constructor. The string overload of
' RegisterForUnhandledExceptions replaces that folder and hooks the current AppDomain's
' UnhandledException event, while the AppDomain overload only hooks the given domain. The event
' handler calls CreateMiniDump, which callers may also call directly.
Imports System.IO

Public Class CDumpHelper
#Region "DLLImports"
    Public Declare Ansi Function MiniDumpWriteDump Lib "dbghelp.dll" (ByVal hProcess As IntPtr, ByVal ProcessId As Int32, ByVal hFile As IntPtr, ByVal DumpType As Int32, ByVal ExceptionParam As IntPtr, ByVal UserStreamParam As IntPtr, ByVal CallbackParam As IntPtr) As Boolean
#End Region

    Private Shared msDumpFolder As String
    Private Shared mclsLog As CLog

#Region "ShortcutSubs"
    Shared Sub New()
        mclsLog = New CLog(GetType(CDumpHelper))

        msDumpFolder = CServerSettings.ServerFolder
    End Sub
    Public Overloads Shared Sub RegisterForUnhandledExceptions(ByVal sDumpFolder As String)
        msDumpFolder = sDumpFolder
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException
    End Sub
    Public Overloads Shared Sub RegisterForUnhandledExceptions(ByVal clsDomain As AppDomain)
        AddHandler clsDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException
    End Sub
#End Region
    ''' <summary>
    ''' Any failure while dumping is swallowed, so the handler never raises a second exception
    ''' inside the unhandled-exception event.
    ''' </summary>
    Private Shared Sub CurrentDomain_UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Try
            CreateMiniDump(e.ExceptionObject)
        Catch ex As Exception
            Return ' ignore
        End Try
    End Sub

    Public Shared Sub CreateMiniDump(ByVal ex As Object)
        Dim dt As Date = Date.Now

        If TypeOf (ex) Is Exception Then mclsLog.LogFatal("Unhandled exception.", CType(ex, Exception))

        ' The stamp has only second resolution, so two dumps in the same second share names and
        ' FileMode.Create overwrites the first.
        Using fs As New FileStream(Path.Combine(msDumpFolder, dt.ToString("yyyyMMddHHmmss") + ".mdmp"), FileMode.Create)
            Using p As Process = Process.GetCurrentProcess()
                MiniDumpWriteDump(p.Handle, p.Id, fs.SafeFileHandle.DangerousGetHandle(), 0, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
            End Using
            fs.Flush()
        End Using
        Using fs2 As New FileStream(Path.Combine(msDumpFolder, dt.ToString("yyyyMMddHHmmss") + ".exception.txt"), FileMode.Create)
            Using sw As TextWriter = New StreamWriter(fs2)
                sw.WriteLine(ex.ToString())
            End Using
        End Using
    End Sub
End Class
