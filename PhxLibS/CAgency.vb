' Represents one mounted agency. It opens and version-checks the agency's own database, keeps the
' system database and process manager it was given, and lazily caches values read from the agency
' database: home directory, version, house account employee and schema. The full constructor sets
' every field and then calls InitializeServer, which starts the TFile system and builds the agency
' policy configuration from files found through ResolvePath. ResolvePath picks the server or
' agency directory from the CDKey override flag, so CDKey and ServerDirectory must be set before
' any path is resolved. Once Locked is true the ID can no longer change.
Imports Microsoft.Win32
Imports System.Xml.Serialization
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports MelviVan.CFileUtility
Imports log4net

Public Class CAgency

    Private CLASS_NAME As String = "CAgency"
    Private mlID As Integer
    Private msAgencyName As String
    Private msDatabase As String
    Private msServer As String
    Private msVersion As String
    ''' <summary>
    ''' License and CDKey hold key codes whose FunctionFlags drive feature checks: SupportsFeature
    ''' reads License, while ResolvePath and InitializeServer read CDKey.
    ''' </summary>
    Private mclsLicense As New CKeyCode
    Private mclsCDKey As New CKeyCode
    ''' <summary>
    ''' One-way latch: the Locked setter can only turn it on, and while it is on the ID setter
    ''' throws.
    ''' </summary>
    Private mbLocked As Boolean
    Private mclsTFSystem As CTFileSystem
    Private msServerDirectory As String
    Private msAgencyDirectory As String
    Private mclsActivities As CActivities
    Private mclsAgencyPolicyConfig As PHXAgyPolCfg.PhxAgencyPolicyConfig
    Private mclsProcessManager As ObvaNex.CProcessManager
    Private mclsDBProxy As MelviVan.CDatabase
    Private mclsSysDatabaseProxy As MelviVan.CDatabase
    Private mclsParent As CAgencies
    Private mbEnabled As Boolean = True
    Private mnSessions As Integer
    Private mnDBConnections As Integer
    Private msTimeZone As String
    Private mclsDBTables As CDBSchema.CDBSchemaTables
    ''' <summary>
    ''' -1 marks the house account ID as not yet looked up; HouseAccountEmployeeId replaces it with
    ''' the database value on first use.
    ''' </summary>
    Private mnHouseAccountEmployeeId As Integer = -1
    Private mclsLog As MelviVan.CLog = Nothing
    ''' <summary>
    ''' Starts with a backslash and "Global", so ResolvePath strips the backslash and applies its
    ''' global-directory rule to it.
    ''' </summary>
    Private Const TEMP_PATH As String = "\Global\Temp"

    Public Sub New(ByVal iAgencyId As Integer, ByVal sAgencyName As String, ByVal sLicenseKeyCode As String, _
                    ByVal sCDKeyCode As String, ByVal sServer As String, ByVal sDatabase As String, _
                    ByVal iNumSessionsAllowed As Integer, ByVal iNumDBConnectionsAllowed As Integer, ByVal sServerDirectory As String, _
                    ByVal clsSysDatabase As MelviVan.CDatabase, ByVal clsProcessManager As ObvaNex.CProcessManager, ByVal sTimeZone As String)

        mclsLog = New MelviVan.CLog(Me.GetType, "AGENCY")
        mclsParent = Nothing
        mclsSysDatabaseProxy = clsSysDatabase
        msServer = sServer
        msDatabase = sDatabase
        msTimeZone = sTimeZone
        msAgencyName = sAgencyName
        ' The agency database is opened and its version checked first, so a mismatch throws before
        ' the file system, activities or policy configuration are created.
        mclsDBProxy = CDBSecure.GetSecuredDatabase(msServer, msDatabase)

        If Not CDBProxy.ValidateVersion(mclsDBProxy, msDatabase) Then
            Throw New InvalidOperationException("Could not mount agency '" & sAgencyName & ": Database version mismatch.")
        End If

        mclsProcessManager = clsProcessManager
        ' CTFileSystem and CActivities receive this agency while it is still being built; the file
        ' system is only initialized later, in InitializeServer.
        mclsTFSystem = New CTFileSystem(Me)
        mnSessions = iNumSessionsAllowed
        mclsActivities = New CActivities(Me)
        mnDBConnections = iNumDBConnectionsAllowed
        mlID = iAgencyId
        mclsLicense.KeyCode = sLicenseKeyCode
        ' Key codes and the server directory must be in place before InitializeServer runs,
        ' because ResolvePath reads the CDKey flags and ServerDirectory.
        mclsCDKey.KeyCode = sCDKeyCode
        ' I don't like this, but it's required to make the name->path join at the end.
        msServerDirectory = sServerDirectory
        ' Locking after mlID is assigned fixes the ID for the rest of this object's life.
        mbLocked = True

        ' Any failure during initialization leaves the constructor as an ApplicationException
        ' naming the sub-component that failed.
        InitializeServer()
    End Sub

    ''' <summary>
    ''' Takes the system database and process manager from the parent collection. This constructor
    ''' leaves Locked false, the ID at 0, the key codes unassigned and the server directory unset,
    ''' and it does not call InitializeServer, so PolicyConfig stays Nothing until InitializeServer
    ''' is called.
    ''' </summary>
    Public Sub New(ByVal clsAgencies As CAgencies, ByVal nSessionsAllowed As Integer, ByVal nDBConnections As Integer, ByVal nProcMgrThreads As Integer, _
                    ByVal sAgencyName As String, ByVal sServer As String, ByVal sDatabase As String, ByVal sTimeZone As String)

        mclsLog = New MelviVan.CLog(Me.GetType, "AGENCY")

        mclsParent = clsAgencies

        mclsSysDatabaseProxy = mclsParent.SysDatabaseProxy
        msServer = sServer
        msDatabase = sDatabase
        msAgencyName = sAgencyName
        msTimeZone = sTimeZone
        mclsDBProxy = CDBSecure.GetSecuredDatabase(msServer, msDatabase)

        If Not CDBProxy.ValidateVersion(mclsDBProxy, msDatabase) Then
            Throw New InvalidOperationException("Could not mount agency '" & sAgencyName & ": Database version mismatch.")
        End If

        mclsProcessManager = mclsParent.ProcessManager
        mclsTFSystem = New CTFileSystem(Me)
        mnSessions = nSessionsAllowed
        mclsActivities = New CActivities(Me)
        mnDBConnections = nDBConnections
    End Sub

    Public ReadOnly Property HouseAccountEmployeeId() As Integer
        Get
            ' Looked up once per agency; later calls return the cached value without touching the
            ' database.
            If mnHouseAccountEmployeeId = -1 Then
                Dim cmd As SqlCommand = New SqlCommand("dbo.sSYS_GetHouseAccountEmployeeId")
                cmd.CommandType = CommandType.StoredProcedure
                Try
                    Using rdr As SqlDataReader = mclsDBProxy.ExecuteReader(cmd)
                        If rdr.Read Then
                            ' Reads the first column of the first row as a 16-bit integer; if the
                            ' procedure returns no rows the field stays -1.
                            mnHouseAccountEmployeeId = rdr.GetInt16(0)
                        End If
                    End Using
                Catch ex As Exception
                    mclsLog.LogError("CAgency.HouseAccountEmployeeId: Error occured", ex)
                    Throw (New Exception("CAgency.HouseAccountEmployeeId: Error occured: ", ex))
                End Try

                ' A value still at -1 means no row came back, or the stored value was -1; either
                ' way it is reported as a missing house account instead of being returned.
                If mnHouseAccountEmployeeId = -1 Then
                    mclsLog.LogError("CAgency.HouseAccountEmployeeID: 'House Account' employee does not exist for agency.")
                    Throw New Exception("CAgency.HouseAccountEmployeeID: 'House Account' employee does not exist for agency.")
                End If

            End If
            Return mnHouseAccountEmployeeId

        End Get
    End Property

    Public ReadOnly Property SessionsAllowed() As Integer
        Get
            Return mnSessions
        End Get
    End Property

    ''' <summary>
    ''' CInt throws an OverflowException when the count lies outside the Integer range, leaving the
    ''' old count in place.
    ''' </summary>
    Friend Sub UpdateSessionCount(ByVal nNewCount As Long)
        mnSessions = CInt(nNewCount)
    End Sub

    Public ReadOnly Property DBConnections() As Integer
        Get
            Return mnDBConnections
        End Get
    End Property

    Public ReadOnly Property Enabled() As Boolean
        Get
            Return mbEnabled
        End Get
    End Property

    Public ReadOnly Property Parent() As CAgencies
        Get
            Return mclsParent
        End Get
    End Property

    <CLSCompliant(False)>
    Public ReadOnly Property SysDatabaseProxy() As MelviVan.CDatabase
        Get
            Return mclsSysDatabaseProxy
        End Get
    End Property

    <CLSCompliant(False)>
    Public ReadOnly Property DatabaseProxy() As MelviVan.CDatabase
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

    Public ReadOnly Property PolicyConfig() As PHXAgyPolCfg.PhxAgencyPolicyConfig
        Get
            Return mclsAgencyPolicyConfig
        End Get
    End Property

    Public ReadOnly Property TFileSystem() As CTFileSystem
        Get
            TFileSystem = mclsTFSystem
        End Get
    End Property

    Public Property Locked() As Boolean
        Get
            Return mbLocked
        End Get
        Set(ByVal Value As Boolean)
            ' Only a false-to-true change is applied; assigning False is ignored, so an agency
            ' cannot be unlocked.
            If Not mbLocked And Value Then
                mbLocked = True
            End If
        End Set
    End Property

    Public Property ID() As Integer
        Get
            ID = mlID
        End Get
        Set(ByVal Value As Integer)
            If Not mbLocked Then
                mlID = Value
            Else
                Throw New Exception(mclsLog.LogError(CLASS_NAME & ".ID: PK ID May nt be altered once set"))
            End If
        End Set
    End Property

    Public Property AgencyName() As String
        Get
            AgencyName = msAgencyName
        End Get
        Set(ByVal Value As String)
            msAgencyName = Value
        End Set
    End Property

    Public ReadOnly Property Server() As String
        Get
            Server = msServer
        End Get
    End Property

    Public ReadOnly Property Database() As String
        Get
            Database = msDatabase
        End Get
    End Property

    Public ReadOnly Property License() As CKeyCode
        Get
            License = mclsLicense
        End Get
    End Property

    Public Property TimeZone() As String
        Get
            TimeZone = msTimeZone
        End Get
        Set(ByVal Value As String)
            msTimeZone = Value
        End Set
    End Property

    Public ReadOnly Property CDKey() As CKeyCode
        Get
            CDKey = mclsCDKey
        End Get
    End Property

    Public Property ServerDirectory() As String
        Get
            ServerDirectory = msServerDirectory
        End Get
        Set(ByVal Value As String)
            msServerDirectory = Value
        End Set
    End Property

    ''' <summary>
    ''' Cached after the first successful read; an empty cache, whether Nothing or "", triggers the
    ''' database lookup.
    ''' </summary>
    Public ReadOnly Property AgencyDirectory() As String
        Get
            Dim lOrd As Long
            ' Check to see if we have looked up the path yet
            If Len(msAgencyDirectory) = 0 Then
                ' No.  Look it up from the database.
                Try
                    Using rdr As SqlDataReader = mclsDBProxy.ExecuteReader("SELECT DefaultHomePath FROM Enterprise")
                        ' Every row of Enterprise is read and the last one wins; a NULL
                        ' DefaultHomePath is stored as an empty string and rejected below.
                        While rdr.Read
                            With rdr
                                lOrd = .GetOrdinal("DefaultHomePath")
                                If Not .IsDBNull(CInt(lOrd)) Then
                                    msAgencyDirectory = .GetString(CInt(lOrd))
                                Else
                                    msAgencyDirectory = ""
                                End If
                            End With
                        End While
                    End Using
                Catch ex As Exception
                    mclsLog.LogError("CServerFile.SourcePath: Unable to read server path from database: ", ex)
                    Throw New Exception("CServerFile.SourcePath: Unable to read server path from database: '" & ex.ToString())
                End Try

                ' An empty path throws, so callers never receive ""; one trailing backslash is
                ' trimmed, so "D:\Agency\" becomes "D:\Agency".
                If Len(msAgencyDirectory) = 0 Then
                    Throw New Exception(mclsLog.LogError("CServerFile.SourcePath: Source Directory for this agency has not beed defined - please define the source filepath"))
                ElseIf Right(msAgencyDirectory, 1) = "\" Then
                    msAgencyDirectory = Left(msAgencyDirectory, Len(msAgencyDirectory) - 1)
                End If
            End If

            Return msAgencyDirectory
        End Get
    End Property

    Public ReadOnly Property Activities() As CActivities
        Get
            Activities = mclsActivities
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            ' Fetched once through sSYS_Version and cached; an empty result would make the query
            ' run again on the next call.
            If Len(msVersion) = 0 Then
                msVersion = DatabaseProxy.ExecuteScalar("EXEC sSYS_Version").ToString
            End If


            Return msVersion
        End Get
    End Property

    Public Function UpdateServerFile(ByVal sFilename As String, ByVal sServerPath As String, ByVal barrFile() As Byte) As Boolean
    End Function

    ''' <summary>
    ''' Marks the agency disabled and asks the session manager to drop every session carrying this
    ''' agency's ID; like Enable, it returns False whatever happens.
    ''' </summary>
    Public Function Disable() As Boolean
        mbEnabled = False

        CSessionManager.GetSessionManager().DropAgencySessions(Me.ID)

        mclsLog.LogInfo("Agency disabled")

        Return False
    End Function

    Public Function Enable() As Boolean
        mbEnabled = True
        mclsLog.LogInfo("Agency enabled")

        Return False
    End Function

    ''' <summary>
    ''' Maps a file spec to a full path. One leading backslash is removed; a spec starting with
    ''' "GLOBAL\" in any letter case is joined to ServerDirectory unless the CDKey override flag is
    ''' set, in which case it, like every other spec, is joined to AgencyDirectory. For example
    ''' "\Global\Temp" with the flag clear joins "Global\Temp" to ServerDirectory.
    ''' </summary>
    Public Function ResolvePath(ByVal sFileSpec As String) As String
        Dim sTmp As String

        Try
            If sFileSpec.StartsWith("\") Then
                sTmp = sFileSpec.Substring(1)
            Else
                sTmp = sFileSpec
            End If

            If UCase(Left(sTmp, 7)) = "GLOBAL\" Then
                If (Me.CDKey.FunctionFlags And CKeyCode.enumKeyCodeFlags.kyflOverrideGlobalDirectory) = 0 Then
                    ResolvePath = PathCombine(ServerDirectory, sTmp)
                Else
                    ResolvePath = PathCombine(AgencyDirectory, sTmp)
                End If
            Else
                ResolvePath = PathCombine(AgencyDirectory, sTmp)
            End If
        Catch ex As Exception
            ' Any error, including a missing agency directory, is rethrown with the original spec
            ' in the message and the cause as the inner exception.
            Throw New Exception(mclsLog.LogError(CLASS_NAME & ".ResolvePath: Unable to resolve path '" & sFileSpec & "'"), ex)
        End Try

    End Function

    Public ReadOnly Property TempPath() As String
        Get
            ' Resolved again on every call; nothing is cached here.
            Return ResolvePath(TEMP_PATH)
        End Get
    End Property

    Public ReadOnly Property DBTables() As CDBSchema.CDBSchemaTables
        Get
            ' Loaded from the agency database on first use and kept per agency, apart from the
            ' shared DBTables held by CAgencies.
            If mclsDBTables Is Nothing Then
                mclsDBTables = CDBSchema.LoadSchema(mclsDBProxy)
            End If

            Return mclsDBTables
        End Get
    End Property

    ''' <summary>
    ''' Builds and loads a new CSlots on every access; a failed load is only logged, and the
    ''' collection is returned anyway.
    ''' </summary>
    Public ReadOnly Property Slots() As CSlots
        Get
            Dim clsData As New CSlots
            clsData.Agency() = Me
            If (Not clsData.LoadSlots()) Then
                Debug.WriteLine(mclsLog.LogError("CAgency.Slots(): why did the slots collection fail to load from the database?"))
            End If

            Return clsData
        End Get

    End Property

    Public Function InitializeServer(Optional ByVal clsSource As CAgencies = Nothing) As Boolean
        ' Holds the name of the step in progress so the error message can say which sub-component
        ' failed.
        Dim sSubComponent As String = ""

        Try
            'TFile Object
            mclsLog.LogDebug("CAgency.Initialize Server: Initializing TFile system for agency: " & msAgencyName)
            sSubComponent = "TFiling System"
            ' Runs before the policy configuration and relies on the constructor having created
            ' mclsTFSystem.
            mclsTFSystem.Initialize()

            'Policy Enviroment
            mclsLog.LogDebug("CAgency.Initialize Server: Initializing policy configuration for agency: " & msAgencyName)
            sSubComponent = "Policy Environment"
            Dim clsPolicyConfiguration As PHXPolicyCfg.CPolConfig
            ' Both branches build the same configuration; the real choice between agency and
            ' server directory is made inside ResolvePath, which tests the same CDKey flag.
            If (Me.CDKey.FunctionFlags And CKeyCode.enumKeyCodeFlags.kyflOverrideGlobalDirectory) = CKeyCode.enumKeyCodeFlags.kyflOverrideGlobalDirectory Then
                sSubComponent = " Policy config system"
                ' if it's set, then we use the agency directory
                clsPolicyConfiguration = New PHXPolicyCfg.CPolConfig(ResolvePath("\Global\Config\CONVERSION.SDB"), ResolvePath("\Global\Config\SISPRINT.SDB"), mclsDBProxy)

            Else
                ' If not, we use the GLOBAL directory.

                sSubComponent = " Policy config system"
                clsPolicyConfiguration = New PHXPolicyCfg.CPolConfig(ResolvePath("\Global\Config\CONVERSION.SDB"), ResolvePath("\Global\Config\SISPRINT.SDB"), mclsDBProxy)
            End If

            sSubComponent = " Agency policy config system"
            ' Wraps the system-level configuration with an empty second argument; this is the
            ' object the PolicyConfig property returns.
            mclsAgencyPolicyConfig = New PHXAgyPolCfg.PhxAgencyPolicyConfig(clsPolicyConfiguration, "")
        Catch ex As Exception
            Dim sMessage As String = "Unable to start sub-component '" & sSubComponent & "'"

            mclsLog.LogError(sMessage, ex)
            ' Every failure surfaces as an ApplicationException carrying the stage message and the
            ' original exception.
            Throw New System.ApplicationException(sMessage, ex)
        End Try

        Return True
    End Function

    Friend Sub Shutdown()
        Try
        Catch ex As Exception
            mclsLog.LogError("CAgency.Shutdown: Error occured shutting down the scheduler for agency", ex)
        End Try
    End Sub

    ''' <summary>
    ''' True when any bit of flag is set in the License key code's FunctionFlags, so a flag
    ''' combining several bits passes if just one of them is present.
    ''' </summary>
    Public Function SupportsFeature(ByVal flag As CKeyCode.enumKeyCodeFlags) As Boolean
        Return (Me.mclsLicense.FunctionFlags And flag) <> 0
    End Function

End Class
