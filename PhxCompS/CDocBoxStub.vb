' Serves remote calls for document-box file lists. HandleCall unpacks the request payload,
' dispatches on the method type and returns the stored-procedure result packed in a CPhxParam.
' HandleCall stores the agency in a field before dispatching, and GetFileList takes its database
' connection from that field, so GetFileList only works when reached through HandleCall.
Imports PhxLibS
Imports MelviVan
Imports System.Data
Imports System.Data.SqlClient
Imports ADODB
Public Class CDocBoxStub
    Implements IPhxHandler
    Private Const OBJTYPE As Long = 32000
    Private Const CLASS_NAME As String = "CDocBoxStub"
    ''' <summary>
    ''' Set on every HandleCall and read by GetFileList for its database proxy.
    ''' </summary>
    Private mclsAgency As CAgency

    Private Enum enumMethodType
        efuncGetFileList = 1
    End Enum

    Private Property State() As String
        Get
            State = msState
        End Get
        Set(ByVal Value As String)
            msState = Value
        End Set
    End Property
    Private msState As String

    ''' <summary>
    ''' Every payload begins with a Long entity id, which is read before dispatch, so each method's
    ''' arguments follow it in the bag in a fixed order.
    ''' </summary>
    Public Function HandleCall(ByVal bytaPhxReq() As Byte, _
                               ByVal clsMethod As CPhxMethod, _
                               ByVal clsAgency As CAgency, _
                               ByVal iEmployeeId As Integer _
                               ) As CPhxParam _
                               Implements IPhxHandler.HandleCall
        Dim clsPhxParam As New CPhxParam
        mclsAgency = clsAgency
        Try
            With clsMethod
                Dim bytaData() As Byte = .Params(2).DeSerializeParamData(True)
                Dim clsInput As New CRPCBag(bytaData)
                Dim lEntityID As Long = clsInput.GetLong()
                Select Case .MethodType
                    Case enumMethodType.efuncGetFileList
                        ' The file name is read before the mode, so the caller must pack them in
                        ' this order after the entity id.
                        Dim sFileName As String = clsInput.GetString()
                        Dim cMode As String = clsInput.GetString()
                        Dim rstFileList As ADODB.Recordset = GetFileList(lEntityID, sFileName, cMode)
                        Dim clsOutput As New CRPCBag
                        clsOutput.AddRecordSet(rstFileList)
                        clsPhxParam.SerializeRPCBag(clsOutput)
                    Case Else
                        ' The reference combines both numbers; for example, ObjType 32 and
                        ' MethodType 7 give 32007.
                        Throw New Exception("Not implemented MethodRef: " _
                                            & (.ObjType * 1000 + .MethodType))
                End Select
            End With
            Return clsPhxParam
        Catch ex As Exception
            ' Callers receive only the inner message, with the class name prefixed.
            Throw New Exception(CLASS_NAME & ": " & ex.Message)
        End Try

    End Function
    Private Function GetFileList(ByVal iEntityID As Long, ByVal sFileName As String, ByVal cMode As String) As ADODB.Recordset
        Dim sSQL As String = "sDMS_GetDocBoxInfo"
        Try
            Dim cmdADO As ADODB.Command = New ADODB.Command
            With cmdADO
                .CommandText = sSQL
                .CommandType = CommandTypeEnum.adCmdStoredProc
                ' The entity id is bound as a 4-byte integer, the mode as a single character and
                ' the file name as text of up to 256 characters.
                .Parameters.Append(.CreateParameter("@EntityID", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, , iEntityID))
                .Parameters.Append(.CreateParameter("@Mode", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 1, cMode))
                .Parameters.Append(.CreateParameter("@FileName", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 256, sFileName))
            End With
            Return mclsAgency.DatabaseProxy.OpenADOCommand(cmdADO, False)

        Catch ex As Exception
            ' ex.ToString keeps the stack text of the original failure inside the new message.
            Throw New Exception("CDocBoxStub.sDMS_GetDocBoxInfo: Problem in calling :" & vbCrLf & ex.ToString)
        End Try
    End Function
End Class
