Option Strict On
Option Explicit On

Imports log4net
Imports log4net.Appender
Imports log4net.Repository
Imports log4net.Repository.Hierarchy
Imports Microsoft.Win32
Imports System.IO

Public Class CServerSettings
    ''' <summary>
    ''' Registry.GetValue needs the hive in the path. It returns the given default when the value is
    ''' absent and Nothing when the whole key is absent.
    ''' </summary>
    Private Const REG_KEY As String = "HKEY_LOCAL_MACHINE\SOFTWARE\VELTEVIK\PartnerXEServer\Install\"

    ' Directory containing database credentials
    Public Shared ReadOnly Property DatabaseCredentialsFolder() As String
        Get
            Dim sPath As String

            ' An empty or absent value falls back to a DatabaseCredentials folder under
            ' ServerFolder.
            sPath = GetRegistryString("DatabaseCredentialsFolder", "")

            If sPath.Length = 0 Then
                sPath = Path.Combine(CServerSettings.ServerFolder, "DatabaseCredentials")
            End If

            Return sPath
        End Get
    End Property

    Public Shared ReadOnly Property DatabaseServer() As String
        Get
            Dim sServer As String

            sServer = GetRegistryString("DBServer", "(local)")

            Return sServer
        End Get
    End Property

    Public Shared ReadOnly Property GlobalDatabaseServer() As String
        Get
            Dim sServer As String

            ' Defaults to the DBServer setting, which is read even when GlobalServer is set.
            sServer = GetRegistryString("GlobalServer", DatabaseServer)

            Return sServer
        End Get
    End Property

    Public Shared ReadOnly Property LogWatchConfig() As Boolean
        Get
            Return GetRegistryBoolean("LogWatchConfig", True)
        End Get
    End Property

    Public Shared ReadOnly Property ProcessManagerDataFolder() As String
        Get
            Return GetRegistryString("ProcessManagerDataFolder", "C:\Phoenix\VELTEVIK\Server\Global\Data")
        End Get
    End Property

    Public Shared ReadOnly Property ProcessManagerListenerAddress() As String
        Get
            ' No default, so callers get Nothing when the value is absent.
            Return GetRegistryString("ProcessManagerListenerAddress", Nothing)
        End Get
    End Property

    Public Shared ReadOnly Property ProcessManagerListenerPort() As Integer
        Get
            Return GetRegistryInteger("ProcessManagerListenerPort", 501)
        End Get
    End Property

    Public Shared ReadOnly Property ProcessManagerProxyTimeout() As Integer
        Get
            Return GetRegistryInteger("ProcessManagerProxyTimeout", 5000)
        End Get
    End Property

    Public Shared ReadOnly Property ProcessManagerStartRetryCount() As Integer
        Get
            Return GetRegistryInteger("ProcessManagerStartRetryCount", 3)
        End Get
    End Property

    Public Shared ReadOnly Property ProcessManagerStartRetryInterval() As Integer
        Get
            Return GetRegistryInteger("ProcessManagerStartRetryInterval", 15000)
        End Get
    End Property

    Public Shared ReadOnly Property ProcessManagerTaskStallLimit() As Integer
        Get
            Return GetRegistryInteger("ProcessManagerTaskStallLimit", 600000)
        End Get
    End Property

    Public Shared ReadOnly Property ProcessManagerUseSTA() As Boolean
        Get
            Return GetRegistryBoolean("ProcessManagerUseSTA", False)
        End Get
    End Property

    Public Shared ReadOnly Property ProcessManagerWorkerCount() As Integer
        Get
            Return GetRegistryInteger("ProcessManagerWorkerCount", 10)
        End Get
    End Property

    Public Shared ReadOnly Property ProcessManagerWorkerAbortTimeout() As Integer
        Get
            Return GetRegistryInteger("ProcessManagerWorkerAbortTimeout", 10000)
        End Get
    End Property

    Public Shared ReadOnly Property ProcessManagerSupportsSpecialTasks() As Integer
        Get
            Return GetRegistryInteger("ProcessManagerSupportsSpecialTasks", 0)
        End Get
    End Property

    Public Shared ReadOnly Property RootFolder() As String
        Get
            Dim sPath As String

            sPath = GetRegistryString("RootDir", "C:\Phoenix")

            Return sPath
        End Get
    End Property

    ' Server - Check Client Version for compatibility
    Public Shared ReadOnly Property ServerCheckClientVersion() As Boolean
        Get
            Dim bFlag As Boolean
            ' The registry holds an override, so the check is on unless OverrideVersionCheck reads
            ' true.
            bFlag = CServerSettings.GetRegistryBoolean("OverrideVersionCheck", False)
            bFlag = Not bFlag
            Return bFlag
        End Get
    End Property

    'Check Server DB Version for compatibility
    Public Shared ReadOnly Property ServerCheckDBVersion() As Boolean
        Get
            Return GetRegistryBoolean("ServerCheckDBVersion", True)
        End Get
    End Property

    ' Server - If the Server Version is serving more licenses than requested (i.e. the server version aged through a blue moon)
    ' should we enforce that the session allocation stick ... 
    Public Shared ReadOnly Property EnforceSessionCount() As Boolean
        Get
            Return GetRegistryBoolean("EnforceSessionCount", False)
        End Get
    End Property

    Public Shared ReadOnly Property ServerFolder() As String
        Get
            Dim sPath As String

            sPath = CServerSettings.RootFolder

            ' Default is RootDir plus VELTEVIKRoot\Server, e.g. C:\Phoenix\VELTEVIKRoot\Server. A
            ' ServerFolder value replaces it whole.
            sPath = Path.Combine(sPath, "VELTEVIKRoot\Server")

            ' the value default is based on the following Phoenix folder structure used 
            ' by all other concrete instances of VELTEVIK apps ...
            ' c:\Phoenix\VELTEVIKRoot\Server 
            ' c:\Phoenix\VELTEVIKRoot\Client\veltevik.exe 
            ' c:\Phoenix\VELTEVIKRoot\suitcase.dll
            ' this is an EXAMPLE of it .. 
            ' anytime a customer wants to do something totally different, that standard can be changed. 
            Dim sServerFolder As String
            sServerFolder = GetRegistryString("ServerFolder", sPath)
            ' A relative folder (the shipped values name ".") is the running program's folder, named in
            ' full, so that the programs the server starts from it are found by their path.
            If Not Path.IsPathRooted(sServerFolder) Then sServerFolder = Path.GetFullPath(sServerFolder)

            Return sServerFolder
        End Get
    End Property

    ' Server - Check Scheduler Check 
    Public Shared ReadOnly Property SchedulerCheckInterval() As Integer
        Get
            Dim sInterval As String

            sInterval = CStr(GetRegistryInteger("SchedulerCheckInterval", 30000))

            Return CInt(sInterval)
        End Get
    End Property

    ' Server - Scheduler Sleep Interval
    Public Shared ReadOnly Property SchedulerSleepInterval() As Integer
        Get
            Dim sInterval As String

            sInterval = CStr(GetRegistryInteger("SchedulerSleepInterval", 3000))

            Return CInt(sInterval)
        End Get
    End Property

    ''' <summary>The SMTP server (and its port) that the Process Manager's e-mail and text message tasks send through.</summary>
    Public Shared ReadOnly Property SMTPServer() As String
        Get
            Return GetRegistryString("SMTPServer", "")
        End Get
    End Property

    Public Shared ReadOnly Property SMTPPort() As Integer
        Get
            Return GetRegistryInteger("SMTPPort", 25)
        End Get
    End Property

    Public Shared ReadOnly Property BRADATECCreateVersion() As Integer
        Get
            Dim sVersion As String
            sVersion = CStr(GetRegistryInteger("BRADATECCreateVersion", 0))
            Return CInt(sVersion)
        End Get
    End Property

    Public Shared ReadOnly Property BRADATECUseCOMFallback() As Boolean
        Get
            Return GetRegistryBoolean("BRADATECUseCOMFallback", False)
        End Get
    End Property

    ''' <summary>
    ''' Returns the value as text, or the default when the value or the whole key is absent.
    ''' </summary>
    Private Shared Function GetRegistryString(ByVal sValueName As String, ByVal sDefault As String) As String
        Dim obj As Object

        obj = Microsoft.Win32.Registry.GetValue(REG_KEY, sValueName, sDefault)

        If Not obj Is Nothing Then _
            Return obj.ToString

        Return sDefault
    End Function

    Private Shared Function GetRegistryInteger(ByVal sValueName As String, ByVal iDefault As Integer) As Integer
        Dim i As Integer
        Dim sValue As String = Nothing
        Dim obj As Object

        i = iDefault
        ' DWORD values come back as Integer, and ToString gives their decimal text.
        obj = Microsoft.Win32.Registry.GetValue(REG_KEY, sValueName, iDefault)

        If Not obj Is Nothing Then _
            sValue = obj.ToString

        ' Integer.TryParse writes 0 on failure, so a present but non-numeric value yields 0, not
        ' iDefault.
        If Not sValue Is Nothing Then _
            Integer.TryParse(sValue, i)

        Return i
    End Function

    Private Shared Function GetRegistryBoolean(ByVal sValueName As String, ByVal bDefault As Boolean) As Boolean
        Dim b As Boolean
        Dim sValue As String = Nothing
        Dim obj As Object

        b = bDefault
        obj = Microsoft.Win32.Registry.GetValue(REG_KEY, sValueName, bDefault)

        If Not obj Is Nothing Then _
            sValue = obj.ToString

        If Not sValue Is Nothing Then
            ' DWORD flags read as "1" or "0". Other text goes to Boolean.TryParse, which accepts
            ' True/False in any case and gives False, not bDefault, when it fails.
            If sValue = "1" Then
                Return True
            ElseIf sValue = "0" Then
                Return False
            Else
                Boolean.TryParse(sValue, b)
            End If
        End If

        Return b
    End Function

End Class
