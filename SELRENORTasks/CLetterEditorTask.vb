''' <summary>
''' The task of CRequestBuilder.CreateLetterEditorRequest, which CLetterEditor.GetLEResolveList
''' queues to resolve a letter's ID list: CLetterEditor.ResolveMailingList (its method 10) resolves
''' the IDs of the list's type (C parties, P policies) to the recipients that the return ID names
''' (Client, Producer, CSR), each with its address; the owner ID plays no part in it. Answers their
''' recordset.
''' </summary>
Public Class CLetterEditorTask
    Implements ITask

    ''' <summary>CLetterEditor's object type (OBJTYPE / 1000) and its method efuncResolveMailingList.</summary>
    Private Const LETTER_EDITOR As Integer = 6
    Private Const RESOLVE_MAILING_LIST As Integer = 10

    Public Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify) Implements ITask.Run
        With clsRequest.Parameters
            Dim eMethod As enumLEMethods = CType(.GetLong(), enumLEMethods)
            Dim iEntityID As Integer = .GetLong()
            Dim sReturnID As String = .GetString()
            Dim sIDListType As String = .GetString()
            Dim sIDList As String = .GetString()
            Dim iOwnerID As Integer = .GetLong()

            Select Case eMethod
                Case enumLEMethods.efuncMcpResolveIDList
                    clsNotify.UpdateStatus("Resolving the " & sReturnID & " list of " & sIDListType & " IDs")
                    clsRequest.Results.AddRecordSet(CallHandler(New CLetterEditor, LETTER_EDITOR, RESOLVE_MAILING_LIST, clsAgency, _
                        clsRequest.EmployeeId, iEntityID, sReturnID, sIDListType, sIDList).DeSerializeParamData())
                    clsNotify.UpdateStatus("The " & sReturnID & " list is resolved")
                Case Else
                    Throw New ApplicationException("The letter editor task has no method " & CInt(eMethod) & ".")
            End Select
        End With
    End Sub

End Class
