' Echoes a caller's value back through the PhxLibS handler interface. The first parameter of the
' incoming method carries a state string, which is read first and written back unchanged at the
' end. The second parameter is deserialized and then reserialized into a new result parameter
' whose kind is chosen by the method type.
Imports PhxLibS

Public Class CCommEcho
    Implements PhxLibS.IPhxHandler


    Private Const OBJTYPE As Integer = 2000
    Private mclsAgency As CAgency
    Private msState As String
    Private miErrCode As Integer
    Private msLastError As String

    Private Enum enumMethodType As Integer
        EchoNumber = 1
        EchoString = 2
        EchoRecordset = 3
        EchoBinary = 4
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
    ''' Params(1) must hold the state string and Params(2) the value to echo. The request bytes and
    ''' the employee id are not read here.
    ''' </summary>
    Public Function HandleCall(ByVal bytaPhxReq() As Byte,
                                ByVal clsMethod As CPhxMethod,
                                ByVal clsAgency As CAgency,
                                ByVal iEmployeeId As Integer) As CPhxParam Implements IPhxHandler.HandleCall

        Dim e As Exception

        Dim clsPhxMethod As CPhxMethod

        HandleCall = New CPhxParam
        mclsAgency = clsAgency

        Try

            clsPhxMethod = clsMethod

            ' State is captured before dispatch so the same string can be written back into
            ' Params(1) after the echo succeeds.
            Me.State = clsPhxMethod.Params(1).DeSerializeParamData(False)

            Select Case clsPhxMethod.MethodType

                Case enumMethodType.EchoNumber
                    HandleCall.SerializeIntegerParam(clsPhxMethod.Params(2).DeSerializeParamData(False))
                Case enumMethodType.EchoString
                    HandleCall.SerializeStringParam(clsPhxMethod.Params(2).DeSerializeParamData(False))
                Case enumMethodType.EchoRecordset
                    HandleCall.SerializeRecordsetParam(clsPhxMethod.Params(2).DeSerializeParamData(False))
                Case enumMethodType.EchoBinary
                    HandleCall.SerializeBinaryParam(clsPhxMethod.Params(2).DeSerializeParamData(False))
                Case Else
                    ' The reference combines the object and method types. For example, ObjType 2
                    ' with MethodType 5 reads 2005.
                    Throw New Exception("Not implemented MethodRef: " & clsPhxMethod.ObjType * 1000 + clsPhxMethod.MethodType)

            End Select

            clsPhxMethod.Params(1).SerializeStringParam(Me.State)


            Exit Function

        Catch ex As Exception
            e = ex
            ' Every failure, including an unknown method type, reaches the caller as a new
            ' exception whose message is prefixed with the class tag.
            Throw New Exception("<CCommEcho>" & e.Message)
        End Try

End Function
End Class
