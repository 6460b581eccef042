Imports MelviVan
Imports PhxLibS
Imports TalleVo

''' <summary>
''' The policy handler (object 12) over the started server: new policies saved, read back, locked,
''' copied, compared, listed, converted and deleted, on clients, companies and XSets the tests put in.
''' </summary>
<Collection("Server")>
Public Class PolicyTests

    Private Const POLICY As Integer = 12
    Private ReadOnly mclsServer As ServerFixture
    Private Shared miNext As Integer

    Public Sub New(ByVal clsServer As ServerFixture)
        mclsServer = clsServer
    End Sub

#Region " Helpers "

    ''' <summary>A name unique to this run's tests.</summary>
    Private Shared Function Unique(ByVal sPrefix As String) As String
        Return sPrefix & Threading.Interlocked.Increment(miNext).ToString("0000")
    End Function

    Private Function NewID(ByVal sSQL As String, ByVal ParamArray oaNamesAndValues() As Object) As Integer
        Return CInt(mclsServer.Row("Agency", sSQL & "; SELECT CAST(SCOPE_IDENTITY() AS int) AS ID", oaNamesAndValues)("ID"))
    End Function

    ''' <summary>A profile of the class (1 client, 7 employee, 10 branch, 11 entity, 13 company, 6 group).</summary>
    Private Function NewProfile(ByVal iClass As Integer, ByVal sName As String, Optional ByVal iEntityID As Object = Nothing) As Integer
        mclsServer.Execute("Agency", "INSERT INTO Profile (ProfileClassID, Name, Code, EntityID) VALUES (@Class, @Name, @Name, @EntityID)", _
            "@Class", iClass, "@Name", sName, "@EntityID", iEntityID)
        Return CInt(mclsServer.Row("Agency", "SELECT ProfileID FROM Profile WHERE Name = @Name", "@Name", sName)("ProfileID"))
    End Function

    ''' <summary>An entity with a branch, a client of it, an employee with a session and a company.</summary>
    Private Class CWorld
        Public EntityID As Integer
        Public BranchID As Integer
        Public ClientID As Integer
        Public EmployeeID As Short
        Public ClientIDOfSession As Integer
        Public CompanyNAICID As Integer
        Public GroupProfileID As Integer
    End Class

    Private Function NewWorld(ByVal iSessionID As Short) As CWorld
        Dim w As New CWorld
        Dim sName As String = Unique("W")
        w.EntityID = NewID("INSERT INTO Entity (ProfileID) VALUES (@P)", "@P", NewProfile(11, sName & "Entity"))
        w.BranchID = NewID("INSERT INTO Branch (EntityID, ProfileID) VALUES (@E, @P)", "@E", w.EntityID, "@P", NewProfile(10, sName & "Branch"))
        w.ClientID = NewProfile(1, sName & "Client", w.EntityID)
        w.EmployeeID = CShort(NewID("INSERT INTO Employee (UserName, ProfileID, EntityID) VALUES (@U, @P, @E)", _
            "@U", sName, "@P", NewProfile(7, sName & " Clerk"), "@E", w.EntityID))
        w.ClientIDOfSession = mclsServer.AddSession(iSessionID, w.EmployeeID, sName)
        w.GroupProfileID = NewProfile(6, sName & "Group")
        Dim iGroupID As Integer = NewID("INSERT INTO CompanyGroup (ProfileID, CSETName) VALUES (@P, @C)", "@P", w.GroupProfileID, "@C", sName)
        w.CompanyNAICID = NewID("INSERT INTO CompanyNAIC (ProfileID, CompanyGroupID, NAICCode, EntityID) VALUES (@P, @G, @N, @E)", _
            "@P", NewProfile(13, sName & "Company"), "@G", iGroupID, "@N", sName, "@E", w.EntityID)
        Return w
    End Function

    ''' <summary>Sends one method of the session and returns its result param (an error fails the test).</summary>
    Private Function Result(ByVal iClientID As Integer, ByVal iMethod As Integer, ByVal ParamArray oaValues() As Object) As CPhxParam
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, False, ServerFixture.Method(POLICY, iMethod, oaValues))
        Dim clsParam As CPhxParam = clsReply.Methods(0).Params(clsReply.Methods(0).Params.Count)
        If clsParam.PType = MPhxDefs.enumcommParamType.paramError Then Throw New Exception(ServerFixture.ErrorText(clsParam))
        Return clsParam
    End Function

    ''' <summary>The recordsets of a collection param, in order.</summary>
    Private Shared Function Recordsets(ByVal clsParam As CPhxParam) As List(Of ADODB.Recordset)
        Dim bytaParam() As Byte = clsParam.Param
        Dim clsList As New List(Of ADODB.Recordset)
        Dim iOffset As Integer = 6
        Do While iOffset < clsParam.PLength
            Dim iLength As Integer = BitConverter.ToInt32(bytaParam, iOffset)
            Dim bytaAdtg(iLength - 1) As Byte
            Array.Copy(bytaParam, iOffset + 4, bytaAdtg, 0, iLength)
            clsList.Add(CADOConverter.AdtgBytesToRecordset(bytaAdtg))
            iOffset += 4 + iLength
        Loop
        Return clsList
    End Function

    ''' <summary>The bytes packed in a recordset (CPolicyUtility.PackBytesInRecordset).</summary>
    Private Shared Function Unpack(ByVal rs As ADODB.Recordset) As Byte()
        Return CType(rs.Fields("mBinary").Value, Byte())
    End Function

    ''' <summary>The XSet reader of the server's node definition (method 10).</summary>
    Private Function XDB(ByVal iClientID As Integer) As CXDB
        Dim clsXDB As New CXDB
        Assert.True(clsXDB.Initialize(CADOConverter.AdtgBytesToRecordset(CType(Result(iClientID, 10).DeSerializeParamData(), Byte()))))
        Return clsXDB
    End Function

    ''' <summary>
    ''' A new personal auto policy of the world's client, saved: the header of a new policy
    ''' (method 6), the empty XSet of the line with its policy row filled (method 5), the save
    ''' (method 9). Returns the saved header.
    ''' </summary>
    Private Function SaveNewPolicy(ByVal w As CWorld, ByVal sPolicyNo As String, ByVal decPremium As Decimal) As ADODB.Recordset
        Dim rsHeader As ADODB.Recordset = Recordsets(Result(w.ClientIDOfSession, 6, w.EntityID, w.ClientID, 0))(0)
        Dim clsNew As List(Of ADODB.Recordset) = Recordsets(Result(w.ClientIDOfSession, 5, "AUTOP", rsHeader))
        Dim clsXDB As CXDB = XDB(w.ClientIDOfSession)
        Dim clsXSet As CXSet = clsXDB.BytesToXSet(Unpack(clsNew(0)))
        Dim sPolicy As String = clsXSet.AddNew("PolicyInfo")("XSETID").Value.ToString()
        clsXSet.Field(sPolicy, "PolicyNo").Value = sPolicyNo
        clsXSet.Field(sPolicy, "CurTermAmt").Value = decPremium
        rsHeader = clsNew(1)
        rsHeader.Fields("PolicyNo").Value = sPolicyNo
        rsHeader.Fields("CompanyNAICID").Value = w.CompanyNAICID
        rsHeader.Fields("PolLOBID").Value = CInt(mclsServer.Row("Agency", "SELECT PolLOBID FROM PolLOB WHERE LOBCd = 'AUTOP'")("PolLOBID"))
        rsHeader.Fields("EffDt").Value = New Date(2024, 1, 1)
        rsHeader.Fields("ExpDt").Value = New Date(2025, 1, 1)
        rsHeader.Update()
        Dim clsSaved As List(Of ADODB.Recordset) = Recordsets(Result(w.ClientIDOfSession, 9, clsXDB.XSetToBytes(clsXSet), rsHeader, 0))
        Assert.Equal(1, CInt(clsSaved(0).Fields("Result").Value))
        Return clsSaved(1)
    End Function

#End Region

    <Fact>
    Public Sub NewPolicySavedIsReadBackWithItsPremium()
        Dim w As CWorld = NewWorld(1700)

        Dim rsSaved As ADODB.Recordset = SaveNewPolicy(w, "PA-100", 845.25D)

        Dim iPolicyID As Integer = CInt(rsSaved.Fields("PolicyID").Value)
        Assert.Equal(845.25D, CDec(rsSaved.Fields("Premium").Value))
        Dim clsRead As List(Of ADODB.Recordset) = Recordsets(Result(w.ClientIDOfSession, 31, iPolicyID, False))
        Dim clsXSet As CXSet = XDB(w.ClientIDOfSession).BytesToXSet(Unpack(clsRead(0)))
        Assert.Equal("PA-100", clsXSet.Node("PolicyInfo", "").Fields("PolicyNo").Value)
        Assert.Equal(845.25D, CDec(clsRead(1).Fields("Premium").Value))
        Assert.Equal(w.ClientID, CInt(clsRead(1).Fields("Client_ProfileID").Value))
    End Sub

End Class
