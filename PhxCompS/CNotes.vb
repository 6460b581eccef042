Option Explicit On
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports PhxLibS
Imports JaltaVo

''' <summary>
''' Serves note requests for the IPhxHandler dispatcher. HandleCall decodes the request parameters,
''' sets the agency, entity and employee fields that the data methods read, calls one method and
''' packs its result into a CPhxParam. The save and add paths run several stored procedures inside
''' one MelviVan.CDatabase transaction per note. The get paths turn SQL readers into ADO recordsets
''' for the caller.
''' </summary>
Public Class CNotes
  Implements PhxLibS.IPhxHandler
	Const OBJTYPE = 5000
	Const CLASS_NAME As String = "CNotes"	' Used in error handling
	
	Private mclsLog As MelviVan.CLog 'Logging object
	''' <summary>
	''' Set by the second constructor and again by each HandleCall. All database work goes through
	''' its DatabaseProxy or a transaction begun from it, so it must be assigned before any data
	''' method runs.
	''' </summary>
	Private mclsAgency As CAgency
	''' <summary>
	''' Backing field for State, the client state string carried in the first request parameter.
	''' </summary>
	Private msState As String
	Private miEntityID As Int32 'the database that is accessed by an Agency object
	''' <summary>
	''' The caller's identity as seen by the database. GetNote, ConvertToNote, SaveNotesHeader,
	''' RemoveNoteReminder and GetCompanyMessage send it, and SaveAssignedEmps uses it as
	''' appointment creator and activity owner. HandleCall replaces it with its iEmployeeId
	''' argument.
	''' </summary>
	Private miEmployeeID As Int32
	
  ''' <summary>
  ''' Values number from 1 in declaration order (Fetch_NoteList 1, Fetch_Note 2, and so on up to
  ''' GetUserAccess 21). HandleCall compares them with clsMethod.MethodType, so inserting or
  ''' reordering members changes which request number selects which case. A value with no matching
  ''' Case falls to the Not implemented exception.
  ''' </summary>
  Private Enum enumMethodType
    efuncFetch_NoteList = 1
    efuncFetch_Note
    efuncSave_Note
    efuncConvertToNote_Note
    efuncRemoveReminder_Note
    efuncFetch_NoteTitleList
    efuncSave_NoteTitle
    efuncFetch_CompanyMessage
    efuncGetEmployeeReminder
    efuncGetNoteSteps
    efuncGetNoteTitles
    efuncGetNoteCaption
    efuncGetReminderDays
    efuncGetEmpReminderList
    efuncCopyNoteFromExistingNote
    efuncAdd_Note
    efuncAdd_Header
    efuncAdd_Appointment
    efuncAdd_Reminder
    efuncAdd_History
    efuncGetUserAccess
  End Enum

  Private Enum enumSISModFlag
    eRowUpdated
    eRowInserted
    eRowDeleted
  End Enum

  ''' <summary>
  ''' Creates only the logger, so the agency, entity and employee fields stay empty until HandleCall
  ''' or the other constructor fills them.
  ''' </summary>
  Public Sub New()
    'set up logging
    mclsLog = New MelviVan.CLog(Me.GetType)
  End Sub
	
  ''' <summary>
  ''' Chains to New() so the logger is created first. It then stores the agency, entity and employee
  ''' that the data methods read when they are called directly rather than through HandleCall.
  ''' </summary>
  Public Sub New(ByVal clsAgency As PhxLibS.CAgency,
                 ByVal iEntityID As Int32,
                 ByVal iEmployeeID As Int32)
		'Class must be initialized before use
    Me.New()
    mclsAgency = clsAgency
    miEntityID = iEntityID
    miEmployeeID = iEmployeeID
  End Sub
	
  ''' <summary>
  ''' Holds the client state for the length of one call. HandleCall loads it from Params(1) and
  ''' writes it back at the end, and GetCompanyMessage puts it into its error text.
  ''' </summary>
  Private Property State() As String
    Get
      Return msState
    End Get
    Set(ByVal value As String)
      msState = value
    End Set
  End Property

  ''' <summary>
  ''' Every request carries the client state in Params(1). Depending on the case, the other inputs
  ''' are read either as one serialized CRPCBag from Params(2) or as separate typed values from
  ''' Params(2) onward. mclsAgency and miEmployeeID are refreshed first because the private data
  ''' methods read them instead of taking arguments. Any exception, including Not implemented, is
  ''' rethrown with a CNotes prefix.
  ''' </summary>
  Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As PhxLibS.CPhxMethod, ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeId As Integer) As PhxLibS.CPhxParam Implements PhxLibS.IPhxHandler.HandleCall
    Dim m_clsResult As PhxLibS.CPhxParam = New PhxLibS.CPhxParam
    Dim clsBag As MelviVan.CRPCBag
    Dim lPhxID As Integer
    Dim lNoteID As Integer
    Dim iNoteTypeID As Integer
    Dim iOwnerID As Integer
    Dim iRefID As Integer
    Dim lRecReminder As Boolean
		Dim colRecordsets As Microsoft.VisualBasic.Collection
    Dim rsNote As ADODB.Recordset
    Dim rsAssignedEmps As ADODB.Recordset
    Dim rsToDoList As ADODB.Recordset
    Dim rsHistory As ADODB.Recordset
    Dim bytaAppointmentData() As Byte
    Dim sOwnerID As String
    Dim sRefID As String
    Dim sRefType As String

    mclsAgency = clsAgency
    miEmployeeID = iEmployeeId

    Try
      With clsMethod
        ' The state is kept so it can be written back into the same parameter at the end. The four
        ' cases that Return inside the Select skip that write-back.
        Me.State = CType(.Params(1).DeSerializeParamData(False), String)
        Select Case .MethodType
          Case enumMethodType.efuncFetch_Note
            'Fetch Notes
            clsBag = New MelviVan.CRPCBag(CType(.Params(2).DeSerializeParamData(True), Byte()))
            miEntityID = clsBag.GetLong
            lNoteID = clsBag.GetLong
            colRecordsets = Me.GetNote(lNoteID)
            'serialize the results and send them back
            'createing a disconnected recordset 
            clsBag = New MelviVan.CRPCBag()
            ' GetNote can return several recordsets from one call, and the whole collection goes
            ' into a fresh bag as the single reply.
            clsBag.AddRsCollection(colRecordsets)
            m_clsResult.SerializeRPCBag(clsBag)
            Return m_clsResult

          Case enumMethodType.efuncSave_Note
            ' Each Get call takes the next item, so this order must match the order in which the
            ' request bag was filled. The items are entity, note ID, the note recordset, assigned
            ' employees, to-do steps, history, appointment bytes, and then the owner, reference
            ' and reference type strings. SaveNote splits those three strings by index.
            clsBag = New MelviVan.CRPCBag(CType(.Params(2).DeSerializeParamData(True), Byte()))
            miEntityID = clsBag.GetLong
            lPhxID = clsBag.GetLong
            rsNote = clsBag.GetRecordSet
            rsAssignedEmps = clsBag.GetRecordSet
            rsToDoList = clsBag.GetRecordSet
            rsHistory = clsBag.GetRecordSet
            bytaAppointmentData = clsBag.GetByteArray
            sOwnerID = clsBag.GetString
            sRefID = clsBag.GetString
            sRefType = clsBag.GetString
            ' SaveNote returns the saved note's recordsets from GetNote, or Nothing when its
            ' transaction was rolled back, and the result is packed as it is.
            colRecordsets = Me.SaveNote(lPhxID, rsNote, rsAssignedEmps, rsToDoList, rsHistory, bytaAppointmentData, sOwnerID, sRefID, sRefType)
            ''serialize the results and send them back
            clsBag = New MelviVan.CRPCBag
            clsBag.AddRsCollection(colRecordsets)
            m_clsResult.SerializeRPCBag(clsBag)
            Return m_clsResult

          Case enumMethodType.efuncConvertToNote_Note
            clsBag = New MelviVan.CRPCBag(CType(.Params(2).DeSerializeParamData(True), Byte()))
            miEntityID = clsBag.GetLong
            lNoteID = clsBag.GetLong
            iNoteTypeID = clsBag.GetLong
            iOwnerID = clsBag.GetLong
            iRefID = clsBag.GetLong
            Dim sContent As String = clsBag.GetString
            ' ConvertToNote either returns True or throws. The Boolean sent back is therefore True
            ' whenever this case replies, and failures reach the client as the rethrown exception.
            Dim blnRetVal As Boolean = Me.ConvertToNote(lNoteID, _
                                                        iNoteTypeID, _
                                                        iOwnerID, _
                                                        iRefID, _
                                                        sContent)
            'serialize the results and send them back
            clsBag = New MelviVan.CRPCBag
            clsBag.AddBoolean(blnRetVal)
            m_clsResult.SerializeRPCBag(clsBag)
            Return m_clsResult

          Case enumMethodType.efuncRemoveReminder_Note
            clsBag = New MelviVan.CRPCBag(CType(.Params(2).DeSerializeParamData(True), Byte()))
            miEntityID = clsBag.GetLong
            lNoteID = clsBag.GetLong
            ' RemoveNoteReminder also returns True or throws, so lRecReminder is True on every
            ' normal reply.
            lRecReminder = Me.RemoveNoteReminder(lNoteID)
            ''serialize the results and send them back
            clsBag = New MelviVan.CRPCBag
            clsBag.AddBoolean(lRecReminder)
            m_clsResult.SerializeRPCBag(clsBag)
            Return m_clsResult

          Case enumMethodType.efuncFetch_NoteList
            ' Params 2 to 4 fill entity, owner and note type. The empty argument leaves lRefID at
            ' its -1 default, and the handler's iEmployeeId goes in last.
            m_clsResult.SerializeRecordsetParam( _
                Me.GetNoteList( _
                CType(.Params(2).DeSerializeParamData(False), Long), _
                CType(.Params(3).DeSerializeParamData(False), Long), _
                CType(.Params(4).DeSerializeParamData(False), Char), , _
                iEmployeeId))
          Case enumMethodType.efuncFetch_NoteTitleList
            m_clsResult.SerializeRecordsetParam( _
                Me.GetTitleList( _
                CType(.Params(2).DeSerializeParamData(False), Long), _
                CType(.Params(3).DeSerializeParamData(False), Long)))

          Case enumMethodType.efuncSave_NoteTitle
            ' Param 2 arrives as a string and is converted to the entity Long, and Param 4 arrives
            ' as an Integer and is turned into the step text. For example "12" and 5 become 12 and
            ' "5". lReturn is fixed at 3.
            m_clsResult.SerializeRecordsetParam( _
                Me.saveNoteTitle( _
                CType(CType(.Params(2).DeSerializeParamData(False), String), Long), _
                CType(.Params(3).DeSerializeParamData(False), String), _
                CType(CType(.Params(4).DeSerializeParamData(False), Integer), String), _
                3))

          Case enumMethodType.efuncFetch_CompanyMessage
            'Fetch Notes
            clsBag = New MelviVan.CRPCBag(CType(.Params(2).DeSerializeParamData(True), Byte()))
            miEntityID = clsBag.GetLong
            Dim lCompanyMsgId As Long = clsBag.GetLong
            ' GetCompanyMessage already returns a bag, so none is built here. This case falls
            ' through to the state write-back.
            clsBag = Me.GetCompanyMessage(lCompanyMsgId)
            'serialize the results and send them back
            m_clsResult.SerializeRPCBag(clsBag)

          Case enumMethodType.efuncGetEmployeeReminder
            ' This case reads Params 3 and 4 as the appointment and employee IDs; Params 2 is not
            ' read.
            m_clsResult.SerializeRecordsetParam( _
                Me.GetEmployeeReminder( _
                CType(.Params(3).DeSerializeParamData(False), Integer), _
                CType(.Params(4).DeSerializeParamData(False), Integer)))

          Case enumMethodType.efuncGetNoteSteps
            m_clsResult.SerializeRecordsetParam( _
                Me.GetNoteSteps( _
                CType(.Params(2).DeSerializeParamData(False), Integer), _
                CType(.Params(3).DeSerializeParamData(False), Integer), _
                CType(.Params(4).DeSerializeParamData(False), Integer)))

          Case enumMethodType.efuncGetNoteTitles
            m_clsResult.SerializeRecordsetParam( _
                Me.GetNoteTitles( _
                CType(.Params(2).DeSerializeParamData(False), Integer), _
                CType(.Params(3).DeSerializeParamData(False), String)))

          Case enumMethodType.efuncGetNoteCaption
            m_clsResult.SerializeRecordsetParam( _
                Me.GetNoteCaption( _
                CType(.Params(2).DeSerializeParamData(False), Integer), _
                CType(.Params(3).DeSerializeParamData(False), String)))

          Case enumMethodType.efuncGetReminderDays
            m_clsResult.SerializeIntegerParam( _
                Me.GetReminderDays( _
                CType(.Params(2).DeSerializeParamData(False), Integer), _
                CType(.Params(3).DeSerializeParamData(False), Integer)))

          Case enumMethodType.efuncGetUserAccess
            ' Params 2 to 4 are entity, employee and owner. The permission goes back as an integer
            ' parameter, 0 when the query yields no row.
            m_clsResult.SerializeIntegerParam( _
                Me.GetUserAccess( _
                CType(.Params(2).DeSerializeParamData(False), Integer), _
                CType(.Params(3).DeSerializeParamData(False), Integer), _
                CType(.Params(4).DeSerializeParamData(False), Integer)))

          Case enumMethodType.efuncGetEmpReminderList
            m_clsResult.SerializeRecordsetParam( _
                Me.GetEmpReminderList( _
                CType(.Params(2).DeSerializeParamData(False), Integer), _
                CType(.Params(3).DeSerializeParamData(False), Integer), _
                CType(.Params(4).DeSerializeParamData(False), DateTime)))

          Case enumMethodType.efuncCopyNoteFromExistingNote
            ' Six Integer inputs in the order entity, note, owner, reference, note type and
            ' employee. The procedure's scalar result is sent back as an integer parameter.
            m_clsResult.SerializeIntegerParam( _
                Me.CopyNoteFromExistingNote( _
                CType(.Params(2).DeSerializeParamData(False), Integer), _
                CType(.Params(3).DeSerializeParamData(False), Integer), _
                CType(.Params(4).DeSerializeParamData(False), Integer), _
                CType(.Params(5).DeSerializeParamData(False), Integer), _
                CType(.Params(6).DeSerializeParamData(False), Integer), _
                CType(.Params(7).DeSerializeParamData(False), Integer)))

          Case Else
            ' Unknown methods are reported as ObjType * 1000 + MethodType, so ObjType 5 with
            ' MethodType 99 produces a message ending in 5099.
            Throw New Exception("Not implemented MethodRef: " & CStr(.ObjType * 1000 + .MethodType))
        End Select
        ' Only cases that leave the Select normally reach this line, and they put the client state
        ' back into Params(1) before returning the result.
        .Params(1).SerializeStringParam(Me.State)
        Return m_clsResult
      End With
    Catch e As Exception
      ' The new exception carries only e.Message. The data methods already embed e.ToString in
      ' their own messages, so their inner details survive through this text.
      Throw New Exception("CNotes: " & e.Message)
    End Try
  End Function

  ''' <summary>
  ''' Builds an EXEC string from the two numbers and returns its result as a recordset. Entity 12
  ''' and source 3 run exec sNOTE_GetTitleList 12,3. Failures are rethrown with the method name and
  ''' the full inner exception text.
  ''' </summary>
  <CLSCompliant(False)> _
  Public Function GetTitleList(ByVal lEntityID As Long, ByVal lSource As Long) As ADODB.Recordset
    Dim strCmd As String = "exec sNOTE_GetTitleList "
		
		Try
			strCmd = strCmd & CStr(lEntityID) & "," & CStr(lSource)
			Return mclsAgency.DatabaseProxy.OpenADORecordset(strCmd, False)
		Catch e As Exception
      Throw New Exception( _
        CLASS_NAME & ".GetTitleList: Unable to get TitleList:" & vbNewLine & _
                                e.ToString)
		End Try
	End Function

  ''' <summary>
  ''' Concatenates all five arguments into one EXEC statement, with the note type quoted. With
  ''' entity 12 and every default it runs exec sNOTE_GetNotesListByType 12,-1,'%',-1,0, since an
  ''' Integer left as Nothing is 0.
  ''' </summary>
  <CLSCompliant(False)> _
  Public Function GetNoteList(ByVal lEntityID As Long, _
      Optional ByVal lOwnerID As Long = -1, _
      Optional ByVal cNoteType As Char = "%", _
      Optional ByVal lRefID As Long = -1, _
      Optional ByVal iEmployeeID As Integer = Nothing) _
      As ADODB.Recordset
    Dim strCmd As String = "exec sNOTE_GetNotesListByType "

    Try
      ' Replace doubles any single quote in the type character so the character is passed as text
      ' inside the quoted literal; ' becomes ''.
      strCmd = strCmd & lEntityID & "," & _
          lOwnerID & ",'" & Replace(cNoteType, "'", "''") & "'," & lRefID & "," & iEmployeeID
      Return mclsAgency.DatabaseProxy.OpenADORecordset(strCmd, False)
    Catch e As Exception
      Throw New Exception( _
        CLASS_NAME & ".GetNoteList: Unable to get NoteList:" & _
                                vbNewLine & _
                                e.ToString)
    End Try
  End Function

  ''' <summary>
  ''' Takes only the note ID; entity and employee come from miEntityID and miEmployeeID, so both
  ''' must be set first. Entity 12, note 40 and employee 7 run EXEC sNOTE_GetNote 12,40,7, and every
  ''' result set comes back as a Collection of recordsets. SaveNote calls it to return the saved
  ''' note.
  ''' </summary>
  Public Function GetNote(ByVal lNoteID As Long) As Collection
    Dim strCmd As String = "EXEC sNOTE_GetNote "

    Try
      strCmd = strCmd & miEntityID & "," & _
          lNoteID & "," & _
          miEmployeeID
      Return mclsAgency.DatabaseProxy.OpenMultipleADORecordset(strCmd, False)
    Catch e As Exception
      GetNote = Nothing
      Throw New Exception( _
        CLASS_NAME & ".GetNote: Unable to get Note:" & _
                                 vbNewLine & e.ToString)
    End Try
  End Function

  ''' <summary>
  ''' Passes the caller's IDs and text, plus miEntityID and miEmployeeID, to sNOTE_ConvertToNote
  ''' through the agency proxy. The result is True on success. Any failure is rethrown with the
  ''' method name, so False is never returned.
  ''' </summary>
  Public Function ConvertToNote(ByVal lNoteID As Long, _
                                ByVal lNoteTypeID As Long, _
                                ByVal lOwnerID As Long, _
                                ByVal lRefID As Long, _
                                ByVal sContent As String) As Boolean

    Dim sc As New SqlCommand
    Try
      With sc
        .CommandText = "sNOTE_ConvertToNote"
        .CommandType = CommandType.StoredProcedure

        .Parameters.Add("@EntityID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = miEntityID

        .Parameters.Add("@NoteID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = lNoteID

        .Parameters.Add("@NoteTypeID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = lNoteTypeID

        .Parameters.Add("@OwnerID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = lOwnerID

        .Parameters.Add("@RefID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = lRefID

        .Parameters.Add("@EmployeeID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = miEmployeeID

        ' With Size 100, content longer than 100 characters is cut to its first 100 when the
        ' command is sent.
        .Parameters.Add("@Content", SqlDbType.VarChar, 100)
        .Parameters(.Parameters.Count - 1).Value = sContent

      End With
      mclsAgency.DatabaseProxy.ExecuteNonQuery(sc)
      Return True
    Catch e As Exception
      Throw New Exception(
        CLASS_NAME & ".ConvertToNote: Unable to convert message to Note:" & vbNewLine & e.ToString)
    End Try
  End Function

  ''' <summary>
  ''' For each entry of the pipe-delimited reference list, writes one header plus its assigned
  ''' employees, to-do steps and history, all in one transaction. The transaction is begun before
  ''' the Try so the Catch can roll it back. The three delimited strings are split in parallel:
  ''' "10|11", "10|11" and "1|1" give two headers, each starting from the incoming note ID. Any
  ''' failure rolls back every header in the call and returns Nothing; success returns GetNote for
  ''' the last header's ID.
  ''' </summary>
  Private Function SaveNote(ByVal lNoteID As Long, _
                            ByVal rsNote As ADODB.Recordset, _
                            ByVal rsAssignedEmps As ADODB.Recordset, _
                            ByVal rsToDoList As ADODB.Recordset, _
                            ByVal rsHistory As ADODB.Recordset, _
                            ByVal bytaAppointmentData() As Byte, _
                            ByVal sOwnerID As String, _
                            ByVal sRefID As String, _
                            ByVal sRefType As String) As Collection

    Dim clsTransaction As MelviVan.CDatabase
    clsTransaction = mclsAgency.DatabaseProxy.BeginTransaction("")
    ' One timestamp serves the whole save, so the header, assignment, step and history rows of
    ' every reference share the same updated time.
    Dim UpdatedTs As DateTime = Now

    Dim arr_sOwners() As String
    Dim arr_sRefs() As String
    Dim arr_sRefTypes() As String
    Dim i As Long
    ' The incoming ID is kept apart because lNoteID is reassigned to each header's result, while
    ' every pass hands the original ID to SaveNotesHeader.
    Dim lFromNoteID As Long = lNoteID

    Try
      ' An empty reference string skips both the loop and the commit. The Finally then reloads the
      ' incoming note if its ID is positive, or returns Nothing.
      If sRefID <> "" Then
        arr_sOwners = Split(sOwnerID, "|")
        arr_sRefs = Split(sRefID, "|")
        arr_sRefTypes = Split(sRefType, "|")
        ' UBound of the reference list bounds the loop, so the owner and type lists need at least
        ' as many entries. A shorter list raises an index error that the Catch turns into a
        ' rollback. The string entries are converted implicitly to the Long parameters, and
        ' non-numeric text fails the same way.
        For i = 0 To UBound(arr_sRefs)
          lNoteID = SaveNotesHeader(lFromNoteID, rsNote, arr_sOwners(i), arr_sRefs(i), arr_sRefTypes(i), UpdatedTs, clsTransaction)
          ' SaveNotesHeader swallows its own errors and returns 0. A non-positive ID is therefore
          ' turned into an exception here to force the rollback.
          If lNoteID > 0 Then
            If Not rsAssignedEmps Is Nothing Then
              ' The child savers return False instead of throwing. Each False becomes an exception
              ' so the shared Catch rolls back everything written in this call. A Nothing
              ' recordset means no call is made for that part.
              If Not SaveAssignedEmps(lNoteID, rsAssignedEmps, bytaAppointmentData, UpdatedTs, clsTransaction, rsNote.Fields("SubTitle").Value & "") Then
                lNoteID = 0
                Throw New Exception("Failed while saving Assigned Employees. ")
              End If
            End If
            If Not rsToDoList Is Nothing Then
              If Not SaveToDoList(lNoteID, rsToDoList, UpdatedTs, clsTransaction) Then
                lNoteID = 0
                Throw New Exception("Failed while saving ToDo List. ")
              End If
            End If
            If Not rsHistory Is Nothing Then
              If Not SaveHistory(lNoteID, rsHistory, UpdatedTs, clsTransaction) Then
                lNoteID = 0
                Throw New Exception("Failed while saving Notes History. ")
              End If
            End If
          Else
            Throw New Exception("Failed while saving Notes Header. ")
          End If
        Next
        clsTransaction.CommitTransaction()
      End If
    Catch e As Exception
      ' Setting lNoteID to 0 makes the Finally return Nothing, which is how HandleCall learns the
      ' save failed. The error text goes only to the debug output.
      lNoteID = 0
      clsTransaction.RollbackTransaction()
      Debug.Print(e.Message)
    Finally
      ' The Finally builds the result on both paths. After a commit, lNoteID holds the ID returned
      ' for the last reference in the list.
      If lNoteID > 0 Then
        SaveNote = Me.GetNote(lNoteID)
      Else
        SaveNote = Nothing
      End If
    End Try
  End Function

  Private Function SaveNotesHeader(ByVal lNoteID As Long, _
                                   ByVal rsNote As ADODB.Recordset, _
                                   ByVal lOwnerID As Long, _
                                   ByVal lRefID As Long, _
                                   ByVal lRefType As Long, _
                                   ByVal UpdatedTs As DateTime, _
                                   ByRef clsTransaction As MelviVan.CDatabase) As Integer
    Dim sc As New SqlCommand

    Try
      SaveNotesHeader = 0
      With sc
        .CommandText = "sNOTE_ModNotesHeader"
        .CommandType = CommandType.StoredProcedure

        .Parameters.Add("@EntityID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = miEntityID

        .Parameters.Add("@NoteID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = lNoteID

        .Parameters.Add("@NoteTitleID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = rsNote.Fields("NoteTitleID").Value

        .Parameters.Add("@OwnerID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = lOwnerID

        .Parameters.Add("@RefID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = lRefID

        .Parameters.Add("@NoteTypeID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = lRefType

        .Parameters.Add("@NoteSubType", SqlDbType.VarChar, 10)
        ' Appending an empty string turns a null field into "" so this VarChar parameter does not
        ' receive DBNull. SubTitle is handled the same way.
        .Parameters(.Parameters.Count - 1).Value = rsNote.Fields("RefSubType").Value & ""

        .Parameters.Add("@EmployeeID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = miEmployeeID

        .Parameters.Add("@UpdatedDate", SqlDbType.DateTime)
        .Parameters(.Parameters.Count - 1).Value = UpdatedTs

        .Parameters.Add("@SubTitle", SqlDbType.VarChar, 80)
        .Parameters(.Parameters.Count - 1).Value = rsNote.Fields("SubTitle").Value & ""

        .Parameters.Add("@AllowClearOnDownload", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = rsNote.Fields("AllowClearOnDownload").Value

        .Parameters.Add("@NoteIDNew", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = lNoteID
        .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.InputOutput
      End With
      clsTransaction.ExecuteNonQuery(sc)

      ' The output value is read after execution, so it holds what the procedure set. It is
      ' converted implicitly to the Integer result.
      SaveNotesHeader = sc.Parameters("@NoteIDNew").Value

    Catch e As Exception
      Debug.Print(e.Message)
    Finally
      sc.Dispose()
    End Try

  End Function

  ''' <summary>
  ''' Walks every row of rsAssignedEmps and decides, from its Select, SIS_MODFlag, AppointmentID and
  ''' ClearReminder columns, whether a calendar appointment is added, updated or dropped. It
  ''' rewrites the row's flag, AppointmentID and Reminder to match, then sends the row to
  ''' sNOTE_ModNoteAssignedEmployees on the caller's transaction. Names of employees whose reminder
  ''' changed are logged as one activity at the end. Any failure goes to debug output and returns
  ''' False, which makes SaveNote roll back.
  ''' </summary>
  Private Function SaveAssignedEmps(ByVal lNoteID As Long, _
                                     ByVal rsAssignedEmps As ADODB.Recordset, _
                                     ByVal bytaAppointmentData() As Byte, _
                                     ByVal UpdatedTs As DateTime, _
                                     ByRef clsTransaction As MelviVan.CDatabase, _
                                     ByVal sNoteSubTitle As String) As Boolean

    Dim sNames As String

    Try
      SaveAssignedEmps = False
      sNames = ""
      With rsAssignedEmps
        ' Rows are visited only when RecordCount is positive, so an empty recordset yields True
        ' with no database calls.
        If .RecordCount > 0 Then
          .MoveFirst()

          Do Until .EOF
            ' Rows with stored appointment text and ClearReminder False go through the calendar
            ' branch. All other rows take the Else branch, which only keeps or clears assignment
            ' values.
            If .Fields("AppointmentData").Value.ToString.Length > 0 And _
                .Fields("ClearReminder").Value = False Then
              'Assign values to Appointment object
              Dim oAppt As CCalendar.CCalendarAppointment = New CCalendar.CCalendarAppointment
              Dim oCal As CCalendar = New CCalendar(mclsAgency, miEmployeeID)
              Dim bytSerialized As Byte()

              ' The appointment text is turned back into bytes with code page 1252, one byte per
              ' character, and handed to the Serialized property to rebuild the appointment.
              bytSerialized = System.Text.Encoding.GetEncoding(1252).GetBytes(rsAssignedEmps.Fields("AppointmentData").Value)
              oAppt.Serialized = bytSerialized

              ' set employee id if appointment and assign was for another employee
              If rsAssignedEmps.Fields("EmployeeID").Value <> oAppt.EmployeeID Then
                ' The row's employee overrides the one stored in the appointment, so an assignment
                ' made for another employee is saved under that employee.
                oAppt.EmployeeID = CInt(rsAssignedEmps.Fields("EmployeeID").Value)
              End If
              ' if the created by is null, set it as the recordset or employeeid
              If oAppt.CreatedBy = 0 And .Fields("AppointmentID").Value = 0 Then
                ' A CreatedBy of 0 is filled with the current employee. A brand-new appointment
                ' (AppointmentID 0) also gets the fixed title "Note Title".
                oAppt.CreatedBy = miEmployeeID
                oAppt.Title = "Note Title"
              ElseIf oAppt.CreatedBy = 0 Then
                oAppt.CreatedBy = miEmployeeID
              End If
              ' Inserted, selected rows get a new appointment. Its ID is written back to the row
              ' before the row is saved, so the procedure receives the new ID. The name is
              ' collected only when AddAppointment reports success.
              If .Fields("SIS_MODFlag").Value = enumSISModFlag.eRowInserted And _
                  .Fields("Select").Value = True Then
                If .Fields("ClearReminder").Value = False Then
                  If oCal.AddAppointment(oAppt) Then
                    .Fields("AppointmentID").Value = oAppt.AppointmentID
                    sNames = sNames & "," & .Fields("AssignedToName").Value
                  End If
                Else
                  .Fields("Reminder").Value = ""
                End If
              ' An updated row with no appointment yet is handled as an insert. Its flag becomes 1
              ' so the procedure adds the assignment, and a new appointment is created. Flag 0,
              ' Select True and AppointmentID 0 leave here with flag 1 and the new ID.
              ElseIf .Fields("SIS_MODFlag").Value = enumSISModFlag.eRowUpdated And _
                  .Fields("Select").Value = True And _
                  .Fields("AppointmentID").Value = 0 Then
                .Fields("SIS_MODFlag").Value = enumSISModFlag.eRowInserted
                If .Fields("ClearReminder").Value = False Then
                  If oCal.AddAppointment(oAppt) Then
                    .Fields("AppointmentID").Value = oAppt.AppointmentID
                    sNames = sNames & "," & .Fields("AssignedToName").Value
                  End If
                Else
                  .Fields("Reminder").Value = ""
                End If
              ' An updated row that already has an appointment keeps its ID and goes to
              ' UpdateAppointment. The ID read back afterwards is stored in the row.
              ElseIf .Fields("SIS_MODFlag").Value = enumSISModFlag.eRowUpdated And _
                  .Fields("Select").Value = True And _
                  .Fields("AppointmentID").Value > 0 Then
                If .Fields("ClearReminder").Value = True Or .Fields("ClearReminder").Value = 1 Then
                  .Fields("AppointmentID").Value = 0
                  .Fields("Reminder").Value = ""
                  sNames = sNames & "," & .Fields("AssignedToName").Value
                Else
                  oAppt.AppointmentID = .Fields("AppointmentID").Value
                  If oCal.UpdateAppointment(oAppt) Then
                    .Fields("AppointmentID").Value = oAppt.AppointmentID
                    sNames = sNames & "," & .Fields("AssignedToName").Value
                  End If
                End If
              End If
              oCal = Nothing
              oAppt = Nothing
            Else
              ' A selected row outside the calendar branch keeps its assignment but loses its
              ' appointment and reminder text. A row with AppointmentID 0 is marked as inserted; a
              ' row that had an appointment is listed as a changed reminder.
              If .Fields("Select").Value = True Then
                If .Fields("AppointmentID").Value = 0 Then
                  .Fields("SIS_MODFlag").Value = enumSISModFlag.eRowInserted
                Else
                  sNames = sNames & "," & .Fields("AssignedToName").Value
                End If
                .Fields("AppointmentID").Value = 0
                .Fields("Reminder").Value = ""
              End If
            End If

            ' Unselected rows are sent with flag 2 (deleted). The branches above act only on
            ' selected rows, so this is the flag those rows end with.
            If .Fields("Select").Value = False Then
              .Fields("SIS_MODFlag").Value = enumSISModFlag.eRowDeleted
            End If

            ' One command per row runs on the shared transaction. A failure is rethrown with its
            ' full text, caught by the outer Catch and turned into a False result; the command is
            ' disposed on both paths.
            Dim sc As New SqlCommand
            Try
              With sc
                .CommandText = "sNOTE_ModNoteAssignedEmployees"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@ActionFlag", SqlDbType.TinyInt)
                .Parameters(.Parameters.Count - 1).Value = rsAssignedEmps.Fields("SIS_MODFlag").Value

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@NoteID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lNoteID

                .Parameters.Add("@EmployeeID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = rsAssignedEmps.Fields("EmployeeID").Value

                .Parameters.Add("@AppointmentID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = rsAssignedEmps.Fields("AppointmentID").Value

                .Parameters.Add("@ReminderDesc", SqlDbType.VarChar, 80)
                .Parameters(.Parameters.Count - 1).Value = rsAssignedEmps.Fields("Reminder").Value & ""

                .Parameters.Add("@PriorityInd", SqlDbType.TinyInt)
                .Parameters(.Parameters.Count - 1).Value = rsAssignedEmps.Fields("Priority").Value

                .Parameters.Add("@AssignTs", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = UpdatedTs

              End With
              clsTransaction.ExecuteNonQuery(sc)
            Catch e As Exception
              sc.Dispose()
              Throw New Exception(e.ToString)
            End Try
            sc.Dispose()

            .MoveNext()
          Loop
        End If
      End With

      ' The activity is written only when at least one name was collected. Mid(sNames, 2) drops
      ' the leading comma, so ",X,Y" appears as "X,Y" in the text.
      If sNames <> "" Then
        Dim mclsActivities As PhxLibS.CActivities
        mclsActivities = New PhxLibS.CActivities(mclsAgency)
        Call mclsActivities.InsertActivity( _
          0, _
          PhxLibS.CActivities.enumActivityTypes.eReminder, _
          Date.Now, _
          Date.Now, _
          miEmployeeID, _
          PhxLibS.CActivities.enumActivityStatus.eComplete, _
          "Reminder date(s) changed on Note/ToDo List titled " & sNoteSubTitle & " for " & _
            Mid(sNames, 2) & ".", _
          PhxLibS.CActivities.enumModuleTypes.eClientNotes, _
          PhxLibS.CActivities.enumApplicationTypes.ecstrNotesApp, _
          0, _
          PhxLibS.enumObjectTypes.eNote, _
          "")
        mclsActivities = Nothing
      End If


      ' Reached only after every row and the activity insert completed without an exception.
      SaveAssignedEmps = True

    Catch e As Exception
      Debug.Write(e.ToString)
    Finally

    End Try

  End Function

  ''' <summary>
  ''' Sends each row of rsToDoList to sNOTE_ModNoteSteps with the row's own SIS_MODFlag as the
  ''' action, so the client's flag decides insert, update or delete. Every row is stamped with the
  ''' shared UpdatedTs, and null Steps and Comments go as empty text. Returns True after the last
  ''' row, including for an empty recordset. It returns False at the first failing row, leaving
  ''' earlier rows for SaveNote's rollback.
  ''' </summary>
  Private Function SaveToDoList(ByVal lNoteID As Long, _
                                 ByVal rsToDoList As ADODB.Recordset, _
                                 ByVal UpdatedTs As DateTime, _
                                 ByRef clsTransaction As MelviVan.CDatabase) As Boolean

    Try
      SaveToDoList = False
      With rsToDoList
        If .RecordCount > 0 Then
          .MoveFirst()

          Do Until .EOF
            Dim sc As New SqlCommand
            Try
              With sc
                .CommandText = "sNOTE_ModNoteSteps"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@ActionFlag", SqlDbType.TinyInt)
                .Parameters(.Parameters.Count - 1).Value = rsToDoList.Fields("SIS_MODFlag").Value

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@NoteID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lNoteID

                .Parameters.Add("@NoteStepID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = rsToDoList.Fields("NoteStepID").Value

                .Parameters.Add("@NoteStepTemplateID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = rsToDoList.Fields("StepTemplateID").Value

                .Parameters.Add("@Completed", SqlDbType.TinyInt)
                .Parameters(.Parameters.Count - 1).Value = rsToDoList.Fields("Completed").Value

                .Parameters.Add("@StepDescription", SqlDbType.VarChar, 50)
                .Parameters(.Parameters.Count - 1).Value = rsToDoList.Fields("Steps").Value & ""

                .Parameters.Add("@Comments", SqlDbType.VarChar, 255)
                .Parameters(.Parameters.Count - 1).Value = rsToDoList.Fields("Comments").Value & ""

                .Parameters.Add("@SortOrder", SqlDbType.TinyInt)
                .Parameters(.Parameters.Count - 1).Value = rsToDoList.Fields("SortOrder").Value

                .Parameters.Add("@UpdatedDate", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = UpdatedTs

              End With
              clsTransaction.ExecuteNonQuery(sc)
            Catch e As Exception
              sc.Dispose()
              Throw New Exception(e.ToString)
            End Try
            sc.Dispose()

            .MoveNext()
          Loop
        End If
      End With

      SaveToDoList = True

    Catch e As Exception
      Debug.Write(e.ToString)
    End Try

  End Function

  ''' <summary>
  ''' Follows the same row-by-row pattern as SaveToDoList, using sNOTE_ModNoteHistory. Each row's
  ''' flag picks the action, the note ID is the header just saved, and all rows share UpdatedTs.
  ''' Content is passed as the raw field value, so a null field reaches the procedure as DBNull.
  ''' </summary>
  Private Function SaveHistory(ByVal lNoteID As Long, _
                                 ByVal rsHistory As ADODB.Recordset, _
                                 ByVal UpdatedTs As DateTime, _
                                 ByRef clsTransaction As MelviVan.CDatabase) As Boolean

    Try
      SaveHistory = False
      With rsHistory
        If .RecordCount > 0 Then
          .MoveFirst()

          Do Until .EOF
            Dim sc As New SqlCommand
            Try
              With sc
                .CommandText = "sNOTE_ModNoteHistory"
                .CommandType = CommandType.StoredProcedure

                .Parameters.Add("@ActionFlag", SqlDbType.TinyInt)
                .Parameters(.Parameters.Count - 1).Value = rsHistory.Fields("SIS_MODFlag").Value

                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = miEntityID

                .Parameters.Add("@NoteID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = lNoteID

                .Parameters.Add("@Added_EmployeeID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = rsHistory.Fields("Added_EmployeeID").Value

                .Parameters.Add("@NoteActionTypeID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = rsHistory.Fields("NoteActionTypeID").Value

                .Parameters.Add("@Content", SqlDbType.VarChar, OBJTYPE)
                .Parameters(.Parameters.Count - 1).Value = rsHistory.Fields("Content").Value

                .Parameters.Add("@UpdatedDate", SqlDbType.DateTime)
                .Parameters(.Parameters.Count - 1).Value = UpdatedTs

              End With
              clsTransaction.ExecuteNonQuery(sc)
            Catch e As Exception
              sc.Dispose()
              Throw New Exception(e.ToString)
            End Try
            sc.Dispose()

            .MoveNext()
          Loop
        End If
      End With

      SaveHistory = True

    Catch e As Exception
      Debug.Write(e.ToString)
    End Try

  End Function

  ''' <summary>
  ''' Concatenates an EXEC call with both strings quoted and single quotes in the title doubled.
  ''' Entity 12, title Intake, steps "5" and the default 3 run exec sNOTE_saveNoteTitle
  ''' 12,'Intake','5',3, and the first result comes back as a recordset.
  ''' </summary>
  Private Function saveNoteTitle(ByVal lEntityID As Long, ByVal sNoteTitle As String, _
                                  ByVal sNoteSteps As String, Optional ByVal lReturn As Long = 3) As ADODB.Recordset
    Dim strCmd As String = "exec sNOTE_saveNoteTitle "

    Try
      strCmd = strCmd & lEntityID & ",'" & Replace(sNoteTitle, "'", "''") & "','" & sNoteSteps & "'," & lReturn
      Return mclsAgency.DatabaseProxy.OpenADORecordset(strCmd, False)
    Catch e As Exception
      Throw New Exception(
        CLASS_NAME & ".saveNoteTitle: Unable to save NoteTitle:" & vbNewLine & _
                                e.ToString)
    End Try
  End Function

  Public Function RemoveNoteReminder(ByVal lNoteID As Long) As Boolean
    Dim sc As New SqlCommand
    Try
      With sc
        .CommandText = "sNOTE_RemoveNoteAssignment"
        .CommandType = CommandType.StoredProcedure

        .Parameters.Add("@EntityID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = miEntityID

        .Parameters.Add("@NoteID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = lNoteID

        .Parameters.Add("@AssignedEmpID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = miEmployeeID
      End With
      mclsAgency.DatabaseProxy.ExecuteNonQuery(sc)
      Return True
    Catch e As Exception
      Throw New Exception(
        CLASS_NAME & ".DeleteNote: Unable to remove/Delete note reminder:" & vbNewLine & e.ToString)
    End Try

  End Function

  ''' <summary>
  ''' Runs sNote_GetCompanyMessage for the note, entity and employee, converts every result set the
  ''' reader yields into an ADO recordset, and packs the collection into the returned bag. strStep
  ''' records the stage reached so the logged and rethrown message can name it, along with the
  ''' client state.
  ''' </summary>
  Private Function GetCompanyMessage(ByVal lNoteID As Long) As MelviVan.CRPCBag
    Dim sc As New SqlCommand 'sql command object
    Dim strStep As String = ""   'work string variable
    Dim colRecordsets As New Microsoft.VisualBasic.Collection
    GetCompanyMessage = New MelviVan.CRPCBag()
    Try
      With sc
        strStep = "Building command object"
        .CommandText = "sNote_GetCompanyMessage"
        .CommandType = CommandType.StoredProcedure

        .Parameters.Add("@EntityID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = miEntityID

        .Parameters.Add("@NoteID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = lNoteID

        .Parameters.Add("@EmployeeID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = miEmployeeID

      End With

      strStep = "Executing SQL"
      'Use the data reader method since we don't need to update the data
      Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sc)
        strStep = "Converting to ADO classic recordset"
          ' Do...Loop While converts the current result set before NextResult is called. The first
          ' result set is therefore taken, and the loop stops after the last one.
          Do
              colRecordsets.Add(MelviVan.CADOConverter.DataReaderToRecordset(dr))
          Loop While dr.NextResult
      End Using

      'Add the list of recordsets we generated to the collection that 
      'will be returned to the client.
      GetCompanyMessage.AddRsCollection(colRecordsets)

      'and done.

    Catch ex As Exception
      Dim strError As String = String.Format( _
          "Exception raised while {0} in Get Recordsets for tree. Client State is {1}", _
           strStep, State)
      ' The error is logged with the exception object itself, while the rethrown exception carries
      ' it only as text.
      mclsLog.LogError(strError, ex)
      Throw New Exception( _
          CLASS_NAME & ".GetCompanyMessage: " & strError & Environment.NewLine & ex.ToString)
    End Try
  End Function

  ''' <summary>
  ''' Takes both IDs as arguments instead of reading miEntityID or miEmployeeID. It reads the first
  ''' result set of sNOTE_GetEmployeeReminder and converts it to an ADO recordset inside the Using
  ''' block, before the reader is disposed.
  ''' </summary>
  Private Function GetEmployeeReminder(ByVal intAppointmentID As Integer, _
                                        ByVal intEmployeeID As Integer) As ADODB.Recordset
    Dim sc As New SqlCommand
    Dim strStep As String = String.Empty

    Try
      With sc
        strStep = "Building command object"
        .CommandText = "sNOTE_GetEmployeeReminder"
        .CommandType = CommandType.StoredProcedure

        .Parameters.Add("@ApptID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = intAppointmentID

        .Parameters.Add("@EmpID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = intEmployeeID

      End With

      strStep = "Executing SQL"
      'Use the data reader method since we don't need to update the data
      Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sc)
        strStep = "converting to ADO classic recordset"
        GetEmployeeReminder = MelviVan.CADOConverter.DataReaderToRecordset(dr)
      End Using

    Catch e As Exception
      Throw New Exception( _
          CLASS_NAME & ".GetEmployeeReminder: Unable to retrieve reminder information " & _
          "for employee: " & intEmployeeID & vbNewLine & e.ToString)
    End Try

  End Function

  ''' <summary>
  ''' Uses the same reader-to-recordset pattern, with entity, note and step template IDs as
  ''' arguments. Only the first result set is converted.
  ''' </summary>
  Private Function GetNoteSteps(ByVal intEntityID As Integer, _
                                ByVal intNoteID As Integer, _
                                ByVal intStepTemplateID As Integer) As ADODB.Recordset
    Dim sc As New SqlCommand
    Dim strStep As String = String.Empty

    Try
      With sc
        strStep = "Building command object"
        .CommandText = "sNote_GetNoteSteps"
        .CommandType = CommandType.StoredProcedure

        .Parameters.Add("@EntityID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = intEntityID

        .Parameters.Add("@NoteID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = intNoteID

        .Parameters.Add("@StepTemplateID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = intStepTemplateID

      End With

      strStep = "Executing SQL"
      'Use the data reader method since we don't need to update the data
      Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sc)
        strStep = "converting to ADO classic recordset"
        GetNoteSteps = MelviVan.CADOConverter.DataReaderToRecordset(dr)
      End Using

    Catch e As Exception
      Throw New Exception( _
          CLASS_NAME & ".GetNoteSteps: Unable to retrieve note steps: " & vbNewLine & e.ToString)
    End Try
  End Function

  ''' <summary>
  ''' Takes the entity and a note type text. The parameter size is 20, so longer text is cut to its
  ''' first 20 characters; only the first result set is returned.
  ''' </summary>
  Private Function GetNoteTitles(ByVal intEntityID As Integer, _
                                 ByVal strNoteType As String) As ADODB.Recordset
    Dim sc As New SqlCommand
    Dim strStep As String = String.Empty

    Try
      With sc
        strStep = "Building command object"
        .CommandText = "sNOTE_GetNoteTitles"
        .CommandType = CommandType.StoredProcedure

        .Parameters.Add("@EntityID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = intEntityID

        .Parameters.Add("@NoteType", SqlDbType.VarChar, 20)
        .Parameters(.Parameters.Count - 1).Value = strNoteType

      End With

      strStep = "Executing SQL"
      'Use the data reader method since we don't need to update the data
      Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sc)
        strStep = "converting to ADO classic recordset"
        GetNoteTitles = MelviVan.CADOConverter.DataReaderToRecordset(dr)
      End Using

    Catch e As Exception
      Throw New Exception( _
          CLASS_NAME & ".GetNoteTitles: Unable to retrieve note titles: " & vbNewLine & e.ToString)
    End Try

  End Function

  ''' <summary>
  ''' Looks up the caption by reference ID and reference type text (VarChar 50). No entity or
  ''' employee field is sent.
  ''' </summary>
  Private Function GetNoteCaption(ByVal intRefID As Integer, _
                                   ByVal strRefType As String) As ADODB.Recordset
    Dim sc As New SqlCommand
    Dim strStep As String = String.Empty

    Try
      With sc
        strStep = "Building command object"
        .CommandText = "sNOTE_GetNotesCaption"
        .CommandType = CommandType.StoredProcedure

        .Parameters.Add("@RefID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = intRefID

        .Parameters.Add("@RefType", SqlDbType.VarChar, 50)
        .Parameters(.Parameters.Count - 1).Value = strRefType

      End With

      strStep = "Executing SQL"
      'Use the data reader method since we don't need to update the data
      Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sc)
        strStep = "converting to ADO classic recordset"
        GetNoteCaption = MelviVan.CADOConverter.DataReaderToRecordset(dr)
      End Using

    Catch e As Exception
      Throw New Exception( _
          CLASS_NAME & ".GetNoteCaption: Unable to retrieve note caption: " & vbNewLine & e.ToString)
    End Try
  End Function

  ''' <summary>
  ''' Builds a SELECT around the scalar function dbo.fSYS_UserPermission with a NULL fourth
  ''' argument, casting the result to Integer so GetInt32 can read it. Entity 12, employee 7 and
  ''' owner 30 give SELECT (CAST (dbo.fSYS_UserPermission(12,7,30, NULL) As Integer)) As Permission.
  ''' No row gives 0; a NULL value makes GetInt32 throw, and that is rethrown with the method name.
  ''' </summary>
  Private Function GetUserAccess(ByVal EntityID As Integer, _
                                 ByVal EmployeeID As Integer, _
                                 ByVal OwnerID As Integer) As Integer
    Dim strCmd As String
    Dim dr As IDataReader 'data reader object
    Dim intAccess As Integer

    Try
      strCmd = "SELECT (CAST (dbo.fSYS_UserPermission(" & EntityID & "," & _
                               EmployeeID & "," & OwnerID & ", NULL) As Integer)) As Permission"

      dr = mclsAgency.DatabaseProxy.ExecuteReader(strCmd)

      Using dr
        If dr.Read() Then
          intAccess = dr.GetInt32(dr.GetOrdinal("Permission"))
        Else
          intAccess = 0
        End If
      End Using

      Return intAccess

    Catch e As Exception
      Throw New Exception( _
          CLASS_NAME & ".GetUserAccess: Unable to retrieve user access: " & vbNewLine & e.ToString)
    End Try
  End Function

  ''' <summary>
  ''' Reads ReminderDays from the first row of sNOTE_GetEnterpriseData with GetInt16, so the column
  ''' must arrive as a 16-bit integer; the value is widened to the Integer result. No row gives 0.
  ''' </summary>
  Private Function GetReminderDays(ByVal intAgencyID As Integer, _
                                    ByVal intOwnerID As Integer) As Integer
    Dim sc As New SqlCommand
    Dim strStep As String = String.Empty

    Try
      With sc
        strStep = "Building command object"
        .CommandText = "sNOTE_GetEnterpriseData"
        .CommandType = CommandType.StoredProcedure

        .Parameters.Add("@AgencyID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = intAgencyID

        .Parameters.Add("@OwnerID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = intOwnerID

      End With

      strStep = "Executing SQL"
      'Use the data reader method since we don't need to update the data
      Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sc)
        strStep = "converting to ADO classic recordset"
        If dr.Read() Then
          GetReminderDays = dr.GetInt16(dr.GetOrdinal("ReminderDays"))
        Else
          GetReminderDays = 0
        End If
      End Using

    Catch e As Exception
      Throw New Exception( _
          CLASS_NAME & ".GetReminderDays: Unable to retrieve reminder days: " & vbNewLine & _
          e.ToString)
    End Try
  End Function

  ''' <summary>
  ''' Passes entity, employee and an upper date to sNOTE_GetEmpReminderList and converts the first
  ''' result set into an ADO recordset.
  ''' </summary>
  Private Function GetEmpReminderList(ByVal intEntityID As Integer, _
                                       ByVal intEmployeeID As Integer, _
                                       ByVal dteToDate As DateTime) As ADODB.Recordset
    Dim sc As New SqlCommand
    Dim strStep As String = String.Empty

    Try
      With sc
        strStep = "Building command object"
        .CommandText = "sNOTE_GetEmpReminderList"
        .CommandType = CommandType.StoredProcedure

        .Parameters.Add("@EntityID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = intEntityID

        .Parameters.Add("@EmpID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = intEmployeeID

        .Parameters.Add("@ToDate", SqlDbType.DateTime)
        .Parameters(.Parameters.Count - 1).Value = dteToDate

      End With

      strStep = "Executing SQL"
      'Use the data reader method since we don't need to update the data
      Using dr As IDataReader = mclsAgency.DatabaseProxy.ExecuteReader(sc)
        strStep = "converting to ADO classic recordset"
        GetEmpReminderList = MelviVan.CADOConverter.DataReaderToRecordset(dr)
      End Using

    Catch e As Exception
      Throw New Exception( _
          CLASS_NAME & ".GetEmpReminderList: Unable to retrieve employee reminders: " & vbNewLine & e.ToString)
    End Try

  End Function

  ''' <summary>
  ''' Passes the six IDs to sNOTE_CopyNoteFromExistingNote and returns the first column of the first
  ''' row from ExecuteScalar, converted implicitly to Integer. The failure message includes strStep,
  ''' so it shows whether building or executing the command failed.
  ''' </summary>
  Private Function CopyNoteFromExistingNote(ByVal intEntityID As Integer, _
                                             ByVal intNoteID As Integer, _
                                             ByVal intOwnerID As Integer, _
                                             ByVal intRefID As Integer, _
                                             ByVal intNoteTypeID As Integer, _
                                             ByVal intEmployeeID As Integer) As Integer
    Dim sc As New SqlCommand
    Dim strStep As String = String.Empty

    Try
      With sc
        strStep = "Building command object"
        .CommandText = "sNOTE_CopyNoteFromExistingNote"
        .CommandType = CommandType.StoredProcedure

        .Parameters.Add("@EntityID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = intEntityID

        .Parameters.Add("@NoteID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = intNoteID

        .Parameters.Add("@OwnerID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = intOwnerID

        .Parameters.Add("@RefID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = intRefID

        .Parameters.Add("@NoteTypeID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = intNoteTypeID

        .Parameters.Add("@EmployeeID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = intEmployeeID

      End With

      strStep = "Executing SQL"
      'Use the ExecuteScalar since we know the proc returns 1 value
      Return mclsAgency.DatabaseProxy.ExecuteScalar(sc)

    Catch e As Exception
      Throw New Exception( _
        CLASS_NAME & ".CopyNoteFromExistingNote: Unable to copy note from existing note: " & strStep & vbNewLine & e.ToString)
    End Try

  End Function

#Region "New functions for SOC 5 Auto Note of Mass Add Clients file Imports to Phoenix DB"

  ''' <summary>
  ''' Add note/todo list and related.
  ''' </summary>
  ''' <param name="iTaskID">Task ID of the task sent from Mass Add Clients file Imports.</param>
  ''' <param name="sOwnerIDList">List of Owner IDs of the clients added from Mass Add CLients file Imports.</param>
  ''' <param name="lNoteTitleID">Note Title ID of the task sent from Mass Add Clients file Imports.</param>
  ''' <param name="iEmployeeID">Employee ID of the currently logged in user who initializes the Mass Add clients file Import.</param>
  ''' <param name="sEmployeeName">List of Employee Names (assigned to, this note or to do list).</param>
  ''' <param name="dtReminderDt">The list of reminder dates for the people that this note is assigned to.</param>
  ''' <param name="sNoteSubType">Note Sub Type.</param>
  ''' <param name="sNoteText">The note text or content of the note (isn't used for To Do Lists).</param>
  ''' <param name="dtStartDt">The start date of the appointment (check box auto is not checked).</param>
  ''' <param name="sReminderDesc">The reminder description if it exists</param>
  ''' <param name="sSubTitle">The sub title of the note. Mass add applies the task name as the subject line always.</param>
  ''' <returns>Boolean</returns>
  ''' <remarks>Public because this function is called by the Mass Add Clients file Imports function</remarks>
  Public Function AddNoteOrToDoList(ByVal iTaskID As Integer, _
                                    ByVal sOwnerIDList As String, _
                                    ByVal lNoteTitleID As Int64, _
                                    ByVal iEmployeeID As Integer, _
                                    ByVal sEmployeeName As String, _
                                    ByVal dtReminderDt As DateTime, _
                                    ByVal sNoteSubType As String, _
                                    ByVal sNoteText As String, _
                                    ByVal dtStartDt As String, _
                                    ByVal dtEndDt As String, _
                                    ByVal iReoccurringInd As Boolean, _
                                    ByVal iPatternCde As Int16, _
                                    ByVal iDayFlags As Byte, _
                                    ByVal iIterationCde As Byte, _
                                    ByVal iIntervalCde As Byte, _
                                    ByVal iDayNo As Byte, _
                                    ByVal iMonthNo As Byte, _
                                    ByVal iEvery As Byte, _
                                    ByVal sReminderDesc As String, _
                                    ByVal sSubTitle As String) As Boolean

    ' Each entry of sOwnerIDList gets its own transaction, header, assignments, optional
    ' appointments and recurrences, history rows and, for a to-do list, steps. A failure rolls
    ' back only that entry, and the loop goes on. count and arrReminders live outside the owner
    ' loop and are never reset, so texts are collected only while count is at most the employee
    ' count, during the first owner. With two employees and three owners, count is 1 and 2 on the
    ' first owner and 3 to 6 after, so arrReminders keeps two entries.
    Dim count As Integer = 1
    Dim dtAddedDt As DateTime
    Dim arrReminders As New ArrayList
    Dim arrNotes() As String

    Dim sJoinedNotes As String
    Dim arrFlatNotes() As String

    Dim i As Int64
    Dim j As Int64
    Dim iAppointmentID As Int64
    Dim lNoteID As Int64
    Dim iNoteTypeID As Int64
    Dim arrOwners() As String
    Dim arrEmployeeName() As String
    Dim iTotalReminders As Integer

    ' Owners are separated by | and the fields inside each owner by ~. An owner entry needs at
    ' least three fields, such as 1234~A~P: field 0 serves as both owner and reference ID, and a
    ' field 2 of P selects the Prospect note type. Employee entries use the same separators, with
    ' field 0 the employee ID and field 1 the text collected into arrReminders.
    arrOwners = Split(sOwnerIDList, "|")
    arrEmployeeName = Split(sEmployeeName, "|")

    iTotalReminders = arrEmployeeName.Length()

    For i = 0 To UBound(arrOwners)
      arrNotes = Split(arrOwners(i), "~")

      Dim clsTransaction As MelviVan.CDatabase
      clsTransaction = mclsAgency.DatabaseProxy.BeginTransaction("")
      Dim sNoteOrToDoList As String
      ' A positive note title ID marks a to-do list. The failure wording, the appointment
      ' description and whether steps are copied all follow this same test.
      If lNoteTitleID > 0 Then
        sNoteOrToDoList = "to do list"
      Else
        sNoteOrToDoList = "note"
      End If

      Try
        'Fill added date field
        dtAddedDt = Now

        'Sets the id for a client note to a client and for a prospect note to a prospect.
        If arrNotes(2) = "P" Then
          ' Type IDs are looked up inside the transaction by their description text. An unknown
          ' description gives 0, which is still passed to AddHeader.
          iNoteTypeID = GetNoteTypeIDByDescription("Prospect", clsTransaction)
        Else
          iNoteTypeID = GetNoteTypeIDByDescription("Client", clsTransaction)
        End If

        'Add note or to do list
        lNoteID = AddHeader(arrNotes(0), arrNotes(0), lNoteTitleID, iNoteTypeID, dtAddedDt, _
                            dtReminderDt, sNoteSubType, iEmployeeID, sSubTitle, clsTransaction)
        ' AddHeader returns 0 on any error. That skips all child rows and leads to the rollback
        ' below.
        If lNoteID > 0 Then
          'Loops through employees assigned to and presented the lists and ids of the clients inserted
          For j = 0 To UBound(arrEmployeeName)
            Dim arrEmpNames() As String
            arrEmpNames = Split(arrEmployeeName(j), "~")

            If iTotalReminders >= count Then
              arrReminders.Add(arrEmpNames(1))
            End If

            'Add appointment to calendar for assigned employee
            If Not String.IsNullOrEmpty(dtStartDt) Then
              ' Reached only when a start date text is given. Without an end date, the empty
              ' string makes AddAppointment and AddRecurrence send NULL end dates. AddRecurrence
              ' runs for every appointment made here, whether or not iReoccurringInd is set.
              If Not String.IsNullOrEmpty(dtEndDt) Then
                ' Convert.ToInt16 needs the creating and assigned employee IDs to be at most
                ' 32767. A larger ID throws OverflowException, which rolls back this owner's
                ' transaction.
                iAppointmentID = AddAppointment(Convert.ToInt16(iEmployeeID), Convert.ToDateTime(dtStartDt), _
                                                sSubTitle, lNoteTitleID, clsTransaction, Convert.ToInt16(arrEmpNames(0)), _
                                                iReoccurringInd, dtEndDt)
              Else
                iAppointmentID = AddAppointment(Convert.ToInt16(iEmployeeID), Convert.ToDateTime(dtStartDt), _
                                                sSubTitle, lNoteTitleID, clsTransaction, Convert.ToInt16(arrEmpNames(0)), _
                                                iReoccurringInd, "")
              End If

              'Add reminder to assigned employee under this note or this to do list
              If Not AddReminder(lNoteID, iAppointmentID, CInt(arrEmpNames(0)), dtAddedDt, dtReminderDt, sSubTitle, clsTransaction, sReminderDesc) Then
                ' AddReminder stores the assignment with the appointment ID from the step above,
                ' or 0 without one. It returns False instead of throwing, so False is turned into
                ' an exception here to reach the rollback.
                lNoteID = 0
                Throw New Exception("Failed while adding a reminder to a " & sNoteOrToDoList & ".")
              End If

              If Not String.IsNullOrEmpty(dtEndDt) Then
                'Add reminder recurrence info 
                If Not AddRecurrence(iAppointmentID, iPatternCde, iDayFlags, iIterationCde, iIntervalCde, iDayNo, iMonthNo, iEvery, dtEndDt, clsTransaction) Then
                  lNoteID = 0
                  Throw New Exception("Failed while adding a recurrence to a " & sNoteOrToDoList & ".")
                End If
              Else
                'Add reminder recurrence info 
                If Not AddRecurrence(iAppointmentID, iPatternCde, iDayFlags, iIterationCde, iIntervalCde, iDayNo, iMonthNo, iEvery, "", clsTransaction) Then
                  lNoteID = 0
                  Throw New Exception("Failed while adding a recurrence to a " & sNoteOrToDoList & ".")
                End If
              End If
            Else
              'Add reminder to assigned employee under this note or this to do list
              If Not AddReminder(lNoteID, 0, CInt(arrEmpNames(0)), dtAddedDt, dtReminderDt, sSubTitle, clsTransaction, sReminderDesc) Then
                lNoteID = 0
                Throw New Exception("Failed while adding a reminder to a " & sNoteOrToDoList & ".")
              End If
            End If
            count = count + 1
          Next

          'Flatten array lists to comma delimited list
          arrFlatNotes = arrReminders.ToArray(System.Type.GetType("System.String"))
          ' ToArray with the String type gives a String array, and Join makes it one
          ' comma-separated text for the history row.
          sJoinedNotes = String.Join(",", arrFlatNotes)

          'Add note history
          If iEmployeeID > 0 Then
            ' The assignment history row (action type 1, with the joined text) is written only for
            ' a positive employee ID. The content row (action type 6, with sNoteText) is written
            ' regardless of the employee ID.
            If Not AddHistory(lNoteID, iEmployeeID, 1, sJoinedNotes, dtAddedDt, _
                              clsTransaction) Then
              lNoteID = 0
              Throw New Exception("Failed while adding assigned employee history to a " & sNoteOrToDoList & ".")
            End If
          End If

          'Add note content history
          If Not AddHistory(lNoteID, iEmployeeID, 6, sNoteText, dtAddedDt, _
                            clsTransaction) Then
            lNoteID = 0
            Throw New Exception("Failed while adding content history to a " & sNoteOrToDoList & ".")
          End If

          ' Steps are copied from the title's templates only for a to-do list.
          If lNoteTitleID > 0 Then
            If Not AddNoteStepsToNote(lNoteID, lNoteTitleID, clsTransaction) Then
              lNoteID = 0
              Throw New Exception("Failed while adding the steps to the do list.")
            End If
          End If
        End If

        ' lNoteID is 0 here only when AddHeader failed without an exception, and that case is
        ' rolled back too.
        If lNoteID > 0 Then
          clsTransaction.CommitTransaction()
        Else
          clsTransaction.RollbackTransaction()
        End If

      Catch e As Exception
        ' A failure in any step ends here. This owner's transaction is rolled back, the message
        ' goes only to the debug output, and the loop continues with the next owner.
        lNoteID = 0
        clsTransaction.RollbackTransaction()
        Debug.Print(e.Message)
      Finally
        ' The result is overwritten on every pass, so it reports the outcome of the last owner
        ' only. An empty owner list still makes one pass, because Split returns one empty entry,
        ' and that pass fails at arrNotes(2) and yields False.
        If lNoteID > 0 Then
          AddNoteOrToDoList = True
        Else
          AddNoteOrToDoList = False
        End If
      End Try

    Next
  End Function

  Private Function AddHeader(ByVal lOwnerID As Int64, _
                             ByVal lRefID As Int64, _
                             ByVal lNoteTitleID As Int64, _
                             ByVal lNoteTypeID As Int64, _
                             ByVal dtAddedDt As DateTime, _
                             ByVal dtReminderDt As DateTime, _
                             ByVal sNoteSubType As String, _
                             ByVal iEmployeeID As Integer, _
                             ByVal sSubTitle As String, _
                             ByRef clsTransaction As MelviVan.CDatabase) As Integer
    Dim sc As New SqlCommand
    Dim lTempNoteID As Int64

    Try
      AddHeader = 0
      With sc
        .CommandText = "sNOTE_ModNotesHeader"
        .CommandType = CommandType.StoredProcedure

        .Parameters.Add("@EntityID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = miEntityID

        .Parameters.Add("@NoteID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = 0

        .Parameters.Add("@NoteTitleID", SqlDbType.Int)
        If lNoteTitleID = 0 Then
          .Parameters(.Parameters.Count - 1).Value = DBNull.Value
        Else
          .Parameters(.Parameters.Count - 1).Value = lNoteTitleID
        End If

        .Parameters.Add("@OwnerID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = lOwnerID

        .Parameters.Add("@RefID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = lRefID

        .Parameters.Add("@NoteTypeID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = lNoteTypeID

        .Parameters.Add("@NoteSubType", SqlDbType.VarChar, 10)
        .Parameters(.Parameters.Count - 1).Value = sNoteSubType

        .Parameters.Add("@EmployeeID", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = iEmployeeID

        .Parameters.Add("@UpdatedDate", SqlDbType.DateTime)
        .Parameters(.Parameters.Count - 1).Value = dtAddedDt

        .Parameters.Add("@SubTitle", SqlDbType.VarChar, 80)
        .Parameters(.Parameters.Count - 1).Value = sSubTitle

        'Unlikely note would be downloadable since it is added when clients are added.
        .Parameters.Add("@AllowClearOnDownload", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = 0

        .Parameters.Add("@NoteIDNew", SqlDbType.Int)
        .Parameters(.Parameters.Count - 1).Value = lTempNoteID
        .Parameters(.Parameters.Count - 1).Direction = ParameterDirection.InputOutput
      End With

      clsTransaction.ExecuteNonQuery(sc)

      AddHeader = sc.Parameters("@NoteIDNew").Value

    Catch e As Exception
      Debug.Print(e.Message)
    Finally
      sc.Dispose()
    End Try
  End Function

  Private Function AddAppointment(ByVal iEmployeeID As Integer, _
                                  ByVal dtReminderDt As DateTime, _
                                  ByVal sSubTitle As String, _
                                  ByVal lNoteTitleID As Int64, _
                                  ByRef clsTransaction As MelviVan.CDatabase, _
                                  ByVal iAssignedEmpID As Int16, _
                                  ByVal iReoccurringInd As Boolean, _
                                  ByVal dtEndDt As String) As Integer
    Dim dtEndDateTime As DateTime
    Dim sc As SqlCommand

    Try
      AddAppointment = 0

      sc = New SqlCommand
      Try
        With sc
          .CommandText = "sCAL_AddAppointment"
          .CommandType = CommandType.StoredProcedure

          .Parameters.Add("@OwnerEmployeeID", SqlDbType.SmallInt)
          .Parameters(.Parameters.Count - 1).Value = iAssignedEmpID

          .Parameters.Add("@StartDt", SqlDbType.DateTime)
          ' ToUniversalTime treats a date whose Kind is not Utc as local time, so a 09:00 start on
          ' a server at UTC+2 is stored as 07:00.
          .Parameters(.Parameters.Count - 1).Value = dtReminderDt.ToUniversalTime

          '**Hard coded to 1 like CCALENDAR FOR now, not sure what duration means.**
          .Parameters.Add("@Duration", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = 1

          '**Hard coded to FALSE LIKE CCALENDAR FOR now**
          .Parameters.Add("@AllDayInd", SqlDbType.Bit)
          .Parameters(.Parameters.Count - 1).Value = 0

          If iReoccurringInd = True Then
            .Parameters.Add("@ReoccurringInd", SqlDbType.Bit)
            .Parameters(.Parameters.Count - 1).Value = 1
          Else
            .Parameters.Add("@ReoccurringInd", SqlDbType.Bit)
            .Parameters(.Parameters.Count - 1).Value = 0
          End If

          '**Hard coded to 0 like CCALENDAR FOR now**
          .Parameters.Add("@ReminderCde", SqlDbType.SmallInt)
          .Parameters(.Parameters.Count - 1).Value = 0

          '**Hard coded to 0 like CCALENDAR FOR now**
          .Parameters.Add("@ReminderValue", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = 0

          '**Null like CCALENDAR FOR now if Reoccuring Ind is false.**
          'If reoccuring ind is true then get date from user who imported file.
          If String.IsNullOrEmpty(dtEndDt) Then
            .Parameters.Add("@LastReminderDt", SqlDbType.DateTime)
            .Parameters(.Parameters.Count - 1).Value = DBNull.Value
          Else
            dtEndDateTime = Convert.ToDateTime(dtEndDt)
            .Parameters.Add("@LastReminderDt", SqlDbType.DateTime)
            .Parameters(.Parameters.Count - 1).Value = Convert.ToDateTime(dtEndDateTime.ToUniversalTime)
          End If

          .Parameters.Add("@Title", SqlDbType.VarChar, 50)
          .Parameters(.Parameters.Count - 1).Value = sSubTitle

          .Parameters.Add("@Description", SqlDbType.VarChar, 50)
          ' The description text only distinguishes a to-do list (positive title ID) from a note,
          ' and both strings fit the 50-character limit.
          If lNoteTitleID > 0 Then
            .Parameters(.Parameters.Count - 1).Value = "Automated To Do List from Marketing Manager"
          Else
            .Parameters(.Parameters.Count - 1).Value = "Automated Note from Marketing Manager"
          End If

          '**Hard coded to 0 like CCALENDAR FOR now**
          .Parameters.Add("@NotifiedOthersInd", SqlDbType.Bit)
          .Parameters(.Parameters.Count - 1).Value = 0

          '**Hard coded to 0 like CCALENDAR FOR now**
          .Parameters.Add("@DisplayAsCde", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = 0

          '**Hard coded to 0 like CCALENDAR FOR now**
          .Parameters.Add("@PrivateInd", SqlDbType.Bit)
          .Parameters(.Parameters.Count - 1).Value = 0

          '**Hard coded to 0 like CCALENDAR FOR now**
          .Parameters.Add("@GUIOptionCde", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = 0

          '**Hard coded to 1 like CCALENDAR FOR now**
          .Parameters.Add("@GUIFlags", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = 1

          .Parameters.Add("@CreatedBy_EmployeeID", SqlDbType.SmallInt)
          .Parameters(.Parameters.Count - 1).Value = iEmployeeID

          '** Null like CCALENDAR FOR now
          .Parameters.Add("@DeletedBy_EmployeeID", SqlDbType.SmallInt)
          .Parameters(.Parameters.Count - 1).Value = DBNull.Value

          '**Null like CCALENDAR FOR now
          .Parameters.Add("@DeletedDt", SqlDbType.DateTime)
          .Parameters(.Parameters.Count - 1).Value = DBNull.Value

          '**Hard coded to 0 like CCALENDAR FOR now**
          .Parameters.Add("@MeetingInd", SqlDbType.TinyInt)
          .Parameters(.Parameters.Count - 1).Value = 0

          '**Null like CCALENDAR FOR now
          .Parameters.Add("@Location", SqlDbType.VarChar, 50)
          .Parameters(.Parameters.Count - 1).Value = DBNull.Value

        End With

        ' ExecuteScalar returns the first column of the first row, which is converted implicitly
        ' to the Integer result.
        AddAppointment = clsTransaction.ExecuteScalar(sc)

      Catch e As Exception
        sc.Dispose()
        mclsLog.LogInfo("App error: " & e.ToString)
        Throw New Exception(e.ToString)
      End Try

    Catch e As Exception
      Debug.Write(e.ToString)
    End Try
  End Function

  Private Function AddReminder(ByVal lNoteID As Int64, _
                               ByVal iAppointmentID As Integer, _
                               ByVal iEmployeeID As Integer, _
                               ByVal dtAddeddt As DateTime, _
                               ByVal dtReminderDt As DateTime, _
                               ByVal sNoteSubTitle As String, _
                               ByRef clsTransaction As MelviVan.CDatabase, _
                               ByVal sReminderDesc As String) As Boolean

    Try
      AddReminder = False
      Dim sc As New SqlCommand
      Try
        With sc
          .CommandText = "sNOTE_ModNoteAssignedEmployees"
          .CommandType = CommandType.StoredProcedure

          .Parameters.Add("@ActionFlag", SqlDbType.TinyInt)
          .Parameters(.Parameters.Count - 1).Value = enumSISModFlag.eRowInserted

          .Parameters.Add("@EntityID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = miEntityID

          .Parameters.Add("@NoteID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = lNoteID

          .Parameters.Add("@EmployeeID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iEmployeeID

          .Parameters.Add("@AppointmentID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iAppointmentID

          .Parameters.Add("@ReminderDesc", SqlDbType.VarChar, 80)
          .Parameters(.Parameters.Count - 1).Value = sReminderDesc

          '**Hard coded to 0 like CCALENDAR FOR now**
          .Parameters.Add("@PriorityInd", SqlDbType.TinyInt)
          .Parameters(.Parameters.Count - 1).Value = 0

          .Parameters.Add("@AssignTs", SqlDbType.DateTime)
          .Parameters(.Parameters.Count - 1).Value = dtAddedDt
        End With

        clsTransaction.ExecuteNonQuery(sc)

      Catch e As Exception
        sc.Dispose()
        Throw New Exception(e.ToString)
      End Try

      sc.Dispose()

      AddReminder = True

    Catch e As Exception
      Debug.Write(e.ToString)
    Finally

    End Try

  End Function

  ''' <summary>
  ''' Writes one history row through sNOTE_ModNoteHistory with flag 1 and the given action type,
  ''' employee and date. A command failure is rethrown inside and caught by the outer Catch, so the
  ''' caller sees False.
  ''' </summary>
  Private Function AddHistory(ByVal lNoteID As Int64, _
                             ByVal iEmployeeID As Integer, _
                             ByVal iNoteActionTypeID As Int32, _
                             ByVal sContent As String, _
                             ByVal dtNoteDt As DateTime, _
                             ByRef clsTransaction As MelviVan.CDatabase) As Boolean

    Try
      AddHistory = False
      Dim sc As New SqlCommand
      Try
        With sc
          .CommandText = "sNOTE_ModNoteHistory"
          .CommandType = CommandType.StoredProcedure

          .Parameters.Add("@ActionFlag", SqlDbType.TinyInt)
          .Parameters(.Parameters.Count - 1).Value = enumSISModFlag.eRowInserted

          .Parameters.Add("@EntityID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = miEntityID

          .Parameters.Add("@NoteID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = lNoteID

          .Parameters.Add("@Added_EmployeeID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iEmployeeID

          .Parameters.Add("@NoteActionTypeID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = iNoteActionTypeID

          .Parameters.Add("@Content", SqlDbType.VarChar, OBJTYPE)
          .Parameters(.Parameters.Count - 1).Value = sContent

          .Parameters.Add("@UpdatedDate", SqlDbType.DateTime)
          .Parameters(.Parameters.Count - 1).Value = dtNoteDt

        End With

        clsTransaction.ExecuteNonQuery(sc)

      Catch e As Exception
        sc.Dispose()
        Throw New Exception(e.ToString)
      End Try

      sc.Dispose()
      AddHistory = True

    Catch e As Exception
      Debug.Write(e.ToString)
    End Try

  End Function

  Public Function AddNoteStepsToNote(ByVal lNoteID As Int64, ByVal lNoteTitleID As Int64, ByRef clsTransaction As MelviVan.CDatabase) As Boolean

    Dim strSql As String = "INSERT INTO dbo.NoteStep (NoteID, NoteStepTemplateID, StepDescription, StatusID, Comments, SortOrder, CompletedTS) "
    strSql += "SELECT @NoteID, NoteStepTemplateID, StepDescription, 2, '', SortOrder, NULL FROM dbo.NoteStepTemplate WHERE NoteTitleID = @NoteTitleID ORDER BY SortOrder"
    Dim cmd As New SqlClient.SqlCommand
    Try
      cmd = New SqlClient.SqlCommand(strSql)
      cmd.Parameters.AddWithValue("@NoteID", lNoteID)
      cmd.Parameters.AddWithValue("@NoteTitleID", lNoteTitleID)
      clsTransaction.ExecuteNonQuery(cmd)

    Catch ex As Exception
      cmd.Dispose()
      Throw New Exception(ex.ToString)
    End Try

    cmd.Dispose()
    Return True

  End Function

  ''' <summary>
  ''' Reads the NoteTypeID of the first row whose description equals the text, inside the given
  ''' transaction, and returns 0 when no row matches. Single quotes in the description are doubled
  ''' before it goes into the literal. GetInt32 requires the column to arrive as a 32-bit integer.
  ''' </summary>
  Public Function GetNoteTypeIDByDescription(ByVal sNoteTypeDescription As String, ByRef clsTransaction As MelviVan.CDatabase) As Int64

    Dim strSql As String = "SELECT NoteTypeID FROM dbo.NoteType WHERE NoteTypeDescription = '" & Replace(sNoteTypeDescription, "'", "''") & "'"
    Try

      Using objDr As SqlDataReader = clsTransaction.ExecuteReader(strSql)
        If objDr.Read Then
          GetNoteTypeIDByDescription = objDr.GetInt32(objDr.GetOrdinal("NoteTypeID"))
        Else
          GetNoteTypeIDByDescription = 0
        End If
      End Using

    Catch ex As Exception
      Throw New Exception(ex.ToString)
    End Try

  End Function

  Private Function AddRecurrence(ByVal lAppointmentID As Int32, _
                                 ByVal iPatternCde As Int16, _
                                 ByVal iDayFlags As Byte, _
                                 ByVal iIterationCde As Byte, _
                                 ByVal iIntervalCde As Byte, _
                                 ByVal iDayNo As Byte, _
                                 ByVal iMonthNo As Byte, _
                                 ByVal iEvery As Byte, _
                                 ByVal dtEndDt As String, _
                                 ByRef clsTransaction As MelviVan.CDatabase) As Boolean
    Dim sc As SqlCommand

    Try
      AddRecurrence = False
      sc = New SqlCommand

      Try
        With sc
          .CommandText = "sCAL_AddReccurence"
          .CommandType = CommandType.StoredProcedure

          .Parameters.Add("@AppointmentID", SqlDbType.Int)
          .Parameters(.Parameters.Count - 1).Value = lAppointmentID

          .Parameters.Add("@PatternCde", SqlDbType.TinyInt)
          .Parameters(.Parameters.Count - 1).Value = iPatternCde

          .Parameters.Add("@DayFlags", SqlDbType.TinyInt)
          .Parameters(.Parameters.Count - 1).Value = iDayFlags

          .Parameters.Add("@IterationCde", SqlDbType.TinyInt)
          .Parameters(.Parameters.Count - 1).Value = iIterationCde

          .Parameters.Add("@IntervalCde", SqlDbType.TinyInt)
          .Parameters(.Parameters.Count - 1).Value = iIntervalCde

          .Parameters.Add("@DayNo", SqlDbType.TinyInt)
          .Parameters(.Parameters.Count - 1).Value = iDayNo

          .Parameters.Add("@MonthNo", SqlDbType.TinyInt)
          .Parameters(.Parameters.Count - 1).Value = iMonthNo

          .Parameters.Add("@Every", SqlDbType.TinyInt)
          .Parameters(.Parameters.Count - 1).Value = iEvery

          If String.IsNullOrEmpty(dtEndDt) Then
            .Parameters.Add("@EndDt", SqlDbType.DateTime)
            .Parameters(.Parameters.Count - 1).Value = DBNull.Value
          Else
            .Parameters.Add("@EndDt", SqlDbType.DateTime)
            .Parameters(.Parameters.Count - 1).Value = Convert.ToDateTime(dtEndDt)
          End If

        End With

        clsTransaction.ExecuteNonQuery(sc)

      Catch e As Exception
        sc.Dispose()
        Throw New Exception(e.ToString)
      End Try

      sc.Dispose()
      AddRecurrence = True

    Catch e As Exception
      Debug.Write(e.ToString)
    Finally

    End Try

  End Function

#End Region

End Class
