Imports MelviVan
Imports System.Threading

''' <summary>
''' Turns one request packet into one response packet. A single instance serves one request at a
''' time, because the reply is cached in mbytResponseData and a cached reply blocks further
''' requests.
''' </summary>
Public Class CPhxResponse
    Private mbytPhxRequest As Byte()
    Private mclsValidation As CPHXValidation

    Private mColPhxMethods As New CPhxMethods
    Private mbytResponseData As Byte()
    Private mbLogStatistics As Boolean = True

    ''' <summary>
    ''' Copied into every log line and request row. Stays "unknown" unless the host sets RemoteIP
    ''' before dispatch.
    ''' </summary>
    Private msRemoteIP As String = "unknown"

    ' The machine name that this object is connecting to.
    Private msServername As String = "(localhost)"

    ''' <summary>
    ''' Bit 0 of the packet Flags. It is toggled with Xor, so applying it twice restores the
    ''' original value.
    ''' </summary>
    Private Const FLAG_ENCRYPTED As Integer = 1

    Public Shared Function GetNextLogAtom() As Integer
        ' A Static local in a Shared function, so the whole process shares this one generator.
        Static rndAtom As New Random
        SyncLock rndAtom
            Return rndAtom.Next
        End SyncLock
    End Function

    ''' <summary>
    ''' Counts milliseconds since system start. Only the difference between two readings is used.
    ''' </summary>
    Private Function GetTickCount() As Integer
        Return Environment.TickCount
    End Function

    Private ReadOnly Property Log() As log4net.ILog
        Get
            Return log4net.LogManager.GetLogger("DISPATCHER")
        End Get
    End Property

    Public Property RemoteIP() As String
        Get
            Return msRemoteIP
        End Get
        Set(ByVal value As String)
            msRemoteIP = value
        End Set
    End Property

    Public Sub New(ByVal phxRequest() As Byte, ByVal clsValidate As CPHXValidation)
        mclsValidation = clsValidate
        mbytPhxRequest = phxRequest
    End Sub

    ''' <summary>
    ''' With this constructor, ASPRequest and ASPValidate must both be set before calling
    ''' GetPhxResponseData(dispatcher).
    ''' </summary>
    Public Sub New()
        'default constructor for dispatcher
    End Sub

    Public WriteOnly Property LogStatistics() As Boolean
        Set(ByVal Value As Boolean)
            mbLogStatistics = Value
        End Set
    End Property

    Public WriteOnly Property ServerName() As String
        Set(ByVal Value As String)
            msServername = Value
        End Set
    End Property

    ''' <summary>
    ''' This does not clear mbytResponseData. Reusing an instance this way after a reply is rejected
    ''' as "DATA is invalid"; the two-argument GetPhxResponseData clears it.
    ''' </summary>
    Public WriteOnly Property ASPRequest() As Byte()
        Set(ByVal Value As Byte())
            mbytPhxRequest = Value
        End Set
    End Property

    Public WriteOnly Property ASPValidate() As CPHXValidation
        Set(ByVal Value As CPHXValidation)
            mclsValidation = Value
        End Set
    End Property

    Public Function GetPhxResponseData(ByVal clsDispatcher As CPhxDispatcher, _
            ByVal phxRequest() As Byte) As Byte()
        ' Clearing the cached reply is what lets the same instance handle a new request.
        mbytPhxRequest = phxRequest
        mbytResponseData = Nothing
        Return GetPhxResponseData(clsDispatcher)
    End Function

    ''' <summary>
    ''' Parse the PHX Request from the packet load of the HTTP POST.
    ''' </summary>
    ''' <returns>The CCommPacket representation of the POST'ed data.</returns>
    ''' <remarks>
    ''' In this method, we use the Client ID that's in the HTTP POST
    ''' packet to validate our sesssion using the CPhxValidation 
    ''' object. The CPhxValidation object hands back a session object
    ''' which we use to determine the encoding and decoding class to
    ''' use when decrypting and decompressing the packet.
    ''' </remarks>
    Private Function ParseRequest() As CCommPacket
        ' The Client ID is read before decryption, so it must sit outside the encrypted payload.
        Dim clsPacket As New CCommPacket(mbytPhxRequest)
        mbytResponseData = Nothing

        ' Grab the session based on the Client ID token provided with the response.
        Dim clsSession As CSession = mclsValidation.Validate((clsPacket.ClientID))
        Dim clsEncoder As CEncoding
        ' Login packets have no session yet and decode with a default CEncoding. A stale Client ID
        ' also falls back to it, which cannot decrypt: such a packet is returned unread, its status
        ' PacketEncrypted.
        If (clsSession Is Nothing) Then
            clsEncoder = New CEncoding
        Else
            clsEncoder = clsSession.Encoder
        End If
        ' Decryption must come before decompression, because the payload was compressed before it
        ' was encrypted.
        If Not clsPacket.DecryptPayload(clsEncoder) Then
            If clsPacket.Status = CCommPacket.enumPacketStatus.PacketEncrypted Then Return clsPacket
            Throw New Exception("CPhxResponse.ParseRequest: Unable to decrypt packet")
        End If
        If Not clsPacket.DecompressPayload(clsEncoder) Then
            Throw New Exception("CPhxResponse.ParseRequest: Unable to decompress packet")
        End If
        clsPacket.ExtractMethods()

        ' Low-ID packets are accepted only as initial logins. The login branch of
        ' GetPhxResponseData relies on this check.
        If (clsPacket.IsLowID And Not clsPacket.IsInitialLoginPacket) Then
            Throw New Exception("CPhxResponse.ParseRequest: Command interface is depricated")
        End If
        Return clsPacket
    End Function

    ''' <summary>
    ''' This method handles logging to the SYS_NetworkRequest table.
    ''' </summary>
    Private Function LogRequestToDatabase(ByVal iAgencyID As Integer, ByVal iRequestSize As Integer, _
            ByVal bLoginRequest As Boolean, ByVal iEmployeeID As Integer, ByVal iObjectType As Integer, _
            ByVal iMethodType As Integer, ByVal sStationName As String, ByVal sIPAddress As String) As Long
        Dim Prm As SqlClient.SqlParameter
        Dim Cmd As SqlClient.SqlCommand
        Dim lSYSNetworkRequestID As Long

        ' With statistics off, 0 is passed on as the request ID.
        If Not mbLogStatistics Then Return 0

        ' Any database or conversion failure is swallowed and returns 0, so logging never fails
        ' the request itself.
        Try
            Dim clsSysDatabase As CDatabase = mclsValidation.Agencies.SysDatabaseProxy
            Cmd = New SqlClient.SqlCommand("sSYS_InsertNetworkRequest")
            Prm = New SqlClient.SqlParameter("@AgencyID", SqlDbType.Int)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = iAgencyID
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@RequestSize", SqlDbType.Int)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = iRequestSize
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@IsLoginRequest", SqlDbType.Bit)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = bLoginRequest
            Cmd.Parameters.Add(Prm)

            ' SmallInt only holds -32768 to 32767. A larger employee ID makes this insert fail,
            ' and the call returns 0.
            Prm = New SqlClient.SqlParameter("@EmployeeID", SqlDbType.SmallInt)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = iEmployeeID
            Cmd.Parameters.Add(Prm)

            ' TinyInt only holds 0 to 255, and the same applies to MethodType.
            Prm = New SqlClient.SqlParameter("@ObjectType", SqlDbType.TinyInt)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = iObjectType
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@MethodType", SqlDbType.TinyInt)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = iMethodType
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@StationName", SqlDbType.VarChar)
            Prm.Direction = ParameterDirection.Input
            ' The sized VarChar parameters send at most this many characters.
            Prm.Size = 50
            Prm.Value = sStationName
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@IPAddress", SqlDbType.VarChar)
            Prm.Direction = ParameterDirection.Input
            Prm.Size = 40
            Prm.Value = sIPAddress
            Cmd.Parameters.Add(Prm)

            Cmd.CommandType = CommandType.StoredProcedure
            lSYSNetworkRequestID = CLng(clsSysDatabase.ExecuteScalar(Cmd))

        Catch Ex As Exception
            lSYSNetworkRequestID = 0

        End Try

        Return lSYSNetworkRequestID

    End Function

    ''' <summary>
    ''' Handles logging to the SYS_NetworkStatistics Table.
    ''' </summary>
    Private Function LogStatisticsToDatabase(ByVal nAgencyID As Integer, _
            ByVal nRequestSize As Integer, ByVal nResponseSize As Integer, _
            ByVal nResponseTime As Integer, ByVal bLoginRequest As Boolean, _
            ByVal nEmployeeID As Integer, ByVal nObjectType As Integer, _
            ByVal nMethodType As Integer, ByVal nMessageType As Integer, _
            ByVal strRequestParams As String, ByVal strStationName As String, _
            ByVal iAtom As Integer, ByVal lSYSNetworkRequestID As Long) As Boolean
        Dim Prm As SqlClient.SqlParameter
        Dim Cmd As SqlClient.SqlCommand
        Dim bRet As Boolean = True

        ' Callers do not check the result. A failure only loses the statistics row.
        If Not mbLogStatistics Then Return True

        Try
            Dim clsSysDatabase As CDatabase = mclsValidation.Agencies.SysDatabaseProxy
            Cmd = New SqlClient.SqlCommand("sSYS_InsertNetworkStatistics")
            Prm = New SqlClient.SqlParameter("@AgencyID", SqlDbType.Int)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = nAgencyID
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@RequestSize", SqlDbType.Int)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = nRequestSize
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@ResponseSize", SqlDbType.Int)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = nResponseSize
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@ResponseTime", SqlDbType.Int)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = nResponseTime
            Cmd.Parameters.Add(Prm)

            ' This is sent as SmallInt 1/0, while LogRequestToDatabase sends the same flag as Bit.
            Prm = New SqlClient.SqlParameter("@IsLoginRequest", SqlDbType.SmallInt)
            Prm.Direction = ParameterDirection.Input
            If bLoginRequest = True Then
                Prm.Value = 1
            Else
                Prm.Value = 0
            End If
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@Status", SqlDbType.SmallInt)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = nMessageType
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@EmployeeID", SqlDbType.SmallInt)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = nEmployeeID
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@ObjectType", SqlDbType.TinyInt)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = nObjectType
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@MethodType", SqlDbType.TinyInt)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = nMethodType
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@RequestParams", SqlDbType.VarChar)
            Prm.Direction = ParameterDirection.Input
            Prm.Size = 200
            Prm.Value = strRequestParams
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@StationName", SqlDbType.VarChar)
            Prm.Direction = ParameterDirection.Input
            Prm.Size = 50
            Prm.Value = strStationName
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@Atom", SqlDbType.Int)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = iAtom
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@SYSNetworkRequestID", SqlDbType.BigInt)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = lSYSNetworkRequestID
            Cmd.Parameters.Add(Prm)

            Cmd.CommandType = CommandType.StoredProcedure
            'Execute the Query
            clsSysDatabase.ExecuteNonQuery(Cmd)

        Catch Ex As Exception
            bRet = False
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Handles logging to the zSYS_Activity table.
    ''' </summary>
    Private Function LogActivityToDatabase(ByVal clsAgency As CAgency, _
            ByVal nAgencyID As Integer, ByVal nRequestSize As Integer, _
            ByVal nResponseSize As Integer, ByVal nResponseTime As Integer, _
            ByVal bLoginRequest As Boolean, ByVal nEmployeeID As Integer, _
            ByVal nObjectType As Integer, ByVal nMethodType As Integer, _
            ByVal nMessageType As Integer, ByVal strRequestParams As String) As Boolean
        Dim Prm As SqlClient.SqlParameter
        Dim Cmd As SqlClient.SqlCommand
        Dim bRet As Boolean = True
        Try
            ' Written to the agency's own database, not the system database. This runs whenever a
            ' session exists and ignores LogStatistics.
            Cmd = New SqlClient.SqlCommand("sSYS_LogActivity")

            Prm = New SqlClient.SqlParameter("@AgencyID", SqlDbType.Int)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = nAgencyID
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@RequestSize", SqlDbType.Int)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = nRequestSize
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@ResponseSize", SqlDbType.Int)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = nResponseSize
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@ResponseTime", SqlDbType.Int)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = nResponseTime
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@IsLoginRequest", SqlDbType.SmallInt)
            Prm.Direction = ParameterDirection.Input
            If bLoginRequest = True Then
                Prm.Value = 1
            Else
                Prm.Value = 0
            End If
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@Status", SqlDbType.SmallInt)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = nMessageType
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@EmployeeID", SqlDbType.SmallInt)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = nEmployeeID
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@ObjectType", SqlDbType.TinyInt)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = nObjectType
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@MethodType", SqlDbType.TinyInt)
            Prm.Direction = ParameterDirection.Input
            Prm.Value = nMethodType
            Cmd.Parameters.Add(Prm)

            Prm = New SqlClient.SqlParameter("@RequestParams", SqlDbType.VarChar)
            Prm.Direction = ParameterDirection.Input
            Prm.Size = 200
            Prm.Value = strRequestParams
            Cmd.Parameters.Add(Prm)

            Cmd.CommandType = CommandType.StoredProcedure
            'Execute the Query
            clsAgency.DatabaseProxy.ExecuteNonQuery(Cmd)
        Catch Ex As Exception
            bRet = False
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Without a method, this builds a fresh CPhxMethod(0, 0). With a method, it replaces that
    ''' method's params in place and keeps its object and method type, so the client can match the
    ''' error to its call.
    ''' </summary>
    Private Function CreateErrorMethod(ByVal sMsg As String, _
                Optional ByVal clsM As CPhxMethod = Nothing) As CPhxMethod
        Dim clsP As New CPhxParam
        clsP.SerializeErrorParam(sMsg)
        If clsM Is Nothing Then
            clsM = New CPhxMethod(0, 0)
            clsM.AddParam(clsP)
        Else
            clsM.Params.Clear()
            clsM.AddParam(clsP)
        End If
        Return clsM
    End Function

    ''' <summary>
    ''' Process a PHX Request. Here we parse the PHX Request
    ''' Flow: ASP DispatchPhxRequest . GetResponse. ((This))
    ''' </summary>
    ''' <param name="clsDispatcher">the dispatcher that contains our config file</param>
    ''' <returns>byte array. the response to the request</returns>
    ''' <remarks>
    ''' This method should use the decoding class defined by the 
    ''' Agency or Station assigned for dispatching.
    ''' </remarks>
    Public Function GetPhxResponseData(ByVal clsDispatcher As CPhxDispatcher) As Byte()
        ' One atom per call. Every method in the packet shares it.
        Dim lngAtom As Integer = GetNextLogAtom()

        ' The ThreadContext Properties are used by Log4Net to populate the log file. 
        ' The PatternLayout of the appender uses "%P{PROPERTY}" to specify what property
        ' should go at that position into the log.
        log4net.ThreadContext.Properties.Clear()
        ' Clearing first matters because worker threads are reused. Otherwise AgencyName and
        ' EmployeeID from an earlier request would appear in this request's log lines.
        log4net.ThreadContext.Properties("Atom") = lngAtom
        ' LogPath is joined without a separator. A ManagedThreadId of 26 adds "0000001A-" after
        ' the timestamp.
        log4net.ThreadContext.Properties("RemoteIP") = msRemoteIP

        ' Set the base directory for dispatch logging
        Dim sLogBaseDirectory As String = clsDispatcher.LogPath

        ' Set the base prefix for all logging
        Dim sLogBasePrefix As String = DateTime.Now.ToString("MMddyyyy-HHmmssfff-")

        ' Set the unique string identifier for this thread identifier in hex
        Dim sLogThreadID As String = Thread.CurrentThread.ManagedThreadId.ToString("X8") + "-"

        ' Set the current base prefix
        Dim sLogCurrentBasePrefix As String = sLogBaseDirectory + sLogBasePrefix + sLogThreadID

        Try

            Dim bytResponse() As Byte
            Dim clsPhxRequest As CCommPacket = Nothing
            Dim clsResponse As New CCommPacket(Nothing)
            Dim clsEncoder As CEncoding = Nothing
            Dim clsSession As CSession = Nothing

            Dim lErrCount As Integer = 0
            Dim lMethodCount As Integer = 0
            Dim bIsLoginRequest As Boolean = False
            Dim lObjectType As Integer = 0
            Dim lMethodType As Integer = 0
            Dim strRequestParams As String = ""
            Dim strSPName As String = ""
            Dim strStationName As String = String.Empty
            Dim lSYSNetworkRequestID As Long = 0
            Dim lAgencyID As Integer = 0
            Dim lEmployeeID As Integer = 0
            Dim bufHandoff() As Byte

            Dim lRequestSize As Integer
            Dim lResponseSize As Integer
            Dim lStartTime As Integer
            Dim lEndTime As Integer
            Dim lResponseTime As Integer

            ' Timing starts before validation, so parsing and per-method logging count toward the
            ' response time.
            lStartTime = GetTickCount

            If (mbytPhxRequest Is Nothing) Then
                ' Early rejections return plain ASCII XML rather than a packet, and write no
                ' statistics.
                Return System.Text.Encoding.ASCII.GetBytes("<xml><error>Malformed Request - REQUEST is invalid.</error></xml>")
            End If

            lRequestSize = mbytPhxRequest.Length
            ' 42 bytes is the fixed packet header, the same length MakePhxResponseHeader copies.
            ' Anything shorter cannot carry a header.
            If lRequestSize < COMM_MSG_HEADER_SIZE Then
                Return System.Text.Encoding.ASCII.GetBytes("<xml><error>Malformed Request - REQUEST is invalid.</error></xml>")
            End If

            ' A cached reply means this instance already answered a request.
            If (mbytResponseData IsNot Nothing) Then
                Return System.Text.Encoding.ASCII.GetBytes("<xml><error>Malformed Request- DATA is invalid.</error></xml>")
            End If

            ' Log the PhxHTTP Packet Array as well

            If clsDispatcher.EnableLogging Then
                clsDispatcher.LogDispatch(sLogCurrentBasePrefix, "__Incoming Request__", mbytPhxRequest)
            End If

            ' The parsed packet's status; PacketBad when the parse fails.
            Dim eStatus As CCommPacket.enumPacketStatus

            Try
                clsPhxRequest = ParseRequest()
                eStatus = clsPhxRequest.Status
            Catch ex As Exception
                Log.Warn("something not-quite-horrid happened in ParseRequest caller IP: " & msRemoteIP, ex)
                clsDispatcher.LogDispatch(sLogCurrentBasePrefix, ex.ToString(), False)
                eStatus = CCommPacket.enumPacketStatus.PacketBad
                clsResponse.AddMethod(CreateErrorMethod("0: Invalid packet - ." & ex.Message))
                lErrCount = 1
            End Try

            If (clsDispatcher.EnableLogging) Then
                ' Append the packet to the output dispatcher log
                clsDispatcher.LogDispatch(sLogCurrentBasePrefix, clsPhxRequest)
            End If

            If (clsPhxRequest IsNot Nothing) Then
                ' The reply reuses the request's header so the client can pair them. MessageType
                ' and Flags are then overwritten below.
                clsResponse.CloneHeader(clsPhxRequest)
            Else
                Return System.Text.Encoding.ASCII.GetBytes("<xml><error>Malformed Request - REQUEST is invalid.</error></xml>")
            End If

            Select Case eStatus
                Case CCommPacket.enumPacketStatus.PacketEncrypted
                    ' lErrCount -1 maps to MessageType 500 below.
                    clsResponse.Flags = clsResponse.Flags Xor FLAG_ENCRYPTED
                    lErrCount = -1


                Case CCommPacket.enumPacketStatus.PacketGood
                    ' Login path. Only the first method (the collection is 1-based) is answered,
                    ' and no session is used.
                    If clsPhxRequest.IsLowID Then
                        ' This is the login block. We check that the user and password is 
                        ' valid and if that's ok, we return a TESTOK to the network 
                        ' app. so that it can proceed to accept inputs from the user, 
                        ' requiring further communication with the PHX Server.

                        Dim clsStatusParam As New CPhxParam
                        Dim clsMethodResponse As CPhxMethod = clsPhxRequest.Methods(1)
                        lObjectType = clsMethodResponse.ObjType
                        lMethodType = clsMethodResponse.MethodType

                        clsStatusParam = New CPhxParam
                        clsStatusParam.SerializeStringParam("OK")

                        If (clsPhxRequest.IsInitialLoginPacket) Then
                            bIsLoginRequest = True
                        End If

                        'Build up the Information on first call so that it works in both Success and failure
                        ' No Need to Pass Request Params From Login , Infact if we pass in the Password it will log it in plain text
                        lSYSNetworkRequestID = LogRequestToDatabase(0, lRequestSize, bIsLoginRequest, 0, lObjectType, lMethodType, "", msRemoteIP)

                        Dim clsCallResult As CPhxParam = Nothing
                        ' ParseRequest already rejects low-ID packets that are not initial logins,
                        ' so this is true here and clsCallResult gets set.
                        If clsPhxRequest.IsInitialLoginPacket Then
                            Select Case clsMethodResponse.MethodType
                                Case 0 ' Login
                                    clsCallResult = mclsValidation.Login(mbytResponseData, clsMethodResponse, RemoteIP)
                                Case 1 ' Registration
                                    clsCallResult = mclsValidation.Registration(mbytResponseData, clsMethodResponse)
                                Case 2
                                    clsCallResult = mclsValidation.RequestRoamingSlots(mbytResponseData, clsMethodResponse)
                                Case Else
                                    clsCallResult = New CPhxParam
                                    clsCallResult.SerializeStringParam("0:Failure - Request Unknown")
                            End Select
                        End If
                        ' The login reply is always ["OK", call result]. lErrCount 0 gives
                        ' MessageType 100, so success or failure is carried in the second param.
                        clsMethodResponse.Params.Clear()
                        clsMethodResponse.AddParam(clsStatusParam)
                        clsMethodResponse.AddParam(clsCallResult)
                        clsResponse.AddMethod(clsMethodResponse)
                        lErrCount = 0
                    Else
                        ' We get the pointer to the request from the ClientID
                        Try
                            ' An expired session answers only the first method with an error, and
                            ' the remaining methods are not returned. lErrCount -1 maps to 500.
                            clsSession = mclsValidation.Validate(clsPhxRequest.ClientID)
                            If (clsSession Is Nothing) Then
                                lErrCount = -1
                                Log.Info(String.Format("Session appears to be expired. ClientID '{0}', Caller IP '{1}'", clsPhxRequest.ClientID, msRemoteIP))
                                Dim clsResponseParam As New CPhxParam
                                clsResponseParam.SerializeErrorParam("Session Fetch Failed: Probably Expired")
                                Dim clsCurrentMethod0 As CPhxMethod = clsPhxRequest.Methods(1)
                                clsCurrentMethod0.Params.Clear()
                                clsCurrentMethod0.AddParam(clsResponseParam)
                                clsResponse.AddMethod(clsCurrentMethod0)
                            End If
                            If (clsDispatcher.EnableLogging) Then
                                clsDispatcher.LogDispatch(sLogCurrentBasePrefix, clsSession)
                            End If
                        Catch ex As Exception
                            lErrCount = -1
                            Log.Error(String.Format("Session fetch failed. ClientID: {0}. Caller IP: {1} ", clsPhxRequest.ClientID, msRemoteIP), ex)
                            Dim clsResponseParam As New CPhxParam
                            clsResponseParam.SerializeErrorParam("Session Fetch Failed" & ex.Message)
                            Dim clsCurrentMethod0 As CPhxMethod = clsPhxRequest.Methods(1)
                            clsCurrentMethod0.Params.Clear()
                            clsCurrentMethod0.AddParam(clsResponseParam)
                            clsResponse.AddMethod(clsCurrentMethod0)
                        End Try

                        If clsSession IsNot Nothing Then
                            ' instantiate a new dispatch engine and tie it to the Session's Document object
                            lAgencyID = clsSession.Agency.ID
                            lEmployeeID = clsSession.EmployeeID
                            strStationName = clsSession.StationName
                            Dim strLogMsg As String = ""

                            ' log4net logging
                            log4net.ThreadContext.Properties("AgencyName") = clsSession.Agency.AgencyName
                            log4net.ThreadContext.Properties("EmployeeID") = clsSession.EmployeeID

                            ' Each method runs in its own Try, so one failure adds an error method
                            ' and the rest still run.
                            For Each clsCurrentMethod As CPhxMethod In clsPhxRequest.Methods
                                lObjectType = clsCurrentMethod.ObjType
                                lMethodType = clsCurrentMethod.MethodType
                                Try
                                    ' If not exempted by the SECSpecialRoleAccess table, both 
                                    ' the dispatcher and all object modules should still perform 
                                    ' their own individual role checks today.  The goal is to move 
                                    ' security into the dispatcher.   
                                    If clsSession.SpecialRole IsNot Nothing Then
                                        ' This throws if the role has no matching allow row. The
                                        ' Catch below turns that into this method's error reply.
                                        ValidateSpecialRole(clsSession, lObjectType, lMethodType)
                                    End If

                                    ' strLogMsg is updated before each risky step, so the error
                                    ' text names the last step reached, for example a missing
                                    ' Param# 2.
                                    strLogMsg = "Fetching Dispatch Object for Type='" & lObjectType & "', Method='" & lMethodType & "'"

                                    Dim clsIDispatcher As IPhxHandler
                                    Dim numberOfCalls As Integer

                                    clsIDispatcher = clsDispatcher.GetHandler(clsCurrentMethod.ObjType)

                                    ' *************************************************************
                                    ' Check Roles in here by calling Corresponding Validation Routine From CPXValidation Class
                                    ' All Params should be Serialized 
                                    Select Case lObjectType
                                        Case 1 '  This Has been traditionally been the DBHandler. Calling
                                            '  OpenRecordset. We now check the query the caller is going to read
                                            '  and throw a warning if it's a restricted table.
                                            ' This handles OPENRECORDSET CALL
                                            ' Are we allowing the caller to get a recordset from the sWS_* sprocs?
                                            If lMethodType = 1 Then
                                                strLogMsg = "Fetching Param# 2 For ADODB.OPENRECORDSET Call [count=" & clsCurrentMethod.Params.Count & "]"
                                                ' strSPName is only used for the log and statistics
                                                ' rows. It never takes part in dispatch.
                                                strSPName = CStr(clsCurrentMethod.Params(2).DeSerializeParamData())
                                                strLogMsg = "Running SQL : " & strSPName
                                            Else
                                                strSPName = CStr(clsCurrentMethod.Params(2).DeSerializeParamData())
                                                strLogMsg = "Executing Method : Object='" & lObjectType & "', Method='" & lMethodType & "'"
                                            End If

                                        Case 10 ' If Cache DB
                                            If lMethodType = 1 Then
                                                strLogMsg = "Fetching Param# 4 For CacheDB Call [count=" & clsCurrentMethod.Params.Count & "]"
                                                strSPName = CStr(clsCurrentMethod.Params(4).DeSerializeParamData())
                                                strLogMsg = "Fetching CacheDB : " & strSPName
                                            Else
                                                strLogMsg = "Executing Method : Object='" & lObjectType & "', Method='" & lMethodType & "'"
                                            End If

                                        Case 25 '  These are the Standard Param Routines
                                            bufHandoff = CType(clsCurrentMethod.Params(2).DeSerializeParamData(True), Byte())
                                            Dim RB As New CRPCBag(bufHandoff)
                                            ' &H1S is a Short literal 1. The nested bag and its
                                            ' first string are read only when the leading long is
                                            ' at least 1.
                                            If (RB.GetLong >= &H1S) Then
                                                RB = RB.GetPropertyBag
                                                strSPName = RB.GetString
                                            End If

                                        Case 20 '  These are the CADMIN Calls. Addtl. Logging for CAdmin Required
                                            strLogMsg = "Fetching Param# 3 From CAdmin"

                                            Select Case lMethodType
                                                Case 1 ' Call to get recordSet of the params

                                                    ' A param of "Unit" gives "sADM_Unit_SELECT". Method
                                                    ' 3 has no "s" prefix or suffix.
                                                    strSPName = "sADM_" & clsCurrentMethod.Params(3).DeSerializeParamData() & "_SELECT"
                                                Case 2 ' Call to get Parameter list for table
                                                    strSPName = "sADM_" & clsCurrentMethod.Params(3).DeSerializeParamData() & "_GET"
                                                Case 3 ' Call to create sproc to insert one record and to sproc to update one record
                                                    strSPName = "ADM_" & clsCurrentMethod.Params(3).DeSerializeParamData()
                                            End Select

                                        Case Else '  These are the Logging for Unknown Calls
                                            strLogMsg = "Executing Method : Object='" & lObjectType & "', Method='" & lMethodType & "'"
                                    End Select

                                    ' One request row per method. The ID is overwritten each time,
                                    ' so the statistics row links only the last method's request
                                    ' row, object type and method type.
                                    lSYSNetworkRequestID = LogRequestToDatabase(lAgencyID, lRequestSize, bIsLoginRequest, lEmployeeID, lObjectType, lMethodType, strStationName, msRemoteIP)
                                    numberOfCalls = HandleMethodCall(clsIDispatcher, clsCurrentMethod, clsSession)
                                    lErrCount += numberOfCalls

                                    strLogMsg = "Saving Results (Object='" & lObjectType & "', Method='" & lMethodType & "') result"
                                    clsResponse.AddMethod(clsCurrentMethod)

                                Catch ex As Exception
                                    ' Messages tagged "<DBMESSAGE>" are skipped in the error log,
                                    ' but are still returned and counted.
                                    If Not (ex.Message.Contains("<DBMESSAGE>")) Then
                                        Log.Error("Method Failure: (" & strLogMsg & ") ", ex)
                                    End If
                                    ' The return value is not needed, because clsCurrentMethod is
                                    ' changed in place.
                                    CreateErrorMethod("Method Failure: (" & strLogMsg & ") " & ex.Message, clsCurrentMethod)
                                    clsResponse.AddMethod(clsCurrentMethod)
                                    lErrCount += 1
                                End Try

                            Next clsCurrentMethod
                        Else
                            lEmployeeID = 0
                        End If
                    End If


            End Select


            ' if we had only one error and iMethodCount = 1, 
            ' then we have a complete success.
            ' if all methods failed, then we have 
            ' a Complete Failure. 
            ' if some methods failed, then we have 
            ' Partial Success, but we have to return the packet.
            Select Case lErrCount
                ' Case 0 is tested before MethodCount, so an empty reply counts as success (100).
                ' With 3 methods: 0 errors gives 100, 3 gives 200, and 1 gives 300.
                Case 0
                    clsResponse.MessageType = 100
                Case clsResponse.MethodCount
                    clsResponse.MessageType = 200
                Case -1
                    ' This message is used to denote an invalid token 
                    clsResponse.MessageType = 500
                Case Else
                    clsResponse.MessageType = 300
            End Select
            ' This encoder choice matches the one in ParseRequest. Login and expired-session
            ' replies use the default encoding.
            If clsSession Is Nothing Then
                clsEncoder = New CEncoding
            Else
                clsEncoder = clsSession.Encoder
            End If

            bytResponse = clsResponse.Serialize(clsEncoder)
            ' Caching the reply here is what makes a second call on this instance fail the check
            ' above.
            mbytResponseData = bytResponse

            ' Log the Response Packet Array.
            If (clsDispatcher.EnableLogging) Then
                clsDispatcher.LogDispatch(sLogCurrentBasePrefix, "__Outgoing Response", mbytResponseData)
            End If

            ' ** Handling Logging of statistics for each Agency
            lEndTime = GetTickCount
            ' For example, 1000 to 1250 gives 250 ms. The statistics and activity writes below are
            ' not included.
            lResponseTime = lEndTime - lStartTime
            lResponseSize = mbytResponseData.Length

            If mbLogStatistics Then
                LogStatisticsToDatabase(lAgencyID, lRequestSize, lResponseSize, lResponseTime, bIsLoginRequest, lEmployeeID, lObjectType, lMethodType, clsResponse.MessageType, Left(strSPName, 200), strStationName, lngAtom, lSYSNetworkRequestID)
            End If

            ' ** Handle Logging for each specific Agency or Station
            If clsSession IsNot Nothing Then
                ' Login requests never have a session here, so they get no activity row.
                LogActivityToDatabase(clsSession.Agency, lAgencyID, lRequestSize, lResponseSize, lResponseTime, bIsLoginRequest, lEmployeeID, lObjectType, lMethodType, clsResponse.MessageType, Left(strSPName, 200))
            End If
            Return mbytResponseData
        Catch ex As Exception
            Log.Error("CPhxResponse.GetResponseData: System Call Failure", ex)
            ' The exception message is sent back to the caller inside plain XML.
            Return System.Text.Encoding.ASCII.GetBytes("<xml><error>CPhxResponse.GetResponseData: System Call Failure: " & ex.Message & "</error></xml>")
        End Try

    End Function

    ''' <summary>
    ''' Allow-list check: a row for (role, object type, method type) permits the call. With no row,
    ''' the call is logged and an ApplicationException is thrown.
    ''' </summary>
    Private Sub ValidateSpecialRole(ByVal clsSession As CSession, ByVal iObjectType As Integer, ByVal iMethodType As Integer)
        Dim cmd As New SqlClient.SqlCommand("SELECT 1 FROM SECSpecialRoleAccess " & _
            "WHERE SpecialRoleName = @SpecialRoleName AND ObjectType = @ObjectType " & _
            "AND MethodType = @MethodType")

        ' Values are bound as parameters and never concatenated into the SQL text.
        cmd.Parameters.AddWithValue("@SpecialRoleName", clsSession.SpecialRole)
        cmd.Parameters.AddWithValue("@ObjectType", iObjectType)
        cmd.Parameters.AddWithValue("@MethodType", iMethodType)

        Using dr As IDataReader = clsSession.Agency.SysDatabaseProxy.ExecuteReader(cmd)
            If dr.Read Then
                Return
            End If
        End Using

        Dim str As String = String.Format("Special Role '{0}' cannot execute object '{1}', method '{2}'", _
            clsSession.SpecialRole, iObjectType, iMethodType)

        Log.Error(str)
        Throw New ApplicationException(str)
    End Sub

    Private Function ExecuteMethods(ByVal clsDispatcher As CPhxDispatcher, _
            ByVal clsSession As CSession, ByVal clsPacket As CCommPacket) As Integer

    End Function

    ''' <summary>
    ''' Layout: bytes 0-3 hold message type 200, bytes 40-41 are zero, a 10-byte method header
    ''' starts at 42, and the error param at 52. ReDim takes an upper bound, so the array is 53 +
    ''' lErr.Length bytes.
    ''' </summary>
    Private Sub MakePhxResponseOnBadRequest(ByVal sErrorDescription As String)
        ' Pack the error information passed in the PHX answer in the 
        ' hopes that eventually it gets to the right guy.
        Try
            Dim lErr() As Byte = CPhxCommUtil.MakeErrParam("Bad PhxRequest: " & sErrorDescription)
            ' Any failure is swallowed, leaving mbytResponseData in whatever state it reached.
            ReDim mbytResponseData(COMM_MSG_HEADER_SIZE + COMM_METHOD_HEADER_SIZE + lErr.Length)
            CPhxCommUtil.NumberToBytes(MPhxDefs.enumcommMsgType.msgRespFailure, COMM_MSG_TYPE_SIZE, mbytResponseData, COMM_MSG_TYPE_OFFSET)
            CPhxCommUtil.NumberToBytes(0, COMM_METHOD_COUNT_SIZE, mbytResponseData, COMM_COMMAND_COUNT_OFFSET)
            CPhxCommUtil.ModifyMethodHeader(COMM_METHOD_HEADER_SIZE + lErr.Length, 0, 0, 1, mbytResponseData, COMM_FIRST_COMMAND_OFFSET)
            Array.Copy(lErr, 0, mbytResponseData, COMM_FIRST_PARAM_OFFSET, lErr.Length)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub MakePhxResponseHeader()
        ' This function makes a copy of the header 
        ' of the PHXRequest into the response
        ReDim mbytResponseData(41)
        Array.Copy(mbytPhxRequest, 0, mbytResponseData, 0, COMM_MSG_HEADER_SIZE)
    End Sub

    Private Sub ModifyMsgHeader(ByVal iErrorCount As Integer, _
                ByVal iMethodCount As Integer)
        ' This function modifies the PHXHeader in the response packet
        ' to reflect whether there was a complete success or failure during
        ' processing.
        Dim eMsgType As MPhxDefs.enumcommMsgType
        ' Case 0 is tested first, so zero methods with zero errors still counts as success.
        Select Case iErrorCount
            Case 0
                ' All methods succeeded
                eMsgType = MPhxDefs.enumcommMsgType.msgRespSuccess
            Case iMethodCount
                ' All methods failed
                eMsgType = MPhxDefs.enumcommMsgType.msgRespFailure
            Case Else
                ' Some succeeded, some failed
                eMsgType = MPhxDefs.enumcommMsgType.msgRespPartialSuccess
        End Select
        ' Now pack the number into the message array
        CPhxCommUtil.NumberToBytes(eMsgType, COMM_MSG_TYPE_SIZE, mbytResponseData, COMM_MSG_TYPE_OFFSET)
    End Sub

    ''' <param name="clsHandler">Our IDispatcher Object</param>
    ''' <param name="clsMethod">The current method. Response Method Object gets set in here.</param>
    ''' <param name="clsSession">ref to the Session Object. typed to the agency/station</param>
    ''' <returns>number of error calls</returns>
    Private Function HandleMethodCall(ByRef clsHandler As IPhxHandler, ByRef clsMethod As CPhxMethod, _
                       ByVal clsSession As CSession) As Integer
        ' The call count rises before the handler runs, so calls that throw are still counted.
        clsSession.CallCount = clsSession.CallCount + 1
        Dim clsResponse As CPhxParam = clsHandler.HandleCall(mbytPhxRequest, clsMethod, _
                                                           clsSession.Agency, clsSession.EmployeeID)
        ' The method is reused as the reply: its first param plus the handler's result.
        With clsMethod
            ' Erase all params except for the first one
            Dim clsHdr As CPhxParam = .Params(1)
            .Params.Clear()
            .AddParam(clsHdr)

            ' If the first param is an error, the handler's result is dropped.
            If Not clsHdr.PType = MPhxDefs.enumcommParamType.paramError Then
                .Params.Add(clsResponse)
                Return 0
            End If
        End With
        Return 1
    End Function

End Class
