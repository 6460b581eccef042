Imports MelviVan
Imports PhxCompS
Imports PhxLibS

''' <summary>
''' Notes (object 5), the calendar (9), the letter editor (6), the template manager (39), coverage templates (18)
''' and the doc box (32), through the started server on rows each test puts in (sessions 1300-1399).
''' </summary>
<Collection("Server")>
Public Class NotesTests

    Private Const NOTES As Integer = 5
    Private Const CALENDAR As Integer = 9

    Private ReadOnly mclsServer As ServerFixture

    Public Sub New(ByVal clsServer As ServerFixture)
        mclsServer = clsServer
    End Sub

#Region " Notes "

    <Fact>
    Public Sub NoteAddedWithStepsAndAssignedEmployeeIsReadAndListedByTypeAndTitle()
        Dim iWriter As Short = NewEmployee("Nora Writer")
        Dim iHelper As Short = NewEmployee("Hal Helper")
        Dim iClient As Integer = NewProfile(1, "Notes Client One")
        Dim iClientID As Integer = mclsServer.AddSession(1301, iWriter, "NOTES1")

        Dim clsBag As New CRPCBag
        clsBag.AddLong(1)
        clsBag.AddLong(0)
        clsBag.AddRecordSet(Recordset({"NoteTitleID", "RefSubType", "SubTitle", "AllowClearOnDownload"}, {0, "GEN", "Renewal call", 0}))
        clsBag.AddRecordSet(Recordset({"EmployeeID", "AssignedToName", "Select", "AppointmentID", "Reminder", "Priority", _
                                       "AppointmentData", "ClearReminder", "SIS_MODFlag"}, _
                                      {CInt(iHelper), "Hal Helper", True, 0, "", 1, "", False, 0}))
        clsBag.AddRecordSet(Recordset({"SIS_MODFlag", "NoteStepID", "StepTemplateID", "Completed", "Steps", "Comments", "SortOrder"}, _
                                      {1, 0, 0, 0, "Call the client", "", 1}, {1, 0, 0, 1, "Send the quote", "sent", 2}))
        clsBag.AddRecordSet(Recordset({"SIS_MODFlag", "Added_EmployeeID", "NoteActionTypeID", "Content"}, _
                                      {1, CInt(iWriter), 6, "Client asked for a renewal quote."}))
        clsBag.AddByteArray(New Byte() {})
        clsBag.AddString(CStr(iClient))
        clsBag.AddString(CStr(iClient))
        clsBag.AddString(CStr(NoteTypeID("Client")))

        Dim colNote As Collection = ServerFixture.Bag(CallOK(iClientID, NOTES, 3, clsBag)).GetRSCollection()

        Dim clsHeader As Dictionary(Of String, Object) = ServerFixture.Rows(colNote(1))(0)
        Assert.Equal("Renewal call GEN", clsHeader("SubTitle") & " " & clsHeader("RefSubType"))
        Dim clsAssigned = ServerFixture.Rows(colNote(2)).Where(Function(r) CBool(r("Select"))).ToList()
        Assert.Equal({CInt(iHelper)}, clsAssigned.Select(Function(r) CInt(r("EmployeeID"))))
        Assert.Equal({"Call the client:False", "Send the quote:True"}, _
                     ServerFixture.Rows(colNote(3)).Select(Function(r) CStr(r("Steps")) & ":" & CBool(r("Completed"))))
        Assert.Equal({"Client asked for a renewal quote."}, ServerFixture.Rows(colNote(4)).Select(Function(r) CStr(r("Content"))))

        ' Read again, then listed by its owner and type, and its title by the type.
        Dim iNoteID As Integer = CInt(clsHeader("NoteID"))
        Assert.Equal(4, ServerFixture.Bag(CallOK(iClientID, NOTES, 2, LongsBag(1, iNoteID))).GetRSCollection().Count)
        Dim clsList = ServerFixture.Rows(CallOK(iClientID, NOTES, 1, 1, iClient, "C").DeSerializeParamData())
        Assert.Equal({iNoteID}, clsList.Select(Function(r) CInt(r("NoteID"))))
        Assert.Empty(ServerFixture.Rows(CallOK(iClientID, NOTES, 1, 1, iClient, "P").DeSerializeParamData()))
        Assert.Contains("Renewal call", ServerFixture.Rows(CallOK(iClientID, NOTES, 11, 1, "Client").DeSerializeParamData()) _
                        .Select(Function(r) CStr(r("SubTitle"))))
        Assert.Equal("Notes Client One", ServerFixture.Rows(CallOK(iClientID, NOTES, 12, iClient, "Client").DeSerializeParamData())(0)("Caption"))
    End Sub

#End Region

#Region " Helpers "

    ''' <summary>An employee of entity 1 with a profile of the name; returns its ID.</summary>
    Private Function NewEmployee(ByVal sName As String) As Short
        Dim iProfileID As Integer = NewProfile(7, sName)
        Return CShort(mclsServer.Row("Agency", "INSERT INTO Employee (UserName, ProfileID, EntityID) VALUES (@Name, @ProfileID, 1); " & _
            "SELECT CAST(SCOPE_IDENTITY() AS int) AS ID", "@Name", sName, "@ProfileID", iProfileID)("ID"))
    End Function

    Private Function NewProfile(ByVal iClass As Integer, ByVal sName As String) As Integer
        Return CInt(mclsServer.Row("Agency", "INSERT INTO Profile (ProfileClassID, Name) VALUES (@Class, @Name); " & _
            "SELECT CAST(SCOPE_IDENTITY() AS int) AS ID", "@Class", iClass, "@Name", sName)("ID"))
    End Function

    Private Function NoteTypeID(ByVal sDescription As String) As Integer
        Return CInt(mclsServer.Row("Agency", "SELECT NoteTypeID FROM NoteType WHERE NoteTypeDescription = @D", "@D", sDescription)("NoteTypeID"))
    End Function

    ''' <summary>Sends one method and returns its result param, the call having been answered OK.</summary>
    Private Function CallOK(ByVal iClientID As Integer, ByVal iObjType As Integer, ByVal iMethodType As Integer, _
            ByVal ParamArray oaValues() As Object) As CPhxParam
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, False, ServerFixture.Method(iObjType, iMethodType, oaValues))
        Assert.True(clsReply.MessageType = 100, If(clsReply.MessageType = 100, "", ServerFixture.ErrorText(clsReply.Methods(0).Params(1))))
        Return clsReply.Methods(0).Params(2)
    End Function

    Private Shared Function LongsBag(ByVal ParamArray iaValues() As Integer) As CRPCBag
        Dim clsBag As New CRPCBag
        For Each iValue As Integer In iaValues
            clsBag.AddLong(iValue)
        Next
        Return clsBag
    End Function

    ''' <summary>A client-made recordset of the columns, typed after the first row's values, with the rows.</summary>
    Private Shared Function Recordset(ByVal saColumns() As String, ByVal ParamArray oaaRows()() As Object) As ADODB.Recordset
        Dim rs As New ADODB.Recordset
        For i As Integer = 0 To saColumns.Length - 1
            Dim oValue As Object = oaaRows(0)(i)
            If TypeOf oValue Is Boolean Then
                rs.Fields.Append(saColumns(i), ADODB.DataTypeEnum.adBoolean, 0)
            ElseIf TypeOf oValue Is Integer Then
                rs.Fields.Append(saColumns(i), ADODB.DataTypeEnum.adInteger, 0)
            ElseIf TypeOf oValue Is Decimal Then
                rs.Fields.Append(saColumns(i), ADODB.DataTypeEnum.adCurrency, 0)
            Else
                rs.Fields.Append(saColumns(i), ADODB.DataTypeEnum.adVarChar, 255)
            End If
        Next
        rs.Open()
        For Each oaRow As Object() In oaaRows
            rs.AddNew()
            For i As Integer = 0 To saColumns.Length - 1
                rs.Fields(i).Value = oaRow(i)
            Next
            rs.Update()
        Next
        rs.MoveFirst()
        Return rs
    End Function

#End Region

End Class
