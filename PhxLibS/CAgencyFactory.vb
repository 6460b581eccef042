' Loads agency records from the RegServers table of the system database, turns each into a CAgency
' and caches it by agency ID so that later requests reuse the same object. GetAgency is the entry
' point: it checks the cache and falls back to LoadAgency. GetAgencyByName first scans the cache,
' then resolves the name to an ID and hands off to GetAgency. Every CAgency built here receives
' the factory's database, server directory and process manager. Enumeration walks only the
' agencies cached so far, not every row in RegServers.
Imports MelviVan
Imports ObvaNex

Imports System.Collections.Generic
Imports System.Data.SqlClient

Public Class CAgencyFactory
  Implements IEnumerable(Of CAgency)

  Private mclsDatabase As CDatabase
  ''' <summary>
  ''' Server folder passed unchanged to each CAgency that LoadAgency builds.
  ''' </summary>
  Private msServerDirectory As String

  ''' <summary>
  ''' Our mapping and consequently our cache resides here.
  ''' </summary>
  Private mclsAgencyMap As IDictionary(Of Integer, CAgency)

  ''' <summary>
  ''' For managed processes.
  ''' </summary>
  Private mclsProcessManager As CProcessManager

  Private mclsLog As CLog = New CLog(Me.GetType())

  ''' <summary>
  ''' Builds its own collaborators from server settings. It opens a secured connection to the PHXSYS
  ''' database first, because the process manager is created over that same database.
  ''' </summary>
  Public Sub New()
    Dim dbServer As String = CServerSettings.DatabaseServer()
    mclsDatabase = CDBSecure.GetSecuredDatabase(dbServer, "PHXSYS")
    msServerDirectory = CServerSettings.ServerFolder()
    Dim pmPath As String = CServerSettings.ProcessManagerDataFolder()
    mclsProcessManager = New CProcessManager(mclsDatabase, pmPath)
    mclsAgencyMap = New Dictionary(Of Integer, CAgency)
  End Sub

  ''' <summary>
  ''' Uses collaborators supplied by the caller instead of reading server settings; the cache still
  ''' starts empty.
  ''' </summary>
  <CLSCompliant(False)> _
  Public Sub New(ByVal clsDatabase As CDatabase, _
                 ByVal sServerDirectory As String, _
                 ByVal clsProcessManager As CProcessManager)
    mclsDatabase = clsDatabase
    msServerDirectory = sServerDirectory
    mclsProcessManager = clsProcessManager
    mclsAgencyMap = New Dictionary(Of Integer, CAgency)
  End Sub

  <CLSCompliant(False)> _
  Public ReadOnly Property SystemDatabase() As CDatabase
    Get
      Return mclsDatabase
    End Get
  End Property

  <CLSCompliant(False)> _
  Public ReadOnly Property ProcessManager() As CProcessManager
    Get
      Return mclsProcessManager
    End Get
  End Property

#If PRODUCT <> "ORB" Then
  ''' <summary>
  ''' Agency ID zero is logged and rejected, while any other value, negatives included, goes on to
  ''' the cache and the database. Only agencies that load successfully are cached, so an unknown ID
  ''' returns Nothing and queries the database again on every call.
  ''' </summary>
  Public Function GetAgency(ByVal iAgencyID As Integer) As CAgency
    Dim clsAgency As CAgency = Nothing
    If (iAgencyID = 0) Then
      mclsLog.LogError("Invalid request for Agency ID zero detected.")
      Throw New ArgumentException("Agency ID Cannot be Zero.")
    End If

    If Not mclsAgencyMap.TryGetValue(iAgencyID, clsAgency) Then
      clsAgency = LoadAgency(mclsDatabase, iAgencyID)
      If clsAgency IsNot Nothing Then
        mclsAgencyMap(iAgencyID) = clsAgency
      End If
    End If

    Return clsAgency
  End Function

  ''' <summary>
  ''' A Nothing name throws at ToLowerInvariant. Cached agencies are compared case-insensitively
  ''' first. On a miss, the lowercased name is looked up in RegServers and the ID found is passed to
  ''' GetAgency, which loads and caches that agency. An unmatched name yields -1, so this returns
  ''' Nothing.
  ''' </summary>
  Public Function GetAgencyByName(ByVal sAgencyName As String) As CAgency
    Dim clsAgency As CAgency
    Dim sLowerAgencyName As String = sAgencyName.ToLowerInvariant()

    ' Yes, iterating over all agencies is a bit slow but it's far more likely to have
    ' an Agency ID in the URL than an Agency name. Besides, if you want speed in
    ' URL dictation then you should learn to specify Agency IDs.
    For Each clsAgency In mclsAgencyMap.Values
      If (clsAgency.AgencyName.ToLowerInvariant() = sLowerAgencyName) Then
        Return clsAgency
      End If
    Next

    clsAgency = Nothing
    Dim iAgencyId As Integer = GetAgencyIDForName(sLowerAgencyName)
    If (iAgencyId > 0) Then
      clsAgency = GetAgency(iAgencyId)
    End If

    Return clsAgency
  End Function

  ''' <summary>
  ''' Reads every AgencyID from RegServers on each call without touching the cache, and drops IDs of
  ''' zero or below.
  ''' </summary>
  Public Function GetAgencyIDs() As IList(Of Integer)
    Dim kAgencyIds As New List(Of Integer)()
    Dim cmd As New SqlCommand("SELECT AgencyID From RegServers")
    Using reader As IDataReader = mclsDatabase.ExecuteReader(cmd)
      While reader.Read()
        Dim iAgencyId As Integer
        Dim i As Integer = reader.GetOrdinal("AgencyID")
        iAgencyId = reader.GetInt32(i)
        If (iAgencyId > 0) Then
          kAgencyIds.Add(iAgencyId)
        End If
      End While
    End Using
    Return kAgencyIds
  End Function


  ''' <summary>
  ''' Returns the ID from the first matching row, or -1 when no row matches.
  ''' </summary>
  Private Function GetAgencyIDForName(ByVal sAgencyName As String) As Integer
    Dim cmd As New SqlCommand("SELECT AgencyID From RegServers WHERE AgencyName = @AgencyName")
    cmd.Parameters.AddWithValue("@AgencyName", sAgencyName)

    Dim iAgencyID As Integer
    Using oReader As IDataReader = mclsDatabase.ExecuteReader(cmd)
      If oReader.Read Then
        Dim iOrd As Integer
        iOrd = oReader.GetOrdinal("AgencyID")
        iAgencyID = oReader.GetInt32(iOrd)
      Else
        iAgencyID = -1
      End If
    End Using
    Return iAgencyID
  End Function

  ''' <summary>
  ''' Returns Nothing when no row comes back. It builds one CAgency per successful read and leaves
  ''' caching to GetAgency.
  ''' </summary>
  Private Function LoadAgency(ByVal clsDatabase As CDatabase, ByVal iAgencyId As Integer) As CAgency
    'Return nothing if Agency is not found to be mounted.
    Dim clsAgency As CAgency = Nothing

    ' ISNULL turns a missing Server into 'localhost'. Because of the inner join, an agency whose
    ' TimeZoneID has no TimeZone row returns no row, and LoadAgency then returns Nothing.
    Dim cmd As New SqlCommand("SELECT RS.AgencyID, RS.AgencyName, RS.LicenseKey, " & _
                                      "RS.CDKey, 'Server' = ISNULL(RS.Server, 'localhost'), " & _
                                      "RS.DBName, RS.Sessions, RS.DBConnections, TZ.Description AS TimeZone " & _
                              "FROM dbo.RegServers RS " & _
                              "INNER JOIN dbo.TimeZone TZ ON TZ.TimeZoneID = RS.TimeZoneID " & _
                              "WHERE RS.AgencyID = @AgencyID")
    cmd.Parameters.AddWithValue("@AgencyID", iAgencyId)
    Using oReader As IDataReader = clsDatabase.ExecuteReader(cmd)
      If oReader.Read() Then
        Dim i, iSessions, iDBConnections As Integer
        Dim sAgencyName, sCDKey, sDBServer, _
            sDBName, sLicenseKey, sTimeZone As String

        i = oReader.GetOrdinal("AgencyName")
        sAgencyName = oReader.GetString(i)
        i = oReader.GetOrdinal("LicenseKey")
        sLicenseKey = oReader.GetString(i)
        i = oReader.GetOrdinal("CDKey")
        sCDKey = oReader.GetString(i)
        i = oReader.GetOrdinal("Server")
        sDBServer = oReader.GetString(i)
        i = oReader.GetOrdinal("DBName")
        sDBName = oReader.GetString(i)
        i = oReader.GetOrdinal("Sessions")
        ' Sessions and DBConnections are read as 16-bit integers and widened into Integer
        ' variables.
        iSessions = oReader.GetInt16(i)
        i = oReader.GetOrdinal("DBConnections")
        iDBConnections = oReader.GetInt16(i)
        i = oReader.GetOrdinal("TimeZone")
        sTimeZone = oReader.GetString(i)

        ' A constructor failure is logged with the agency name and rethrown as is, so the
        ' exception reaches GetAgency's caller and nothing is cached.
        Try
          clsAgency = New CAgency(iAgencyId, sAgencyName, _
                                  sLicenseKey, sCDKey, _
                                  sDBServer, sDBName, _
                                  iSessions, iDBConnections, _
                                  msServerDirectory, _
                                  clsDatabase, mclsProcessManager, _
                                  sTimeZone)
        Catch oException As Exception
          mclsLog.LogError("Agency '" & sAgencyName & "' could not be mounted.", oException)
          Throw
        End Try
      End If
    End Using

    Return clsAgency
  End Function
#End If


#Region "IEnumerable(Of CAgency)"
  ''' <summary>
  ''' Yields only agencies already cached through GetAgency or GetAgencyByName. When PRODUCT is
  ''' "ORB" those methods are not compiled, so the map stays empty.
  ''' </summary>
  Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of CAgency) Implements System.Collections.Generic.IEnumerable(Of CAgency).GetEnumerator
    Return mclsAgencyMap.Values.GetEnumerator()
  End Function

  ''' <summary>
  ''' The non-generic form returns the same enumerator over the cached agencies.
  ''' </summary>
  Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return mclsAgencyMap.Values.GetEnumerator()
  End Function
#End Region

End Class
