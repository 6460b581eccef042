Imports PhxLibS

''' <summary>
''' The server program serving requests end to end, over HTTP, against the SQL Server stand-in.
''' Login is refused here (no agency licence); what lies behind it runs on session rows put in as a
''' login would make them.
''' </summary>
<Collection("Server")>
Public Class ServerTests

    ''' <summary>
    ''' The collection fixture that xUnit hands to every class of the "Server" collection. All of
    ''' these tests share one running server and its databases, and xUnit runs the tests of one
    ''' collection one after another.
    ''' </summary>
    Private ReadOnly mclsServer As ServerFixture

    Public Sub New(ByVal clsServer As ServerFixture)
        mclsServer = clsServer
    End Sub

    <Fact>
    Public Sub ServerStartsOnAFreshDatabaseWithTheCredentialFilesItMade()
        ' HasExited stays False only while the process the fixture started is still running.
        Assert.False(mclsServer.Server.HasExited)
        ' The fixture's credential folder is checked for one credential file per catalog, each
        ' named after the database server and the catalog.
        Assert.True(File.Exists(Path.Combine(mclsServer.Credentials, mclsServer.DBServer & ".PHXSYS.cred")))
        Assert.True(File.Exists(Path.Combine(mclsServer.Credentials, mclsServer.DBServer & ".Agency.cred")))
    End Sub

    <Fact>
    Public Sub EchoOfASessionIsAnsweredEncryptedAndCompressedBothWays()
        ' Session 11 is for employee 5 at station "ECHO". AddSession answers the client ID that
        ' Send puts on each request.
        Dim iClientID As Integer = mclsServer.AddSession(11, 5, "ECHO")
        ' Over 1024 bytes, so the request and the reply are compressed.
        Dim sText As String = String.Join(",", Enumerable.Range(1, 600))

        ' The 600 joined numbers make 2291 characters: 9 + 180 + 1503 digits and 599 commas. True
        ' asks for the request to go encrypted, and object 2, method 2 echoes its text back.
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, True, ServerFixture.Method(2, 2, sText))

        ' 100 is the success reply. The echoed text comes back in the result param, Params(2); in
        ' the other replies Params(1) carries the error text.
        Assert.Equal(100, clsReply.MessageType)
        Assert.True(clsReply.Encrypted)
        Assert.True(clsReply.Compressed)
        Assert.Equal(sText, clsReply.Methods(0).Params(2).DeSerializeParamData())
    End Sub

    <Fact>
    Public Sub RequestOfAnUnknownSessionIsAnsweredSessionFetchFailed()
        ' 99 * 65536 + 7 = 6488071, a client ID for which no session row was put in. It is sent in
        ' the clear.
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(99 * 65536 + 7, False, ServerFixture.Method(2, 2, "x"))

        ' 500 answers a request whose session cannot be fetched, and ErrorText reads the reason
        ' from Params(1).
        Assert.Equal(500, clsReply.MessageType)
        Assert.Equal("Session Fetch Failed: Probably Expired", ServerFixture.ErrorText(clsReply.Methods(0).Params(1)))
    End Sub

    <Fact>
    Public Sub EncryptedRequestOfAnUnknownSessionIsAnswered500InTheClear()
        ' This sends the same unknown client ID as the test above, now encrypted, and the reply
        ' must still be a 500 that can be read as sent.
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(99 * 65536 + 7, True, ServerFixture.Method(2, 2, "x"))

        Assert.Equal(500, clsReply.MessageType)
        Assert.False(clsReply.Encrypted)
    End Sub

    <Fact>
    Public Sub SpecialRoleSessionCallsOnlyWhatSECSpecialRoleAccessAllows()
        ' The fourth argument gives the session the special role "WEB", so its calls are held to
        ' the rows of SECSpecialRoleAccess.
        Dim iClientID As Integer = mclsServer.AddSession(12, 6, "ROLE", "WEB")

        ' The agency's licence key (CLicense, object 34, method 7): none on a fresh install.
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, False, ServerFixture.Method(34, 7))
        ' A refusal by role comes back as message type 200, not 500. The error text names the
        ' role, the object and the method.
        Assert.Equal(200, clsReply.MessageType)
        Assert.Contains("Special Role 'WEB' cannot execute object '34', method '7'", ServerFixture.ErrorText(clsReply.Methods(0).Params(1)))

        ' This grants the role object 34, method 7 in the PHXSYS catalog, with the role name bound
        ' as a parameter.
        mclsServer.Execute("PHXSYS", "INSERT INTO SECSpecialRoleAccess (SpecialRoleName, ObjectType, MethodType) " & _
            "VALUES (@Role, 34, 7)", "@Role", "WEB")
        ' The same call, now allowed, reads the empty key of a fresh install.
        clsReply = mclsServer.Send(iClientID, False, ServerFixture.Method(34, 7))
        Assert.Equal(100, clsReply.MessageType)
        Assert.Equal("", clsReply.Methods(0).Params(2).DeSerializeParamData())
    End Sub

    <Fact>
    Public Sub LoginIsRefusedByTheLicenceChecks()
        ' A fresh install's empty key is no LICKEY.
        Assert.Equal("0:Invalid License 'LICKEY'", mclsServer.SendLogin(0, LoginXml("")))

        ' Registration hands out a LICKEY, but the agency holds no licence of its own yet.
        Dim sLicKey As String = Register(ServerFixture.INSTALL_PASSWORD).Split("|"c)(0).Split(":"c)(1)
        ' Register answers "slot:key|Agency|server", as the pattern in the next test shows.
        ' Splitting on "|" and then on ":" leaves the key alone. SendLogin's first argument is 0
        ' for a login; Register sends 1 and the slot query sends 2.
        Assert.Equal("0:Server Agency License Key has expired - this server will no longer allow logins.", _
            mclsServer.SendLogin(0, LoginXml(sLicKey)))
    End Sub

    <Fact>
    Public Sub LoginProcedureAnswersTheEmployeeIDAsTheSmallintThatValidationReads()
        ' CPHXValidation reads it with GetInt16: Employee.EmployeeID is a smallint identity.
        mclsServer.Execute("Agency", "INSERT INTO Employee (UserName, Password) VALUES ('srv-login', 'hash')")
        ' IsType checks the exact CLR type, so an int column (Integer) would fail where a smallint
        ' column (Short) passes.
        Assert.IsType(Of Short)(mclsServer.Row("Agency", "exec sSYS_Login 'srv-login'")("EmployeeID"))
    End Sub

    <Fact>
    Public Sub RegistrationAndRoamingSlotsNeedTheInstallPassword()
        ' The server name is escaped because it goes into the pattern as literal text. The rest of
        ' the pattern asks for a slot number, a key of three seven-character groups, and the
        ' agency name.
        Assert.Matches("^\d+:\w{7}-\w{7}-\w{7}\|Agency\|" & Text.RegularExpressions.Regex.Escape(mclsServer.DBServer) & "$", _
            Register(ServerFixture.INSTALL_PASSWORD))
        ' A registration with the wrong install password is answered with slot 0 and the reason.
        Assert.Equal("0:Agency Name not found within defined databases the given password.", Register("wrong"))

        ' Slots held by a station, not roamed into, numbered above 0.
        For Each oaSlot As Object() In {New Object() {3, "ST1", Nothing, "PC-A"}, New Object() {4, "ST2", "ST9", "PC-B"}, _
                                        New Object() {0, "ST3", Nothing, "PC-C"}}
            ' Of the three slot rows, only slot 3 passes: slot 4 is roamed into from another
            ' station, and slot 0 is not above 0.
            mclsServer.Execute("Agency", "INSERT INTO LICKEY (SlotNo, StationCode, RoamingStationCode, MachineName) " & _
                "VALUES (@SlotNo, @StationCode, @RoamingStationCode, @MachineName)", "@SlotNo", oaSlot(0), _
                "@StationCode", oaSlot(1), "@RoamingStationCode", oaSlot(2), "@MachineName", oaSlot(3))
        Next
        ' Kind 2 lists the matching slots as "slot:machine;", so only "3:PC-A;" is left.
        Assert.Equal("3:PC-A;", mclsServer.SendLogin(2, RegistrationXml(ServerFixture.INSTALL_PASSWORD)))
        ' The wrong password is refused on the slot query too, with that path's own wording, which
        ' is compared exactly.
        Assert.Equal("0:Agency Name not found within defined databases for the given password.", _
            mclsServer.SendLogin(2, RegistrationXml("wrong")))
    End Sub

    <Fact>
    Public Sub RequestIsLoggedWithItsStatisticsAndActivity()
        ' Employee 9013 marks this test's rows in the log tables, which the other tests share.
        Dim iClientID As Integer = mclsServer.AddSession(13, 9013, "LOGGED")

        ' Without a special role the session may call the licence key method, so the request
        ' succeeds and is logged.
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, False, ServerFixture.Method(34, 7))
        Assert.Equal(100, clsReply.MessageType)

        Dim clsRequest As Dictionary(Of String, Object) = mclsServer.Row("PHXSYS", _
            "SELECT * FROM SYS_NetworkRequest WHERE StationName = @StationName", "@StationName", "LOGGED")
        ' AgencyID 1 comes from the session. RequestSize must match the size the fixture recorded
        ' for what it sent.
        Assert.Equal({1, 9013, 34, 7, clsReply.RequestSize}, _
            {CInt(clsRequest("AgencyID")), CInt(clsRequest("EmployeeID")), CInt(clsRequest("ObjectType")), _
             CInt(clsRequest("MethodType")), CInt(clsRequest("RequestSize"))})
        ' The fixture reaches the server over the loopback interface, so that is the address
        ' logged.
        Assert.Equal("127.0.0.1", clsRequest("IPAddress"))
        Assert.False(CBool(clsRequest("IsLoginRequest")))

        ' Statistics rows point back at their request through SYSNetworkRequestID.
        Dim clsStatistics As Dictionary(Of String, Object) = mclsServer.Row("PHXSYS", _
            "SELECT * FROM SYS_NetworkStatistics WHERE SYSNetworkRequestID = @ID", "@ID", clsRequest("SYSNetworkRequestID"))
        Assert.Equal({100, 9013, clsReply.RequestSize}, _
            {CInt(clsStatistics("Status")), CInt(clsStatistics("EmployeeID")), CInt(clsStatistics("RequestSize"))})
        Assert.Equal("LOGGED", clsStatistics("StationName"))

        ' The activity row is written to the Agency catalog, not to PHXSYS, and is found by the
        ' employee alone.
        Dim clsActivity As Dictionary(Of String, Object) = mclsServer.Row("Agency", _
            "SELECT * FROM zSYS_Activity WHERE EmployeeID = @EmployeeID", "@EmployeeID", 9013)
        Assert.Equal({1, 100, 34, 7}, {CInt(clsActivity("AgencyID")), CInt(clsActivity("Status")), _
            CInt(clsActivity("ObjectType")), CInt(clsActivity("MethodType"))})
    End Sub

    Private Function Register(ByVal sInstallPassword As String) As String
        ' Registration goes as SendLogin kind 1 with the REQ packet.
        Return mclsServer.SendLogin(1, RegistrationXml(sInstallPassword))
    End Function

    Private Shared Function RegistrationXml(ByVal sInstallPassword As String) As String
        ' The password is put into the XML as is. The machine and station are the ones the slot
        ' rows and the login packet use.
        Return "<REQ><AgencyName>Agency</AgencyName><InstallPWD>" & sInstallPassword & "</InstallPWD>" & _
            "<MachineName>PC-A</MachineName><StationCode>ST1</StationCode></REQ>"
    End Function

    Private Shared Function LoginXml(ByVal sLicKey As String) As String
        ' This is a login packet for user "clerk" on the same machine and station; calls differ
        ' only in the LICKEY given.
        Return "<PHX><AgencyName>Agency</AgencyName><UserName>clerk</UserName><UserPWD>x</UserPWD>" & _
            "<MachineName>PC-A</MachineName><LICKEY>" & sLicKey & "</LICKEY><StationCode>ST1</StationCode>" & _
            "<CommCode>7</CommCode><ClientVersion>1.0</ClientVersion></PHX>"
    End Function

End Class
