Imports System.Data.SqlClient
Imports MelviVan
Imports System.Collections.Generic

''' <summary>
''' Turns session stored procedures and queries into CSession objects bound to their agencies; one
''' process-wide instance is created by InitializeSessionManager and fetched with GetSessionManager.
''' </summary>
Public Class CSessionManager

	''' <summary>
	''' Stays Nothing until InitializeSessionManager runs, so GetSessionManager returns Nothing
	''' before that call; a second initialization replaces the instance.
	''' </summary>
	Private Shared mclsSessionManager As CSessionManager
	Private Shared mclsLog As CLog

	Private mclsDatabase As CDatabase
	Private mclsAgencies As CAgencies

	''' <summary>
	''' Creates the log first so that a constructor failure can be logged; Throw rethrows the
	''' exception and keeps its stack trace.
	''' </summary>
	Friend Shared Sub InitializeSessionManager(ByVal clsDatabase As CDatabase, ByVal clsAgencies As CAgencies)
		mclsLog = New CLog("CSessionManager", "ENTERPRISE")
		Try
			mclsSessionManager = New CSessionManager(clsDatabase, clsAgencies)
		Catch ex As System.Exception
			mclsLog.LogError("Session Manager Singleton failed to initialize.", ex)
			Throw
		End Try
	End Sub

	Public Shared Function GetSessionManager() As CSessionManager
		Return mclsSessionManager
	End Function

	Private Sub New(ByVal clsDatabase As CDatabase, ByVal clsAgencies As CAgencies)
		MyBase.New()

		mclsDatabase = clsDatabase
		mclsAgencies = clsAgencies

	End Sub

	''' <summary>
	''' Calls sSES_UseSessionByLicKey with the agency, key, station, roaming code and user, and
	''' builds a session from only the first row; it returns Nothing when no row comes back.
	''' </summary>
	Friend Function GetAndUseSession(ByVal iAgencyId As Integer, ByVal sLickey As String, ByVal sStationCode As String, ByVal sRoamingCode As String, ByVal sUserName As String, ByVal sSpecialRole As String) As CSession
		Dim clsCmd As SqlCommand
		Dim clsParam As SqlParameter
		Dim clsSession As CSession = Nothing

		clsCmd = New SqlCommand("sSES_UseSessionByLicKey")
		clsCmd.CommandType = CommandType.StoredProcedure

		clsParam = New SqlParameter("@AgencyID", iAgencyId)
		clsCmd.Parameters.Add(clsParam)

		clsParam = New SqlParameter("@LicKeyKeyCode", sLickey)
		clsCmd.Parameters.Add(clsParam)

		clsParam = New SqlParameter("@StationCode", sStationCode)
		clsCmd.Parameters.Add(clsParam)

		clsParam = New SqlParameter("@RoamingCode", sRoamingCode)
		clsCmd.Parameters.Add(clsParam)

		clsParam = New SqlParameter("@UserName", sUserName)
		clsCmd.Parameters.Add(clsParam)

		' A Nothing role is sent as DBNull so the procedure receives SQL NULL; ADO.NET does not
		' send a parameter whose Value is Nothing.
		If sSpecialRole IsNot Nothing Then
			clsParam = New SqlParameter("@SpecialRole", sSpecialRole)
		Else
			clsParam = New SqlParameter("@SpecialRole", DBNull.Value)
		End If
		clsCmd.Parameters.Add(clsParam)

		Using clsReader As IDataReader = mclsDatabase.ExecuteReader(clsCmd)
			If clsReader.Read Then
				clsSession = BuildSessionFromReader(clsReader)
			End If
		End Using

		Return clsSession

	End Function

	''' <summary>
	''' Splits the client ID into a session ID and a comm code with CSession helpers and looks the
	''' session up by both, so an ID whose comm code does not match finds no row and yields Nothing.
	''' </summary>
	Friend Function GetAndUseSession(ByVal iClientId As Integer) As CSession
		Dim clsCmd As SqlCommand
		Dim clsParam As SqlParameter
		Dim clsSession As CSession = Nothing
		Dim shtSessionId, shtCommCode As Int16

		shtSessionId = CSession.SessionIDFromClientID(iClientId)
		shtCommCode = CSession.CommCodeFromClientID(iClientId)

		' A negative session ID skips the database and returns Nothing.
		If shtSessionId >= 0 Then

			clsCmd = New SqlCommand("sSES_UseSessionByIdAndCommCode")
			clsCmd.CommandType = CommandType.StoredProcedure

			clsParam = New SqlParameter("@SESSessionID", shtSessionId)
			clsCmd.Parameters.Add(clsParam)

			clsParam = New SqlParameter("@CommCode", shtCommCode)
			clsCmd.Parameters.Add(clsParam)

			Using clsReader As IDataReader = mclsDatabase.ExecuteReader(clsCmd)
				If clsReader.Read Then
					clsSession = BuildSessionFromReader(clsReader)
				End If
			End Using

		End If

		Return clsSession

	End Function

	Public Function GetActiveSessions() As IList(Of CSession)
		Dim clsCmd As SqlCommand
		Dim clsSession As CSession
		Dim colSessions As IList(Of CSession) = New List(Of CSession)

		' Times stored in UTC are converted to the agency's zone named in TimeZone.Description.
		' The inner joins omit any session whose agency has no RegServers or TimeZone row.
		clsCmd = New SqlCommand("SELECT SE.SESSessionID, SE.EmployeeID, SE.StationName, SE.StationCode, SE.LicKeyKeyCode, SE.CommCode, SE.AgencyId, CAST(SE.AssignedTime AT TIME ZONE 'UTC' AT TIME ZONE TZ.Description as datetime) as AssignedTime, CAST(SE.LastUsedTime AT TIME ZONE 'UTC' AT TIME ZONE TZ.Description as datetime) as LastUsedTime, SE.CallCount, SE.UserName, SE.SessionKey, SE.SpecialRole FROM dbo.SESSession SE INNER JOIN dbo.RegServers RS ON RS.AgencyID = SE.AgencyID INNER JOIN dbo.TimeZone TZ ON TZ.TimeZoneID = RS.TimeZoneID")

		Using clsReader As IDataReader = mclsDatabase.ExecuteReader(clsCmd)
			Do While clsReader.Read
				clsSession = BuildSessionFromReader(clsReader)
				colSessions.Add(clsSession)
			Loop
		End Using

		Return colSessions

	End Function

	Public Function GetAgencySessions(ByVal iAgencyId As Integer) As IList(Of CSession)
		Dim clsCmd As SqlCommand
		Dim clsParam As SqlParameter
		Dim clsSession As CSession
		Dim colSessions As IList(Of CSession) = New List(Of CSession)

		' Uses the same columns as GetActiveSessions, limited to one agency and to sessions with
		' no special role.
		clsCmd = New SqlCommand("SELECT SE.SESSessionID, SE.EmployeeID, SE.StationName, SE.StationCode, SE.LicKeyKeyCode, SE.CommCode, SE.AgencyId, CAST(SE.AssignedTime AT TIME ZONE 'UTC' AT TIME ZONE TZ.Description as datetime) as AssignedTime, CAST(SE.LastUsedTime AT TIME ZONE 'UTC' AT TIME ZONE TZ.Description as datetime) as LastUsedTime, SE.CallCount, SE.UserName, SE.SessionKey, SE.SpecialRole FROM dbo.SESSession SE INNER JOIN dbo.RegServers RS ON RS.AgencyID = SE.AgencyID INNER JOIN dbo.TimeZone TZ ON TZ.TimeZoneID = RS.TimeZoneID WHERE SE.AgencyID = @AgencyId AND SE.SpecialRole IS NULL")

		clsParam = New SqlParameter("@AgencyID", iAgencyId)
		clsCmd.Parameters.Add(clsParam)

		Using clsReader As IDataReader = mclsDatabase.ExecuteReader(clsCmd)
			Do While clsReader.Read
				clsSession = BuildSessionFromReader(clsReader)
				colSessions.Add(clsSession)
			Loop
		End Using

		Return colSessions

	End Function

	''' <summary>
	''' Reuses the agency's ADMIN session at station SRV001 when the procedure returns one, and
	''' otherwise assigns a new one.
	''' </summary>
	Friend Function GetAgencyAdminSession(ByVal iAgencyId As Integer) As CSession
		Dim clsAgency As CAgency = GetAgency(iAgencyId)
		Dim clsKeyCode As CKeyCode = New CKeyCode()

		With clsKeyCode
			.KeyType = CKeyCode.enumKeyCodeTypes.kycdLICKEY
			.ServerID = clsAgency.CDKey.ServerID
			' ServerCode is the current date formatted as six digits: month, day and two-digit
			' year.
			.ServerCode = Format(Now, "MMddyy")
			.SlotNumber = 0
			' The six ability flags are combined by addition.
			.FunctionFlags = CKeyCode.enumKeyCodeFlags.kyabtAdmin + CKeyCode.enumKeyCodeFlags.kyabtMultiAgency + CKeyCode.enumKeyCodeFlags.kyabtUser + CKeyCode.enumKeyCodeFlags.kyabtAudit + CKeyCode.enumKeyCodeFlags.kyabtDoc + CKeyCode.enumKeyCodeFlags.kyabtService
		End With

		Dim clsSession As CSession = GetAndUseSession(iAgencyId, clsKeyCode.KeyCode, "SRV001", "SRV001", "ADMIN", Nothing)

		If clsSession Is Nothing Then
			clsSession = AssignNewSession(-1, "ADMIN", "SRV", "SRV001", Short.MaxValue, clsKeyCode.KeyCode, iAgencyId, "0.0.0.0", Nothing)
		End If

		Return clsSession

	End Function

	''' <summary>
	''' Each call sends a fresh GUID string as the session key, together with the
	''' EnforceSessionCount setting. It returns the session built from the first row, or Nothing
	''' when no row comes back.
	''' </summary>
	Friend Function AssignNewSession(ByVal iEmployeeId As Integer, ByVal sUserName As String, ByVal sStationName As String, ByVal sStationCode As String, ByVal shtCommCode As Short, ByVal sLicKeyKeyCode As String, ByVal iAgencyId As Integer, ByVal sRemoteIP As String, ByVal sSpecialRole As String) As CSession
		Dim clsSession As CSession = Nothing
		Dim clsAgency As CAgency = GetAgency(iAgencyId)
		Dim clsCmd As New SqlCommand("sSES_AssignNewSession")
		clsCmd.CommandType = CommandType.StoredProcedure

		Dim clsParam As SqlParameter
		clsParam = New SqlParameter("@EmployeeID", iEmployeeId)
		clsCmd.Parameters.Add(clsParam)

		clsParam = New SqlParameter("@StationName", sStationName)
		clsCmd.Parameters.Add(clsParam)

		clsParam = New SqlParameter("@StationCode", sStationCode)
		clsCmd.Parameters.Add(clsParam)

		clsParam = New SqlParameter("@LicKeyKeyCode", sLicKeyKeyCode)
		clsCmd.Parameters.Add(clsParam)

		clsParam = New SqlParameter("@CommCode", shtCommCode)
		clsCmd.Parameters.Add(clsParam)

		clsParam = New SqlParameter("@AgencyID", iAgencyId)
		clsCmd.Parameters.Add(clsParam)

		clsParam = New SqlParameter("@UserName", sUserName)
		clsCmd.Parameters.Add(clsParam)

		clsParam = New SqlParameter("@RemoteIP", sRemoteIP)
		clsCmd.Parameters.Add(clsParam)

		clsParam = New SqlParameter("@SessionKey", System.Guid.NewGuid().ToString)
		clsCmd.Parameters.Add(clsParam)

		If sSpecialRole Is Nothing Then
			clsParam = New SqlParameter("@SpecialRole", DBNull.Value)
		Else
			clsParam = New SqlParameter("@SpecialRole", sSpecialRole)
		End If
		clsCmd.Parameters.Add(clsParam)

		clsParam = New SqlParameter("@EnforceMode", CServerSettings.EnforceSessionCount)
		clsCmd.Parameters.Add(clsParam)

		Using clsReader As IDataReader = mclsDatabase.ExecuteReader(clsCmd)
			If clsReader.Read Then
				clsSession = BuildSessionFromReader(clsReader)
			End If
		End Using

		Try
			' The exceeded check runs only when count enforcement is off. Any row returned for the
			' new session's key sets UserCountExceeded, so the session is still granted but
			' flagged. Errors here are swallowed, and the assigned session is returned regardless.
			If clsSession IsNot Nothing And Not CServerSettings.EnforceSessionCount Then
				clsCmd = New SqlCommand("sSES_GetExceededSession")
				clsCmd.CommandType = CommandType.StoredProcedure
				clsParam = New SqlParameter("@SessionKey", clsSession.SessionKey)
				clsCmd.Parameters.Add(clsParam)
				Using clsReader As IDataReader = mclsDatabase.ExecuteReader(clsCmd)
					If clsReader.Read Then
						clsSession.UserCountExceeded = True
					End If
				End Using
			End If
		Catch ex As Exception
		End Try

		Return clsSession

	End Function

	Public Sub DropSession(ByVal iClientId As Integer)
		Dim clsCmd As SqlCommand
		Dim sessionId As Short
		Dim clsParam As SqlParameter

		' Only the session ID part of the client ID is used; the comm code is not checked before
		' the drop.
		sessionId = CSession.SessionIDFromClientID(iClientId)

		clsCmd = New SqlCommand("sSES_DropSessionById")
		clsCmd.CommandType = CommandType.StoredProcedure

		clsParam = New SqlParameter("@SESSessionID", sessionId)
		clsCmd.Parameters.Add(clsParam)

		mclsDatabase.ExecuteNonQuery(clsCmd)

	End Sub

	''' <summary>
	''' Passes the agency ID to sSES_DropAgencySessions in a single non-query call.
	''' </summary>
	Friend Sub DropAgencySessions(ByVal iAgencyID As Integer)
		Dim clsCmd As New SqlCommand("sSES_DropAgencySessions")
		Dim clsParam As SqlParameter

		clsCmd.CommandType = CommandType.StoredProcedure

		clsParam = New SqlParameter("@AgencyID", iAgencyID)
		clsCmd.Parameters.Add(clsParam)

		mclsDatabase.ExecuteNonQuery(clsCmd)

	End Sub

	''' <summary>
	''' Reads columns by name, so their order does not matter, but every named column must exist or
	''' GetOrdinal throws. A NULL column keeps its default: 0 for numbers, Nothing for strings and
	''' DateTime.MinValue for times.
	''' </summary>
	Private Function BuildSessionFromReader(ByVal clsReader As IDataReader) As CSession
		Dim i As Integer
		Dim dtAssignedTime, dtLastUsedTime As System.DateTime
		Dim iAgencyID, iEmployeeID, iCallCount As Integer
		Dim shtSessionID, shtCommCode As Int16
		Dim sLicKey As String = Nothing
		Dim sSpecialRole As String = Nothing
		Dim sSessionKey As String = Nothing
		Dim clsAgency As CAgency
		Dim clsSession As CSession
		Dim sUserName As String = Nothing
		Dim sStationName As String = Nothing
		Dim sStationCode As String = Nothing

		i = clsReader.GetOrdinal("SESSessionID")
		If Not clsReader.IsDBNull(i) Then
			shtSessionID = clsReader.GetInt16(i)
		End If

		i = clsReader.GetOrdinal("EmployeeID")
		If Not clsReader.IsDBNull(i) Then
			' EmployeeID is read with GetInt16, so the column must hold a 16-bit integer, which is
			' widened into the Integer.
			iEmployeeID = clsReader.GetInt16(i)
		End If

		i = clsReader.GetOrdinal("UserName")
		If Not clsReader.IsDBNull(i) Then
			sUserName = clsReader.GetString(i)
		End If

		i = clsReader.GetOrdinal("StationName")
		If Not clsReader.IsDBNull(i) Then
			sStationName = clsReader.GetString(i)
		End If

		i = clsReader.GetOrdinal("StationCode")
		If Not clsReader.IsDBNull(i) Then
			sStationCode = clsReader.GetString(i)
		End If

		i = clsReader.GetOrdinal("LicKeyKeyCode")
		If Not clsReader.IsDBNull(i) Then
			sLicKey = clsReader.GetString(i)
		End If

		i = clsReader.GetOrdinal("CommCode")
		If Not clsReader.IsDBNull(i) Then
			shtCommCode = clsReader.GetInt16(i)
		End If

		' A NULL AgencyID leaves 0, which is then looked up like any other ID.
		i = clsReader.GetOrdinal("AgencyID")
		If Not clsReader.IsDBNull(i) Then
			iAgencyID = clsReader.GetInt32(i)
		End If

		i = clsReader.GetOrdinal("AssignedTime")
		If Not clsReader.IsDBNull(i) Then
			dtAssignedTime = clsReader.GetDateTime(i)
		End If

		i = clsReader.GetOrdinal("LastUsedTime")
		If Not clsReader.IsDBNull(i) Then
			dtLastUsedTime = clsReader.GetDateTime(i)
		End If

		i = clsReader.GetOrdinal("CallCount")
		If Not clsReader.IsDBNull(i) Then
			iCallCount = clsReader.GetInt32(i)
		End If

		i = clsReader.GetOrdinal("SessionKey")
		If Not clsReader.IsDBNull(i) Then
			sSessionKey = clsReader.GetString(i)
		End If

		i = clsReader.GetOrdinal("SpecialRole")
		If Not clsReader.IsDBNull(i) Then
			sSpecialRole = clsReader.GetString(i)
		End If

		clsAgency = GetAgency(iAgencyID)

		clsSession = New CSession(shtSessionID, iEmployeeID, sUserName, sStationName, sStationCode, sLicKey, shtCommCode, clsAgency, False, dtAssignedTime, dtLastUsedTime, iCallCount, sSessionKey, sSpecialRole)

		Return clsSession

	End Function

	''' <summary>
	''' Looks the agency up in the collection passed at initialization.
	''' </summary>
	Private Function GetAgency(ByVal iAgencyID As Integer) As CAgency
		Return mclsAgencies.ItemByAgencyID(iAgencyID)
	End Function

End Class
