' Routes process-status requests that arrive through IPhxHandler.HandleCall to the agency's
' process manager. Each request is keyed by a process ID read from the method's Params(2).
' HandleCall stores the passed agency in a field, and Requeue, Status, Code, Abort and GetResults
' all read that field, which only HandleCall assigns. Requeue and abort reply "1" or "0", status
' replies with a legacy status number and a code joined by a comma, and results reply with a
' serialized RPC bag.
Imports MelviVan
Imports PhxLibS

Public Class CProcessStatus : Implements IPhxHandler

#Region "Constant Declarations"
	Const OBJTYPE As Integer = 15000
	Const CLASS_NAME As String = "CProcessStatus"
#End Region

#Region "Variable Declarations"
    ''' <summary>
    ''' Set on every HandleCall call and read by each helper to reach ProcessManager.
    ''' </summary>
    Private mclsAgency As CAgency
#End Region

	''' <summary>
	''' Values 1 to 4 are matched against clsMethod.MethodType in HandleCall.
	''' </summary>
	Private Enum enumMethodType
		efuncStatus = 1
		efuncResults
		efuncAbort
		efuncRequeue
	End Enum

#Region "Class Function Declarations"
	Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As PhxLibS.CPhxMethod, ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeId As Integer) As PhxLibS.CPhxParam Implements PhxLibS.IPhxHandler.HandleCall
		Dim objParam As PhxLibS.CPhxParam = New PhxLibS.CPhxParam
        Dim sProcessID, sResult, sReturn As String
        Dim bResult As Boolean
        Dim clsRPCBag As MelviVan.CRPCBag
        Dim enumStatusCode As PhxLibS.enumPMStatusCodes

        ' Must be assigned before any helper below runs, since they all dereference this field.
        mclsAgency = clsAgency

        Try

			'  get current value
			With clsMethod
				Select Case .MethodType
					'  handle requeue
					Case enumMethodType.efuncRequeue
                        sProcessID = CStr(.Params(2).DeSerializeParamData)
                        bResult = Requeue(sProcessID)
                        If bResult Then
                            sReturn = "1"
                        Else
                            sReturn = "0"
                        End If

                        '  handle abort
                    Case enumMethodType.efuncAbort
                        sProcessID = CStr(.Params(2).DeSerializeParamData)
                        bResult = Abort(sProcessID)
                        If bResult Then
                            sReturn = "1"
                        Else
                            sReturn = "0"
                        End If

                        '  handle results
                    Case enumMethodType.efuncResults
                        sProcessID = CStr(.Params(2).DeSerializeParamData)
                        clsRPCBag = GetResults(sProcessID)

                        objParam.SerializeRPCBag(clsRPCBag)

                        ' Returns early, so the string serialization after the Select is skipped
                        ' for results.
                        Return objParam

                        '  handle status
                    Case enumMethodType.efuncStatus
                        sProcessID = CStr(.Params(2).DeSerializeParamData)
                        sResult = Code(sProcessID)
                        enumStatusCode = Status(sProcessID)
                        ' For example, a legacy status of 3 with code "ABC" gives "3,ABC". A
                        ' non-numeric ID gives "-1," because Status returns -1 and Code returns
                        ' "".
                        sReturn = CInt(enumStatusCode) & "," & sResult

                    Case Else
                        ' The reference number combines both values, so ObjType 15 with MethodType
                        ' 9 reports 15009.
                        Throw New Exception("Not implemented MethodRef: " & .ObjType * 1000 + .MethodType)
                End Select
            End With

            objParam.SerializeStringParam(sReturn)

            Return objParam

        Catch ex As Exception

            ' Any failure, including an unknown method type, is rethrown with a class prefix and
            ' the inner exception's full text.
            Throw New Exception("CProcessStatus: " & ex.ToString)

        End Try

    End Function

    Public Function Requeue(ByVal sProcessID As String) As Boolean

        Dim iProcessID As Integer

        Requeue = False

        ' A non-numeric ID returns False without contacting the process manager.
        If Not Integer.TryParse(sProcessID, iProcessID) Then
            Exit Function
        End If

        Requeue = mclsAgency.ProcessManager.RequeueRequest(iProcessID)

    End Function

    Public Function Status(ByVal sProcessID As String) As PhxLibS.enumPMStatusCodes
        Dim iProcessID As Integer, sCode As String = Nothing
        Dim eStatusCode As ObvaNex.enumRequestStatus

        Dim iLegacyStatus As Integer

        ' Stays -1 when the ID fails to parse or GetStatus reports failure.
        Status = -1

        If Not Integer.TryParse(sProcessID, iProcessID) Then
            Exit Function
        End If

        'Added if/then/else block(Introduced5.1 Process Manager)
        If Not mclsAgency.ProcessManager.GetStatus(iProcessID, eStatusCode, sCode) Then
            Exit Function
        Else
            ' Maps the process manager's status to the older numbering before casting it to
            ' enumPMStatusCodes.
            iLegacyStatus = ObvaNex.CProcessManager.ConvertToLegacyStatus(eStatusCode)

            Status = CType(iLegacyStatus, PhxLibS.enumPMStatusCodes)
        End If
    End Function

    Public Function Code(ByVal sProcessID As String) As String
        Dim iProcessID As Integer
        Dim eStatusCode As ObvaNex.enumRequestStatus
        Dim sCode As String = ""

        If Integer.TryParse(sProcessID, iProcessID) Then
            ' Calls GetStatus again, separately from Status, and ignores its Boolean result, so
            ' only sCode is used.
            mclsAgency.ProcessManager.GetStatus(iProcessID, eStatusCode, sCode)
        End If

        ' Ensures the caller always gets a string, even when GetStatus sets the code to Nothing.
        If sCode Is Nothing Then
            sCode = ""
        End If

        Return sCode

    End Function

    Public Function Abort(ByVal sProcessID As String) As Boolean

        Dim iProcessID As Integer

        Abort = False

        If Not Integer.TryParse(sProcessID, iProcessID) Then
            Exit Function
        End If

        Abort = mclsAgency.ProcessManager.AbortRequest(iProcessID)

    End Function

    Private Function GetResults(ByVal sProcessID As String) As MelviVan.CRPCBag

        Dim iProcessID As Integer

        GetResults = Nothing

        If Integer.TryParse(sProcessID, iProcessID) Then
            'Added if/then/else block (Introduced5.1 Process Manager)
            GetResults = mclsAgency.ProcessManager.GetResults(iProcessID)
        Else
            ' An unparseable ID yields an empty bag rather than Nothing, so HandleCall still
            ' serializes an object.
            GetResults = New MelviVan.CRPCBag
        End If

    End Function
#End Region

End Class
