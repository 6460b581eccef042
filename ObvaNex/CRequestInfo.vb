' Loads read-only snapshots of rows from the PMRequest table and can convert their timestamps into
' an agency's local time zone. Instances come only from Retrieve, which builds a SELECT from the
' filters it is given, binds them as integer parameters and copies each reader row into the
' private fields. RetrieveById wraps Retrieve to look up one id across all agencies. Each
' timestamp is kept twice: once as the converted value and once as the raw stored value. After
' loading, only Priority, Status and StatusText can be changed.
Imports System.Data.SqlClient
Imports MelviVan

Public Class CRequestInfo
    Private Const PARAMETERS_DB_THRESHOLD As Int32 = 4096		'4K of parameters
    Private Const RESULTS_DB_THRESHOLD As Int32 = 4096			'4K of results

    ''' <summary>
    ''' Choices for the ORDER BY clause in Retrieve; any other value falls back to Prioritized.
    ''' </summary>
    Public Enum enumRequestSortOrder
        Prioritized
        MostRecentlyUpdated
    End Enum

    Private miID As Int32
    Private miAgencyId As Int32
    Private miBranchId As Integer
    Private miEmployeeId As Int32
    Private msFunctionName As String
    Private miPriority As Int32
    Private meStatus As enumRequestStatus
    Private msStatusText As String
    ''' <summary>
    ''' Each time is held twice. The plain field is agency-local when Retrieve ran with a non-zero
    ''' agency id, and equals the stored value otherwise. The UTC twin always holds the raw column.
    ''' </summary>
    Private mdtRequestTime As DateTime
    Private mdtRequestTimeUTC As DateTime
    Private mdtLastUpdateTime As DateTime
    Private mdtLastUpdateTimeUTC As DateTime
    Private mdtStartTime As DateTime
    Private mdtStartTimeUTC As DateTime
    Private mdtFinishTime As DateTime
    Private mdtFinishTimeUTC As DateTime
    Private msAssignedServer As String

    ''' <summary>
    ''' Private so that objects are built only by Retrieve, which fills the fields directly.
    ''' </summary>
    Private Sub New()
    End Sub

    Public ReadOnly Property ID() As Int32
        Get
            Return miID
        End Get
    End Property


    Public ReadOnly Property AgencyId() As Int32
        Get
            Return miAgencyId
        End Get
    End Property

    Public ReadOnly Property BranchId() As Integer
        Get
            Return miBranchId
        End Get
    End Property

    Public ReadOnly Property EmployeeId() As Int32
        Get
            Return miEmployeeId
        End Get
    End Property

    Public ReadOnly Property FunctionName() As String
        Get
            Return msFunctionName
        End Get
    End Property

    Public Property Priority() As Int32
        Get
            Return miPriority
        End Get
        Set(ByVal value As Int32)
            miPriority = value
        End Set
    End Property

    Public Property Status() As enumRequestStatus
        Get
            Return meStatus
        End Get
        Set(ByVal value As enumRequestStatus)
            meStatus = value
        End Set
    End Property

    Public Property StatusText() As String
        Get
            Return msStatusText
        End Get
        Set(ByVal value As String)
            msStatusText = value
        End Set
    End Property

    Public ReadOnly Property RequestTime() As DateTime
        Get
            Return mdtRequestTime
        End Get
    End Property

    Public ReadOnly Property RequestTimeUTC() As DateTime
        Get
            Return mdtRequestTimeUTC
        End Get
    End Property

    Public ReadOnly Property LastUpdateTime() As DateTime
        Get
            Return mdtLastUpdateTime
        End Get
    End Property

    Public ReadOnly Property LastUpdateTimeUTC() As DateTime
        Get
            Return mdtLastUpdateTimeUTC
        End Get
    End Property

    Public ReadOnly Property StartTime() As DateTime
        Get
            Return mdtStartTime
        End Get
    End Property

    Public ReadOnly Property StartTimeUTC() As DateTime
        Get
            Return mdtStartTimeUTC
        End Get
    End Property

    Public ReadOnly Property FinishTime() As DateTime
        Get
            Return mdtFinishTime
        End Get
    End Property

    Public ReadOnly Property FinishTimeUTC() As DateTime
        Get
            Return mdtFinishTimeUTC
        End Get
    End Property

    Public ReadOnly Property AssignedServer() As String
        Get
            Return msAssignedServer
        End Get
    End Property


    ''' <summary>
    ''' Passes agency 0, so the search spans all agencies and the times are not converted. MaskAll
    ''' (31) leaves out NotReady (32), so a NotReady request returns Nothing, just as a missing id
    ''' does.
    ''' </summary>
    Public Shared Function RetrieveById(ByVal clsDatabase As CDatabase, ByVal iRequestId As Int32) As CRequestInfo
        Dim lst As IList(Of CRequestInfo)

        lst = Retrieve(clsDatabase, iRequestId, 0, enumRequestStatus.MaskAll, enumRequestSortOrder.Prioritized, 0)
        If lst.Count > 0 Then
            Return lst(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' An id or agency of 0 means no restriction, and iMaxResults 0 means no row limit. The status
    ''' mask is always applied. When nothing matches, the result is an empty list rather than
    ''' Nothing.
    ''' </summary>
    Public Shared Function Retrieve(ByVal clsDatabase As CDatabase, Optional ByVal iRequestID As Int32 = 0, Optional ByVal iAgencyId As Integer = 0, Optional ByVal eStatusMask As enumRequestStatus = enumRequestStatus.MaskAll, Optional ByVal eSortOrder As enumRequestSortOrder = enumRequestSortOrder.Prioritized, Optional ByVal iMaxResults As Integer = 0) As IList(Of CRequestInfo)
        Dim clsCommand As SqlCommand
        Dim results As IList(Of CRequestInfo)
		Dim clsParameter As SqlParameter
        Dim clsResult As CRequestInfo
        Dim objReader As IDataReader
        Dim iOrdinal As Integer
        Dim sOrderBy As String
        Dim sSQL As String
	    Dim sTopClause As String

	    ' For example, iMaxResults 5 gives "SELECT TOP 5 ..."; zero or a negative value leaves the
	    ' clause empty.
	    If iMaxResults > 0 Then
		    sTopClause = "TOP " & iMaxResults.ToString
	    Else
		    sTopClause = ""
	    End If

		' PMRequestID breaks ties between equal priorities, so lower ids come first within the
		' same priority.
		Select Case eSortOrder
			Case CRequestInfo.enumRequestSortOrder.Prioritized
				sOrderBy = "ORDER BY Priority DESC, PMRequestID "
			Case CRequestInfo.enumRequestSortOrder.MostRecentlyUpdated
				sOrderBy = "ORDER BY LastUpdateTime DESC"
			Case Else
                sOrderBy = "ORDER BY Priority DESC, PMRequestID "
	    End Select

		' Each timestamp is first tagged as UTC, then shifted into the zone named by the agency's
		' TimeZone row, and the cast drops the offset; NULL start or finish times stay NULL. SQL
		' Server must recognise that zone name or the query fails. Because of the INNER JOINs, an
		' agency with no RegServers or TimeZone row returns no requests.
		sSQL = String.Format("SELECT {0} PM.PMRequestID, PM.AgencyID, PM.BranchID, PM.EmployeeID, PM.FunctionName, PM.Priority, PM.Status, PM.StatusText, CAST(PM.RequestTime AT TIME ZONE 'UTC' AT TIME ZONE TZ.Description as datetime) as RequestTime, CAST(PM.LastUpdateTime AT TIME ZONE 'UTC' AT TIME ZONE TZ.Description as datetime) as LastUpdateTime, CAST(PM.StartTime AT TIME ZONE 'UTC' AT TIME ZONE TZ.Description as datetime) as StartTime, CAST(PM.FinishTime AT TIME ZONE 'UTC' AT TIME ZONE TZ.Description as datetime) as FinishTime, PM.AssignedServer, PM.RequestTime as RequestTimeUTC, PM.LastUpdateTime as LastUpdateTimeUTC, PM.StartTime as StartTimeUTC, PM.FinishTime as FinishTimeUTC FROM dbo.PMRequest PM INNER JOIN dbo.RegServers RS ON RS.AgencyID = PM.AgencyID INNER JOIN dbo.TimeZone TZ ON TZ.TimeZoneID = RS.TimeZoneID WHERE (@PMRequestID = 0 OR PM.PMRequestID = @PMRequestID) AND PM.AgencyID = @AgencyID AND (@Status & PM.[Status] > 0) {1}", sTopClause, sOrderBy)
		' Agency 0 switches to a query without the joins or the agency filter. Here the local-time
		' columns are the raw stored values, the same as the UTC columns.
		If iAgencyId = 0 Then
			sSQL = String.Format("SELECT {0} PM.PMRequestID, PM.AgencyID, PM.BranchID, PM.EmployeeID, PM.FunctionName, PM.Priority, PM.Status, PM.StatusText, PM.RequestTime, PM.LastUpdateTime, PM.StartTime, PM.FinishTime, PM.AssignedServer, PM.RequestTime as RequestTimeUTC, PM.LastUpdateTime as LastUpdateTimeUTC, PM.StartTime as StartTimeUTC, PM.FinishTime as FinishTimeUTC FROM dbo.PMRequest PM WHERE (@PMRequestID = 0 OR PM.PMRequestID = @PMRequestID) AND (@Status & PM.[Status] > 0) {1}", sTopClause, sOrderBy)
		End If 
        clsCommand = New SqlCommand(sSQL)
		clsParameter = clsCommand.Parameters.Add("@PMRequestID", SqlDbType.Int)
		clsParameter.Value = iRequestID
		clsParameter = clsCommand.Parameters.Add("@AgencyID", SqlDbType.Int)
		clsParameter.Value = iAgencyId
		clsParameter = clsCommand.Parameters.Add("@Status", SqlDbType.Int)
		' The test (@Status & Status) > 0 keeps a row when any bit matches. For example, mask 3
		' (Waiting or Running) keeps status 2, since 2 & 3 = 2, but drops status 4, since 4 & 3 =
		' 0.
		clsParameter.Value = eStatusMask

		results = New List(Of CRequestInfo)
		' The reader is opened before the Try, so the Finally runs only once it exists. If mapping
		' a row fails, the reader is still disposed.
		objReader = clsDatabase.ExecuteReader(clsCommand)
		Try
			While objReader.Read()
				clsResult = New CRequestInfo
				' Columns are found by name, so both SELECTs must keep the same aliases; their
				' column order does not matter.
				iOrdinal = objReader.GetOrdinal("PMRequestID")
				clsResult.miID = objReader.GetInt32(iOrdinal)
				iOrdinal = objReader.GetOrdinal("AgencyID")
				clsResult.miAgencyId = objReader.GetInt32(iOrdinal)
				' BranchID, EmployeeID, FunctionName, RequestTime and LastUpdateTime are read
				' without a null check. A NULL in any of them makes the typed getter throw, and
				' the whole call fails.
				iOrdinal = objReader.GetOrdinal("BranchID")
				clsResult.miBranchId = objReader.GetInt32(iOrdinal)
				iOrdinal = objReader.GetOrdinal("EmployeeID")
                clsResult.miEmployeeId = objReader.GetInt32(iOrdinal)
                iOrdinal = objReader.GetOrdinal("FunctionName")
                clsResult.msFunctionName = objReader.GetString(iOrdinal)
                iOrdinal = objReader.GetOrdinal("Priority")
                clsResult.miPriority = objReader.GetInt32(iOrdinal)
                iOrdinal = objReader.GetOrdinal("Status")
                clsResult.meStatus = CType(objReader.GetInt32(iOrdinal), enumRequestStatus)
                iOrdinal = objReader.GetOrdinal("StatusText")
                If objReader.IsDBNull(iOrdinal) Then
                    clsResult.msStatusText = Nothing
                Else
                    clsResult.msStatusText = objReader.GetString(iOrdinal)
                End If
                iOrdinal = objReader.GetOrdinal("RequestTime")
                clsResult.mdtRequestTime = objReader.GetDateTime(iOrdinal)
                iOrdinal = objReader.GetOrdinal("LastUpdateTime")
                clsResult.mdtLastUpdateTime = objReader.GetDateTime(iOrdinal)
                iOrdinal = objReader.GetOrdinal("StartTime")
                ' For DateTime fields, Nothing becomes DateTime.MinValue, not a null, so callers
                ' must test against that value.
                If objReader.IsDBNull(iOrdinal) Then
                    clsResult.mdtStartTime = Nothing
                Else
                    clsResult.mdtStartTime = objReader.GetDateTime(iOrdinal)
                End If
                iOrdinal = objReader.GetOrdinal("FinishTime")
                If objReader.IsDBNull(iOrdinal) Then
                    clsResult.mdtFinishTime = Nothing
                Else
                    clsResult.mdtFinishTime = objReader.GetDateTime(iOrdinal)
                End If
                iOrdinal = objReader.GetOrdinal("AssignedServer")
                If objReader.IsDBNull(iOrdinal) Then
                    clsResult.msAssignedServer = Nothing
                Else
                    clsResult.msAssignedServer = objReader.GetString(iOrdinal)
                End If
				iOrdinal = objReader.GetOrdinal("RequestTimeUTC")
				clsResult.mdtRequestTimeUTC = objReader.GetDateTime(iOrdinal)
				iOrdinal = objReader.GetOrdinal("LastUpdateTimeUTC")
				clsResult.mdtLastUpdateTimeUTC = objReader.GetDateTime(iOrdinal)
				iOrdinal = objReader.GetOrdinal("StartTimeUTC")
				If objReader.IsDBNull(iOrdinal) Then
					clsResult.mdtStartTimeUTC = Nothing
				Else
					clsResult.mdtStartTimeUTC = objReader.GetDateTime(iOrdinal)
				End If
				iOrdinal = objReader.GetOrdinal("FinishTimeUTC")
				If objReader.IsDBNull(iOrdinal) Then
					clsResult.mdtFinishTimeUTC = Nothing
				Else
					clsResult.mdtFinishTimeUTC = objReader.GetDateTime(iOrdinal)
				End If
                results.Add(clsResult)
            End While
        Finally
            If Not objReader Is Nothing Then objReader.Dispose()
        End Try
        Return results
    End Function

End Class
