Imports System.IO
Imports System.Text
Imports PhxLibS
Imports Xunit

Public Class ProtocolTests

    <Fact>
    Public Sub RequestRoundTripsEncryptedAndCompressedWithEveryParamType()
        Dim clsEncoder As New CEncoding
        ' The key string is the client id in decimal, "65538", matching the ClientID set on the
        ' packet below.
        clsEncoder.InitKey(CStr(&H10002))
        Dim rs As New ADODB.Recordset
        rs.Fields.Append("Name", ADODB.DataTypeEnum.adVarChar, 20)
        rs.Open()
        rs.AddNew()
        rs.Fields("Name").Value = "Smith"
        rs.Update()

        Dim clsMethod As New CPhxMethod(25, 3)
        ' The six params are added first and filled afterwards. The round trip relies on the
        ' filled values reaching the method.
        Dim clsaParams(5) As CPhxParam
        For i As Integer = 0 To 5
            clsaParams(i) = New CPhxParam
            clsMethod.AddParam(clsaParams(i))
        Next
        ' The 2000 repeated characters give the compressed payload a long, repetitive string.
        clsaParams(0).SerializeStringParam(New String("x"c, 2000))
        clsaParams(1).SerializeIntegerParam(-5)
        clsaParams(2).SerializeBinaryParam(42)
        clsaParams(3).SerializeBinaryParam(New Byte() {1, 2, 255})
        clsaParams(4).SerializeBooleanParam(True)
        clsaParams(5).SerializeRecordsetParam(rs)
        ' The seventh param is an error param built from raw bytes at offset 0.
        clsMethod.AddParam(New CPhxParam(CPhxCommUtil.MakeErrParam("bad"), 0))

        Dim clsRequest As New CCommPacket
        clsRequest.ClientID = &H10002
        clsRequest.Flags = 1
        clsRequest.AddMethod(clsMethod)
        ' The second method comes from Request, so its state string is param 1 and the path is
        ' param 2.
        clsRequest.AddMethod(Request(3, 2, "GLOBAL\a.txt"))
        Dim bytaPacket() As Byte = clsRequest.Serialize(clsEncoder)
        ' The client ends a request with the end-of-packet marker.
        bytaPacket(bytaPacket.Length - 1) = &HFF

        Dim clsParsed As New CCommPacket(bytaPacket)
        Assert.True(clsParsed.Encrypted And clsParsed.Compressed)
        ' Decrypt runs before decompress, and both run before ExtractMethods, which needs the
        ' plain payload.
        Assert.True(clsParsed.DecryptPayload(clsEncoder))
        Assert.True(clsParsed.DecompressPayload(clsEncoder))
        clsParsed.ExtractMethods()

        With clsParsed.Methods(1)
            Assert.Equal(25, .ObjType)
            Assert.Equal(3, .MethodType)
            ' Methods and Params are indexed from 1. This method has no state string, so param 1
            ' is the long string.
            Assert.Equal(New String("x"c, 2000), .Params(1).DeSerializeParamData())
            Assert.Equal(-5, .Params(2).DeSerializeParamData())
            Assert.Equal(42, .Params(3).DeSerializeParamData())
            Assert.Equal(New Byte() {1, 2, 255}, .Params(4).DeSerializeParamData())
            Assert.Equal(True, .Params(5).DeSerializeParamData())
            Assert.Equal("Smith", CType(.Params(6).DeSerializeParamData(), ADODB.Recordset).Fields("Name").Value)
            Assert.Equal(MPhxDefs.enumcommParamType.paramError, .Params(7).PType)
            ' The text "bad" sits at offset 6, after the param's leading bytes.
            Assert.Equal("bad", Encoding.ASCII.GetString(.Params(7).Param, 6, 3))

            ' A parameter read out of the request saves only its own bytes.
            Dim sFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "param.bin")
            .Params(2).SerializeToFile(sFile)
            Dim clsSaved As New CPhxParam
            clsSaved.DeSerializeFromFile(sFile)
            Assert.Equal(-5, clsSaved.DeSerializeParamData())
        End With
        Assert.Equal(3, clsParsed.Methods(2).ObjType)
        Assert.Equal("GLOBAL\a.txt", clsParsed.Methods(2).Params(2).DeSerializeParamData())
    End Sub

    <Fact>
    Public Sub EmptyRecordsetCollectionsGiveAnEmptyRecordset()
        Dim clsaParams() As CPhxParam = {New CPhxParam, New CPhxParam}
        ' An empty Collection and an empty List both give a 6-byte param that decodes to a closed
        ' recordset.
        clsaParams(0).SerializeMultipleRecordsetParam(New Collection)
        clsaParams(1).SerializeMultipleRecordsetParam(New List(Of String))

        For Each clsParam As CPhxParam In clsaParams
            Assert.Equal(6, clsParam.Param.Length)
            Assert.Equal(ADODB.ObjectStateEnum.adStateClosed, CType(clsParam.DeSerializeParamData(), ADODB.Recordset).State)
        Next
    End Sub

    <Fact>
    Public Sub ResponseRefusesAMissingOrTooShortRequest()
        Dim clsResponse As New CPhxResponse
        clsResponse.ASPValidate = New CPHXValidation
        Dim clsDispatcher As New CPhxDispatcher

        ' Nothing and a 41-byte array are both refused with the same XML error body.
        For Each bytaRequest As Byte() In {Nothing, New Byte(40) {}}
            Assert.Equal("<xml><error>Malformed Request - REQUEST is invalid.</error></xml>", _
                Encoding.ASCII.GetString(clsResponse.GetPhxResponseData(clsDispatcher, bytaRequest)))
        Next
    End Sub

    <Fact>
    Public Sub DispatcherCreatesTheHandlerOfAnObjectIdAndRefusesAnUnknownId()
        Dim sFile As String = Path.GetTempFileName()
        ' The object map ties id 3 to PhxLibS.CServerFile in PhxLibS.dll, with an empty path.
        File.WriteAllText(sFile, "<?xml version=""1.0""?><objects>" & _
            "<object id=""3"" path="""" dll=""PhxLibS.dll"" name=""PhxLibS.CServerFile"" /></objects>")
        Dim clsDispatcher As New CPhxDispatcher
        clsDispatcher.Load(sFile)

        Assert.IsType(Of CServerFile)(clsDispatcher.GetHandler(CType(3, MPhxDefs.enumcommObjType)))
        ' Id 99 is not in the map, so GetHandler throws instead of returning Nothing.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() clsDispatcher.GetHandler(CType(99, MPhxDefs.enumcommObjType)))
        Assert.StartsWith("Requested Object Type not defined", ex.Message)
        File.Delete(sFile)
    End Sub

End Class
