Imports System.Net.Mail

''' <summary>
''' The task of CRequestBuilder.CreateSendEmailRequest, which the server queues for a marketing task
''' (MktTask) that has come due: one e-mail from the adding employee's address (its profile's
''' e-mail), under the name given, to the addresses of the list (separated by ";" or ","), with the
''' copies, the reply-to address, the subject and the body, and the documents of the document list
''' (TFDocumentIDs) attached as the document store (CTFileSystem) holds them, goes out through the
''' SMTP server of the settings. The marketing task is then marked processed. Answers the number of
''' recipients.
''' </summary>
Public Class CSendEmailTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        With clsRequest.Parameters
            Dim iTaskID As Integer = .GetInteger()
            Dim iEntityID As Integer = .GetInteger()
            Dim sName As String = .GetString()
            Dim sToEmailList As String = .GetString()
            Dim sTFDocumentList As String = .GetString()
            Dim sSubject As String = .GetString()
            Dim sReplyToAddress As String = .GetString()
            Dim sCC As String = .GetString()
            Dim sBCC As String = .GetString()
            Dim sBody As String = .GetString()
            Dim iAddedEmployeeID As Integer = .GetInteger()
            Dim sTaskType As String = .GetString()
            Dim sTitle As String = .GetString()
            Dim iTemplateID As Integer = .GetInteger()

            clsNotify.UpdateStatus("Sending the e-mail of marketing task " & iTaskID & " (" & sTitle & ")")
            Dim sFrom As String = EmployeeEmail(clsAgency, iAddedEmployeeID)
            If sFrom.Length = 0 Then Throw New ApplicationException("Employee " & iAddedEmployeeID & " has no e-mail address to send from.")
            Using clsMessage As New MailMessage
                clsMessage.From = New MailAddress(sFrom, sName)
                For Each sAddress As String In ListItems(sToEmailList)
                    clsMessage.To.Add(sAddress)
                Next
                For Each sAddress As String In ListItems(sCC)
                    clsMessage.CC.Add(sAddress)
                Next
                For Each sAddress As String In ListItems(sBCC)
                    clsMessage.Bcc.Add(sAddress)
                Next
                If sReplyToAddress.Trim().Length > 0 Then clsMessage.ReplyToList.Add(sReplyToAddress.Trim())
                clsMessage.Subject = sSubject
                clsMessage.Body = sBody
                Dim clsDocuments As New CTFileSystem(clsAgency)
                For Each sDocumentID As String In ListItems(sTFDocumentList)
                    clsMessage.Attachments.Add(New Attachment(New MemoryStream(clsDocuments.GetContents(CInt(sDocumentID))), _
                        clsDocuments.GetTFDocument(CInt(sDocumentID), True).Filename))
                Next
                SendMail(clsMessage)
                clsRequest.Results.AddLong(clsMessage.To.Count + clsMessage.CC.Count + clsMessage.Bcc.Count)
            End Using
            Call New CSystem(clsAgency).SetTaskAsProcessed(iTaskID)
            clsNotify.UpdateStatus("Marketing task " & iTaskID & " (" & sTitle & "): e-mail sent")
        End With
    End Sub

End Class
