Imports System.Reflection
Imports ADODB
Imports PhxLibS
Imports Xunit

Public Class CCommEchoTests

    ''' <summary>Sends one value to CCommEcho (object 2) and reads the reply as the client does, from its bytes.</summary>
    Private Shared Function Echo(ByVal iMethod As Integer, ByVal clsValue As CPhxParam, ByRef sState As String) As Object
        ' Object type 2 is CCommEcho. Param 1 is the state string and param 2 the value, in the
        ' order the client sends them.
        Dim clsMethod As New CPhxMethod(2, iMethod)
        Dim clsState As New CPhxParam
        clsState.SerializeStringParam(sState)
        clsMethod.AddParam(clsState)
        clsMethod.AddParam(clsValue)
        Dim clsReply As CPhxParam = New PhxCompS.CCommEcho().HandleCall(Nothing, clsMethod, Nothing, 1)
        ' The state is read back from the method after the call, so any value the handler leaves
        ' there reaches the caller.
        sState = CStr(clsMethod.Params(1).DeSerializeParamData())
        ' Rebuilding a CPhxParam from the reply's raw bytes at offset 0 checks that those bytes
        ' alone decode.
        Return New CPhxParam(clsReply.Param, 0).DeSerializeParamData()
    End Function

    <Fact>
    Public Sub EchoesANumberAStringARecordsetAndBinaryDataWithTheState()
        Dim sState As String = "S1"
        Dim clsValue As New CPhxParam

        clsValue.SerializeIntegerParam(-70000)
        Assert.Equal(-70000, Echo(1, clsValue, sState))
        ' The state comes back unchanged.
        Assert.Equal("S1", sState)

        clsValue = New CPhxParam
        clsValue.SerializeStringParam("policy 12")
        Assert.Equal("policy 12", Echo(2, clsValue, sState))

        Dim rs As New Recordset
        rs.Fields.Append("PolicyNo", DataTypeEnum.adVarChar, 20, FieldAttributeEnum.adFldUnspecified, Missing.Value)
        rs.Open(Missing.Value, Missing.Value, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockBatchOptimistic, -1)
        rs.AddNew(New Object() {"PolicyNo"}, New Object() {"AB-1"})
        clsValue = New CPhxParam
        clsValue.SerializeRecordsetParam(rs)
        Dim rsEcho As Recordset = CType(Echo(3, clsValue, sState), Recordset)
        ' MoveFirst puts the echoed recordset on its one row before the field is read.
        rsEcho.MoveFirst()
        Assert.Equal("AB-1", CStr(rsEcho.Fields("PolicyNo").Value))

        clsValue = New CPhxParam
        clsValue.SerializeBinaryParam(New Byte() {0, 255, 7})
        Assert.Equal(New Byte() {0, 255, 7}, Echo(4, clsValue, sState))
    End Sub

    <Fact>
    Public Sub RefusesAnUnknownMethodWithItsReference()
        Dim clsValue As New CPhxParam
        clsValue.SerializeIntegerParam(1)
        ' Method 5 has no handler. The reference 2005 in the message matches object 2 times 1000
        ' plus method 5.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() Echo(5, clsValue, "S1"))
        Assert.Equal("<CCommEcho>Not implemented MethodRef: 2005", ex.Message)
    End Sub

End Class
