Imports System.Net.Mail

''' <summary>
''' The task of CRequestBuilder.CreateSendTextMessageRequest, which the server queues for a marketing
''' task (MktTask) that has come due: the text goes out as an e-mail through the SMTP server of the
''' settings (the e-mail-to-text form) to each number of the phone list (separated by ";" or ","),
''' addressed as its digits at the SMTP server's host (an item that is an address already goes as it
''' is), from the address of the employee of the phone number (else of the adding employee). The
''' marketing task is then marked processed. Answers the number of recipients.
''' </summary>
Public Class CSendTextMessageTask
    Implements ITask

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        With clsRequest.Parameters
            Dim iTaskID As Integer = .GetInteger()
            Dim sTextMessage As String = .GetString()
            Dim sToPhoneNoList As String = .GetString()
            Dim iPhoneNoEmployeeID As Integer = .GetInteger()
            Dim iAddedEmployeeID As Integer = .GetInteger()
            Dim sTaskType As String = .GetString()
            Dim sTitle As String = .GetString()

            clsNotify.UpdateStatus("Sending the text message of marketing task " & iTaskID & " (" & sTitle & ")")
            Dim iSenderID As Integer = If(iPhoneNoEmployeeID <> 0, iPhoneNoEmployeeID, iAddedEmployeeID)
            Dim sFrom As String = EmployeeEmail(clsAgency, iSenderID)
            If sFrom.Length = 0 Then Throw New ApplicationException("Employee " & iSenderID & " has no e-mail address to send from.")
            Using clsMessage As New MailMessage
                clsMessage.From = New MailAddress(sFrom)
                For Each sPhoneNo As String In ListItems(sToPhoneNoList)
                    If sPhoneNo.Contains("@") Then
                        clsMessage.To.Add(sPhoneNo)
                    Else
                        clsMessage.To.Add(New String(Array.FindAll(sPhoneNo.ToCharArray(), AddressOf Char.IsDigit)) & "@" & CServerSettings.SMTPServer)
                    End If
                Next
                clsMessage.Body = sTextMessage
                SendMail(clsMessage)
                clsRequest.Results.AddLong(clsMessage.To.Count)
            End Using
            Call New CSystem(clsAgency).SetTaskAsProcessed(iTaskID)
            clsNotify.UpdateStatus("Marketing task " & iTaskID & " (" & sTitle & "): text message sent")
        End With
    End Sub

End Class
