Imports log4net
''' <summary>
''' Collection of the agencies mounted on this server. Enumeration and lookups go through the agency
''' factory, so Load must run before either.
''' </summary>
Public Class CAgencies
    Implements IEnumerable(Of CAgency)

    Private Const OBJECT_NAME As String = "CAgencies"

    ''' <summary>
    ''' Must be set before Load: the process manager fallback folder and the global policy config
    ''' paths are built from it.
    ''' </summary>
    Private msServerDirectory As String
    Private mclsPolicyConfig As PHXPolicyCfg.CPolConfig
    Private mclsDBProxy As MelviVan.CDatabase
    Private mclsProcessManager As ObvaNex.CProcessManager
    Private mclsAgencyFactory As CAgencyFactory
    Private mbStaMode As Boolean

    ''' <summary>
    ''' Shared, so one value is seen by every CAgencies instance. CAgency.DBTables is a separate,
    ''' per-agency copy.
    ''' </summary>
    Private Shared mclsDBTables As CDBSchema.CDBSchemaTables

    Private mclsLog As New MelviVan.CLog(Me.GetType, "ENTERPRISE")

    Public Sub New()
    End Sub

    ' ServerDirectory()
    '   This is the root directory from which all other files will be based.
    '   In other words, this is the nominal top level of the file system.
    Public Property ServerDirectory() As String
        Get
            ServerDirectory = msServerDirectory
        End Get
        Set(ByVal Value As String)
            msServerDirectory = Value
        End Set
    End Property

    <CLSCompliant(False)>
    Public ReadOnly Property PolicyConfig() As PHXPolicyCfg.CPolConfig
        Get
            Return mclsPolicyConfig
        End Get
    End Property

    <CLSCompliant(False)>
    Public ReadOnly Property SysDatabaseProxy() As MelviVan.CDatabase
        Get
            Return mclsDBProxy
        End Get
    End Property

    <CLSCompliant(False)>
    Public ReadOnly Property ProcessManager() As ObvaNex.CProcessManager
        Get
            Return mclsProcessManager
        End Get
    End Property

    Public Property StaMode() As Boolean
        Get
            Return mbStaMode
        End Get
        Set(ByVal Value As Boolean)
            mbStaMode = Value
        End Set
    End Property

    Public Shared Property DBTables() As CDBSchema.CDBSchemaTables
        Get
            Return mclsDBTables
        End Get
        Set(ByVal value As CDBSchema.CDBSchemaTables)
            mclsDBTables = value
        End Set
    End Property

    ''' <summary>
    ''' Each call builds a new factory from the current proxy, server directory and process manager.
    ''' </summary>
    Public Sub RefreshAgencies()
        Dim bDisabled As Boolean
        Dim clsAgency As CAgency
        Dim clsEnabled As ArrayList
        Dim clsDisabled As ArrayList

        bDisabled = False
        clsEnabled = New ArrayList
        clsDisabled = New ArrayList

        mclsAgencyFactory = New CAgencyFactory(mclsDBProxy, msServerDirectory, mclsProcessManager)

        For Each iAgencyId As Integer In mclsAgencyFactory.GetAgencyIDs
            ' Try to mount the agency in the server.
            Try
                clsAgency = mclsAgencyFactory.GetAgency(iAgencyId)
            Catch ex As Exception
                mclsLog.LogWarn($"Agency ID {iAgencyId} could not be mounted.", ex)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The order matters: system database, then process manager, then factory, then policy config
    ''' and agencies. Each later step is given the proxy made first. Failure always ends in an
    ''' exception; the return value is only ever True.
    ''' </summary>
    Public Function Load(ByVal sDBServer As String) As Boolean
        mclsLog.LogInfo("Server starting up.")

        mclsDBProxy = CDBSecure.GetSecuredDatabase(sDBServer, "PHXSYS")

        ' The version check runs before anything else is built, so a mismatch stops start-up with
        ' InvalidOperationException.
        If Not CDBProxy.ValidateVersion(mclsDBProxy, "PHXSYS") Then
            mclsLog.LogFatal("Server could not start due to a version mismatch with the PHXSYS database.")
            Throw New InvalidOperationException("Server could not start due to a version mismatch with the PHXSYS database.")
        End If

        ' Bring the Process Manager into life.
        'If it exists in the registry, use it. Oterwise, use what is hardcoded later in mclsProcessManager
        Dim procMgrData = CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\VELTEVIK\PartnerXEServer\Install\", "ProcessManagerDataFolder", Nothing))
        ' Registry.GetValue gives Nothing when the key is absent, so the folder falls back to the
        ' server directory. For example, "D:\Srv" gives "D:\Srv\Global\Data\".
        If (procMgrData Is Nothing) Then procMgrData = ServerDirectory & "\Global\Data\"
        mclsProcessManager = New ObvaNex.CProcessManager(mclsDBProxy, procMgrData)

        ' Get the agency factory set up. Really, this falls in line with the process manager and policy config and all that:
        ' it's just part of the no-longer-unattended unattended underpinnings and there isn't much of a reason to have
        ' a mini-server in each agency to do the same job.
        mclsAgencyFactory = New CAgencyFactory(mclsDBProxy, ServerDirectory, mclsProcessManager)

        Try
            mclsPolicyConfig = New PHXPolicyCfg.CPolConfig(ServerDirectory & "\Global\Config\CONVERSION.SDB", ServerDirectory & "\Global\Config\PRINT.SDB", mclsDBProxy)
            RefreshAgencies()
        Catch ex As Exception
            ' The original exception is carried only as text, including its stack trace, inside
            ' the new message.
            Dim sMsg As String = "CAgencies.Load: Error reading the defined Agencies from the database" & vbCrLf & ex.ToString()
            mclsLog.LogFatal(sMsg)
            Throw New Exception(sMsg)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Needs the factory from Load. Each agency is shut down in the factory's enumeration order.
    ''' </summary>
    Friend Sub Shutdown()
        Dim clsAgency As CAgency
        mclsLog.LogInfo("Sever shutdown method called.")
        For Each clsAgency In mclsAgencyFactory
            clsAgency.Shutdown()
        Next
    End Sub

    ''' <summary>
    ''' This calls the same factory method that RefreshAgencies wraps in a Try, so any mount failure
    ''' reaches the caller here.
    ''' </summary>
    Public Default ReadOnly Property ItemByAgencyID(ByVal iAgencyID As Integer) As CAgency
        Get
            Dim clsAgency As CAgency
            clsAgency = mclsAgencyFactory.GetAgency(iAgencyID)
            Return clsAgency
        End Get
    End Property

    Public ReadOnly Property ItemByName(ByVal sAgencyName As String) As CAgency
        Get
            Dim clsAgency As CAgency
            clsAgency = mclsAgencyFactory.GetAgencyByName(sAgencyName)
            Return clsAgency
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of CAgency) Implements IEnumerable(Of CAgency).GetEnumerator
        Return mclsAgencyFactory.GetEnumerator()
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return mclsAgencyFactory.GetEnumerator()
    End Function

End Class
