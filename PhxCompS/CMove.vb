' Moves insurance records between owners by calling stored procedures; it also records move
' history and reads an object's name and number. The records it moves are claims, clients,
' documents, notes, individuals, policies and policy attachments. Each method builds a
' stored-procedure command from its integer and enum arguments and runs it through the supplied
' agency's DatabaseProxy, so the agency decides which database is touched. The move methods do not
' call RecordHistory, so callers that want history must call it themselves. Failures are rethrown
' as a new Exception whose message names the key IDs and whose inner exception is the original.
' The only shared state is the logger.
Imports PhxLibS
Imports MelviVan
Imports System.Data.SqlClient

''' <summary>
''' Utility for moving objects.
''' </summary>
Public Class CMove
	''' <summary>
	''' Shared by all calls and typed to CMove; in this class only MovePolicy writes to it.
	''' </summary>
	Private Shared mclsLog As New CLog(GetType(CMove))

    ''' <summary>
    ''' Moves the specified claim to the policy record indicated by iPolicyID.
    ''' </summary>
    ''' <param name="clsAgency">Agency object to perform database transaction against</param>
    ''' <param name="iPolClaimID">The id of the policy claim record to move</param>
    ''' <param name="iPolicyID">The id of the policy record to move the policy claim to.</param>
    Public Shared Sub MoveClaim(ByVal clsAgency As CAgency, ByVal iPolClaimID As Integer, ByVal iPolicyID As Integer, iEmployeeID As Integer)
        Try
            ' The command carries only the procedure name; how it is connected and run is up to
            ' DatabaseProxy. The Using block disposes the command even when execution throws, and
            ' the Catch below then wraps that error.
            Using cmdMoveClaim As New SqlCommand("sPOL_MoveClaim")
                With cmdMoveClaim
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add(New SqlParameter("@PolClaimID", iPolClaimID))
                    .Parameters.Add(New SqlParameter("@PolicyID", iPolicyID))
                    ' The employee ID is forwarded as given; nothing here checks that it or either
                    ' record ID exists, so invalid IDs surface only as errors or no-ops from the
                    ' procedure.
                    .Parameters.Add(New SqlParameter("@EmployeeID", iEmployeeID))
                End With
                clsAgency.DatabaseProxy.ExecuteNonQuery(cmdMoveClaim)
            End Using

        Catch excError As Exception
            ' Building the parameters and executing both sit inside the Try, so any failure
            ' becomes this exception. The message names the claim and policy IDs but not the
            ' employee ID.
            Throw New Exception("An error occurred while moving the claim. (PolClaimID = " & iPolClaimID.ToString & _
                ", PolicyID = " & iPolicyID.ToString & ")", excError)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the policy holder and all associated objects from one profile to another profile.
    ''' </summary>
    ''' <param name="clsAgency">CAgency: The agency instance to use</param>
    ''' <param name="iSourceProfileID">The profile ID of the policy holder and objects to move</param>
    ''' <param name="iTargetProfileID">The Profile ID of the client record to move the policy holder to</param>
    ''' <param name="iEmployeeID">The employeeID of the curren user</param>
    Public Shared Sub MoveClient(ByVal clsAgency As CAgency, ByVal iSourceProfileID As Integer, _
                                        ByVal iTargetProfileID As Integer, ByVal iEmployeeID As Integer, ByVal iCommentFlag As Integer)
        Try
            ' The variable is named for a policy, but it runs the client-move procedure.
            Using cmdMovePolicy As New SqlCommand("sPOL_MoveClient")
                With cmdMovePolicy
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add(New SqlParameter("@SourceProfileID", iSourceProfileID))
                    .Parameters.Add(New SqlParameter("@TargetProfileID", iTargetProfileID))
                    .Parameters.Add(New SqlParameter("@EmployeeID", iEmployeeID))
                    ' The comment flag is passed through unchanged as an integer; any
                    ' interpretation of its values belongs to the procedure.
                    .Parameters.Add(New SqlParameter("@CommentFlag", iCommentFlag))
                End With
                ' The whole move is a single procedure call, so any grouping of the changes into
                ' one unit happens inside the procedure, not here.
                clsAgency.DatabaseProxy.ExecuteNonQuery(cmdMovePolicy)
            End Using

        Catch excError As Exception
            Throw New Exception("An error occurred while moving the client. (Source = " & iSourceProfileID.ToString & _
                ", Target = " & iTargetProfileID.ToString & ")", excError)
        End Try
    End Sub

    ''' <summary>
    ''' Moves a Document from an Entity (Company or Client)
    ''' </summary>
    Public Shared Sub MoveDocument(ByVal clsAgency As CAgency, ByVal iTFDocumentID As Integer, _
    ByVal iTargetObjectID As Integer, ByVal eTargetObjectType As enumObjectTypes, iEmployeeID As Integer, Optional ByVal iTargetProfileID As Integer = 0)
        Try
            Using cmdMoveDoc As New SqlCommand("sPOL_MoveDocument")
                With cmdMoveDoc
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add(New SqlParameter("@TFDocumentID", iTFDocumentID))
                    .Parameters.Add(New SqlParameter("@TargetObjectID", iTargetObjectID))
                    ' The enum value is boxed as the parameter value, so the procedure receives
                    ' its underlying integer as the target type ID.
                    .Parameters.Add(New SqlParameter("@TargetObjectTypeID", eTargetObjectType))
                    .Parameters.Add(New SqlParameter("@EmployeeID", iEmployeeID))
                    ' When the caller omits the optional profile, the procedure still receives
                    ' this parameter, with the value 0.
                    .Parameters.Add(New SqlParameter("@TargetProfileID", iTargetProfileID))
                End With
                clsAgency.DatabaseProxy.ExecuteNonQuery(cmdMoveDoc)
            End Using

        Catch excError As Exception
            ' The message includes the enum's name via ToString, for example "Type = " followed by
            ' the member name rather than its number.
            Throw New Exception("An error occurred while moving the document. (TFDocumentID = " & iTFDocumentID.ToString & _
                ", Target = " & iTargetObjectID.ToString & ", Type = " & eTargetObjectType.ToString & ")", excError)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the specified Note to the object indicated by iTargetObjectID and eTargetObjectType.
    ''' </summary>
    Public Shared Sub MoveNote(ByVal clsAgency As CAgency, ByVal iNoteID As Integer, _
    ByVal iTargetObjectID As Integer, ByVal eTargetObjectType As enumObjectTypes, ByVal iEmployeeID As Integer, Optional iTargetProfileID As Integer = 0)
        Try
            Using cmdMoveNote As New SqlCommand("sPOL_MoveNote")
                With cmdMoveNote
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add(New SqlParameter("@NoteID", iNoteID))
                    .Parameters.Add(New SqlParameter("@TargetObjectID", iTargetObjectID))
                    .Parameters.Add(New SqlParameter("@TargetObjectTypeID", eTargetObjectType))
                    .Parameters.Add(New SqlParameter("@EmployeeID", iEmployeeID))
                    ' As in MoveDocument, the profile defaults to 0 and is always sent, so the
                    ' procedure cannot tell an omitted profile from an explicit 0.
                    .Parameters.Add(New SqlParameter("@TargetProfileID", iTargetProfileID))
                End With
                clsAgency.DatabaseProxy.ExecuteNonQuery(cmdMoveNote)
            End Using

        Catch excError As Exception
            Throw New Exception("An error occurred while moving the note. (NoteID = " & iNoteID.ToString & _
                ", Target = " & iTargetObjectID.ToString & ", Type = " & eTargetObjectType.ToString & ")", excError)
        End Try
    End Sub

    ''' <summary>
    ''' Moves an individual to a target object of the given type. The individual ID is sent as the
    ''' procedure's source profile ID, and the target object ID as its target profile ID. The source
    ''' side is described by three values: the ID, the source object type and the owner ID. The
    ''' error message reports only the individual ID and the target ID and type.
    ''' </summary>
    Public Shared Sub MoveIndivudal(ByVal clsAgency As CAgency, ByVal iIndividualID As Integer, ByVal eSourceObjectType As enumObjectTypes, ByVal iOwnerID As Integer, _
    ByVal iTargetObjectID As Integer, ByVal eTargetObjectType As enumObjectTypes, ByVal iEmployeeID As Integer)
        Try
            Using cmdMoveIndividual As New SqlCommand("sPOL_MoveIndividual")
                With cmdMoveIndividual
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add(New SqlParameter("@SourceProfileID", iIndividualID))
                    .Parameters.Add(New SqlParameter("@SourceObjectTypeID", eSourceObjectType))
                    .Parameters.Add(New SqlParameter("@SourceOwnerID", iOwnerID))
                    .Parameters.Add(New SqlParameter("@TargetProfileID", iTargetObjectID))
                    .Parameters.Add(New SqlParameter("@TargetObjectTypeID", eTargetObjectType))
                    .Parameters.Add(New SqlParameter("@EmployeeID", iEmployeeID))

                End With
                ' There is no return value or row count check, so a move that matches no rows
                ' completes without error.
                clsAgency.DatabaseProxy.ExecuteNonQuery(cmdMoveIndividual)
            End Using

        Catch excError As Exception
            Throw New Exception("An error occurred while moving the Individual. (IndividualID = " & iIndividualID.ToString & _
                ", Target = " & iTargetObjectID.ToString & ", Type = " & eTargetObjectType.ToString & ")", excError)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the specified Policy from one Profile to another Profile. 
    ''' Should only be used on policies that have no coverages. 
    ''' </summary>
    Public Shared Sub MovePolicy(ByVal clsAgency As CAgency, ByVal iPolicyID As Integer, ByVal iProfileID As Integer, iEmployeeID As Integer)
        Try
            Using cmdMovePolicy As New SqlCommand("sPOL_MovePolicy")
                With cmdMovePolicy
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add(New SqlParameter("@PolicyID", iPolicyID))
                    .Parameters.Add(New SqlParameter("@ProfileID", iProfileID))
                    .Parameters.Add(New SqlParameter("@EmployeeID", iEmployeeID))
                End With
                ' The summary restricts this to policies without coverages, but nothing here
                ' checks that; any enforcement is left to the procedure.
                clsAgency.DatabaseProxy.ExecuteNonQuery(cmdMovePolicy)
            End Using

        Catch excError As Exception
            ' The message is built once so that the logged entry and the thrown exception carry
            ' identical text.
            Dim strMsg As String = String.Format("An error occurred while moving the policy. (PolicyID = {0}, ProfileID = {1}", _
                                                 iPolicyID.ToString, iProfileID.ToString)
            ' This is the only method in the class that logs before rethrowing. The other methods
            ' leave logging to whoever catches their exception.
            mclsLog.LogError(strMsg, excError)
            Throw New Exception(strMsg, excError)
        End Try
    End Sub

    ''' <summary>
    ''' Moves coverage attachments from one policy to another one.
    ''' </summary>
    Public Shared Sub MovePolicyAttachments(ByVal clsAgency As CAgency, ByVal iSourcePolicyID As Integer, _
    ByVal iTargetPolicyID As Integer, iEmployeeID As Integer)
        Try
            Using cmdMoveAttach As New SqlCommand("sPOL_MovePolicyAttachments")
                With cmdMoveAttach
                    .CommandType = CommandType.StoredProcedure
                    .Parameters.Add(New SqlParameter("@SourcePolicyID", iSourcePolicyID))
                    .Parameters.Add(New SqlParameter("@TargetPolicyID", iTargetPolicyID))
                    .Parameters.Add(New SqlParameter("@EmployeeID", iEmployeeID))
                End With
                ' The source policy and target policy are both sent, so the procedure sees both
                ' ends of the move in a single call.
                clsAgency.DatabaseProxy.ExecuteNonQuery(cmdMoveAttach)
            End Using

        Catch excError As Exception
            Throw New Exception("An error occurred while moving the policy attachments. (Source = " & iSourcePolicyID.ToString & _
                ", Target = " & iTargetPolicyID.ToString & ")", excError)
        End Try

    End Sub

	''' <summary>
	''' What became of a source object that has no destination; RecordHistory takes it in the
	''' destination ID's place.
	''' </summary>
	Public Enum enumHistoryActionType
		''' <summary>
		''' Because the value is 0, passing Delete as the destination ID sends 0 to the procedure in
		''' place of a real destination ID.
		''' </summary>
		Delete = 0
	End Enum

	''' <summary>
	''' Records the history of the specified object being moved.
	''' </summary>
	Public Shared Sub RecordHistory(ByVal clsAgency As CAgency, ByVal iSourceObjectID As Integer, ByVal eSourceObjectType As enumObjectTypes, _
	ByVal iDestObjectID As Integer, ByVal eDestObjectType As enumObjectTypes, ByVal iEmployeeId As Integer)
		Try
			Using cmdRecordHistory As New SqlCommand("sPOL_RecordHistory")
				With cmdRecordHistory
					.CommandType = CommandType.StoredProcedure
					.Parameters.Add(New SqlParameter("@SourceObjectId", iSourceObjectID))
					.Parameters.Add(New SqlParameter("@SourceObjectTypeId", eSourceObjectType))
					.Parameters.Add(New SqlParameter("@DestObjectId", iDestObjectID))
                    ' The destination type is sent alongside even when the destination ID is a
                    ' history action such as Delete.
                    .Parameters.Add(New SqlParameter("@DestObjectTypeId", eDestObjectType))
                    .Parameters.Add(New SqlParameter("@EmployeeID", iEmployeeId))
				End With
				clsAgency.DatabaseProxy.ExecuteNonQuery(cmdRecordHistory)
			End Using

		Catch excError As Exception
			' Unlike the move methods, this message carries no IDs, so the inner exception is the
			' only detail about what failed.
			Throw New Exception("An error occurred while recording history.", excError)
		End Try
	End Sub

    ''' <summary>
    ''' Returns recordset with object name and number (if client or policy).
    ''' </summary>
    <CLSCompliant(False)> _
    Public Shared Function GetObjectNameAndNumber(ByVal clsAgency As CAgency, ByVal iObjectID As Integer, _
    ByVal eObjectType As enumObjectTypes) As ADODB.Recordset
        Try
            ' This method uses ADODB instead of SqlClient because it returns an ADODB.Recordset to
            ' the caller; the command is not wrapped in Using here.
            Dim objCommand As New ADODB.Command
            With objCommand
                .CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                .CommandText = "sPOL_GetObjectNameAndNo"
                ' The size argument is 0, which suits a fixed-length integer parameter; the object
                ' ID is bound as an input-only adInteger.
                .Parameters.Append(.CreateParameter("@ObjectID", _
                            ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 0, iObjectID))
                ' The enum converts to its integer value for the adInteger parameter, matching how
                ' the SqlClient methods send object types.
                .Parameters.Append(.CreateParameter("@ObjectTypeID", _
                            ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 0, eObjectType))
            End With
            ' The recordset is passed straight back to the caller; this method neither reads nor
            ' closes it.
            Return clsAgency.DatabaseProxy.OpenADOCommand(objCommand, False)

        Catch excError As Exception
            Throw New Exception("An error occurred while retrieving object's name and number.", excError)
        End Try

    End Function
End Class
