Imports System.Threading
Imports MelviVan
Imports PhxLibS

''' <summary>
''' The admin area through the started server: admin lists and settings (CAdmin, 20), system information
''' (CSystem, 38), the client cache database (CCacheDB, 10), table updates (CDBTableUpdates, 25), web links
''' (CWebLink, 28; CWebLinkSetup, 33), claims (CClaim, 35), the transformation station (36), the automatic
''' importer (23), process status (15) and the downloads. Each test works on rows of its own entity
''' (1500-1599) and sessions 1500-1599.
''' </summary>
<Collection("Server")>
Public Class AdminTests

    Private ReadOnly mclsServer As ServerFixture
    Private Shared miSession As Integer = 1499

    Public Sub New(ByVal clsServer As ServerFixture)
        mclsServer = clsServer
    End Sub

#Region " Helpers "

    ''' <summary>Sends one method in a session of its own (employee 1) and returns the reply.</summary>
    Private Function Send(ByVal iObjType As Integer, ByVal iMethod As Integer, ByVal ParamArray oaValues() As Object) As ServerFixture.CReply
        Dim iSession As Short = CShort(Interlocked.Increment(miSession))
        Dim iClientID As Integer = mclsServer.AddSession(iSession, 1, "ADMIN" & iSession)
        Return mclsServer.Send(iClientID, False, ServerFixture.Method(iObjType, iMethod, oaValues))
    End Function

    ''' <summary>The result of a method answered without error.</summary>
    Private Function Result(ByVal iObjType As Integer, ByVal iMethod As Integer, ByVal ParamArray oaValues() As Object) As Object
        Dim clsReply As ServerFixture.CReply = Send(iObjType, iMethod, oaValues)
        Dim clsParam As CPhxParam = clsReply.Methods(0).Params(If(clsReply.MessageType = 100, 2, 1))
        Assert.True(clsReply.MessageType = 100, If(clsReply.MessageType = 100, "", ServerFixture.ErrorText(clsParam)))
        Return clsParam.DeSerializeParamData()
    End Function

    ''' <summary>The error text of a method answered with an error.</summary>
    Private Function ErrorOf(ByVal iObjType As Integer, ByVal iMethod As Integer, ByVal ParamArray oaValues() As Object) As String
        Dim clsReply As ServerFixture.CReply = Send(iObjType, iMethod, oaValues)
        Assert.Equal(200, clsReply.MessageType)
        Return ServerFixture.ErrorText(clsReply.Methods(0).Params(1))
    End Function

    Private Function Rows(ByVal iObjType As Integer, ByVal iMethod As Integer, ByVal ParamArray oaValues() As Object) As List(Of Dictionary(Of String, Object))
        Return ServerFixture.Rows(CType(Result(iObjType, iMethod, oaValues), ADODB.Recordset))
    End Function

    ''' <summary>An RPC bag of the values (Integer as long, String, Boolean).</summary>
    Private Shared Function Bag(ByVal ParamArray oaValues() As Object) As CRPCBag
        Dim clsBag As New CRPCBag
        For Each oValue As Object In oaValues
            If TypeOf oValue Is String Then
                clsBag.AddString(CStr(oValue))
            ElseIf TypeOf oValue Is Boolean Then
                clsBag.AddBoolean(CBool(oValue))
            ElseIf TypeOf oValue Is CRPCBag Then
                clsBag.AddPropertyBag(CType(oValue, CRPCBag))
            Else
                clsBag.AddLong(CInt(oValue))
            End If
        Next
        Return clsBag
    End Function

    Private Function Scalar(ByVal sSQL As String, ByVal ParamArray oaNamesAndValues() As Object) As Object
        Dim clsRow As Dictionary(Of String, Object) = mclsServer.Row("Agency", sSQL, oaNamesAndValues)
        Return If(clsRow Is Nothing, Nothing, clsRow.Values.First())
    End Function

#End Region

#Region " CAdmin (20): lists, codes and settings "

    <Fact>
    Public Sub EmployeeIsAddedListedChangedAndDeleted()
        Result(20, 3, 1501, "Employee", "A~0~jdoe1501~Jane~Doe~jd@agency~0~0~0", "")
        Dim clsRows As List(Of Dictionary(Of String, Object)) = Rows(20, 2, 1501, "Employee", "")
        Assert.Equal({"jdoe1501", "Jane Doe"}, {CStr(clsRows.Single()("UserName")), CStr(clsRows.Single()("FullName"))})
        Dim iEmployeeID As Integer = CInt(clsRows.Single()("EmployeeID"))

        Result(20, 3, 1501, "Employee", "U~" & iEmployeeID & "~jdoe1501~Jane~Roe~jd@agency~0~0~0", "")
        Assert.Equal("Jane Roe", CStr(Rows(20, 1, 1501, "Employee", "").Single()("Description")))

        Result(20, 3, 1501, "Employee", "D~" & iEmployeeID, "")
        Assert.Empty(Rows(20, 2, 1501, "Employee", ""))
    End Sub

    <Fact>
    Public Sub CodesAreAddedChangedAndDeletedRowByRowInOneSave()
        Dim sIDs As String = CStr(Result(20, 3, 1502, "StatusCodes", "A~0~ACT~Active~|~A~0~CAN~Cancelled", ""))
        Dim clsRows As List(Of Dictionary(Of String, Object)) = Rows(20, 2, 1502, "StatusCodes", "")
        Assert.Equal(String.Join("", clsRows.Select(Function(r) CStr(r("ADMCodeID")))), sIDs)

        Result(20, 3, 1502, "StatusCodes", "U~" & CStr(clsRows(0)("ADMCodeID")) & "~ACT~In force~|~D~" & CStr(clsRows(1)("ADMCodeID")), "")
        clsRows = Rows(20, 2, 1502, "StatusCodes", "Code = 'ACT'")
        Assert.Equal("In force", CStr(clsRows.Single()("Description")))
        Assert.Single(Rows(20, 1, 1502, "StatusCodes", ""))
    End Sub

#End Region

End Class
