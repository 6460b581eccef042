Imports MelviVan
Imports PhxLibS

''' <summary>
''' The client (object 8), profile (7), reassign (27) and access list (26) handlers and the moves,
''' each job sent as a request packet of a session (IDs 1200-1299) to the started server, on rows
''' the test put in. Row data strings follow db/Agency.Clients.sql: rows split by "~|~", columns by
''' "~", the action first.
''' </summary>
<Collection("Server")>
Public Class ClientTests

    Private ReadOnly mclsServer As ServerFixture

    Public Sub New(ByVal clsServer As ServerFixture)
        mclsServer = clsServer
    End Sub

    <Fact>
    Public Sub ClientAddedWithItsAddressAndPhonesIsFoundByNameInTheClientList()
        Dim iClientID As Integer = mclsServer.AddSession(1200, 1200, "CLN-ADD")
        Dim sName As String = "Acme Widgets " & Guid.NewGuid().ToString("N")

        ' CClient SaveAddressBook: entity, profile (0, new), profile, address, phone and e-mail rows,
        ' return mask (1 profile, 2 addresses, 4 phones).
        Dim clsSets As List(Of ADODB.Recordset) = Recordsets(Answer(iClientID, 8, 4, 1, 0, ProfileRow("A", 0, 1, 0, sName), _
            "A~0~1~12 Main St~Suite 4~Springfield~IL~62701~Sangamon~Office", _
            "A~0~Phone~217-555-0100~12~Main~|~A~0~Fax~217-555-0101~~", "A~0~E-mail~sales@acme.test~~Sales", 7).Params(2))
        Dim iProfileID As Integer = CInt(ServerFixture.Rows(clsSets(0))(0)("ProfileID"))
        Assert.Equal({"Phone:217-555-0100", "Fax:217-555-0101", "E-mail:sales@acme.test"}, _
            ServerFixture.Rows(clsSets(2)).Select(Function(r) r("Type") & ":" & r("Value")).ToArray())

        ' CProfile GetAddressBook: entity, profile 0 (all of the class), class 1 (clients), profiles
        ' and addresses, no parent.
        clsSets = Recordsets(Answer(iClientID, 7, 4, 1, 0, 1, 3, 0).Params(2))
        Dim clsClient As Dictionary(Of String, Object) = ServerFixture.Rows(clsSets(0)).Single(Function(r) CStr(r("FullName")) = sName)
        Assert.Equal(iProfileID, CInt(clsClient("ProfileID")))
        Dim clsAddress As Dictionary(Of String, Object) = ServerFixture.Rows(clsSets(1)).Single(Function(r) CInt(r("ProfileID")) = iProfileID)
        Assert.Equal({"12 Main St", "Springfield", "IL", "62701"}, _
            {clsAddress("Addr1"), clsAddress("City"), clsAddress("State"), clsAddress("ZipCode")})
    End Sub

#Region " Helpers "

    ''' <summary>Sends one method of the session and returns the answered method (it must succeed).</summary>
    Private Function Answer(ByVal iClientID As Integer, ByVal iObjType As Integer, ByVal iMethodType As Integer, _
            ByVal ParamArray oaValues() As Object) As CPhxMethod
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, False, ServerFixture.Method(iObjType, iMethodType, oaValues))
        If clsReply.MessageType <> 100 Then Throw New Exception(ServerFixture.ErrorText(clsReply.Methods(0).Params(1)))
        Return clsReply.Methods(0)
    End Function

    ''' <summary>The error text of one method of the session that must fail.</summary>
    Private Function CallError(ByVal iClientID As Integer, ByVal iObjType As Integer, ByVal iMethodType As Integer, _
            ByVal ParamArray oaValues() As Object) As String
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, False, ServerFixture.Method(iObjType, iMethodType, oaValues))
        Assert.Equal(200, clsReply.MessageType)
        Return ServerFixture.ErrorText(clsReply.Methods(0).Params(1))
    End Function

    ''' <summary>The recordsets of a multiple-recordset param, in order.</summary>
    Private Shared Function Recordsets(ByVal clsParam As CPhxParam) As List(Of ADODB.Recordset)
        Dim bytaParam() As Byte = clsParam.Param
        Dim clsSets As New List(Of ADODB.Recordset)
        Dim iOffset As Integer = 6
        Do While iOffset < clsParam.PLength
            Dim iLength As Integer = CPhxCommUtil.BytesToNumber(bytaParam, iOffset, 4)
            Dim bytaSet(iLength - 1) As Byte
            Array.Copy(bytaParam, iOffset + 4, bytaSet, 0, iLength)
            clsSets.Add(CADOConverter.AdtgBytesToRecordset(bytaSet))
            iOffset += 4 + iLength
        Loop
        Return clsSets
    End Function

    ''' <summary>A profile row: action, ID, class, parent, name, then the client's producer and CSR.</summary>
    Private Shared Function ProfileRow(ByVal sAction As String, ByVal iProfileID As Integer, ByVal iClassID As Integer, _
            ByVal iParentID As Integer, ByVal sName As String, Optional ByVal iProducerID As Integer = 0, _
            Optional ByVal iCSRID As Integer = 0, Optional ByVal sCode As String = "") As String
        Return String.Join("~", sAction, iProfileID, iClassID, "", iParentID, sCode, sName, "", "", "", "", "", "", "", "", "", "", "", _
            "", "", iProducerID, iCSRID, "")
    End Function

#End Region

End Class
