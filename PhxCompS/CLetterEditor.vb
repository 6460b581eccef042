Option Explicit On

Imports PhxLibS
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.IO
Imports MelviVan
Imports ObvaNex

''' <summary>
''' Handles Letter Editor module functionality.
''' </summary>
''' <remarks>
''' </remarks>
Public Class CLetterEditor
    Implements PhxLibS.IPhxHandler
    Private Const OBJTYPE As Long = 6000
    ''' <summary>
    ''' Class name used as the prefix of the error text raised by GetInputTags; the other methods
    ''' spell out the class name in their own messages.
    ''' </summary>
    Private Const CLASS_NAME As String = "CLetterEditor"
    ''' <summary>
    ''' Agency context replaced at the start of every HandleCall. Every database call, the process
    ''' manager request and the template file go through it. It is only assigned in HandleCall, so
    ''' calling the public methods before any HandleCall leaves it Nothing.
    ''' </summary>
    Private mclsAgency As PhxLibS.CAgency
    ''' <summary>
    ''' Employee ID from the latest HandleCall, passed into the process manager request in
    ''' GetLEResolveList and into the policy documents object created by GetPolicyCompareResults.
    ''' </summary>
    Private miEmployeeId As Integer
    ''' <summary>
    ''' Caller state string read from Params(1) at the start of each call and written back into
    ''' Params(1) after a successful dispatch; nothing in this class changes it in between, so it
    ''' round-trips unchanged.
    ''' </summary>
    Private msState As String
    ''' <summary>
    ''' Bit set filled by GetAccessParamValue: the client-level kinds add 1, 2 or 4, each only the
    ''' first time that kind is met by this object.
    ''' </summary>
    Private lClient As Long
    ''' <summary>
    ''' Bit set filled by GetAccessParamValue: the policy-level kinds add 1, 2, 4, 8, 16 or 32, each
    ''' only the first time that kind is met by this object.
    ''' </summary>
    Private lPolicy As Long
    ''' <summary>
    ''' Positions of the fields inside one "~"-separated row of the string given to InputTagsModify:
    ''' row indicator, tag ID, tag text.
    ''' </summary>
    Private Enum enumInputFields
        eInputTagRowInd = 0
        eInputTagsID = 1
        eInputTag = 2
    End Enum
    ''' <summary>
    ''' Values of CPhxMethod.MethodType that HandleCall dispatches on; any other value raises a
    ''' not-implemented error.
    ''' </summary>
    Private Enum enumMethodType
        efuncFetch_GetLECategoryList = 1
        efuncFetch_GetLETemplateList = 2
        efuncFetch_GetLEResolveList = 3
        efuncFetch_GetLEMergeStructure = 4
        efuncFetch_ResolveLEFinalStructure = 5
        efuncFetch_GetTemplate = 6
        efuncFetch_GetInputTags = 7
        efuncFetch_InputTagsModify = 8
        efuncGetUniqueDataFields = 9
        efuncResolveMailingList = 10
    End Enum
    ''' <summary>
    ''' Handles Letter Editor functionality flow
    '''  
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As PhxLibS.CPhxMethod, _
                               ByVal clsAgency As PhxLibS.CAgency, ByVal iEmployeeId As Integer) _
       As PhxLibS.CPhxParam Implements PhxLibS.IPhxHandler.HandleCall
        ' Receives the single result; each branch serializes it with the serializer matching the
        ' target method's return type, which is recordset, string, binary or integer.
        Dim outParam As New CPhxParam
        ' Kept in fields so the helper methods, which take no agency or employee arguments, can
        ' reach them during this call.
        mclsAgency = clsAgency
        miEmployeeId = iEmployeeId
        Try
            With clsMethod
                ' Params(1) is reserved for the state string, and the method arguments start at
                ' Params(2) in the same order as the target method's parameters. Each deserialized
                ' value is handed over as is and converted by VB to the parameter type, so a value
                ' that cannot be converted throws and is rewrapped below.
                msState = .Params(1).DeSerializeParamData(False)
                Select Case .MethodType
                    Case enumMethodType.efuncFetch_GetLECategoryList
                        outParam.SerializeRecordsetParam(GetLECategoryList(.Params(2).DeSerializeParamData(False)))
                    Case enumMethodType.efuncFetch_GetLETemplateList
                        outParam.SerializeRecordsetParam(GetLETemplateList(.Params(2).DeSerializeParamData(False)))
                    Case enumMethodType.efuncFetch_GetLEResolveList
                        ' The request is queued rather than resolved here, so the caller gets back
                        ' the string returned by AddRequest.
                        outParam.SerializeStringParam(GetLEResolveList( _
                                                          .Params(2).DeSerializeParamData(False), _
                                                          .Params(3).DeSerializeParamData(False), _
                                                          .Params(4).DeSerializeParamData(False), _
                                                          .Params(5).DeSerializeParamData(False), _
                                                          .Params(6).DeSerializeParamData(False)))
                    Case enumMethodType.efuncFetch_GetLEMergeStructure
                        outParam.SerializeRecordsetParam(GetLEMergeStructure( _
                                    .Params(2).DeSerializeParamData(False), _
                                    .Params(3).DeSerializeParamData(False), _
                                    .Params(4).DeSerializeParamData(False), _
                                    .Params(5).DeSerializeParamData(False), _
                                    .Params(6).DeSerializeParamData(False), _
                                    .Params(7).DeSerializeParamData(False)))
                    Case enumMethodType.efuncFetch_ResolveLEFinalStructure
                        ' Parameters 4 and 5 must deserialize to ADO recordsets, the letter
                        ' structure and the merge structure, which ResolveLEFinalStructure reads
                        ' and rewrites.
                        outParam.SerializeRecordsetParam(ResolveLEFinalStructure( _
                                    .Params(2).DeSerializeParamData(False), _
                                    .Params(3).DeSerializeParamData(False), _
                                    .Params(4).DeSerializeParamData(False), _
                                    .Params(5).DeSerializeParamData(False), _
                                    .Params(6).DeSerializeParamData(False), _
                                    .Params(7).DeSerializeParamData(False)))
                    ' The template bytes go back as binary, including the one-byte array
                    ' GetLetTemplate returns when it swallows a failure.
                    Case enumMethodType.efuncFetch_GetTemplate
                        outParam.SerializeBinaryParam(GetLetTemplate( _
                                    .Params(2).DeSerializeParamData(False), _
                                    .Params(3).DeSerializeParamData(False)))
                    Case enumMethodType.efuncFetch_GetInputTags
                        outParam.SerializeRecordsetParam(GetInputTags( _
                                    .Params(2).DeSerializeParamData(False)))
                    Case enumMethodType.efuncFetch_InputTagsModify
                        ' CInt of a Boolean in VB gives -1 for True and 0 for False;
                        ' InputTagsModify returns True unless it throws, so a completed call sends
                        ' back -1.
                        outParam.SerializeIntegerParam(CInt(InputTagsModify( _
                                    .Params(2).DeSerializeParamData(False), _
                                    .Params(3).DeSerializeParamData(False))))
                    Case enumMethodType.efuncGetUniqueDataFields
                        outParam.SerializeRecordsetParam(GetUniqueDataFields( _
                                    .Params(2).DeSerializeParamData(False)))

                    Case enumMethodType.efuncResolveMailingList
                        outParam.SerializeRecordsetParam(ResolveMailingList( _
                                    .Params(2).DeSerializeParamData(False), _
                                    .Params(3).DeSerializeParamData(False), _
                                    .Params(4).DeSerializeParamData(False), _
                                    .Params(5).DeSerializeParamData(False)))
                    Case Else
                        ' The reported reference combines both numbers, e.g. an ObjType of 6 with
                        ' a MethodType of 11 is reported as 6011.
                        Throw New System.Exception("Not implemented MethodRef: " & CStr(.ObjType * 1000 + .MethodType))
                End Select
                ' Runs only when the dispatch succeeded; after an exception the state is not
                ' written back.
                .Params(1).SerializeStringParam(msState)
                Return outParam
            End With
        Catch e As System.Exception
            ' Only the inner message is carried over, prefixed with the class name; the inner
            ' exception object and its stack trace are not attached.
            Throw New System.Exception("CLetterEditor: " & e.Message)
        End Try
    End Function
    ''' <summary>
    ''' This function gets the current letter template binary.
    ''' </summary>
    Public Function GetLetTemplate(ByVal iEntityID As Long, ByVal lDocID As Long) As Byte()

        ' Template documents come from one fixed SDB file under the agency's global config path
        ' and are fetched by document number.
        Dim clsTFile As New CSISDBFile(mclsAgency)
        Dim clsLetterTemplate As CSISDBFile.BRADATECDocument
        Dim abytTotalData() As Byte

        Try
            clsTFile.Open("\Global\Config\LETTMPL.SDB")   ' Open the Letter template Db file
            ' CInt narrows the Long document ID; an ID outside the Integer range throws and lands
            ' in the Catch below.
            clsLetterTemplate = clsTFile.GetDocument(CInt(lDocID))
            abytTotalData = clsLetterTemplate.Data
            GetLetTemplate = abytTotalData
            clsTFile = Nothing
        Catch e As System.Exception
            clsTFile = Nothing
            ' On failure the result is a one-byte array holding 0 instead of Nothing, so a caller
            ' that only checks for Nothing still receives a buffer.
            ReDim abytTotalData(0)
            abytTotalData(0) = 0
            GetLetTemplate = abytTotalData
            ' In VB.NET a Catch block also fills the Err object. When Err.Number is 5 the failure
            ' is swallowed and the one-byte array is the result. Any other number throws, and the
            ' array assigned above is discarded.
            If Err.Number = 5 Then
                '//  Don't Raise an error if they don't have a letter Temp Tfile
            Else
                Throw New System.Exception("CLetterEditor.GetLetTemplate: Unable to open the " & _
                                           " Letter Template TFILE:" & vbNewLine & e.ToString)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Builds "EXEC sLE_GetCategory" followed by the entity ID. The ID is a Long formatted by CStr,
    ''' so only digits and an optional minus sign reach the SQL text.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Function GetLECategoryList(ByVal iEntityID As Long) As ADODB.Recordset
        ' This function gets all the template categories for the entity.
        Dim sSQL As String = "EXEC sLE_GetCategory "
        Try
            GetLECategoryList = mclsAgency.DatabaseProxy.OpenADORecordset(sSQL & " " & CStr(iEntityID), False)
        Catch e As System.Exception
            Throw New System.Exception("CLetterEditor.GetLECategoryList: Unable to get " & _
                                       "LetterEditor CategoryList:" & vbNewLine & e.ToString)
        End Try

    End Function
    ''' <summary>
    ''' Same pattern as GetLECategoryList, using sLE_GetTemplate with the entity ID as its only
    ''' argument.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Function GetLETemplateList(ByVal iEntityID As Long) As ADODB.Recordset
        ' Wrapper around a stored proc, returns a recordset cursor.

        Dim sSQL As String = "EXEC sLE_GetTemplate "
        Try
            GetLETemplateList = mclsAgency.DatabaseProxy.OpenADORecordset(sSQL & " " & CStr(iEntityID), False)
        Catch e As System.Exception
            Throw New System.Exception("CLetterEditor.GetLETemplateList: Unable to get " & _
                                       "LetterEditor Template List:" & vbNewLine & e.ToString)
        End Try

    End Function

    ' This procedure adds a new LetterEditor request to the process manager
    <CLSCompliant(False)> _
    Public Function GetLEResolveList(ByVal iEntityID As Long, ByVal sReturnID As String, ByVal sIDType As String, _
                               ByVal sIDList As String, ByVal iOwnerID As Integer) As String
        Try
            ' Packages a resolve-ID-list request with the agency ID, 0 as the second argument, the
            ' employee from HandleCall, and the caller's entity, return ID, ID type, ID list and
            ' owner; nothing is resolved in this process.
            Dim request As CRequest = CRequestBuilder.CreateLetterEditorRequest(mclsAgency.ID, 0, _
                                                                                miEmployeeId, _
                                                                                MelviVan.enumLEMethods.efuncMcpResolveIDList, _
                                                                                iEntityID, sReturnID, sIDType, _
                                                                                sIDList, iOwnerID)
            ' The request runs later under the process manager; the string returned is whatever
            ' AddRequest gives back for it.
            Return mclsAgency.ProcessManager.AddRequest(request)
        Catch e As System.Exception
            Throw New System.Exception("CLetterEditor.GetLEResolveList: Cannot Resolve Merge List :" & _
                                       vbNewLine & e.ToString)
        End Try
    End Function
    ' This  function Create the Initial Structure ie. populating the Details Table 
    <CLSCompliant(False)> _
    Public Function GetLEMergeStructure(ByVal iEntityID As Long, ByVal sDocID As String, _
                                        ByVal sLetID As String, ByVal sDocIDList As String, _
                                        ByVal sIDType As String, ByVal sIDList As String) _
            As ADODB.Recordset
        ' The call text is the procedure name followed by six arguments: the entity ID unquoted,
        ' then five quoted strings.
        Dim sSQL As String = "sLE_CreateMergeStructure "
        Try
            ' Each string argument is wrapped in quotes after SQLEscape doubles its embedded
            ' quotes, so a value It's becomes 'It''s'. The entity ID is a number and goes in as
            ' is.
            sSQL = sSQL & iEntityID & ", '" & SQLEscape(sDocID) & "', '" & SQLEscape(sLetID) & "', '" & _
                    SQLEscape(sDocIDList) & "', '" & SQLEscape(sIDType) & "', '" & SQLEscape(sIDList) & "'"


            GetLEMergeStructure = mclsAgency.DatabaseProxy.OpenADORecordset(sSQL, False)

        Catch e As System.Exception
            Throw New System.Exception("CLetterEditor.GetLEMergeStructure: Cannot Create the Merge Structure :" _
                                       & vbNewLine & e.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Public entry for the final merge data: ResolveOutPut fills a new recordset and its result is
    ''' handed back, including a partly filled recordset when resolution stops early.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Function ResolveLEFinalStructure(ByVal iEntityID As Long, ByVal iEmpID As Long, _
                                            ByVal rsLetStructure As ADODB.Recordset, _
                                            ByVal rsMergeStructure As ADODB.Recordset, _
                                            ByVal sSearchType As String, ByVal sSearchList As String) As ADODB.Recordset
        ' This function is tweaked, so it will give back this structure rather than writing to temp 72'
        ' Further this will only give back the completed Structure not the Incomplete Part. 

        Dim rsFinalStruct As ADODB.Recordset
        Try
            ' An entity ID of 0 is replaced by 2, so every procedure call made during resolution
            ' receives 2 in that case.
            If iEntityID = 0 Then
                iEntityID = 2
            End If
            ' Stays Nothing only if ResolveOutPut returns Nothing; otherwise the recordset it
            ' built is returned.
            ResolveLEFinalStructure = Nothing
            rsFinalStruct = ResolveOutPut(iEntityID, iEmpID, rsLetStructure, rsMergeStructure, sSearchType, sSearchList)
            If (Not rsFinalStruct Is Nothing) Then
                ResolveLEFinalStructure = rsFinalStruct
            End If

            ' These are ByVal references, so clearing them only drops the local references; the
            ' caller's recordsets are untouched.
            rsLetStructure = Nothing
            rsMergeStructure = Nothing
            rsFinalStruct = Nothing
        Catch e As System.Exception
            Throw New System.Exception("CLetterEditor.ResolveLEFinalStructure: Unable to Resolve Output Result:" & _
                                       vbNewLine & e.ToString)
        End Try

    End Function
    ''' <summary>
    ''' Builds the final merge data. It first collects the access entries from the letter structure
    ''' and loads the top-level levels (agency, general, branch, enterprise, entity). Then, for each
    ''' ID column of the merge structure, it calls the matching stored procedure with that column's
    ''' IDs. Each letter field's value is copied into output rows keyed by DocBreak, LetParam and
    ''' sequence number.
    ''' </summary>
    Private Function ResolveOutPut(ByVal iEntityID As Long, ByVal iEmpID As Long, _
                                 ByVal rsLetStruct As ADODB.Recordset, _
                                 ByVal rsMergeStruct As ADODB.Recordset, _
                                 ByVal sSearchType As String, ByVal sSearchList As String) As ADODB.Recordset

        Dim rsTemp As New ADODB.Recordset
        Dim rsResolveData As New ADODB.Recordset
        Dim arrResolveList() As String = Nothing
        Dim sIDHeirarchyList() As String
        Dim arrUniqueIDList1() As String = Nothing
        Dim sUniqueIDList2() As String
        Dim iProcedureName As Integer = 0
        Dim iLoop1 As Integer
        Dim iDBcolCount As Integer = 0
        Dim [Structure]() As Integer = Nothing
        Dim bAllowAdd As Boolean
        Dim iCurDocBreakLetParam As Integer
        Dim lCurSeqNum As Long
        Dim arrDetailList() As String
        Dim sCurResolveID As String
        Dim sProfileClass As String
        Dim sLastDocBreakLetParam As String
        Dim sResolveID As String
        Dim sNewFieldValue() As String
        Dim sAccessID As String
        Dim sCurCharacter As String
        Dim sUniqueLevelList As String
        Dim sLevelList As String
        Dim IDLevelList() As String

        Try


            ' The output recordset is assigned to the return value at once, so the early Exit
            ' Function below still returns every row added so far.
            CreateRecordSet(rsTemp)
            ResolveOutPut = rsTemp
            ' Both lists are 1-based with slot 0 unused: False gives the merge-field entries
            ' (SeqNum below 10000), True the table and input entries. GetUniqueIDList also
            ' rewrites AccessID in rsLetStruct to the normalized entry, and the AccessID filters
            ' further down depend on that.
            sUniqueIDList2 = CType(GetUniqueIDList(rsLetStruct, False), String())
            sIDHeirarchyList = CType(GetUniqueIDList(rsLetStruct, True), String())
            iDBcolCount = 0
            ' Concatenates the two lists into arrResolveList from index 1, merge-field entries
            ' first, so GetProcedureName scans them in that order and the first match wins.
            For iLoop1 = 1 To UBound(sUniqueIDList2)    '   Get ALL FormNumbers and re-sort table so orginal order is ensured
                iDBcolCount = iDBcolCount + 1
                ReDim Preserve arrResolveList(iDBcolCount)
                arrResolveList(iDBcolCount) = sUniqueIDList2(iLoop1)
            Next iLoop1
            For iLoop1 = 1 To UBound(sIDHeirarchyList)    '   Get ALL FormNumbers and re-sort table so orginal order is ensured
                iDBcolCount = iDBcolCount + 1
                ReDim Preserve arrResolveList(iDBcolCount)
                arrResolveList(iDBcolCount) = sIDHeirarchyList(iLoop1)
            Next iLoop1
            ' Top-level levels are loaded in this fixed order. Each is looked up as the level name
            ' plus "ID", e.g. "AgencyID" matches an entry whose second "~" part is Agency, such as
            ' sLE_Agency~Agency.
            sLevelList = "Agency,General,Branch,Enterprise,Entity"
            IDLevelList = Split(sLevelList, ",")
            For iLoop1 = 0 To UBound(IDLevelList)
                iProcedureName = GetProcedureName(arrResolveList, IDLevelList(iLoop1) & "ID")
                If (iProcedureName <> 0) Then
                    ' Passes the whole matching entry; LoadTopLevelStructure picks the procedure
                    ' from its first part and adds one block of rows per letter.
                    LoadTopLevelStructure(iEntityID, iEmpID, rsTemp, rsLetStruct, rsMergeStruct, arrResolveList(iProcedureName))
                End If
            Next
            ' Columns 0 and 1 of the merge structure are DocBreak and LetParam. Every later column
            ' holds the IDs for one level and is named as the level plus "ID", e.g. ClientID.
            For iLoop1 = 2 To rsMergeStruct.Fields.Count - 1

                With rsMergeStruct
                    .Sort = "DocBreak, LetParam, " & .Fields.Item(iLoop1).Name
                    .MoveFirst()
                    ' After the sort, a 0 in the first row ends the whole column loop, so this
                    ' column and every later one are skipped.
                    If .Fields.Item(iLoop1).Value = 0 Then
                        Exit For
                    End If
                    sUniqueLevelList = ""
                    sResolveID = CStr(0)
                    ' GET NEW SEQNUM According to Entities 
                    While Not .EOF
                        If sResolveID <> .Fields.Item(iLoop1).Value Then
                            sResolveID = CStr(.Fields.Item(iLoop1).Value)
                            sUniqueLevelList = sUniqueLevelList & "," & sResolveID
                        End If
                        .MoveNext()
                    End While
                    sUniqueLevelList = Mid(sUniqueLevelList, 2)
                    ' Called for every column, but it adds rows only when the resolve list holds a
                    ' bare sLE_GetUniqueData entry; this column supplies the IDs it looks up.
                    LoadUniqueData(iEntityID, sUniqueLevelList, rsTemp, rsLetStruct, rsMergeStruct, arrResolveList, iLoop1)
                    iProcedureName = GetProcedureName(arrResolveList, .Fields.Item(iLoop1).Name)
                    If iProcedureName <> 0 Then
                        ' Entries have the form procedure~level, and the first part picks how the
                        ' procedure call is built.
                        arrDetailList = Split(arrResolveList(iProcedureName), "~")
                        sCurResolveID = arrDetailList(0)
                        Select Case sCurResolveID
                            Case "sLE_Profile"
                                ' The search list is added as a fourth argument only when the
                                ' search type maps to the same class letter as this column. Column
                                ' ClientID and search type Client both give "C", so sSearchList is
                                ' passed. A search type of Contact gives "K" and leaves it out.
                                sProfileClass = GetProfileClassType(.Fields.Item(iLoop1).Name)
                                If GetProfileClassType(sSearchType) = sProfileClass Then ' only pass the sSearch if the particular profile matches with the Searchtype
                                    sCurResolveID = sCurResolveID & " " & CStr(iEntityID) & ",'" & sProfileClass & "','" & SQLEscape(sUniqueLevelList) _
                                        & "','" & SQLEscape(sSearchList) & "'"
                                Else
                                    sCurResolveID = sCurResolveID & " " & CStr(iEntityID) & ",'" & sProfileClass & "','" & SQLEscape(sUniqueLevelList) & "'"
                                End If
                            Case "sLE_Policy"
                                ' UCase makes the test case-insensitive, so "p" and "Policy" both
                                ' pass the search list along.
                                Select Case UCase(sSearchType)
                                    Case "POLICY", "P"
                                        sCurResolveID = sCurResolveID & " " & CStr(iEntityID) & ",'" & _
                                                SQLEscape(sUniqueLevelList) & "','" & SQLEscape(sSearchList) & "'"
                                    Case Else
                                        sCurResolveID = sCurResolveID & " " & CStr(iEntityID) & ",'" & SQLEscape(sUniqueLevelList) & "'"
                                End Select

                            Case "sLE_Claim"
                                Select Case UCase(sSearchType)
                                    ' Same rule for claims: CLAIM or L in any case passes the
                                    ' search list, and anything else leaves it out.
                                    Case "CLAIM", "L"
                                        sCurResolveID = sCurResolveID & " " & CStr(iEntityID) & ",'" & SQLEscape(sUniqueLevelList) & "','" & SQLEscape(sSearchList) & "'"
                                    Case Else
                                        sCurResolveID = sCurResolveID & " " & CStr(iEntityID) & ",'" & SQLEscape(sUniqueLevelList) & "'"
                                End Select

                            Case Else
                                ' Any other procedure name throws. The outer Catch rewraps it, so
                                ' the whole resolution fails and no recordset is returned.
                                Throw New System.Exception("Unknown access ID: " & arrResolveList(iProcedureName))
                        End Select
                        rsResolveData = mclsAgency.DatabaseProxy.OpenADORecordset(sCurResolveID, True)
                        ' A level that resolves to no rows ends the function at once; later
                        ' columns are not resolved, and the caller gets only the rows added so
                        ' far.
                        If rsResolveData.EOF Then
                            Exit Function
                        End If
                        ' For policy data the LastChanges column of rsResolveData is filled first,
                        ' so the copy loop below reads the filled value. GetPolicyCompareResults
                        ' changes rsLetStruct.Filter, and the loop below sets it again before use.
                        If InStr(sCurResolveID, "sLE_Policy", CompareMethod.Text) > 0 Then
                            GetPolicyCompareResults(rsResolveData, rsLetStruct, sUniqueLevelList)
                        End If
                        ' Two passes over the same level. The first copies plain merge fields
                        ' (SeqNum below 10000), and the second copies table and input fields
                        ' (10000 and above), so table rows follow the plain fields in the output.
                        For iCount As Integer = 1 To 2  ' first get Merge Field and then Input/Table Fields
                            rsLetStruct.Filter = ""
                            If iCount = 1 Then
                                rsLetStruct.Filter = "AccessID = '" & arrResolveList(iProcedureName) & "' AND SeqNum < 10000"
                            Else
                                rsLetStruct.Filter = "AccessID = '" & arrResolveList(iProcedureName) & "' AND SeqNum >= 10000"
                            End If


                            If rsLetStruct.EOF Then       'If there are no fields beginning with CP, skip the CP_Table lookup
                            Else
                                rsLetStruct.Sort = "DocBreak, LetParam, SeqNum, AccessID"
                                rsMergeStruct.MoveFirst()
                                rsResolveData.MoveFirst()
                                '   iDBColCount is used as the REC_ID holder
                                iDBcolCount = 0
                                iCurDocBreakLetParam = 0
                                sLastDocBreakLetParam = ""

                                ' Inside the With block, .EOF and .Fields refer to rsMergeStruct.
                                ' Every merge row is visited, but only a change of ID or LetParam
                                ' triggers copying, so repeated rows for the same ID and letter
                                ' add nothing.
                                While Not .EOF


                                    If iDBcolCount <> .Fields.Item(iLoop1).Value Or iCurDocBreakLetParam <> .Fields.Item(1).Value Then




                                        ' A new LetParam clears the per-group counters in
                                        ' [Structure], so generated table sequence numbers restart
                                        ' for each letter.
                                        If iCurDocBreakLetParam <> .Fields.Item(1).Value Then

                                            iCurDocBreakLetParam = CInt(.Fields.Item(1).Value)
                                            ReDim [Structure](0)
                                        End If

                                        iDBcolCount = CInt(.Fields.Item(iLoop1).Value)

                                        rsResolveData.MoveFirst()

                                        ' Find moves rsResolveData to the row whose ID matches.
                                        ' When none matches it ends at EOF, and this merge row is
                                        ' skipped through NextInt. Because the ID is already
                                        ' recorded, following rows with the same ID and letter are
                                        ' skipped too.
                                        rsResolveData.Find("ID = " & CStr(iDBcolCount), , ADODB.SearchDirectionEnum.adSearchForward)
                                        If rsResolveData.EOF Then GoTo NextInt
                                        ' A new DocBreak resets the running sequence number, so
                                        ' the group check below starts again from 0.
                                        If "" & .Fields.Item(0).Value <> sLastDocBreakLetParam Then
                                            sLastDocBreakLetParam = "" & .Fields.Item(0).Value
                                            lCurSeqNum = 0
                                        End If


                                        rsLetStruct.MoveFirst()
                                        sCurCharacter = ""
                                        Do Until rsLetStruct.EOF
                                            bAllowAdd = True 'We only add values to the returned structure if we populated a value

                                            ' Fields above 10000 are table fields that receive
                                            ' generated sequence numbers; a SeqNum of exactly
                                            ' 10000 takes the Else branch and keeps its own
                                            ' number.
                                            If Val(rsLetStruct.Fields("SeqNum").Value) > 10000 Then
                                                bAllowAdd = False
                                                ' sCurCharacter is set to "" before this loop and
                                                ' again after each field, so this test passes for
                                                ' every table field reaching it.
                                                If sCurCharacter = "" Or CInt(Val(rsLetStruct.Fields("SeqNum").Value) Mod CInt(Val(rsLetStruct.Fields("SeqNum").Value) / 100)) = 0 Then
                                                    sCurCharacter = ""
                                                    bAllowAdd = True
                                                    '                                           Check for new SEQID and get a new one if necessary
                                                    If CInt(lCurSeqNum / 10000) <> CInt((Val(rsLetStruct.Fields("SeqNum").Value) / 10000)) Then
                                                        lCurSeqNum = rsLetStruct.Fields("SeqNum").Value
                                                    End If

                                                    ' [Structure] keeps the last number used per group.
                                                    ' With SeqNum 20003 and no slot 2 yet, the array
                                                    ' grows to slot 2, and the number becomes 20004 and
                                                    ' is stored. The next table field in group 2 finds
                                                    ' the slot and gets 20005, and so on across the IDs
                                                    ' of the same letter.
                                                    If UBound([Structure]) < CInt(lCurSeqNum / 10000) Then
                                                        ReDim Preserve [Structure](CInt(lCurSeqNum / 10000))
                                                        lCurSeqNum = lCurSeqNum + 1
                                                    Else
                                                        lCurSeqNum = [Structure](CInt(lCurSeqNum / 10000)) + 1
                                                    End If
                                                    [Structure](CInt(lCurSeqNum / 10000)) = CInt(lCurSeqNum)
                                                End If
                                            Else
                                                ' Plain merge fields keep the SeqNum from the letter
                                                ' structure unchanged.
                                                lCurSeqNum = rsLetStruct.Fields("SeqNum").Value
                                                sCurCharacter = ""
                                            End If
                                            With rsTemp
                                                ' When bAllowAdd is False, the assignments below
                                                ' overwrite the row added last instead of adding a
                                                ' new one.
                                                If bAllowAdd = True Then .AddNew()
                                                ' The letter field's FieldValue may hold a
                                                ' pipe-separated triple. Part 0 is the fallback
                                                ' value, and parts 1 and 2 are appended after the
                                                ' resolved value.
                                                sAccessID = "" & rsLetStruct.Fields("FieldValue").Value

                                                If sAccessID <> "" Then
                                                    sNewFieldValue = Split(sAccessID, "|")
                                                End If

                                                Try    'This is for Table fields that return multiple values
                                                    ' Reading a column that rsResolveData lacks throws.
                                                    ' This is handled here by falling back to part 0 of
                                                    ' the triple, or to "|ERROR|" when the letter field
                                                    ' has no FieldValue.
                                                    .Fields("FieldValue").Value = "" & rsResolveData.Fields(rsLetStruct.Fields("FieldName").Value).Value
                                                Catch e As System.Exception
                                                    If sAccessID = "" Then
                                                        .Fields("FieldValue").Value = "|ERROR|"
                                                    Else
                                                        .Fields("FieldValue").Value = "" & sNewFieldValue(0)
                                                    End If
                                                End Try
                                                If sAccessID <> "" Then
                                                    ' FieldValue "N/A|x|y" with a resolved value ABC
                                                    ' gives "ABC|x|y", and with the column missing it
                                                    ' gives "N/A|x|y". A FieldValue with fewer than
                                                    ' three parts makes this indexing throw, and the
                                                    ' outer Catch rewraps it.
                                                    .Fields("FieldValue").Value = .Fields("FieldValue").Value & "|" & sNewFieldValue(1) & "|" & sNewFieldValue(2)
                                                End If
                                                ' Concatenating with "" turns a null value into an
                                                ' empty string before the row is stored.
                                                .Fields("FieldValue").Value = "" & .Fields("FieldValue").Value
                                                sCurCharacter = ""
                                                ' DocBreak and LetParam come from the current merge
                                                ' row, so each copied field is tied to the letter
                                                ' being resolved.
                                                .Fields("DocBreak").Value = rsMergeStruct.Fields(0).Value
                                                .Fields("LetParam").Value = rsMergeStruct.Fields(1).Value
                                                .Fields("SeqNum").Value = lCurSeqNum
                                                .Fields("AccessID").Value = rsLetStruct.Fields("AccessID").Value
                                                .Fields("FieldName").Value = rsLetStruct.Fields("FieldName").Value

                                            End With
                                            rsLetStruct.MoveNext()
                                        Loop
                                    End If
' Reached after copying, or directly when the ID is not found in the resolved data.
NextInt:
                                    rsMergeStruct.MoveNext()
                                End While
                            End If
                        Next
                    End If
                End With
            Next iLoop1
            ResolveOutPut = rsTemp
            rsResolveData = Nothing
            rsTemp = Nothing
            rsLetStruct = Nothing
            rsMergeStruct = Nothing
        Catch e As System.Exception
            Throw New System.Exception("CLetterEditor.ResolveOutPut: Cannot Resolve Structure :" & _
                                       vbNewLine & e.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Resolves one top-level entry and adds, for each letter, one row per letter-structure field
    ''' with that AccessID. Values are read only from the first row of the procedure result, since
    ''' rsTemp is never advanced, so every letter gets the same top-level values. Returns False and
    ''' adds nothing when the procedure returns no rows.
    ''' </summary>
    Private Function LoadTopLevelStructure(ByVal iEntityID As Long, ByVal iEmpID As Long, _
                                           ByRef rsReturnStruct As ADODB.Recordset, _
                                           ByVal rsLetStruct As ADODB.Recordset, _
                                           ByVal rsMergeStruct As ADODB.Recordset, _
                                           ByVal sColumnName As String) As Boolean
        ' This function resolves the Top Level generalid structures that are available to all the 
        ' sub entities , thsi need to be called  every time rather than running it once , 
        'because if we have a multilevel structure in the merge structure ( ie one procedure requires
        'general id ant another one requires entity id, the list will be a mix of ids 
        'So we need to re resolve this structure 

        '< Entity Name ~ Entity ID >
        Dim sDetailList() As String
        Dim iCurLetParam As Integer
        Dim bSuccess As Boolean
        Dim lCurSeqNum As Long
        Dim rsTemp As ADODB.Recordset
        Dim sCurResolveID As String

        Try
            'Get the SQL for the Resolution of the
            bSuccess = False
            ' sColumnName has the form procedure~level, and the first part decides the argument
            ' list.
            sDetailList = Split(sColumnName, "~")

            sCurResolveID = sDetailList(0)
            Select Case sCurResolveID
                Case "sLE_GeneralField", "GeneralID"
                    ' General fields take the entity and employee IDs, e.g. "sLE_GeneralField
                    ' 2,15".
                    sCurResolveID = sCurResolveID & " " & CStr(iEntityID) & "," & iEmpID

                Case "sLE_Agency", "AgencyID", "EnterpriseID", "EntityID", "BranchID"
                    ' The other levels take the entity ID and the quoted level part, e.g.
                    ' sLE_Agency~Agency with entity 7 becomes "sLE_Agency 7,'Agency'".
                    sCurResolveID = sCurResolveID & " " & CStr(iEntityID) & ",'" & SQLEscape(sDetailList(1)) & "'"

                Case Else
                    Throw New System.Exception("Unknown access ID: " & sColumnName)
            End Select

            'Get the resolved fields
            rsTemp = mclsAgency.DatabaseProxy.OpenADORecordset(sCurResolveID, False)
            If rsTemp.EOF Then Return bSuccess
            rsLetStruct.Filter = ""
            ' Matches the whole entry, which GetUniqueIDList wrote back into the AccessID column
            ' earlier in ResolveOutPut.
            rsLetStruct.Filter = "AccessID = '" & sColumnName & "'"
            rsLetStruct.Sort = "DocBreak, LetParam, SeqNum, AccessID"

            'Setup Let Param array and Sequence Number
            rsMergeStruct.MoveFirst()
            rsTemp.MoveFirst()
            iCurLetParam = 0
            ' Only a change of LetParam against the previous row adds a block. LetParam values 1,
            ' 1, 2, 1 in that row order add blocks for 1, 2 and 1, so the merge structure's
            ' current sort order decides how many blocks are written.
            While Not rsMergeStruct.EOF     '  get the GEN Field Level too
                If iCurLetParam <> rsMergeStruct.Fields(1).Value Then
                    iCurLetParam = CInt(rsMergeStruct.Fields(1).Value)
                    rsLetStruct.MoveFirst()
                    Do Until rsLetStruct.EOF
                        '                   Get seqID
                        lCurSeqNum = CLng(rsLetStruct.Fields("SeqNum").Value)
                        With rsReturnStruct
                            .AddNew()
                            ' The column named by FieldName must exist in the procedure result;
                            ' otherwise the lookup throws and the whole call fails.
                            .Fields("FieldValue").Value = "" & rsTemp.Fields(rsLetStruct.Fields("FieldName").Value).Value
                            .Fields("DocBreak").Value = rsMergeStruct.Fields(0).Value
                            .Fields("LetParam").Value = rsMergeStruct.Fields(1).Value
                            .Fields("SeqNum").Value = lCurSeqNum
                            .Fields("AccessID").Value = rsLetStruct.Fields("AccessID").Value
                            .Fields("FieldName").Value = rsLetStruct.Fields("FieldName").Value
                        End With
                        rsLetStruct.MoveNext()
                    Loop
                End If
                rsMergeStruct.MoveNext()
            End While
            bSuccess = True
            rsTemp = Nothing
        Catch e As System.Exception
            Throw New System.Exception("CLetterEditor.LoadTopLevelStructure: Cannot Resolve Top Level Structure:" _
                                       & vbNewLine & e.ToString)
        End Try
        Return bSuccess

    End Function

    ''' <summary>
    ''' Adds the rows for letter fields whose AccessID is sLE_GetUniqueData, resolving the IDs in
    ''' sResolveIDList with one sLE_GetUniqueData call. For each letter it locates the result row
    ''' matching the ID in merge column iIDColumn, then adds one output row per such field. Returns
    ''' False and adds nothing when no such entry is listed or the call returns no rows.
    ''' </summary>
    Private Function LoadUniqueData(ByVal iEntityID As Long, ByVal sResolveIDList As String, _
                                    ByRef rsReturnStruct As ADODB.Recordset, _
                                    ByVal rsLetStruct As ADODB.Recordset, _
                                    ByVal rsMergeStruct As ADODB.Recordset, _
                                    ByVal sFieldList() As String, ByVal iIDColumn As Integer) As Boolean

        Dim sLocalArray() As String
        Dim sResolveID As String = ""
        Dim iCurLetParam As Integer
        Dim iLoop1 As Integer
        Dim bSuccess As Boolean
        Dim lCurSeqNum As Long
        Dim rsTemp As ADODB.Recordset
        Dim bCallUniqueData As Boolean
        Dim sCurResolveID As String
        Try
            bCallUniqueData = False
            bSuccess = False
            ' Entries without "~" can only mark the unique-data call. Entries with a level assign
            ' sResolveID, and the test leaves it holding the level of the last such entry in the
            ' list.
            For iLoop1 = 1 To UBound(sFieldList)
                sLocalArray = Split(sFieldList(iLoop1), "~")
                If UBound(sLocalArray) = 0 Then
                    If sLocalArray(0) = "sLE_GetUniqueData" Then bCallUniqueData = True
                Else
                    If sResolveID = "" Or Not sLocalArray(1) = sResolveID Then sResolveID = sLocalArray(1)
                End If
            Next iLoop1
            If Not bCallUniqueData Then Return bSuccess
            ' With no level found, the class letter "C" is passed.
            If sResolveID = "" Then sResolveID = "C"
            ' The ID list goes through NumericIDList, so a non-numeric or empty ID throws and is
            ' rewrapped; the level goes through SQLEscape.
            sCurResolveID = "EXEC sLE_GetUniqueData " & CStr(iEntityID) & ",'" & SQLEscape(sResolveID) & "','" & NumericIDList(sResolveIDList) & "'"
            'Get the resolved fields
            rsTemp = mclsAgency.DatabaseProxy.OpenADORecordset(sCurResolveID, False)
            If rsTemp.EOF Then Return bSuccess
            rsLetStruct.Filter = ""
            rsLetStruct.Filter = "AccessID = 'sLE_GetUniqueData'"
            rsLetStruct.Sort = "DocBreak, LetParam, SeqNum, AccessID"

            'Setup Let Param array and Sequence Number
            rsMergeStruct.MoveFirst()
            rsTemp.MoveFirst()
            iCurLetParam = 0
            While Not rsMergeStruct.EOF     '  get the GEN Field Level 
                If iCurLetParam <> rsMergeStruct.Fields(1).Value Then
                    iCurLetParam = CInt(rsMergeStruct.Fields(1).Value)
                    rsTemp.MoveFirst()
                    ' Positions rsTemp on the resolved row for the ID in this letter's merge row,
                    ' so the values copied below belong to that ID.
                    rsTemp.Find("ID = " & CStr(rsMergeStruct.Fields(iIDColumn).Value), , ADODB.SearchDirectionEnum.adSearchForward)
                    rsLetStruct.MoveFirst()
                    Do Until rsLetStruct.EOF
                        '                   Get seqID
                        lCurSeqNum = CLng(rsLetStruct.Fields("SeqNum").Value)
                        With rsReturnStruct
                            .AddNew()
                            .Fields("FieldValue").Value = "" & rsTemp.Fields(rsLetStruct.Fields("FieldName").Value).Value
                            .Fields("DocBreak").Value = rsMergeStruct.Fields(0).Value
                            .Fields("LetParam").Value = rsMergeStruct.Fields(1).Value
                            .Fields("SeqNum").Value = lCurSeqNum
                            .Fields("AccessID").Value = rsLetStruct.Fields("AccessID").Value
                            .Fields("FieldName").Value = rsLetStruct.Fields("FieldName").Value
                        End With
                        rsLetStruct.MoveNext()
                    Loop
                End If
                rsMergeStruct.MoveNext()
            End While
            bSuccess = True
            rsTemp = Nothing
        Catch e As System.Exception
            Throw New System.Exception("CLetterEditor.LoadTopLevelStructure: Cannot Resolve Top Level Structure:" _
                                       & vbNewLine & e.ToString)
        End Try
        Return bSuccess

    End Function
    ''' <summary>
    ''' Builds an empty, disconnected recordset with the six columns that every output row uses, and
    ''' hands it back through the ByRef parameter. It returns True when done; failures throw rather
    ''' than returning False.
    ''' </summary>
    Private Function CreateRecordSet(ByRef rsTemp As ADODB.Recordset) As Boolean
        'This function creates a blank recodset which is used as a returned Recordset in this class 
        ' It has field values of Position p1, p2 and the DocBreak DocPage
        Dim rsLocal As New ADODB.Recordset
        Try
            CreateRecordSet = False
            With rsLocal
                .Fields.Append("DocBreak", ADODB.DataTypeEnum.adInteger, 0)
                .Fields.Append("LetParam", ADODB.DataTypeEnum.adInteger, 0)
                .Fields.Append("SeqNum", ADODB.DataTypeEnum.adInteger, 0)
                .Fields.Append("AccessID", ADODB.DataTypeEnum.adVarChar, 50)
                .Fields.Append("FieldName", ADODB.DataTypeEnum.adVarChar, 200)
                ' FieldValue holds up to 8000 characters per row.
                .Fields.Append("FieldValue", ADODB.DataTypeEnum.adVarChar, 8000)
                .Open()
            End With
            rsTemp = rsLocal
            rsLocal = Nothing
            CreateRecordSet = True
        Catch e As System.Exception
            Throw New System.Exception("CLetterEditor.CreateRecordSet: Cannot Create Recordet:" & _
                                       vbNewLine & e.ToString)


        End Try

    End Function


    ''' <summary>
    ''' Returns a 1-based string array of normalized access entries from the letter structure, with
    ''' slot 0 left empty. The array is boxed as Object, so callers cast it back with CType.
    ''' </summary>
    Private Function GetUniqueIDList(ByVal rsObj As ADODB.Recordset, ByVal blnTableValues As Boolean) As Object
        'This function pulls the Level structure  from the Table in the Right order to be used. 
        Dim arrResolveList(0) As String
        Dim iCount As Integer
        Dim sCurAccessID As String
        Dim sLastParamID As String
        Dim sIDLevel As String
        Dim iDBColCount As Integer
        Dim sAccessID As String = ""
        sLastParamID = ""
        iDBColCount = 0
        Try
            rsObj.Filter = ""
            If blnTableValues Then
                ' The SeqNum boundary splits the fields: 10000 and above are table and input
                ' fields, and below that are merge fields.
                rsObj.Filter = "SeqNum >= 10000"
            Else
                rsObj.Filter = "SeqNum < 10000"
            End If

            ' The sort is set and then cleared, so rows are read in the recordset's own order.
            rsObj.Sort = "AccessID"
            rsObj.Sort = ""
            If rsObj.RecordCount > 0 Then rsObj.MoveFirst()
            While Not rsObj.EOF

                sCurAccessID = GetAccessParamValue(CStr(rsObj.Fields("AccessID").Value))
                ' Writes the normalized entry back into the caller's recordset; later AccessID
                ' filters in this class match these values, not the stored ones.
                rsObj.Fields("AccessID").Value = sCurAccessID
                ' InStr gives 0 when there is no "~", so Mid then returns the whole entry; e.g.
                ' sLE_GetUniqueData yields the level sLE_GetUniqueData.
                iCount = InStr(sCurAccessID, "~")   'Get the Param ID ie 1 ,2 ,3 and so on..
                sIDLevel = Mid(sCurAccessID, iCount + 1)
                ' Get the Unique Procedure List for calling the unique Level. 
                If sLastParamID <> sIDLevel Or (sLastParamID = sIDLevel And Split(sCurAccessID, "~")(0) <> "sLE_GetUniqueData") Then
                    iDBColCount = iDBColCount + 1
                    ReDim Preserve arrResolveList(iDBColCount)
                    arrResolveList(iDBColCount) = sCurAccessID
                    sLastParamID = sIDLevel
                End If
                rsObj.MoveNext()
            End While
            GetUniqueIDList = arrResolveList
        Catch e As System.Exception
            Throw New System.Exception("CLetterEditor.GetUniqueIDList: Cannot get Unique List:" & _
                                       vbNewLine & e.ToString)
        End Try

    End Function
    ''' <summary>
    ''' Maps a level or column name to the class code passed to sLE_Profile. Matching is
    ''' case-sensitive, and any unlisted name gives an empty string, so two unlisted names compare
    ''' equal in ResolveOutPut.
    ''' </summary>
    Private Function GetProfileClassType(ByVal sProfile As String) As String
        'This function assigns the class Type for various profile functions
        ' For example Class type "C" for client 

        GetProfileClassType = ""
        Select Case sProfile
            Case "Client", "ClientID"
                GetProfileClassType = "C"
            Case "Individual", "IndividualID", "Individual_CID", "Individual_KID", "ClientIndividual", "ContactIndividual"
                GetProfileClassType = "I"
            Case "Contact", "ContactID"
                GetProfileClassType = "K"
            Case "Bank", "BankID"
                GetProfileClassType = "B"
            Case "Vendor", "VendorID"
                GetProfileClassType = "V"
            Case "GroupCompany", "GroupCompanyID"
                GetProfileClassType = "G"
            Case "NAIC_Company", "NAICCompanyID", "NAIC_CompanyID"
                GetProfileClassType = "N"
            Case "SubContact"
                GetProfileClassType = "SK"
        End Select

    End Function
    ''' <summary>
    ''' Returns the index of the first entry whose second "~" part plus "ID" equals sCurrentField,
    ''' or 0 when none matches. Entries without "~" are passed over, and slot 0 is never checked.
    ''' With entries sLE_Profile~Client and sLE_Policy~Policy, PolicyID returns 2.
    ''' </summary>
    Private Function GetProcedureName(ByVal arrLetFieldList() As String, ByVal sCurrentField As String) As Integer
        ' THis function gets the Procedure name from the List 
        ' For example if the List is PolicyProfile~Policy~PolicyNumber~PolicYID
        ' and the Sring is PolicyID then it will return PolicyProfile

        Dim iCount As Integer
        Dim arrLetStr() As String

        Try
            For iCount = 1 To UBound(arrLetFieldList)
                arrLetStr = Split(arrLetFieldList(iCount), "~")    'First should be the 'Get' or calling function name
                If UBound(arrLetStr) > 0 Then
                    If sCurrentField = arrLetStr(1) & "ID" Then
                        GetProcedureName = iCount
                        Exit For
                    End If
                End If
            Next iCount

            ' After Exit For the loop counter still holds the matching index, so a value above
            ' UBound means the scan finished without a match.
            If iCount > UBound(arrLetFieldList) Then
                Return 0
            Else
                Return GetProcedureName
            End If

        Catch e As System.Exception
            Throw New System.Exception("CLetterEditor.GetProcedureName: Not able to Get Procedure Name for the List:" & _
                                       vbNewLine & e.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Normalizes a raw AccessID of the form name~kind by its kind. Client kinds map to
    ''' sLE_Profile~Client, policy kinds to sLE_Policy~Policy, and some individual and contact kinds
    ''' to their own profile entries. Any unlisted kind returns the input unchanged. An AccessID
    ''' with no "~" leaves arrTemp(1) out of range, which throws and is rewrapped.
    ''' </summary>
    Private Function GetAccessParamValue(ByVal sAccessID As String) As String
        ' This fucntion gets the Complete access ID in a list

        Dim arrTemp() As String
        ' A Static local in an instance method persists for the life of this object, so each kind
        ' adds its bit to lClient or lPolicy only once per object. For example, CLIENT, then CCSR,
        ' then CLIENT again leaves lClient at 5.
        Static sFoundLevels As String

        Try
            GetAccessParamValue = ""
            arrTemp = Split(sAccessID, "~")
            ' UCase makes the kind comparison case-insensitive.
            Select Case UCase(arrTemp(1))
                Case "CLIENT", "CPRODUCER", "CCSR"
                    GetAccessParamValue = "sLE_Profile~Client"
                    Select Case UCase(arrTemp(1))
                        Case "CLIENT"
                            If InStr(sFoundLevels, "CL") <= 0 Then
                                lClient = lClient + 1
                                sFoundLevels = sFoundLevels & "|CL"
                            End If
                        Case "CPRODUCER"
                            If InStr(sFoundLevels, "CP") <= 0 Then
                                lClient = lClient + 2
                                sFoundLevels = sFoundLevels & "|CP"
                            End If
                        Case "CCSR"
                            If InStr(sFoundLevels, "CC") <= 0 Then
                                lClient = lClient + 4
                                sFoundLevels = sFoundLevels & "|CC"
                            End If
                        Case "ACCOUNTING"
                            If InStr(sFoundLevels, "CA") <= 0 Then
                                lClient = lClient + 8
                                sFoundLevels = sFoundLevels & "|CA"
                            End If
                        Case "INDIVIDUAL"
                            If InStr(sFoundLevels, "CI") <= 0 Then
                                lClient = lClient + 16
                                sFoundLevels = sFoundLevels & "|CI"
                            End If
                    End Select
                Case "ACCOUNTING"
                    GetAccessParamValue = "sLE_ClientAccounting~Accounting"
                Case "INDIVIDUAL"
                    GetAccessParamValue = "sLE_Profile~Individual"
                Case "INDIVIDUAL_C"
                    GetAccessParamValue = "sLE_Profile~Individual_C"
                Case "INDIVIDUAL_K"
                    GetAccessParamValue = "sLE_Profile~Individual_K"
                Case "CONTACT", "INDIVIDUAL_K"
                    GetAccessParamValue = "sLE_Profile~Contact"
                Case "POLICY", "PPRODUCER", "PCSR", "VEHICLE", "ADDINTEREST", "DRIVER", "INSURED"
                    GetAccessParamValue = "sLE_Policy~Policy"
                    Select Case UCase(arrTemp(1))
                        Case "POLICY"
                            If InStr(sFoundLevels, "PO") <= 0 Then
                                lPolicy = lPolicy + 1
                                sFoundLevels = sFoundLevels & "|PO"
                            End If
                        Case "PPRODUCER"
                            If InStr(sFoundLevels, "PP") <= 0 Then
                                lPolicy = lPolicy + 2
                                sFoundLevels = sFoundLevels & "|PP"
                            End If
                        Case "PCSR"
                            If InStr(sFoundLevels, "PC") <= 0 Then
                                lPolicy = lPolicy + 4
                                sFoundLevels = sFoundLevels & "|PC"
                            End If
                        Case "VEHICLE"
                            If InStr(sFoundLevels, "PV") <= 0 Then
                                lPolicy = lPolicy + 8
                                sFoundLevels = sFoundLevels & "|PV"
                            End If
                        Case "ADDINTEREST"
                            If InStr(sFoundLevels, "PA") <= 0 Then
                                lPolicy = lPolicy + 16
                                sFoundLevels = sFoundLevels & "|PA"
                            End If
                        Case "DRIVER"
                            If InStr(sFoundLevels, "PD") <= 0 Then
                                lPolicy = lPolicy + 32
                                sFoundLevels = sFoundLevels & "|PD"
                            End If
                        Case "INSURED"
                    End Select
                ' An empty kind, as in "sLE_GetUniqueData~", keeps only the name when it is the
                ' unique-data call; any other name with an empty kind returns an empty string.
                Case ""
                    If UCase(arrTemp(0)) = "SLE_GETUNIQUEDATA" Then GetAccessParamValue = arrTemp(0)
                    ' Else: Leave function value as is
                Case Else
                    GetAccessParamValue = sAccessID
            End Select

        Catch e As System.Exception
            Throw New System.Exception("CLetterEditor.GetAccessParamValue: Not able to find Table Identifier:" & _
                                       vbNewLine & e.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Fills the LastChanges column of every policy row with the compare text for its
    ''' PolTrackingID. This happens only when some sLE_Policy~Policy letter field is named
    ''' LastChanges. Any failure outside the per-row handling ends the method quietly with False,
    ''' and the caller carries on.
    ''' </summary>
    Private Function GetPolicyCompareResults(ByRef rsDetails As ADODB.Recordset, ByVal rsLetStruct As ADODB.Recordset, ByVal sResolveIDList As String) As Boolean
        GetPolicyCompareResults = False
        Try

            Dim lNeedsLastChanges As Boolean = False

            'First determine if we even need to spin the list
            rsLetStruct.Filter = ""

            rsLetStruct.Filter = "AccessID = 'sLE_Policy~Policy'"
            rsLetStruct.MoveFirst()
            While Not rsLetStruct.EOF
                If rsLetStruct.Fields("FieldName").Value = "LastChanges" Then
                    lNeedsLastChanges = True
                    Exit While
                End If
                rsLetStruct.MoveNext()
            End While
            If lNeedsLastChanges Then
                Dim clsPolDoc As New PhxPolenv.CPolicyDocuments(mclsAgency, miEmployeeId)
                Dim arrCurrent() As Byte
                Dim strCurrent, str2 As String
                rsDetails.MoveFirst()
                While Not rsDetails.EOF
                    Try
                        ' Each row is handled on its own; a failing compare call leaves that row's
                        ' LastChanges empty and moves on to the next row.
                        arrCurrent = clsPolDoc.GetCompare(rsDetails.Fields("PolTrackingID").Value, True)
                        If Not arrCurrent Is Nothing Then
                            Dim enc As ASCIIEncoding = New ASCIIEncoding()
                            ' The bytes are decoded as ASCII. When "<HR>" appears after the start,
                            ' the text up to and including it is removed, so "Head<HR>Body"
                            ' becomes "Body". Replace removes every copy of that prefix, not only
                            ' the first.
                            strCurrent = enc.GetString(arrCurrent)
                            If strCurrent.IndexOf("<HR>") > 0 Then
                                str2 = strCurrent.Substring(0, strCurrent.IndexOf("<HR>") + 4)
                                strCurrent = strCurrent.Replace(str2, "")
                            End If
                            rsDetails.Fields("LastChanges").Value = strCurrent
                        Else
                            rsDetails.Fields("LastChanges").Value = ""
                        End If
                    Catch ex As System.Exception
                        System.Diagnostics.Debug.Print("Lastchanges error")
                        rsDetails.Fields("LastChanges").Value = ""
                    End Try
                    rsDetails.MoveNext()
                End While
                clsPolDoc = Nothing
            End If
            GetPolicyCompareResults = True
        Catch ex As System.Exception

        End Try

    End Function
    ''' <summary>
    ''' The entity ID is an Integer formatted into the EXEC text, so only a number reaches the SQL;
    ''' the error text carries the SQL that was run.
    ''' </summary>
    <CLSCompliant(False)> _
     Public Function GetInputTags(ByVal iEntityID As Integer) As ADODB.Recordset
        Dim sSQL As String = "exec sLE_InputTags_Get {0}"
        Try
            sSQL = String.Format(sSQL, iEntityID)
            Return mclsAgency.DatabaseProxy.OpenADORecordset(sSQL, False)
        Catch e As System.Exception
            Throw New System.Exception(String.Format("{0}.{1} Can't retreiev Data :{2}", _
                 CLASS_NAME, sSQL, e.ToString))
        End Try
    End Function
    'Note This procedure inserts a new input tag for the entity.
    Private Function InputTagsInsert(ByVal iEntityID As Integer, _
                                     ByVal sInputTag As String) As Boolean
        ' Runs the insert procedure with typed parameters, so the tag text needs no quoting or
        ' escaping. Returns True once the command completes; failures throw.
        Dim sSQL As String = "sLE_InputTags_Insert"

        Dim prmTemp As SqlParameter
        Dim cmdTemp As SqlCommand

        Try
            ' The text given to the constructor is replaced by CommandText below, and no
            ' connection is set on the command here.
            cmdTemp = New SqlCommand("Parms")
            With cmdTemp
                .CommandText = sSQL
                .CommandType = CommandType.StoredProcedure

                prmTemp = .Parameters.Add("@RetVal", SqlDbType.Int)
                prmTemp.Direction = ParameterDirection.ReturnValue

                prmTemp = .Parameters.Add("@EntityID", SqlDbType.Int)
                prmTemp.Value = iEntityID
                prmTemp.Direction = ParameterDirection.Input

                ' VarChar is given no size, so the length follows the value.
                prmTemp = .Parameters.Add("@InputTag", SqlDbType.VarChar)
                prmTemp.Value = sInputTag
                prmTemp.Direction = ParameterDirection.Input
            End With
            mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdTemp)
            Return True
        Catch e As System.Exception
            Throw New System.Exception("CLetterEditor.sLE_InputTags_Insert: Cannot Insert Fields :" & _
                                                           vbNewLine & e.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Applies add and delete actions from a flat string: rows are separated by "~|~", and fields
    ''' by "~" in the order of enumInputFields. "A~0~Dear~|~D~12~" inserts the tag Dear and deletes
    ''' tag 12. Rows without "~" and indicators other than A and D are ignored. There is no Try, so
    ''' a failure reaches HandleCall and later rows are not applied.
    ''' </summary>
    Public Function InputTagsModify(ByVal iEntityID As Integer, ByVal sRSString As String) As Boolean
        Dim iRow As Integer, arrRS() As String
        Dim arrCurRS() As String

        arrRS = Split(sRSString, "~|~")
        For iRow = 0 To UBound(arrRS)
            arrCurRS = Split(arrRS(iRow), "~")
            If UBound(arrCurRS) > 0 Then
                Select Case arrCurRS(enumInputFields.eInputTagRowInd)
                    Case "A"
                        ' An add row needs at least three parts, since the tag text is part 2; the
                        ' ID in part 1 is not passed for adds.
                        InputTagsInsert(iEntityID, arrCurRS(enumInputFields.eInputTag))
                    Case "D"
                        ' The tag ID text is converted to Integer on the call, so a non-numeric ID
                        ' throws.
                        InputTagsDelete(iEntityID, arrCurRS(enumInputFields.eInputTagsID))
                    Case Else
                        'do nothing
                End Select
            End If
        Next iRow
        Return True
    End Function
    ''' <summary>
    ''' Same command setup as InputTagsInsert, deleting by entity and tag ID.
    ''' </summary>
    Private Function InputTagsDelete(ByVal iEntityID As Integer, ByVal iInputTagID As Integer) As Boolean
        Dim sSQL As String = "sLE_InputTags_Delete"

        Dim prmTemp As SqlParameter
        Dim cmdTemp As SqlCommand

        Try
            cmdTemp = New SqlCommand("Parms")
            With cmdTemp
                .CommandText = sSQL
                .CommandType = CommandType.StoredProcedure

                prmTemp = .Parameters.Add("@RetVal", SqlDbType.Int)
                prmTemp.Direction = ParameterDirection.ReturnValue

                prmTemp = .Parameters.Add("@EntityID", SqlDbType.Int)
                prmTemp.Value = iEntityID
                prmTemp.Direction = ParameterDirection.Input

                prmTemp = .Parameters.Add("@InputTagID", SqlDbType.Int)
                prmTemp.Value = iInputTagID
                prmTemp.Direction = ParameterDirection.Input
            End With
            mclsAgency.DatabaseProxy.ExecuteNonQuery(cmdTemp)
            Return True
        Catch e As System.Exception
            Throw New System.Exception("CLetterEditor.sLE_InputTags_Delete: Cannot Delete Fields :" & _
                                                           vbNewLine & e.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Runs sLE_GetUniqueDataFields through a data reader, then converts the reader into an ADO
    ''' recordset for callers that expect one.
    ''' </summary>
    <CLSCompliant(False)> _
     Public Function GetUniqueDataFields(ByVal EntityID As Integer) As ADODB.Recordset
        Dim cmd As New SqlClient.SqlCommand
        Dim sCurPosition As String = String.Empty
        Dim dr As IDataReader
        Try
            With cmd
                ' sCurPosition names the step in progress and is added to the error text, showing
                ' whether building, executing or converting failed.
                sCurPosition = "Building command object"
                .CommandText = "sLE_GetUniqueDataFields"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = EntityID
            End With
            sCurPosition = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                sCurPosition = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                ' The reader is disposed in Finally, after the conversion has either finished or
                ' failed.
                If Not dr Is Nothing Then
                    dr.Dispose()
                End If
            End Try


        Catch e As System.Exception
            Throw New System.Exception("CLetterEditor.GetUniqueDataFields: Unable to retrieve Unique Data Fields:" & sCurPosition & vbNewLine & e.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Same reader-to-recordset pattern for sLE_ResolveMailingList with four typed parameters.
    ''' ResolveType and IDType are declared 20 characters long, and IDList is Text, so a long list
    ''' is not cut short.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Function ResolveMailingList(ByVal EntityID As Integer, ByVal ResolveType As String, ByVal IDType As String, ByVal IDList As String) As ADODB.Recordset
        Dim cmd As New SqlClient.SqlCommand
        Dim sCurPosition As String = String.Empty
        Dim dr As IDataReader
        Try
            With cmd
                sCurPosition = "Building command object"
                .CommandText = "sLE_ResolveMailingList"
                .CommandType = CommandType.StoredProcedure
                .Parameters.Add("@EntityID", SqlDbType.Int)
                .Parameters(.Parameters.Count - 1).Value = EntityID
                .Parameters.Add("@ResolveType", SqlDbType.VarChar, 20)
                .Parameters(.Parameters.Count - 1).Value = ResolveType
                .Parameters.Add("@IDType", SqlDbType.VarChar, 20)
                .Parameters(.Parameters.Count - 1).Value = IDType
                .Parameters.Add("@IDList", SqlDbType.Text)
                .Parameters(.Parameters.Count - 1).Value = IDList
            End With
            sCurPosition = "Executing SQL"
            dr = mclsAgency.DatabaseProxy.ExecuteReader(cmd)
            Try
                sCurPosition = "converting to ADO classic recordset"
                Return CADOConverter.DataReaderToRecordset(dr)
            Finally
                If Not dr Is Nothing Then
                    dr.Dispose()
                End If
            End Try


        Catch e As System.Exception
            Throw New System.Exception("CLetterEditor.ResolveMailingList: Unable to retrieve Resolve Mailing List:" & sCurPosition & vbNewLine & e.ToString)
        End Try
    End Function

    ''' <summary>
    ''' "7, 08,12" becomes "7,8,12" because CLng accepts surrounding spaces and leading zeros; "1.6"
    ''' becomes 2 because CLng rounds. Any non-numeric or empty item throws, so only whole numbers
    ''' reach the SQL text built in LoadUniqueData.
    ''' </summary>
    Private Function NumericIDList(ByVal sIDList As String) As String
        ' Rebuilds a comma separated list of IDs from their numeric values
        Dim arrIDs() As String = Split(sIDList, ",")
        For iIndex As Integer = 0 To UBound(arrIDs)
            arrIDs(iIndex) = CStr(CLng(arrIDs(iIndex)))
        Next iIndex
        Return Join(arrIDs, ",")
    End Function

    ''' <summary>
    ''' It's becomes It''s. The caller still adds the surrounding quotes itself, as every
    ''' string-building call in this class does.
    ''' </summary>
    Private Function SQLEscape(ByVal sValue As String) As String
        ' Doubles single quotes so the value can be used inside a SQL string literal
        Return Replace(sValue, "'", "''")
    End Function

End Class
