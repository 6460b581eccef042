Imports PhxLibS
Imports ObvaNex
Imports MelviVan
Imports System.Runtime.InteropServices.Marshal
Imports System.Text
Imports GalbeNia

Public Class CAutomaticImporter
    Implements IPhxHandler

    Private Const OBJTYPE As Integer = 23000
    Private Const CLASS_NAME As String = "CAutomaticImporter"

    Private mclsAgency As PhxLibS.CAgency
    Private msState As String

    Private Enum enumMethodType
        efuncMove = 1
        efuncStartProcess = 2
        efuncGetStatus = 3
        efuncGetDownloadList = 4
        efuncCancel = 5
    End Enum

    Private Property State() As String
        Get
            State = msState
        End Get
        Set(ByVal Value As String)
            msState = Value
        End Set
    End Property

    ''' <summary>
    ''' Each call is served by one method type. All of them except the file move rely on a state
    ''' string that the client sends back. For a status, cancel or list call, that state holds the
    ''' process id that the start call returned.
    ''' </summary>
    Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As PhxLibS.CPhxMethod, ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeId As Integer) As PhxLibS.CPhxParam Implements PhxLibS.IPhxHandler.HandleCall
        Dim clsPhxParam As New PhxLibS.CPhxParam
        Dim clsRPCBag As CRPCBag = Nothing
        Dim iProcessID As Integer
        Dim eStatus As enumRequestStatus
        Dim sStatusText As String = Nothing
        Dim bRetVal As Boolean
        Dim sFilename As String
        Dim sXml As String
        Dim sList As String

        ' Stored for the private helpers, which reach paths, the process manager and the system
        ' database through this agency. Each call overwrites it.
        mclsAgency = clsAgency

        Try
            With clsMethod
                Dim clsParams As CRPCBag = Nothing
                Dim varParams As Object
                ' The bag is built only when a third parameter exists and deserializes to a byte
                ' array. Otherwise clsParams stays Nothing.
                If .Params.Count >= 2 Then
                    'Currently the import wizard only submits one RPCBag parameter
                    'If more are added in the future, the code will need to be modified
                    'to retrieve each bag. The 0th index should be reserved for the client agency XSet
                    'Therefore the 1st index is reserved for WZState
                    'The first bag would be index 2, second index 3, and so on...
                    varParams = .Params.Item(2).DeSerializeParamData(True)
                    If (TypeOf varParams Is Byte()) Then
                        Dim bytaParams As Byte() = varParams
                        clsParams = New CRPCBag(bytaParams)
                        varParams = bytaParams
                    End If
                End If
                ' Every call first sets the state from the second parameter. The status case then
                ' replaces it with the long read from the bag.
                Me.State = .Params.Item(1).DeSerializeParamData()

                Select Case .MethodType
                    Case enumMethodType.efuncMove
                        ' Here the third parameter is read as a plain string, not as a bag.
                        ' MoveUploadedFile resolves it against the agency.
                        sFilename = .Params.Item(2).DeSerializeParamData()
                        bRetVal = MoveUploadedFile(sFilename)
                        ' The Boolean result goes out through the integer serializer, so the
                        ' client receives a number, not a flag.
                        clsPhxParam.SerializeIntegerParam(bRetVal)
                    Case enumMethodType.efuncStartProcess
                        ' The integer from the third parameter becomes StartProcess's user id
                        ' argument. The returned string is the new request id, which the client
                        ' sends back later as state.
                        iProcessID = .Params.Item(2).DeSerializeParamData()
                        sXml = StartProcess(iProcessID)
                        clsPhxParam.SerializeStringParam(sXml)
                    Case enumMethodType.efuncGetStatus
                        msState = clsParams.GetLong().ToString()
                        GetStatus(eStatus, sStatusText)
                        ' The reply bag holds the status as a long, then the text, and the client
                        ' must read them in that order. The text is forced to empty so that
                        ' AddString never receives Nothing.
                        If (sStatusText Is Nothing) Then sStatusText = ""
                        clsRPCBag = New CRPCBag
                        clsRPCBag.AddLong(eStatus)
                        clsRPCBag.AddString(sStatusText)
                        clsPhxParam.SerializeRPCBag(clsRPCBag)
                    Case enumMethodType.efuncGetDownloadList
                        sList = GetDownloadList()
                        clsPhxParam.SerializeStringParam(sList)
                    Case enumMethodType.efuncCancel
                        bRetVal = Cancel()
                        If (bRetVal) Then
                            clsPhxParam.SerializeIntegerParam(1)
                        Else
                            clsPhxParam.SerializeIntegerParam(0)
                        End If
                End Select
            End With
            Return clsPhxParam

        Catch exc As System.Exception
            ' Only the message survives, with the class name and a colon in front of the inner
            ' text.
            Throw New System.Exception(CLASS_NAME + ": " + exc.Message)
        End Try
    End Function

    Private Function MoveUploadedFile(ByVal sFilename As String) As Boolean
        Dim sPath As String
        Dim sWorkingPath As String
        Dim sWorkingFile As String


        sPath = mclsAgency.ResolvePath(sFilename)
        ' Both pieces split at the last backslash. For a resolved path ending in \Up\a.csv, the
        ' folder becomes \Up\Working and the file name becomes a.csv.
        sWorkingPath = sPath.Substring(0, sPath.LastIndexOf("\")) + "\Working"
        sWorkingFile = sPath.Substring(sPath.LastIndexOf("\") + 1)

        If Not IO.Directory.Exists(sWorkingPath) Then
            IO.Directory.CreateDirectory(sWorkingPath)
        End If

        ' A 14-digit local timestamp in front of the name keeps moved files with the same upload
        ' name apart in Working.
        sWorkingFile = Now.ToString("yyyyMMddHHmmss") + "_" + sWorkingFile

        IO.File.Move(sPath, sWorkingPath + "\" + sWorkingFile)

        ' Returns True whenever the move completes. A failed move throws instead of returning
        ' False, and HandleCall wraps that exception.
        Return True

    End Function

    Private Function StartProcess(Optional ByVal lUserId As Long = -1) As String
        Dim clsRequest As CRequest

        ' A request is created only when AgencyHasDownloadTask finds none for this agency. The
        ' second CreateDownloadRequest argument is fixed at 0, and the default user id of -1 is
        ' narrowed to Integer.
        If Not (AgencyHasDownloadTask()) Then
            clsRequest = CRequestBuilder.CreateDownloadRequest(mclsAgency.ID, 0, CInt(lUserId))
            'return the id of the process
            Return mclsAgency.ProcessManager.AddRequest(clsRequest).ToString()
        Else
            Throw New System.ApplicationException("A download is already pending. Please wait for the pending download to finish before starting another.")
        End If

    End Function
    Private Function GetStatus(ByRef eStatus As enumRequestStatus, ByRef sStatusText As String) As String
        Dim clsRequest As CRequest
        Dim iProcessID As Integer
        ' When the state is not numeric, the ByRef outputs keep the values the caller set.
        ' HandleCall then sends its default status with an empty string.
        If Int32.TryParse(msState, iProcessID) Then
            clsRequest = mclsAgency.ProcessManager.GetRequestById(iProcessID)
            eStatus = clsRequest.Status
            sStatusText = clsRequest.StatusText
        End If
        Return sStatusText
    End Function

    Private Function Cancel() As Boolean
        Dim iProcessID As Integer
        If Int32.TryParse(msState, iProcessID) Then
            Return mclsAgency.ProcessManager.AbortRequest(iProcessID)
        End If
        Return False
    End Function

    Private Function GetDownloadList() As String
        Dim bag As CRPCBag
        Dim iProcessID As Integer
        Dim sDownloadList As String = ""

        ' An empty string comes back when the state does not parse or when the results bag has no
        ' data. Otherwise the list is the first string in the bag.
        If Int32.TryParse(msState, iProcessID) = False Then Return sDownloadList
        bag = mclsAgency.ProcessManager.GetResults(iProcessID)
        If bag.DataLength > 0 Then sDownloadList = bag.GetString()
        Return sDownloadList
    End Function

    Private Function AgencyHasDownloadTask() As Boolean
        ' Counts this agency's PMRequest rows for either download task class whose Status is 1 or
        ' 2. A count above zero makes StartProcess refuse to queue another. The agency id is
        ' passed as a typed parameter, and the query runs on the system database.
        Const DOWNLOAD_REQUESTS As String = _
            "SELECT " & _
                "COUNT(*) " & _
            "FROM " & _
                "PMRequest " & _
            "WHERE " & _
                "AgencyID = @AgencyID " & _
                "AND FunctionName IN ('SELRENORTasks.CDownloadTask', 'SELRENORTasks.CProcessDownloadTask') " & _
                "AND Status IN (1, 2)"

        Dim clsCmd As New SqlClient.SqlCommand(DOWNLOAD_REQUESTS)
        clsCmd.Parameters.Add("@AgencyID", SqlDbType.Int).Value = mclsAgency.ID
        Dim requests As Integer = CType(mclsAgency.SysDatabaseProxy.ExecuteScalar(clsCmd), Integer)
        If (requests > 0) Then
            Return True
        End If
        Return False
    End Function

End Class
