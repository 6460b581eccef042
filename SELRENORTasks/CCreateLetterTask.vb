Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

''' <summary>
''' The task of CRequestBuilder.CreateCreateLetterRequest, which the server queues for a marketing
''' task (MktTask) that has come due: the letter template (the document of the template ID in the
''' letter templates' archive, as CLetterEditor's GetTemplate reads it) is filled in for each owner
''' of the list ("ProfileID~Name~C|..."): each "&lt;&lt;Field&gt;&gt;" with the field of that name of the
''' client's row of sLE_Profile (the letter editor's client fields; other fields stay as written). Each
''' letter is saved (CServerFile) as Letters\EEE\TASK-PROFILE.let of the agency's folder, EEE the
''' entity. The marketing task is then marked processed. Answers the number of letters and each
''' letter's path.
''' </summary>
Public Class CCreateLetterTask
    Implements ITask

    ''' <summary>CLetterEditor's object type (OBJTYPE / 1000) and its method efuncFetch_GetTemplate.</summary>
    Private Const LETTER_EDITOR As Integer = 6
    Private Const GET_TEMPLATE As Integer = 6

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        With clsRequest.Parameters
            Dim iTaskID As Integer = .GetInteger()
            Dim iAddedEmployeeID As Integer = .GetInteger()
            Dim sOwnerIDList As String = .GetString()
            Dim sTaskType As String = .GetString()
            Dim sTitle As String = .GetString()
            Dim iTemplateID As Integer = .GetInteger()

            clsNotify.UpdateStatus("Creating the letters of marketing task " & iTaskID & " (" & sTitle & ")")
            Dim iEntityID As Integer = MarketingTaskEntityID(clsAgency, iTaskID)
            ' GetTemplate answers one zero byte when it cannot read the template.
            Dim bytaTemplate() As Byte = CType(CallHandler(New CLetterEditor, LETTER_EDITOR, GET_TEMPLATE, clsAgency, iAddedEmployeeID, _
                iEntityID, iTemplateID).DeSerializeParamData(), Byte())
            If bytaTemplate.Length <= 1 Then Throw New ApplicationException("The letter template " & iTemplateID & " could not be read.")
            ' Latin-1 keeps every byte of the template as it is.
            Dim clsEncoding As Text.Encoding = Text.Encoding.GetEncoding(28591)
            Dim sTemplate As String = clsEncoding.GetString(bytaTemplate)

            Dim clsOwners As List(Of Integer) = OwnerIDs(sOwnerIDList)
            Dim clsFields As Dictionary(Of Integer, Dictionary(Of String, String)) = ClientFields(clsAgency, iEntityID, clsOwners)
            Dim clsFile As New CServerFile(clsAgency)
            clsRequest.Results.AddLong(clsOwners.Count)
            For Each iProfileID As Integer In clsOwners
                Dim clsClient As Dictionary(Of String, String) = Nothing
                clsFields.TryGetValue(iProfileID, clsClient)
                Dim sLetter As String = Regex.Replace(sTemplate, "<<(\w+)>>", _
                    Function(m) If(clsClient IsNot Nothing AndAlso clsClient.ContainsKey(m.Groups(1).Value), clsClient(m.Groups(1).Value), m.Value))
                Dim sPath As String = "Letters\" & iEntityID.ToString("000") & "\" & iTaskID & "-" & iProfileID & ".let"
                clsFile.SaveFile(sPath, clsEncoding.GetBytes(sLetter), True)
                clsRequest.Results.AddString(sPath)
            Next
            Call New CSystem(clsAgency).SetTaskAsProcessed(iTaskID)
            clsNotify.UpdateStatus("Marketing task " & iTaskID & " (" & sTitle & "): " & clsOwners.Count & " letters")
        End With
    End Sub

    ''' <summary>The clients' fields as the letter editor reads them (sLE_Profile), by ProfileID.</summary>
    Private Function ClientFields(ByVal clsAgency As CAgency, ByVal iEntityID As Integer, ByVal clsOwners As List(Of Integer)) _
            As Dictionary(Of Integer, Dictionary(Of String, String))
        Dim clsFields As New Dictionary(Of Integer, Dictionary(Of String, String))
        Dim cmd As New SqlCommand("sLE_Profile")
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@EntityID", iEntityID)
        cmd.Parameters.AddWithValue("@ProfileClass", "C")
        cmd.Parameters.AddWithValue("@IDList", String.Join(",", clsOwners))
        Using dr As SqlDataReader = clsAgency.DatabaseProxy.ExecuteReader(cmd)
            While dr.Read()
                Dim clsClient As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 0 To dr.FieldCount - 1
                    clsClient(dr.GetName(i)) = If(dr.IsDBNull(i), "", Convert.ToString(dr.GetValue(i)))
                Next
                clsFields(CInt(dr("ID"))) = clsClient
            End While
        End Using
        Return clsFields
    End Function

End Class
