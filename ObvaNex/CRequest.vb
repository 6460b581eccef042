' Keeps one Process Manager request in memory and maps it to and from the dbo.PMRequest table,
' with a bag of parameters and a bag of results. Save inserts a request whose ID is 0 and updates
' one that already has an ID. A bag larger than its threshold is written to the file store under a
' name built from the request ID. Retrieve reads rows back and loads each bag from the row, or
' from that file when the row's InFile flag is set. Reserve and ReserveNextRequest claim requests
' for a server through stored procedures. ReserveNextRequest then loads the claimed request with
' RetrieveById.
Option Strict On
Option Explicit On
Imports MelviVan
Imports System.Data.SqlClient
''' -----------------------------------------------------------------------------
''' <summary>
''' A Process Manager request with its parameters, results and status
''' </summary>
''' -----------------------------------------------------------------------------
Public Class CRequest
  ''' <summary>
  ''' Picks the ORDER BY clause in Retrieve. Prioritized sorts by Priority descending, with ties in
  ''' ascending PMRequestID. MostRecentlyUpdated sorts by LastUpdateTime descending. Any other value
  ''' falls back to the Prioritized clause.
  ''' </summary>
  Public Enum enumRequestSortOrder
    Prioritized
    MostRecentlyUpdated
  End Enum
#Region " Member Variables "
  
  ''' <summary>
  ''' Both limits are compared with a bag's DataLength. A bag of 4096 bytes stays in the table
  ''' column. A bag of 4097 bytes goes to the file store, and the column is sent as NULL with its
  ''' InFile bit set.
  ''' </summary>
  Private Const PARAMETERS_DB_THRESHOLD As Integer = 4096 'Number of bytes in parameters before we put in file store
  Private Const RESULTS_DB_THRESHOLD As Integer = 4096 'Number of bytes in results before we put in file store

  ''' <summary>
  ''' Shared logger used by ReadBagFromFile to record a file that could not be read before the
  ''' exception is rethrown.
  ''' </summary>
  Private Shared sclsLog As CLog = New CLog(GetType(CRequest))
  Private mclsLog As CLog = New CLog(Me.GetType)

  ''' <summary>
  ''' A value of 0 means the request has not been inserted yet, and Save chooses the insert path.
  ''' Save and Retrieve set this field directly, since ID has no setter.
  ''' </summary>
  Private miID As Integer
  Private miAgencyId As Integer
  Private miBranchId As Integer
  Private miEmployeeId As Integer
  Private msFunctionName As String
  Private miPriority As Integer
  ''' <summary>
  ''' The constructor and Retrieve always assign both bags, so Save and the properties can read
  ''' DataLength without a null check.
  ''' </summary>
  Private mclsParameters As CRPCBag
  Private mclsResults As CRPCBag
  Private meStatus As enumRequestStatus
  Private msStatusText As String
  ''' <summary>
  ''' Each time is held twice. The plain field is the time converted to the agency's time zone when
  ''' Retrieve filters by agency; otherwise it is the same stored value as its UTC twin.
  ''' </summary>
  Private mdtRequestTime As DateTime
  Private mdtRequestTimeUTC As DateTime
  Private mdtLastUpdateTime As DateTime
  Private mdtLastUpdateTimeUTC As DateTime
  ''' <summary>
  ''' Start and finish times become Nothing, the default DateTime, when the column is NULL, for
  ''' example for a request that has not started.
  ''' </summary>
  Private mdtStartTime As DateTime
  Private mdtStartTimeUTC As DateTime
  Private mdtFinishTime As DateTime
  Private mdtFinishTimeUTC As DateTime
  ''' <summary>
  ''' Filled only by Retrieve. It is Nothing when the column is NULL.
  ''' </summary>
  Private msAssignedServer As String
#End Region
#Region "Constructors / Destructors"
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Standard constructor
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Private Sub New()
  End Sub
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Constructor
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Public Sub New( _
    ByVal sFunctionName As String, _
    ByVal iAgencyId As Integer, _
    ByVal iBranchId As Integer, _
    ByVal iEmployeeId As Integer)

    ' ID 0 marks a new request, so the first Save on this object inserts it. The priority starts
    ' at 0 and the status at Waiting.
    miID = 0
    miAgencyId = iAgencyId
    miBranchId = iBranchId
    miEmployeeId = iEmployeeId
    msFunctionName = sFunctionName
    mclsParameters = New CRPCBag
    miPriority = 0
    meStatus = enumRequestStatus.Waiting

    mclsParameters = New CRPCBag
    ' Both bags start empty, with a DataLength of 0, so an unfilled bag is saved as NULL with its
    ' InFile bit cleared.
    mclsResults = New CRPCBag
  End Sub
#End Region


#Region "Public interface to the object"
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Request Id
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Public ReadOnly Property ID() As Integer
    Get
      Return miID
    End Get
  End Property
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Request AgencyId
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Public ReadOnly Property AgencyId() As Integer
    Get
      Return miAgencyId
    End Get
  End Property
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Request BranchId
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Public ReadOnly Property BranchId() As Integer
    Get
      Return miBranchId
    End Get
  End Property
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Request EmployeeId
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Public ReadOnly Property EmployeeId() As Integer
    Get
      Return miEmployeeId
    End Get
  End Property
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Request FunctionName
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Public ReadOnly Property FunctionName() As String
    Get
      Return msFunctionName
    End Get
  End Property
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Request Priority
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Public Property Priority() As Integer
    Get
      Return miPriority
    End Get
    Set(ByVal Value As Integer)
      ' The new value is sent to the database only on the next Save. Both the insert and update
      ' procedures take @Priority.
      miPriority = Value
    End Set
  End Property
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Request Parameters
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Public ReadOnly Property Parameters() As CRPCBag
    Get
      ' Returns the live bag, not a copy, so callers add their parameters to it before the first
      ' Save. Updates never send parameters, so later changes to this bag are not stored.
      Return mclsParameters
    End Get
  End Property
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Request Results
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Public ReadOnly Property Results() As CRPCBag
    Get
      Return mclsResults
    End Get
  End Property
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Request Status
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Public Property Status() As enumRequestStatus
    Get
      Return meStatus
    End Get
    Set(ByVal Value As enumRequestStatus)
      ' Only the in-memory value changes. Save sends it, except on an insert with an oversized
      ' bag, which sends NotReady first.
      meStatus = Value
    End Set
  End Property
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Request StatusText
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Public Property StatusText() As String
    Set(ByVal sStatusText As String)
      msStatusText = sStatusText
    End Set
    Get
      Return msStatusText
    End Get
  End Property
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Request RequestTime
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Public ReadOnly Property RequestTime() As DateTime
    Get
      Return mdtRequestTime
    End Get
  End Property
  ''' <summary>
  ''' Read straight from PM.RequestTime with no time zone conversion, in both Retrieve queries.
  ''' </summary>
  Public ReadOnly Property RequestTimeUTC() As DateTime
    Get
      Return mdtRequestTimeUTC
    End Get
  End Property
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Request LastUpdateTime
  ''' </summary>
  ''' -----------------------------------------------------------------------------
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
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Request StartTime
  ''' </summary>
  ''' -----------------------------------------------------------------------------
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
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Request FinishTime
  ''' </summary>
  ''' -----------------------------------------------------------------------------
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
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Request AssignedServer
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Public ReadOnly Property AssignedServer() As String
    Get
      Return msAssignedServer
    End Get
  End Property


#End Region

#Region "Class database operations"
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Insert or Update a PMRequest
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Friend Shared Function Save(ByVal clsRequest As CRequest, ByVal clsDatabase As CDatabase, ByVal clsFileStore As MelviVan.IFileStore) As Integer
    Dim abtBuffer() As Byte = Nothing
    Dim clsCommand As SqlCommand
    Dim clsInFilePar As SqlParameter
    Dim clsValuePar As SqlParameter
    Dim iId As Integer
    Dim sFileName As String

    ' ID 0 chooses the insert procedure, which returns the new ID as a scalar. Any other ID
    ' chooses the update procedure, which returns the ID of the updated row.
    If (clsRequest.ID = 0) Then
      'Insert
      clsCommand = New SqlCommand("EXEC sPM_AddRequest @AgencyID, @BranchId, @EmployeeId, @FunctionName, @Priority, @Parameters, @ParametersInFile, @Results, @ResultsInFile, @Status, @StatusText")
      clsValuePar = clsCommand.Parameters.Add("@AgencyId", SqlDbType.Int)
      clsValuePar.Value = clsRequest.AgencyId
      clsValuePar = clsCommand.Parameters.Add("@BranchId", SqlDbType.Int)
      clsValuePar.Value = clsRequest.BranchId
      clsValuePar = clsCommand.Parameters.Add("@EmployeeId", SqlDbType.Int)
      clsValuePar.Value = clsRequest.EmployeeId
      clsValuePar = clsCommand.Parameters.Add("@FunctionName", SqlDbType.VarChar, 50)
      clsValuePar.Value = clsRequest.FunctionName
      clsValuePar = clsCommand.Parameters.Add("@Priority", SqlDbType.Int)
      clsValuePar.Value = clsRequest.Priority
      ' The value and InFile parameters are added together so that each of the three branches
      ' below sets both.
      clsValuePar = clsCommand.Parameters.Add("@Parameters", SqlDbType.Image)
      clsInFilePar = clsCommand.Parameters.Add("@ParametersInFile", SqlDbType.Bit)
      ' An empty bag is stored as NULL with InFile False. Retrieve turns NULL back into a new
      ' empty bag.
      If (clsRequest.Parameters.DataLength = 0I) Then
        clsValuePar.Value = DBNull.Value
        clsInFilePar.Value = False
      ElseIf (clsRequest.Parameters.DataLength <= PARAMETERS_DB_THRESHOLD) Then
        ' The bag is serialized into the shared abtBuffer. This is safe because the buffer is
        ' handed to the parameter before the results branch fills it again.
        clsRequest.Parameters.InternalData(abtBuffer, CRPCBag.enumRPCBagModes.BagModeXMLSpecification)
        clsValuePar.Value = abtBuffer
        clsInFilePar.Value = False
      Else
        ' The data for an oversized bag cannot be written yet, because its file name needs the ID
        ' that the insert returns. Only the flag is stored now.
        clsValuePar.Value = DBNull.Value
        clsInFilePar.Value = True
      End If
      clsValuePar = clsCommand.Parameters.Add("@Results", SqlDbType.Image)
      clsInFilePar = clsCommand.Parameters.Add("@ResultsInFile", SqlDbType.Bit)
      If (clsRequest.Results.DataLength = 0I) Then
        clsValuePar.Value = DBNull.Value
        clsInFilePar.Value = False
      ElseIf (clsRequest.Results.DataLength <= RESULTS_DB_THRESHOLD) Then
        clsRequest.Results.InternalData(abtBuffer, CRPCBag.enumRPCBagModes.BagModeXMLSpecification)
        clsValuePar.Value = abtBuffer
        clsInFilePar.Value = False
      Else
        clsValuePar.Value = DBNull.Value
        clsInFilePar.Value = True
      End If
      clsValuePar = clsCommand.Parameters.Add("@Status", SqlDbType.Int)
      ' If either bag must go to a file, the row is inserted as NotReady. Its caller's real status
      ' is sent only after the files exist, by the second Save call below.
      If ((clsRequest.Parameters.DataLength > PARAMETERS_DB_THRESHOLD) Or (clsRequest.Results.DataLength > RESULTS_DB_THRESHOLD)) Then
        clsValuePar.Value = enumRequestStatus.NotReady
      Else
        clsValuePar.Value = clsRequest.Status
      End If
      clsValuePar = clsCommand.Parameters.Add("@StatusText", SqlDbType.VarChar, 256)
      ' A null StatusText is sent as DBNull. Text longer than 256 characters does not fit this
      ' VarChar parameter.
      If (clsRequest.StatusText Is Nothing) Then
        clsValuePar.Value = DBNull.Value
      Else
        clsValuePar.Value = clsRequest.StatusText
      End If

      ' A returned ID of 0 is treated as a failed insert, and no files are written.
      iId = CType(clsDatabase.ExecuteScalar(clsCommand), Integer)
      If (iId = 0I) Then
        Throw New InvalidOperationException("Failed to add a Process Manager Request")
      End If
      ' The ID is set before the files are written. This lets the recursive Save take the update
      ' path instead of inserting a second row.
      clsRequest.miID = iId
      If ((clsRequest.Parameters.DataLength > PARAMETERS_DB_THRESHOLD) Or (clsRequest.Results.DataLength > RESULTS_DB_THRESHOLD)) Then
        'Write the large buffers to the file store
        If (clsRequest.Parameters.DataLength > PARAMETERS_DB_THRESHOLD) Then
          ' For example, ID 42 gives the file Request_42_Parameters.dat. Retrieve rebuilds the
          ' same name from the row's PMRequestID.
          sFileName = GetBagFileName(iId, "Parameters")
          WriteBagToFile(clsRequest.Parameters, clsFileStore, sFileName)
        End If
        If (clsRequest.Results.DataLength > RESULTS_DB_THRESHOLD) Then
          sFileName = GetBagFileName(iId, "Results")
          WriteBagToFile(clsRequest.Results, clsFileStore, sFileName)
        End If
        ' This call runs the update path because the ID is now set. It sends the real Status and
        ' StatusText, and rewrites the results file if the results are still oversized. Its return
        ' value is discarded, and the outer call returns the ID from the insert.
        Save(clsRequest, clsDatabase, clsFileStore)
      End If
    Else
      'Update
      clsCommand = New SqlCommand("EXEC sPM_UpdateRequest @PMRequestID, @Priority, @Results, @ResultsInFile, @Status, @StatusText")

      ' Parameters are not part of an update, so a bag stored at insert time stays as it was,
      ' whether in the row or in its file.
      clsValuePar = clsCommand.Parameters.Add("@PMRequestId", SqlDbType.Int)
      clsValuePar.Value = clsRequest.ID
      clsValuePar = clsCommand.Parameters.Add("@Priority", SqlDbType.Int)
      clsValuePar.Value = clsRequest.Priority
      clsValuePar = clsCommand.Parameters.Add("@Results", SqlDbType.Image)
      clsInFilePar = clsCommand.Parameters.Add("@ResultsInFile", SqlDbType.Bit)
      ' The results are re-evaluated on each update. If they shrink below the threshold, they move
      ' back into the row with ResultsInFile False.
      If (clsRequest.Results.DataLength = 0I) Then
        clsValuePar.Value = DBNull.Value
        clsInFilePar.Value = False
      ElseIf (clsRequest.Results.DataLength <= RESULTS_DB_THRESHOLD) Then
        clsRequest.Results.InternalData(abtBuffer, CRPCBag.enumRPCBagModes.BagModeXMLSpecification)
        clsValuePar.Value = abtBuffer
        clsInFilePar.Value = False
      Else
        clsValuePar.Value = DBNull.Value
        clsInFilePar.Value = True
        ' The file is written before the UPDATE runs. If the UPDATE then fails, the file is
        ' already replaced.
        sFileName = GetBagFileName(clsRequest.ID, "Results")
        WriteBagToFile(clsRequest.Results, clsFileStore, sFileName)
      End If
      clsValuePar = clsCommand.Parameters.Add("@Status", SqlDbType.Int)
      clsValuePar.Value = clsRequest.Status
      clsValuePar = clsCommand.Parameters.Add("@StatusText", SqlDbType.VarChar, 256)
      If (clsRequest.StatusText Is Nothing) Then
        clsValuePar.Value = DBNull.Value
      Else
        clsValuePar.Value = clsRequest.StatusText
      End If

      ' A result of 0 is taken to mean no row has that ID.
      iId = CType(clsDatabase.ExecuteScalar(clsCommand), Integer)
      If (iId = 0I) Then
        Throw New InvalidOperationException("Attempted to update a Process Manager Request that did not exist")
      End If
    End If
    ' On insert this is the new ID; on update it is the value the procedure returned.
    Return (iId)

  End Function
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Retrieves a single request by Id, null if not found
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Public Shared Function RetrieveById(ByVal clsDatabase As CDatabase, ByVal clsFileStore As MelviVan.IFileStore, ByVal iRequestId As Integer) As CRequest

    Dim clsRV As CRequest
    Dim col As IList(Of CRequest)

    ' Only the request ID is passed. The agency stays 0, so no agency filter and no time zone
    ' conversion apply, and RequestTime equals RequestTimeUTC. The status mask keeps its default,
    ' so every status matches.
    col = Retrieve(clsDatabase, clsFileStore, iRequestId, , , enumRequestSortOrder.Prioritized)

    ' The query filters on PMRequestID, so at most one row is expected. An empty list means the ID
    ' was not found, and the result is Nothing.
    If (col.Count > 0) Then
      clsRV = col(0)
    Else
      clsRV = Nothing
    End If
    Return (clsRV)

  End Function

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Retrieves all requests matching filter options.
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Public Shared Function Retrieve(ByVal clsDatabase As CDatabase, ByVal clsFileStore As MelviVan.IFileStore, Optional ByVal iRequestID As Integer = 0, Optional ByVal iAgencyId As Integer = 0, Optional ByVal eStatusMask As enumRequestStatus = enumRequestStatus.MaskAll, Optional ByVal eSortOrder As CRequest.enumRequestSortOrder = CRequest.enumRequestSortOrder.Prioritized, Optional ByVal iMaxResults As Integer = 0) As IList(Of CRequest)

    Dim bInFile As Boolean
    Dim abtBuffer() As Byte
    Dim clsCommand As SqlCommand
    Dim colRequests As IList(Of CRequest)
    Dim clsInFilePar As SqlParameter
    Dim clsRequest As CRequest
    Dim clsBag As CRPCBag
    Dim iIndex As Integer
    Dim iLength As Integer
    Dim sFileName As String
    Dim sOrderByClause As String
    Dim sSelectTopClause As String
    Dim sSQL As String

    ' A zero or negative limit leaves out the TOP clause, so every matching row is returned.
    If (iMaxResults > 0I) Then
      sSelectTopClause = "TOP " & iMaxResults.ToString()
    Else
      sSelectTopClause = ""
    End If

    Select Case eSortOrder
      Case enumRequestSortOrder.Prioritized
        sOrderByClause = "ORDER BY Priority DESC, PMRequestID "
      Case enumRequestSortOrder.MostRecentlyUpdated
        sOrderByClause = "ORDER BY LastUpdateTime DESC"
      Case Else
        'Shouldn't get here but leave it as a default
        sOrderByClause = "ORDER BY Priority DESC, PMRequestID "
    End Select

    ' With an agency, the join through RegServers to TimeZone converts each stored time from UTC
    ' to the agency's zone. A request whose agency has no matching RegServers or TimeZone row is
    ' dropped by the inner joins.
    sSQL = String.Format("SELECT {0} PM.PMRequestID, PM.AgencyID, PM.BranchID, PM.EmployeeID, PM.FunctionName, Priority, Status, StatusText, ParametersInFile, Parameters, ResultsInFile, Results, CAST(PM.RequestTime AT TIME ZONE 'UTC' AT TIME ZONE TZ.Description as datetime) as RequestTime, CAST(PM.LastUpdateTime AT TIME ZONE 'UTC' AT TIME ZONE TZ.Description as datetime) as LastUpdateTime, CAST(PM.StartTime AT TIME ZONE 'UTC' AT TIME ZONE TZ.Description as datetime) as StartTime, CAST(PM.FinishTime AT TIME ZONE 'UTC' AT TIME ZONE TZ.Description as datetime) as FinishTime, PM.AssignedServer, PM.RequestTime as RequestTimeUTC, PM.LastUpdateTime as LastUpdateTimeUTC, PM.StartTime as StartTimeUTC, PM.FinishTime as FinishTimeUTC FROM dbo.PMRequest PM INNER JOIN dbo.RegServers RS ON RS.AgencyID = PM.AgencyID INNER JOIN dbo.TimeZone TZ ON TZ.TimeZoneID = RS.TimeZoneID WHERE (@PMRequestID = 0 OR PM.PMRequestID = @PMRequestID) AND PM.AgencyID = @AgencyID AND (@Status & PM.[Status] > 0) {1}", sSelectTopClause, sOrderByClause)
    ' Agency 0 means all agencies. The query is replaced by one without the joins, so the local
    ' time columns are the raw stored values, the same as the UTC columns.
    If iAgencyId = 0 Then
        sSQL = String.Format("SELECT {0} PM.PMRequestID, PM.AgencyID, PM.BranchID, PM.EmployeeID, PM.FunctionName, Priority, Status, StatusText, ParametersInFile, Parameters, ResultsInFile, Results, PM.RequestTime, PM.LastUpdateTime, PM.StartTime, PM.FinishTime, PM.AssignedServer, PM.RequestTime as RequestTimeUTC, PM.LastUpdateTime as LastUpdateTimeUTC, PM.StartTime as StartTimeUTC, PM.FinishTime as FinishTimeUTC FROM dbo.PMRequest PM WHERE (@PMRequestID = 0 OR PM.PMRequestID = @PMRequestID) AND (@Status & PM.[Status] > 0) {1}", sSelectTopClause, sOrderByClause)
    End If
    clsCommand = New SqlCommand(sSQL)
    ' @PMRequestID set to 0 disables the ID filter through the OR in the WHERE clause. @AgencyID
    ' is added for both queries, but only the agency query uses it.
    clsInFilePar = clsCommand.Parameters.Add("@PMRequestID", SqlDbType.Int)
    clsInFilePar.Value = iRequestID
    clsInFilePar = clsCommand.Parameters.Add("@AgencyID", SqlDbType.Int)
    clsInFilePar.Value = iAgencyId
    clsInFilePar = clsCommand.Parameters.Add("@Status", SqlDbType.Int)
    ' The mask is ANDed bitwise with each row's Status, and any shared bit keeps the row. A mask
    ' holding two status flags therefore returns requests in either status.
    clsInFilePar.Value = eStatusMask

    'Initialize return collection
    colRequests = New List(Of CRequest)

    'Execute for a reader
    Using clsReader As IDataReader = clsDatabase.ExecuteReader(clsCommand)
      Do While (clsReader.Read)
        ' Uses the private constructor, so every field, including both bags, is filled from the
        ' row below.
        clsRequest = New CRequest
        With clsRequest
          iIndex = clsReader.GetOrdinal("PMRequestID")
          .miID = clsReader.GetInt32(iIndex)
          iIndex = clsReader.GetOrdinal("AgencyID")
          .miAgencyId = clsReader.GetInt32(iIndex)
          iIndex = clsReader.GetOrdinal("BranchID")
          .miBranchId = clsReader.GetInt32(iIndex)
          iIndex = clsReader.GetOrdinal("EmployeeID")
          .miEmployeeId = clsReader.GetInt32(iIndex)
          iIndex = clsReader.GetOrdinal("FunctionName")
          .msFunctionName = clsReader.GetString(iIndex)
          iIndex = clsReader.GetOrdinal("Priority")
          .miPriority = clsReader.GetInt32(iIndex)
          iIndex = clsReader.GetOrdinal("Status")
          ' The stored integer is cast directly to the enum, without checking that it is a defined
          ' value.
          .meStatus = CType(clsReader.GetInt32(iIndex), enumRequestStatus)
          iIndex = clsReader.GetOrdinal("StatusText")
          If (clsReader.IsDBNull(iIndex)) Then
            .msStatusText = Nothing
          Else
            .msStatusText = clsReader.GetString(iIndex)
          End If
          iIndex = clsReader.GetOrdinal("RequestTime")
          .mdtRequestTime = clsReader.GetDateTime(iIndex)
          iIndex = clsReader.GetOrdinal("LastUpdateTime")
          .mdtLastUpdateTime = clsReader.GetDateTime(iIndex)
          iIndex = clsReader.GetOrdinal("StartTime")
          If (clsReader.IsDBNull(iIndex)) Then
            .mdtStartTime = Nothing
          Else
            .mdtStartTime = clsReader.GetDateTime(iIndex)
          End If
          iIndex = clsReader.GetOrdinal("FinishTime")
          If (clsReader.IsDBNull(iIndex)) Then
            .mdtFinishTime = Nothing
          Else
            .mdtFinishTime = clsReader.GetDateTime(iIndex)
          End If
          iIndex = clsReader.GetOrdinal("AssignedServer")
          If (clsReader.IsDBNull(iIndex)) Then
            .msAssignedServer = Nothing
          Else
            .msAssignedServer = clsReader.GetString(iIndex)
          End If

          ' The UTC columns are the unconverted stored times, so they do not depend on which of
          ' the two queries ran.
          iIndex = clsReader.GetOrdinal("RequestTimeUTC")
          .mdtRequestTimeUTC = clsReader.GetDateTime(iIndex)
          iIndex = clsReader.GetOrdinal("LastUpdateTimeUTC")
          .mdtLastUpdateTimeUTC = clsReader.GetDateTime(iIndex)
          iIndex = clsReader.GetOrdinal("StartTimeUTC")
          If (clsReader.IsDBNull(iIndex)) Then
            .mdtStartTimeUTC = Nothing
          Else
            .mdtStartTimeUTC = clsReader.GetDateTime(iIndex)
          End If
          iIndex = clsReader.GetOrdinal("FinishTimeUTC")
          If (clsReader.IsDBNull(iIndex)) Then
            .mdtFinishTimeUTC = Nothing
          Else
            .mdtFinishTimeUTC = clsReader.GetDateTime(iIndex)
          End If

          iIndex = clsReader.GetOrdinal("ParametersInFile")
          ' The InFile flag takes precedence over the column. When it is set, the column's value
          ' is ignored and the file named from the row's ID is read.
          bInFile = clsReader.GetBoolean(iIndex)
          iIndex = clsReader.GetOrdinal("Parameters")
          If (bInFile) Then
            'Read the parameters from the file
            sFileName = GetBagFileName(.miID, "Parameters")
            clsBag = ReadBagFromFile(clsFileStore, sFileName)
          ElseIf (Not clsReader.IsDBNull(iIndex)) Then
            'Extract the buffer from the reader
            iLength = CType(clsReader.GetBytes(iIndex, 0, Nothing, 0, 0), Integer)
            ' GetBytes with a null buffer returned the total length of the column. A zero length
            ' gives the empty range 0 To -1, which makes an empty array.
            ReDim abtBuffer(0 To iLength - 1)
            clsReader.GetBytes(iIndex, 0, abtBuffer, 0, iLength)
            clsBag = New CRPCBag(abtBuffer)
          Else
            'Use an empty buffer
            clsBag = New CRPCBag
          End If
          ' An error while reading either bag's file leaves the Using block, so no partial list is
          ' returned.
          .mclsParameters = clsBag

          iIndex = clsReader.GetOrdinal("ResultsInFile")
          bInFile = clsReader.GetBoolean(iIndex)
          iIndex = clsReader.GetOrdinal("Results")
          If (bInFile) Then
            'Read the results from the file
            sFileName = GetBagFileName(.miID, "Results")
            clsBag = ReadBagFromFile(clsFileStore, sFileName)
          ElseIf (Not clsReader.IsDBNull(iIndex)) Then
            'Extract the buffer from the reader
            iLength = CType(clsReader.GetBytes(iIndex, 0, Nothing, 0, 0), Integer)
            ReDim abtBuffer(0 To iLength - 1)
            clsReader.GetBytes(iIndex, 0, abtBuffer, 0, iLength)
            clsBag = New CRPCBag(abtBuffer)
          Else
            'Use an empty buffer
            clsBag = New CRPCBag
          End If
          .mclsResults = clsBag

        End With
        ' Rows are added in the order set by the ORDER BY clause.
        colRequests.Add(clsRequest)
      Loop
    End Using

    'Return collection of requests
    Return (colRequests)

  End Function
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Reserves a request to be processed by a server
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Friend Shared Function Reserve(ByVal clsRequest As CRequest, ByVal clsDatabase As CDatabase) As Boolean

    Dim clsCommand As SqlCommand
    Dim clsInPar As SqlParameter
    Dim bReserved As Boolean

    ' The procedure decides whether the request can be claimed and returns a value that is read as
    ' a Boolean.
    clsCommand = New SqlCommand("EXEC sPM_ReserveRequest @PMRequestId")
    clsInPar = clsCommand.Parameters.Add("@PMRequestId", SqlDbType.Int)
    clsInPar.Value = clsRequest.ID

    bReserved = CType(clsDatabase.ExecuteScalar(clsCommand), Boolean)

    'If we managed to reserve the request then set its status to running.
    If (bReserved) Then
      ' Only the in-memory status is changed here. No Save is issued, and a request that was not
      ' reserved keeps its old status.
      clsRequest.Status = enumRequestStatus.Running
    End If
    Return (bReserved)

  End Function
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Reserves the next request to be processed by a server
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Friend Shared Function ReserveNextRequest(ByVal clsDatabase As CDatabase, ByVal clsFileStore As MelviVan.IFileStore, ByVal sServerName As String) As Object
    Dim special_tasks As Integer
    Dim clsCommand As SqlCommand
    Dim clsInPar As SqlParameter
    Dim iRequestId As Integer
    Dim clsRequest As CRequest
    Dim oRV As Object
    Dim sSQLCommand As String

    ' A value of 1 selects sPM_ReserveNextRequest. Any other value keeps sPM_ReserveNextPMRequest.
    special_tasks = CServerSettings.ProcessManagerSupportsSpecialTasks
    iRequestId = 0

    sSQLCommand = "EXEC sPM_ReserveNextPMRequest @AssignedServer"

    If special_tasks = 1 Then
      sSQLCommand = "EXEC sPM_ReserveNextRequest @AssignedServer"
    End If

    clsCommand = New SqlCommand(sSQLCommand)

    clsInPar = clsCommand.Parameters.Add("@AssignedServer", SqlDbType.VarChar, 50)
    clsInPar.Direction = ParameterDirection.Input
    clsInPar.Value = sServerName
    ' The procedure both claims a request for sServerName and returns its ID as a scalar.
    oRV = clsDatabase.ExecuteScalar(clsCommand)

    ' A result that is not an Integer, such as Nothing or DBNull when nothing could be claimed,
    ' leaves the ID at 0, and no request is loaded.
    If (TypeOf (oRV) Is Integer) Then iRequestId = CType(oRV, Integer)

    'Retrieve the request
    If (iRequestId > 0I) Then
      Try
        ' RetrieveById can still return Nothing, for example if the row no longer matches the
        ' query. In that case the caller gets Nothing even though the procedure returned an ID.
        clsRequest = RetrieveById(clsDatabase, clsFileStore, iRequestId)
      Catch anExc As System.IO.IOException
        ' The request is already reserved as Running; with its data unreadable it ends in Error
        ' instead of staying Running.
        clsCommand = New SqlCommand("UPDATE dbo.PMRequest SET Status = @Status, StatusText = @StatusText, LastUpdateTime = GETUTCDATE(), FinishTime = GETUTCDATE() WHERE PMRequestID = @PMRequestID")
        clsCommand.Parameters.Add("@Status", SqlDbType.Int).Value = enumRequestStatus.Error
        clsCommand.Parameters.Add("@StatusText", SqlDbType.VarChar, 256).Value = anExc.Message
        clsCommand.Parameters.Add("@PMRequestID", SqlDbType.Int).Value = iRequestId
        clsDatabase.ExecuteNonQuery(clsCommand)
        ' The original IOException is rethrown after the row is marked, so the caller still sees
        ' the failure.
        Throw
      End Try
    Else
      ' The return type is Object, but the value is always a CRequest or Nothing.
      clsRequest = Nothing
    End If

    Return (clsRequest)

  End Function
#End Region

#Region "Implementation"
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Retrieves a relative file path for storing a request's parameters or results
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Private Shared Function GetBagFileName(ByVal iRequestId As Integer, ByVal sType As String) As String

    Dim sFileName As String

    ' The same name is built for writing in Save and for reading in Retrieve. For example, request
    ' 7 with type "Results" gives Request_7_Results.dat, a path relative to the file store.
    sFileName = String.Format("Request_{0}_{1}.dat", iRequestId, sType)

    Return (sFileName)

  End Function
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Writes an RPC bag to a file
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Private Shared Sub WriteBagToFile(ByVal clsBag As CRPCBag, ByVal clsFileStore As MelviVan.IFileStore, ByVal sRelativePath As String)

    ' Serialized with the same XML mode that Save uses for bags kept in the table, so Retrieve can
    ' build a CRPCBag the same way from either source.
    Dim abtData() As Byte = Nothing

    'Extract the data from the bag
    clsBag.InternalData(abtData, CRPCBag.enumRPCBagModes.BagModeXMLSpecification)

    'Write the byte array to a file
    clsFileStore.PutFile(sRelativePath, abtData)

  End Sub
  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Extracts an RPC bag from a file
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Private Shared Function ReadBagFromFile(ByVal clsFileStore As MelviVan.IFileStore, ByVal sRelativePath As String) As CRPCBag
    Dim abtData() As Byte
    Dim clsBag As CRPCBag
    ' Only an IOException is caught. It is logged and rethrown, so Retrieve does not return the
    ' request without its data. Any other exception from the file store or from the
    ' bag constructor propagates to the caller.
    Try
      ' The whole file is read into memory and passed to the bag constructor, just as a column's
      ' bytes are in Retrieve.
      abtData = clsFileStore.GetFileAsBytes(sRelativePath)
      clsBag = New CRPCBag(abtData)
    Catch anExc As System.IO.IOException
      sclsLog.LogError("Could not read file '" & sRelativePath & "'", anExc)
      Throw
    End Try
    ' This point is reached only when both the read and the construction succeeded.
    Return clsBag
  End Function
#End Region

End Class
