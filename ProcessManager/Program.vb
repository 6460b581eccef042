Imports System.Globalization
Imports Mono.Unix
Imports Mono.Unix.Native

''' <summary>
''' The Process Manager service: runs the background requests that 003 ObvaNex queues in PMRequest.
''' It reads the server's registry values (CServerSettings), opens the system database and the
''' agencies as the server does (CAgencyFactory), serves IPMServer over .NET Remoting on the port of
''' its PMWorkerServer row and runs the worker threads (CPMServer). It runs in the server's folder,
''' so the folders that the settings name relative to it are the server's.
'''   usage: ProcessManager.exe
''' </summary>
Module Program

    Function Main() As Integer
        ' The code writes and parses its dates as MM/dd/yyyy, as in the server.
        Dim clsCulture As New CultureInfo("en-US")
        CultureInfo.DefaultThreadCurrentCulture = clsCulture
        CultureInfo.DefaultThreadCurrentUICulture = clsCulture
        Thread.CurrentThread.CurrentCulture = clsCulture
        Thread.CurrentThread.CurrentUICulture = clsCulture
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory

        ' On a machine's first start the server makes the credential files of the databases while
        ' this starts, so the start is tried again as the settings say.
        Dim clsServer As CPMServer = Nothing
        Dim iTry As Integer = 1
        Do
            Try
                clsServer = New CPMServer(New CAgencyFactory())
            Catch ex As Exception
                Console.Error.WriteLine("start " & iTry & " of " & CServerSettings.ProcessManagerStartRetryCount & " failed: " & ex.Message)
                If iTry >= CServerSettings.ProcessManagerStartRetryCount Then Return 1
                iTry += 1
                Thread.Sleep(CServerSettings.ProcessManagerStartRetryInterval)
            End Try
        Loop While clsServer Is Nothing

        clsServer.Start()
        Console.WriteLine("listening on tcp://" & clsServer.Name & "/" & CPMServer.OBJECT_URI & " (PMWorkerServer " & clsServer.ServerID & ", " & _
            CServerSettings.ProcessManagerWorkerCount & " workers, database server " & CServerSettings.DatabaseServer & ")")

        ' Ctrl+C or a TERM signal stops the service; running tasks are aborted.
        UnixSignal.WaitAny({New UnixSignal(Signum.SIGINT), New UnixSignal(Signum.SIGTERM)})
        clsServer.Stop()
        Console.WriteLine("stopped")
        Return 0
    End Function

End Module
