' Turns a fixed-width change report into an <AL3Compare> XML document of added, changed and
' deleted items. ParseChangeFile reads the report line by line and dispatches on each line's first
' four characters. Base-record lines set the record that new groups attach to, and 5ACT lines
' drive a small state machine (ChangeState) that opens and closes add and change groups. English
' group and field names are mapped to AL3 codes through dictionaries built by LoadRecDef, then
' resolved to an XSET path through a mapping recordset loaded per line of business. Finished
' groups, deletes and lookup misses are serialised through each class's GetXML into the XML
' property.
Imports PHXPolicyCfg

''' <summary>
''' Holds one 5BIS object and one 9BIS object and feeds every matching line to the same instance;
''' the parse result is returned, but nothing in this class reads the parsed data back out.
''' </summary>
Class CAcordPersonalinfo
    Dim mo5BIS As New CAcord5BIS("")
    Dim mo9BIS As New CAcord9BIS("")

    Sub New()
    End Sub

    Public Function Parse5BIS(ByVal sData As String) As Boolean
        Return mo5BIS.ParseString(sData)


    End Function
    Public Function Parse9BIS(ByVal sData As String) As Boolean
        Return mo9BIS.ParseString(sData)
    End Function

End Class
''' <summary>
''' One added field: the English field name, its new value, the nine-character AL3 code
''' (four-character group plus five-character sequence) and the XSET path built by the parser.
''' </summary>
Public Class CChangeAddRecord
    Private msField As String
    Private msValue As String
    Private msAL3 As String
    Private msIter As String
    Private msXSet As String


    Sub New(ByVal sFieldEnglish As String, ByVal sValue As String, Optional ByVal sAL3 As String = "", Optional sXSET As String = "")
        msField = sFieldEnglish
        msValue = sValue
        msAL3 = sAL3
        msXSet = sXSET

    End Sub

    ''' <summary>
    ''' Only the value goes through SecurityElement.Escape; field name, AL3 code and XSET path are
    ''' inserted as given, so they must already be legal inside a double-quoted attribute. The
    ''' eight-space indent and trailing CRLF place it under its &lt;AddGroup&gt;.
    ''' </summary>
    Public Function GetXML() As String
        Return String.Format("        <AddRecord AL3Field=""{2}"" XSETField=""{4}"" englishField=""{0}"" value=""{1}""/>{3}", _
                              msField, System.Security.SecurityElement.Escape(msValue), msAL3, vbCrLf, msXSet)
    End Function


End Class
''' <summary>
''' One changed field carrying both the new value and the previous value; the parser passes an empty
''' old value when the report line has no FROM: part.
''' </summary>
Public Class CChangeChangeRecord
    Private msField As String
    Private msValue As String
    Private msOldValue As String
    Private msAL3 As String
    Private msXSET As String
    Sub New(ByVal sFieldEnglish As String, ByVal sValue As String, ByVal sOldValue As String, Optional ByVal sAL3 As String = "", Optional sXSET As String = "")
        msField = sFieldEnglish
        msValue = sValue
        msOldValue = sOldValue
        msAL3 = sAL3
        msXSET = sXSET
    End Sub


    ''' <summary>
    ''' Both value and oldvalue are escaped; placeholders {4} and {5} put AL3 code and XSET path
    ''' first in the attribute list although they are the last constructor arguments.
    ''' </summary>
    Public Function GetXML() As String
        Return String.Format("        <ChangeRecord AL3Field=""{4}"" XSETField=""{5}""  englishField=""{0}"" value=""{1}"" oldvalue=""{2}"" />{3}", _
                             msField, System.Security.SecurityElement.Escape(msValue), System.Security.SecurityElement.Escape(msOldValue), vbCrLf, msAL3, msXSET)

    End Function

End Class
''' <summary>
''' One deleted item; sFor is the text after FOR: on the report line, or empty, and is the only
''' attribute that is escaped.
''' </summary>
Public Class CChangeDelRecord
    Private msField As String
    Private msFor As String
    Private msAL3 As String
    Private msIter As String
    Private msXSet As String
    Sub New(ByVal sFieldEnglish As String, ByVal sFor As String, Optional ByVal sAL3 As String = "", Optional ByVal sXSET As String = "")
        msField = sFieldEnglish

        msFor = sFor
        msAL3 = sAL3
        msXSet = sXSET


    End Sub

    Public Function GetXML() As String
        Return String.Format("        <DelRecord AL3Field=""{2}"" XSETField=""{4}"" englishField=""{0}"" for=""{1}""/>{3}", _
                             msField, System.Security.SecurityElement.Escape(msFor), msAL3, vbCrLf, msXSet)
    End Function
End Class
''' <summary>
''' Collects the AddRecords that follow one ADDED begin line, together with the base record that was
''' current when the group was opened.
''' </summary>
Public Class CChangeAddGroup
    Private msWhatAddedEnglish As String
    Private msAL3Group As String
    Private mcolAdditions As List(Of CChangeAddRecord)
    Private moBaseInfo As IACORDType
    Private msXSet As String
    Public Property WhatAddedEnglish() As String
        Get
            Return msWhatAddedEnglish
        End Get
        Set(ByVal value As String)
            ' Trimmed and upper-cased because the value is later the key into the field-mapping
            ' dictionary, whose keys LoadRecDef also stores upper-case; assigning Nothing throws
            ' here.
            msWhatAddedEnglish = value.Trim.ToUpper
        End Set
    End Property
    ''' <summary>
    ''' The parser overwrites this with the group part of each matched field's code, so the last
    ''' mapped field decides the value written.
    ''' </summary>
    Public Property AL3Group() As String
        Get
            Return msAL3Group
        End Get
        Set(ByVal value As String)
            msAL3Group = value
        End Set
    End Property
    Public Property XSETGroup() As String
        Get
            Return msXSet
        End Get
        Set(ByVal value As String)
            msXSet = value
        End Set
    End Property
    Public Sub AddChange(ByVal oRec As CChangeAddRecord)
        mcolAdditions.Add(oRec)
    End Sub
    Sub New(ByVal oBaseinfo As IACORDType)
        moBaseInfo = oBaseinfo
        mcolAdditions = New List(Of CChangeAddRecord)
    End Sub

    ''' <summary>
    ''' Writes the base record's own XML first, then a CRLF and the records in the order they were
    ''' added; without a base record only the records appear, and an empty group still yields its
    ''' open and close tags on separate lines.
    ''' </summary>
    Public Function GetXML() As String
        Dim oAdd As CChangeAddRecord
        Dim sBase As String = ""
        Dim sAdds As String = ""
        If moBaseInfo IsNot Nothing Then
            sBase = moBaseInfo.GetXML
        End If

        For Each oAdd In mcolAdditions
            sAdds &= oAdd.GetXML
        Next
        Dim sXML As String = String.Format("    <AddGroup AL3Group=""{5}"" XSETGroup=""{6}"" englishGroup=""{0}"">{1}{2}{3}    </AddGroup>{4}", _
                                           msWhatAddedEnglish, sBase, vbCrLf, sAdds, vbCrLf, msAL3Group, msXSet)
        Return sXML
    End Function




End Class
''' <summary>
''' Collects the ChangeRecords after one CHANG begin line; key and for texts come from that begin
''' line. The base record given to the constructor is kept, but GetXML does not write it, unlike
''' CChangeAddGroup.
''' </summary>
Public Class CChangeChangeGroup
    Private moBaseInfo As IACORDType
    Private mcolChanges As List(Of CChangeChangeRecord)
    Private msChangeWhat As String
    Private msChangeKey As String
    Private msChangeFor As String
    Private msAL3Group As String
    Private msXSET As String

    Public Property XSETGroup() As String
        Get
            Return msXSET
        End Get
        Set(ByVal value As String)
            msXSET = value
        End Set
    End Property
    Public Function GetXML() As String
        Dim sChanges As String = ""
        Dim oChange As CChangeChangeRecord
        For Each oChange In mcolChanges
            sChanges &= oChange.GetXML
        Next
        ' englishGroup is written unescaped while changeKey and changeFor are escaped; a space
        ' follows the opening tag before the CRLF.
        Return String.Format("    <ChangeGroup AL3Group=""{6}"" XSETGroup=""{7}"" englishGroup=""{0}"" changeKey=""{1}"" changeFor=""{2}""> {3}{4}    </ChangeGroup>{5}", _
                             msChangeWhat, System.Security.SecurityElement.Escape(msChangeKey), System.Security.SecurityElement.Escape(msChangeFor), vbCrLf, sChanges, vbCrLf, msAL3Group, msXSET)
    End Function

    ''' <summary>
    ''' Builds a group with no base record; the parser itself uses the other constructor and fills
    ''' the texts through the properties.
    ''' </summary>
    Sub New(ByVal sChangeWhat As String, ByVal sChangeKey As String, Optional ByVal sChangeFor As String = "")
        mcolChanges = New List(Of CChangeChangeRecord)
        msChangeWhat = sChangeWhat
        msChangeKey = sChangeKey
        msChangeFor = sChangeFor

    End Sub

    Public Sub AddChange(ByVal oRec As CChangeChangeRecord)
        mcolChanges.Add(oRec)
    End Sub

    Sub New(ByVal oBaseinfo As IACORDType)
        moBaseInfo = oBaseinfo
        mcolChanges = New List(Of CChangeChangeRecord)
    End Sub

    Public Property WhatChanged() As String
        Get
            Return msChangeWhat
        End Get
        Set(ByVal value As String)
            ' Trimmed and upper-cased so it matches the keys of the field-mapping dictionary used
            ' for each following change line.
            msChangeWhat = value.Trim.ToUpper
        End Set
    End Property
    Public Property AL3Group() As String
        Get
            Return msAL3Group
        End Get

        Set(ByVal value As String)
            msAL3Group = value
        End Set
    End Property
    Public Property ChangeKey() As String
        Get
            Return msChangeKey
        End Get
        Set(ByVal value As String)
            msChangeKey = value
        End Set
    End Property
    Public Property ChangeFor() As String
        Get
            Return msChangeFor
        End Get
        Set(ByVal value As String)
            msChangeFor = value
        End Set
    End Property

End Class

''' <summary>
''' Holds parse state across calls: the current base record, the open add or change group, and lists
''' of finished groups and deletes. The field maps are loaded once in the constructor and reused by
''' every ParseChangeFile call.
''' </summary>
Public Class CChangeParser
    ''' <summary>
    ''' Segment names compared with the first four characters of each report line.
    ''' </summary>
    Const s5BIS As String = "5BIS"
    Const s9BIS As String = "9BIS"
    Const s5BPI As String = "5BPI"
    Const s5ACT As String = "5ACT"
    Const s2TAG As String = "2TAG"
    Const s2TCG As String = "2TCG"
    Const s2ACI As String = "2ACI"
    Private mnCurState As eParseStates
    Private mnLastState As eParseStates
    Private moPersonalInfo As CAcordPersonalinfo = Nothing

    Private moCurBaseinfo As IACORDType = Nothing 'the containing record
    Private mcolAdditions As List(Of CChangeAddGroup)
    Private moCurAddition As CChangeAddGroup = Nothing


    Private mcolChanges As List(Of CChangeChangeGroup)
    Private moCurChange As CChangeChangeGroup


    Private mcolDeletes As List(Of CChangeDelRecord)



    Private msXML As String
    Private msLOB As String
    Private msExceptions As String
    ''' <summary>
    ''' Keyed by upper-case English group name, then by upper-case English field name; each value is
    ''' the group code followed by the five-character sequence.
    ''' </summary>
    Dim mcolAL3FieldMappings As Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>
    ''' Upper-case English group name to its group code followed by 00000.
    ''' </summary>
    Dim mcolAL3GroupMappings As Dictionary(Of String, String)
    Private mclsPolConfig As CPolConfig
    ''' <summary>
    ''' Filter and cursor position are shared: FilterToAL3Field positions the row, and the caller
    ''' must read RecordSet and xsetpath before the next filter is applied.
    ''' </summary>
    Private mrsAL3Config As ADODB.Recordset
    <CLSCompliant(False)> _
    Public Sub New(ByVal clsPolConfig As CPolConfig, ByVal sRecdefPath As String)


        mclsPolConfig = clsPolConfig
        mcolAdditions = New List(Of CChangeAddGroup)
        mcolChanges = New List(Of CChangeChangeGroup)
        mcolDeletes = New List(Of CChangeDelRecord)
        LoadRecDef(sRecdefPath)
    End Sub

    ''' <summary>
    ''' Leaving Adding or Changing moves the open group into its finished list; entering either
    ''' state always opens a fresh group bound to the current base record, even when the state does
    ''' not change, so two consecutive ADDED lines yield two groups. Deleting keeps no open group
    ''' because each delete line is stored directly.
    ''' </summary>
    Private Sub ChangeState(ByVal nNewState As eParseStates)
        mnLastState = mnCurState
        If mnCurState = eParseStates.eParse_Adding Then
            If moCurAddition IsNot Nothing Then
                mcolAdditions.Add(moCurAddition)
                moCurAddition = Nothing
            End If
        ElseIf mnCurState = eParseStates.eParse_Changing Then
            If moCurChange IsNot Nothing Then
                mcolChanges.Add(moCurChange)
                moCurChange = Nothing
            End If

        ElseIf mnCurState = eParseStates.eParse_Deleting Then
        End If
        mnCurState = nNewState
        If mnCurState = eParseStates.eParse_Adding Then
            moCurAddition = New CChangeAddGroup(moCurBaseinfo)
        ElseIf mnCurState = eParseStates.eParse_Changing Then
            moCurChange = New CChangeChangeGroup(moCurBaseinfo)

        ElseIf mnCurState = eParseStates.eParse_Deleting Then
        End If
    End Sub
    Private Enum eParseStates
        eParse_Default = 0
        eParse_Adding = 1
        eParse_Changing = 2
        eParse_Deleting = 3
    End Enum

    ''' <summary>
    ''' Created on the first 5BIS or 9BIS line and reused afterwards, so later lines of either kind
    ''' parse into the same objects.
    ''' </summary>
    Private Function Parse5BIS(ByVal sLine As String) As Boolean
        If moPersonalInfo Is Nothing Then
            moPersonalInfo = New CAcordPersonalinfo
        End If

        Return moPersonalInfo.Parse5BIS(sLine)

    End Function
    Private Function Parse9BIS(ByVal sLine As String) As Boolean
        If moPersonalInfo Is Nothing Then
            moPersonalInfo = New CAcordPersonalinfo
        End If

        Return moPersonalInfo.Parse9BIS(sLine)

    End Function
    ''' <summary>
    ''' Closing the open group before swapping the base record keeps each group tied to the record
    ''' it was opened under.
    ''' </summary>
    Private Sub SetBaseInfo(ByVal oInfo As IACORDType)

        ChangeState(eParseStates.eParse_Default)
        moCurBaseinfo = oInfo
    End Sub
    ''' <summary>
    ''' The base record is replaced only when the line parses; on failure the previous one stays
    ''' current. Parse2TAG and Parse2ACI follow the same rule.
    ''' </summary>
    Private Function Parse5BPI(ByVal sLine As String) As Boolean
        Dim oBS As New CACord5BPI("")
        Dim bRet As Boolean = oBS.ParseString(sLine)
        If bRet Then
            SetBaseInfo(oBS)
        End If
        Return bRet
    End Function
    Private Function Parse2TAG(ByVal sLine As String) As Boolean
        Dim oBS As New CAcord2Tag("")
        Dim bRet As Boolean = oBS.ParseString(sLine)
        If bRet Then
            SetBaseInfo(oBS)
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Appends one text line per unmapped field; only the report line is escaped, and the text ends
    ''' up inside &lt;Exceptions&gt; in the final XML.
    ''' </summary>
    Private Sub RecordException(ByVal sGroup As String, ByVal sSeq As String, ByVal sLine As String)

        msExceptions &= "Group: " & sGroup & " Sequence: " & sSeq & " Line: " & System.Security.SecurityElement.Escape(sLine) & vbCrLf
    End Sub
    ''' <summary>
    ''' Narrows the mapping recordset to one group and a numeric sequence and leaves the cursor on
    ''' the first match. A rejected filter, a failing MoveFirst and an empty result are all logged
    ''' through RecordException and reported as False. Example: code ABCD01500 gives groupid ABCD
    ''' and Seq=01, because callers pass the two characters that follow the group.
    ''' </summary>
    Private Function FilterToAL3Field(ByVal sGroup As String, ByVal sSeq As String, ByVal sLine As String) As Boolean
        Try
            mrsAL3Config.Filter = "groupid='" & sGroup & "' AND Seq=" & sSeq
            mrsAL3Config.MoveFirst()
        Catch ex As Exception
            RecordException(sGroup, sSeq, sLine)
            Return False
        End Try
        If mrsAL3Config.EOF Then
            RecordException(sGroup, sSeq, sLine)
            Return False
        Else
            Return True
        End If

    End Function

    Private Function Parse2ACI(ByVal sLine As String) As Boolean
        Dim oBS As New CAcord2ACI("")
        Dim bRet As Boolean = oBS.ParseString(sLine)
        If bRet Then
            SetBaseInfo(oBS)
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' If columns 47-51 hold ADDED, CHANG or DELET, the line opens that state and is its begin
    ''' line; otherwise it is a detail line of the current state, and in the default state it is
    ''' ignored. ParseChangeFile does not use the return value; a name missing from the mapping
    ''' dictionaries throws and ends the whole parse through its handler.
    ''' </summary>
    Private Function Parse5ACT(ByVal sLine As String) As Boolean


        Dim bIsBegin As Boolean = False
        ' Clears any filter left by a previous lookup so the recordset starts from all rows.
        mrsAL3Config.Filter = ""
        mrsAL3Config.MoveFirst()
        Dim sActionCode As String = sLine.Substring(47, 5).ToUpper

        Select Case sActionCode
            Case "ADDED"
                ChangeState(eParseStates.eParse_Adding)
                bIsBegin = True
            Case "CHANG"
                ChangeState(eParseStates.eParse_Changing)
                bIsBegin = True
            Case "DELET"
                ChangeState(eParseStates.eParse_Deleting)
                bIsBegin = True
        End Select
        Select Case mnCurState
            Case eParseStates.eParse_Adding
                If bIsBegin Then
                    Dim nColonPos As Integer
                    nColonPos = sLine.IndexOf(":")
                    ' The added item's name runs from column 53 up to the first colon; with the
                    ' colon at 60 it is the seven characters 53-59.
                    moCurAddition.WhatAddedEnglish = sLine.Substring(53, nColonPos - 53)
                Else
                    'look for a record
                    Dim nColonPos As Integer
                    Dim sAL3 As String
                    Dim sXSET As String
                    nColonPos = sLine.IndexOf(":")
                    ' Detail lines carry the field name from column 50 up to the first colon and
                    ' the new value after it; with the colon at 62 the name is columns 50-61.
                    Dim sFieldName As String = sLine.Substring(50, nColonPos - 50).Trim.ToUpper

                    ' There is no fallback to the group map here, so a field not listed under the
                    ' current group throws KeyNotFoundException.
                    sAL3 = mcolAL3FieldMappings(moCurAddition.WhatAddedEnglish)(sFieldName)
                    If FilterToAL3Field(sAL3.Substring(0, 4), sAL3.Substring(4, 2), sLine) Then
                        ' The XSET path is the matched row's RecordSet value and xsetpath value
                        ' joined with a dot.
                        sXSET = CStr(mrsAL3Config.Fields("RecordSet").Value) & "." & CStr(mrsAL3Config.Fields("xsetpath").Value)
                        moCurAddition.AL3Group = sAL3.Substring(0, 4)

                        Dim oChg As New CChangeAddRecord(sFieldName, sLine.Substring(nColonPos + 1).Trim, sAL3, sXSET)
                        moCurAddition.AddChange(oChg)
                    Else
                        'NOP
                    End If

                End If
Exit_ChangeAdd:
                Return True
            Case eParseStates.eParse_Changing
                If bIsBegin Then
                    ' Should be: BEGIN <what> Changed: <for key> FOR: <for key val>
                    Dim nColonPos As Integer
                    Dim nForPos As Integer
                    nColonPos = sLine.IndexOf(":")
                    ' Begin line: item name from column 55 to the first colon; the key is the text
                    ' from three characters after that colon up to FOR:, and the for value is what
                    ' follows FOR:. Without FOR: both stay unset.
                    moCurChange.WhatChanged = sLine.Substring(55, nColonPos - 55).Trim.ToUpper
                    nForPos = sLine.IndexOf("FOR:")
                    If nForPos > -1 Then
                        moCurChange.ChangeKey = sLine.Substring(nColonPos + 3, nForPos - (nColonPos + 3))
                        moCurChange.ChangeFor = sLine.Substring(nForPos + 4).Trim
                    End If
                Else
                    ' Is CHANGE record
                    Dim nColonPos As Integer
                    Dim nFromPos As Integer
                    Dim nToPos As Integer
                    Dim sAL3 As String
                    Dim sXSET As String
                    nColonPos = sLine.IndexOf(":")
                    nFromPos = sLine.IndexOf("FROM:")
                    nToPos = sLine.IndexOf("TO:")
                    ' Field name runs from column 50 up to TO:; a line without TO: gives a
                    ' negative length and Substring throws.
                    Dim sFieldName As String = sLine.Substring(50, nToPos - 50).Trim.ToUpper
                    ' FULL RECORD lines are accepted but add no change record.
                    If sFieldName = "FULL RECORD" Then
                        sAL3 = sFieldName
                        sXSET = ""
                        Return True
                    End If


                    ' The field is first looked up under the group named on the begin line, then
                    ' as a group name; if neither exists the KeyNotFoundException aborts the
                    ' parse.
                    Try
                        sAL3 = mcolAL3FieldMappings(moCurChange.WhatChanged)(sFieldName)
                    Catch et As Exception
                        sAL3 = mcolAL3GroupMappings(sFieldName)
                    End Try


                    If FilterToAL3Field(sAL3.Substring(0, 4), sAL3.Substring(4, 2), sLine) Then
                        sXSET = CStr(mrsAL3Config.Fields("RecordSet").Value) & "." & CStr(mrsAL3Config.Fields("xsetpath").Value)
                    Else
                        Return True 'records the exception
                    End If
                    moCurChange.AL3Group = sAL3.Substring(0, 4)
                    Dim oChg As CChangeChangeRecord
                    ' Example: a line ending AMOUNT TO: 200 FROM: 100 gives value 200 and old
                    ' value 100. Without FROM: everything after TO: is the value and the old value
                    ' is empty; this branch re-reads the field name without upper-casing it.
                    If nFromPos > 0 Then
                        oChg = New CChangeChangeRecord(sFieldName, sLine.Substring(nToPos + 3, nFromPos - (nToPos + 3)).Trim, sLine.Substring(nFromPos + 5).Trim, sAL3, sXSET)
                    Else
                        oChg = New CChangeChangeRecord(sLine.Substring(50, nToPos - 50).Trim, sLine.Substring(nToPos + 3).Trim, "", sAL3, sXSET)
                    End If
                    moCurChange.AddChange(oChg)
                    Return True
                End If
            Case eParseStates.eParse_Deleting
                Dim nColonPos As Integer
                Dim nForPos As Integer
                Dim sFor As String
                Dim sWhat As String
                Dim sAL3 As String
                Dim sXSET As String
                nColonPos = sLine.IndexOf(":")
                ' Every line in the deleting state, including the DELET begin line, is read as a
                ' delete: item name from column 55 to the first colon and the optional text after
                ' FOR:.
                sWhat = sLine.Substring(55, nColonPos - 55).Trim.ToUpper
                nForPos = sLine.IndexOf("FOR:")
                If nForPos > -1 Then
                    sFor = sLine.Substring(nForPos + 4).Trim
                Else
                    sFor = ""
                End If
                ' Only names known as groups produce a DelRecord; other names are dropped without
                ' an exception entry.
                If mcolAL3GroupMappings.ContainsKey(sWhat) Then
                    'don't need anything else to del a group.
                    sAL3 = mcolAL3GroupMappings(sWhat)
                    If FilterToAL3Field(sAL3.Substring(0, 4), sAL3.Substring(4, 2), sLine) Then
                        sXSET = CStr(mrsAL3Config.Fields("RecordSet").Value) & "." & CStr(mrsAL3Config.Fields("xsetpath").Value)
                        Dim oDel As New CChangeDelRecord(sWhat, sFor, sAL3, sXSET)
                        mcolDeletes.Add(oDel)
                    Else
                        'nop the exception already recorded
                    End If
                Else
                    ' nop just ignore it
                End If

        End Select
    End Function

    ''' <summary>
    ''' Empty until ParseChangeFile runs; afterwards holds the &lt;AL3Compare&gt; document or one of
    ''' three error wrappers.
    ''' </summary>
    Public ReadOnly Property XML() As String
        Get
            Return msXML
        End Get
    End Property

    ''' <summary>
    ''' Builds both maps from a fixed-width file: columns 5-8 group code, 9-13 sequence, and the
    ''' English name from column 30. A repeated group name, or a field line before any group line,
    ''' throws, stops the load early and returns False; the constructor does not check this result.
    ''' </summary>
    Private Function LoadRecDef(ByVal sRecDefPath As String) As Boolean
        Dim oInStream As IO.StreamReader = Nothing
        Dim sCurGroup As String = ""

        mcolAL3FieldMappings = New Dictionary(Of String, Dictionary(Of String, String))
        mcolAL3GroupMappings = New Dictionary(Of String, String)

        Try
            oInStream = New IO.StreamReader(sRecDefPath)

            Do While Not oInStream.EndOfStream
                Dim sLine As String = oInStream.ReadLine
                Dim sSeq As String
                Dim sField As String
                Dim sGroup As String
                sGroup = sLine.Substring(5, 4)
                sSeq = sLine.Substring(9, 5)
                sField = sLine.Substring(30).Trim.ToUpper
                ' A 00000 line opens a group: group ABCD named POLICY maps POLICY to ABCD00000,
                ' and later lines add fields under POLICY, keeping the first code when a field
                ' name repeats.
                If sSeq = "00000" Then
                    sCurGroup = sField
                    mcolAL3FieldMappings.Add(sField, New Dictionary(Of String, String))
                    mcolAL3GroupMappings.Add(sField, sGroup & sSeq)
                Else
                    If Not mcolAL3FieldMappings(sCurGroup).ContainsKey(sField) Then
                        mcolAL3FieldMappings(sCurGroup).Add(sField, sGroup & sSeq)
                    End If
                End If
            Loop
        Catch ex As Exception
            Return False
        Finally
            If oInStream IsNot Nothing Then
                oInStream.Close()
                oInStream = Nothing
            End If
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Returns False with an error wrapper in XML when the mapping load, the read or the
    ''' serialisation fails; unmapped fields do not fail the call but are listed under
    ''' &lt;Exceptions&gt;.
    ''' </summary>
    Public Function ParseChangeFile(ByVal sPath As String, ByVal sLOB As String) As Boolean

        Dim oInStream As IO.StreamReader = Nothing
        Dim sLine As String = ""
        Dim bDone As Boolean = False

        Dim sSegName As String = ""

        Dim sAdds As String = ""
        Dim sChanges As String = ""
        Dim sDeletes As String = ""
        Dim oAdd As CChangeAddGroup
        Dim oChange As CChangeChangeGroup
        Dim oDelete As CChangeDelRecord


        ' Resets state, output and result lists, but not the current base record or personal info,
        ' which carry over from an earlier call.
        mnLastState = eParseStates.eParse_Default
        mnCurState = eParseStates.eParse_Default
        msXML = ""
        msExceptions = ""
        mcolAdditions.Clear()
        mcolChanges.Clear()
        mcolDeletes.Clear()
        Try

            With mclsPolConfig
                ' The mapping rows are fetched anew for each call; a failure stores the message
                ' and LOB in an ErrorPolInit wrapper.
                mrsAL3Config = .GetAL3Mapping("AL3Conv", sLOB, "")


            End With
        Catch ex As Exception
            msXML = "<ErrorPolInit>" & vbCrLf & "Message: " & ex.Message & vbCrLf & "LOB: " & sLOB & "</ErrorPolInit>"
            Return False
        End Try
        Try
            oInStream = New IO.StreamReader(sPath)
            ' The first two lines are read and discarded; parsing starts at the third line.
            sLine = oInStream.ReadLine
            sLine = oInStream.ReadLine


            Do While Not bDone
                sLine = oInStream.ReadLine
                ' A line shorter than four characters, or a missing third line, throws here and
                ' ends the parse with the error wrapper.
                sSegName = sLine.Substring(0, 4)
                Select Case sSegName
                    ' Every non-5ACT segment returns the state machine to default and closes any
                    ' open group, so a group spans only consecutive 5ACT lines.
                    Case s2TAG
                        Parse2TAG(sLine)
                        ChangeState(eParseStates.eParse_Default)
                    Case s2ACI
                        Parse2ACI(sLine)
                        ChangeState(eParseStates.eParse_Default)
                    Case s5BIS
                        Parse5BIS(sLine)
                        ChangeState(eParseStates.eParse_Default)
                    Case s9BIS
                        Parse9BIS(sLine)
                        ChangeState(eParseStates.eParse_Default)
                    Case s5BPI
                        Parse5BPI(sLine)
                        ChangeState(eParseStates.eParse_Default)
                    Case s5ACT
                        Parse5ACT(sLine)
                    Case s2TCG
                        ' Clears the base record so groups opened afterwards have none.
                        SetBaseInfo(Nothing)
                        ChangeState(eParseStates.eParse_Default)
                    Case Else
                        ChangeState(eParseStates.eParse_Default)
                End Select
                ' EndOfStream is tested after the line is handled, so the last line is still
                ' processed.
                If oInStream.EndOfStream Then
                    bDone = True
                End If
            Loop
            ' Closes the group still open when the file ends.
            ChangeState(eParseStates.eParse_Default)
        Catch ex As Exception
            msXML = "<ErrorParseChangeFile>" & vbCrLf & "Message: " & ex.Message & vbCrLf & "Line: " & sLine & "</ErrorParseChangeFile>"
            Return False
        Finally
            If oInStream IsNot Nothing Then
                oInStream.Close()
                oInStream = Nothing
            End If
        End Try

        Try

            For Each oAdd In mcolAdditions
                sAdds &= oAdd.GetXML
            Next
            For Each oChange In mcolChanges
                sChanges &= oChange.GetXML
            Next
            ' The <Deletes> wrapper is written only when at least one delete was recorded.
            If mcolDeletes.Count > 0 Then
                sDeletes = "<Deletes>"
                For Each oDelete In mcolDeletes
                    sDeletes &= oDelete.GetXML
                Next
                sDeletes &= "</Deletes>"
            End If

            ' Exceptions are appended inside <AL3Compare> only when some lookup failed.
            If msExceptions.Length > 0 Then
                msXML = String.Format("<AL3Compare>{0}{1}{2}{3}<Exceptions>{4}</Exceptions></AL3Compare>", vbCrLf, sAdds, sChanges, sDeletes, msExceptions)
            Else
                msXML = String.Format("<AL3Compare>{0}{1}{2}{3}</AL3Compare>", vbCrLf, sAdds, sChanges, sDeletes)
            End If

            Return True
        Catch ex As Exception
            msXML = "<ErrorParseChangeFile2>" & ex.Message & "</ErrorParseChangeFile2>"
            Return False
        End Try


    End Function
End Class
