Imports System.Data.SqlClient
Imports System.Net.Mail

''' <summary>
''' What the tasks share: a handler's method called as the dispatcher calls it, the marketing task
''' that a request was queued for, the owner and address lists, the employees' e-mail addresses and
''' the SMTP server that the settings name.
''' </summary>
Friend Module MTaskHelpers

    ''' <summary>
    ''' Calls a handler's method as the dispatcher does: the method of the object type (OBJTYPE / 1000)
    ''' carries the state string and then one param per value (a String, Byte() as binary data, else an
    ''' integer). Answers the handler's result param.
    ''' </summary>
    Friend Function CallHandler(ByVal clsHandler As IPhxHandler, ByVal iObjType As Integer, ByVal iMethodType As Integer, _
            ByVal clsAgency As CAgency, ByVal iEmployeeID As Integer, ByVal ParamArray oaValues() As Object) As CPhxParam
        Dim clsMethod As New CPhxMethod(iObjType, iMethodType)
        Dim clsParam As New CPhxParam
        clsParam.SerializeStringParam("")
        clsMethod.AddParam(clsParam)
        For Each oValue As Object In oaValues
            clsParam = New CPhxParam
            If TypeOf oValue Is String Then
                clsParam.SerializeStringParam(CStr(oValue))
            ElseIf TypeOf oValue Is Byte() Then
                clsParam.SerializeBinaryParam(oValue)
            Else
                clsParam.SerializeIntegerParam(CInt(oValue))
            End If
            clsMethod.AddParam(clsParam)
        Next
        Return clsHandler.HandleCall(Nothing, clsMethod, clsAgency, iEmployeeID)
    End Function

    ''' <summary>The entity of the marketing task (MktTask) that the server queued a request for.</summary>
    Friend Function MarketingTaskEntityID(ByVal clsAgency As CAgency, ByVal iTaskID As Integer) As Integer
        Dim oEntityID As Object = clsAgency.DatabaseProxy.ExecuteScalar("SELECT EntityID FROM MktTask WHERE MktTaskID = @MktTaskID", _
            New String() {"@MktTaskID"}, New Object() {iTaskID})
        If oEntityID Is Nothing OrElse IsDBNull(oEntityID) Then Throw New ApplicationException("There is no marketing task " & iTaskID & ".")
        Return CInt(oEntityID)
    End Function

    ''' <summary>The profile IDs of an owner list as CNotes reads it: "ProfileID~Name~C|...".</summary>
    Friend Function OwnerIDs(ByVal sOwnerIDList As String) As List(Of Integer)
        Dim clsIDs As New List(Of Integer)
        For Each sOwner As String In sOwnerIDList.Split("|"c)
            If sOwner.Trim().Length > 0 Then clsIDs.Add(CInt(sOwner.Split("~"c)(0)))
        Next
        Return clsIDs
    End Function

    ''' <summary>The items of a list separated by ";" or ",", trimmed, without the empty ones.</summary>
    Friend Function ListItems(ByVal sList As String) As String()
        Return Array.FindAll(Array.ConvertAll(If(sList, "").Split(";"c, ","c), Function(s) s.Trim()), Function(s) s.Length > 0)
    End Function

    ''' <summary>The e-mail address of the employee's profile ("" when it has none).</summary>
    Friend Function EmployeeEmail(ByVal clsAgency As CAgency, ByVal iEmployeeID As Integer) As String
        Dim oEmail As Object = clsAgency.DatabaseProxy.ExecuteScalar( _
            "SELECT P.Email FROM Employee E INNER JOIN Profile P ON P.ProfileID = E.ProfileID WHERE E.EmployeeID = @EmployeeID", _
            New String() {"@EmployeeID"}, New Object() {iEmployeeID})
        If oEmail Is Nothing OrElse IsDBNull(oEmail) Then Return ""
        Return CStr(oEmail).Trim()
    End Function

    ''' <summary>
    ''' Sends the message through the SMTP server of the settings (registry values SMTPServer and
    ''' SMTPPort).
    ''' </summary>
    Friend Sub SendMail(ByVal clsMessage As MailMessage)
        If CServerSettings.SMTPServer.Length = 0 Then Throw New ApplicationException("No SMTP server is set (registry value SMTPServer).")
        Using clsClient As New SmtpClient(CServerSettings.SMTPServer, CServerSettings.SMTPPort)
            clsClient.Send(clsMessage)
        End Using
    End Sub

End Module
