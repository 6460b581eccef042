' Assembles code lists for a line of business from two stores and returns them to callers.
' GetCodeList looks up cached recordsets in the POLCODES archive by keys built from the line,
' state and code name. It merges or replaces them by a fixed precedence, then overwrites matching
' rows from the redefinition items. The item-name-to-index dictionary is loaded once, on the first
' lookup, and kept for the object's life. FetchCodes queries POLCodeList through the agency's
' database proxy and loads each listed document from CODE.TFL into a keyed Collection. It then
' applies state rows and then company rows, each of which either appends to or replaces a list.
Option Strict Off
Option Explicit On

Imports ADODB
Imports PhxLibS
Imports MelviVan

<System.CLSCompliant(False)> _
Public Class CCodeList

    Private Const CLASS_NAME As String = "CCodeList"

    ''' <summary>
    ''' Agency given to the constructor; it supplies path resolution for the archive and definition
    ''' files and the database proxy for every query.
    ''' </summary>
    Private mclsAgency As CAgency
    ''' <summary>
    ''' Nothing until the first GetCodesCacheDBItem call fills it, after which it is reused without
    ''' reloading.
    ''' </summary>
    Private mclsBRADATECIndexes As Dictionary(Of String, Integer)

    Public Sub New(ByVal clsAgency As CAgency)
        mclsAgency = clsAgency
    End Sub

    ''' <summary>
    ''' Only sLOBCd is trimmed, so spaces in sStateCd or sSISCdName become part of every key.
    ''' Example: " HO ", "TX", "Roof" yields the keys "HOXXXRoof", "HOTXARoof", "HOTXORoof",
    ''' "HOXXRRoof" and "HOTXRRoof".
    ''' </summary>
    Public Function GetCodeList(ByVal sLOBCd As String, ByVal sStateCd As String, ByVal sSISCdName As String) As ADODB.Recordset
        sLOBCd = sLOBCd.Trim

        Dim rsTempUOOA As ADODB.Recordset
        Dim rsTempCodelist As ADODB.Recordset
        Dim rsTempStateA As ADODB.Recordset
        Dim rsTempStateO As ADODB.Recordset
        Dim rsTempForm As ADODB.Recordset
        Dim rsTempStateR As ADODB.Recordset
        Dim rs As ADODB.Recordset
        Dim sItem As String

        sItem = sLOBCd & "XXX" & sSISCdName
        rsTempUOOA = GetCodesCacheDBItem(sItem)

        sItem = sLOBCd & sStateCd & "A" & sSISCdName
        rsTempStateA = GetCodesCacheDBItem(sItem)

        sItem = sLOBCd & sStateCd & "O" & sSISCdName
        rsTempStateO = GetCodesCacheDBItem(sItem)

        sItem = sLOBCd & "XXR" & sSISCdName
        rsTempForm = GetCodesCacheDBItem(sItem)

        sItem = sLOBCd & sStateCd & "R" & sSISCdName
        rsTempStateR = GetCodesCacheDBItem(sItem)

        ' Precedence is state "A", then state "O", then the "XXX" item alone. An "A" item gets the
        ' "XXX" rows added into that same recordset object before redefinition. An "O" item is
        ' returned untouched, without redefinition. If none of the three exist, the result is
        ' Nothing.
        If (Not rsTempStateA Is Nothing) Then
            rsTempCodelist = MergeRecordsets(rsTempStateA, rsTempUOOA)
            rs = RedefineRecordsets(rsTempCodelist, rsTempForm, rsTempStateR)

        ElseIf (Not rsTempStateO Is Nothing) Then
            rs = rsTempStateO
        ElseIf (Not rsTempUOOA Is Nothing) Then
            rsTempCodelist = rsTempUOOA
            rs = RedefineRecordsets(rsTempCodelist, rsTempForm, rsTempStateR)
        Else
            rs = Nothing
        End If

        Return rs

    End Function

    ''' <summary>
    ''' Appends a copy of each rsTmpMerge row to rsTmpSource, copying only Code, Seq and
    ''' Description. No duplicate check is made, so a code present in both appears twice. If the
    ''' source is Nothing, the merge recordset is returned as is; if the merge is Nothing, the
    ''' source is returned unchanged.
    ''' </summary>
    Private Function MergeRecordsets(ByVal rsTmpSource As ADODB.Recordset, ByVal rsTmpMerge As ADODB.Recordset) As ADODB.Recordset

        Dim rs As ADODB.Recordset

        If (Not rsTmpSource Is Nothing) Then
            If (Not rsTmpMerge Is Nothing) Then

                ' Rewinds first so that every merge row is copied, whatever the recordset's
                ' current position.
                rsTmpMerge.MoveFirst()
                Do While rsTmpMerge.EOF = False
                    rs = rsTmpSource
                    rs.AddNew()
                    rs.Fields("Code").Value = rsTmpMerge.Fields("Code").Value
                    rs.Fields("Seq").Value = rsTmpMerge.Fields("Seq").Value
                    rs.Fields("Description").Value = rsTmpMerge.Fields("Description").Value
                    rs.Update()
                    rsTmpMerge.MoveNext()
                    rs = Nothing
                Loop
            End If
        Else
            rsTmpSource = rsTmpMerge
        End If

        Return rsTmpSource

    End Function

    ''' <summary>
    ''' Only rewrites rows that already exist in rsCodelist; codes found in neither list are never
    ''' added. rsRedefine2 is applied after rsRedefine1, so it wins. Example: a list row "01", Seq
    ''' 5, "Old" with form row "01", Seq 2, "New" becomes Seq 2 "New"; a later state row "01", Seq 9
    ''' then leaves Seq 9.
    ''' </summary>
    Private Function RedefineRecordsets(ByVal rsCodelist As ADODB.Recordset, ByVal rsRedefine1 As ADODB.Recordset, ByVal rsRedefine2 As ADODB.Recordset) As ADODB.Recordset

        Dim rs As ADODB.Recordset

        If Not (rsCodelist Is Nothing) Then
            If Not (rsRedefine1 Is Nothing) Then
                rsRedefine1.MoveFirst()
                Do While rsRedefine1.EOF = False
                    rs = rsCodelist
                    ' Start value 1 is adBookmarkFirst, so every search begins at the list's first
                    ' row and stops on the first match; a miss leaves the cursor at EOF, which the
                    ' next test skips.
                    rs.Find("Code = '" & rsRedefine1.Fields("Code").Value & "'", 0, SearchDirectionEnum.adSearchForward, 1)
                    If Not rs.EOF Then
                        rs.Fields("Code").Value = rsRedefine1.Fields("Code").Value
                        rs.Fields("Seq").Value = rsRedefine1.Fields("Seq").Value
                        rs.Fields("Description").Value = rsRedefine1.Fields("Description").Value
                        rs.Update()
                    End If
                    rs = Nothing
                    rsRedefine1.MoveNext()
                Loop
            End If
            If Not (rsRedefine2 Is Nothing) Then
                rsRedefine2.MoveFirst()
                Do While rsRedefine2.EOF = False
                    rs = rsCodelist
                    ' Same lookup as above, run for the second redefinition set over the already
                    ' updated list.
                    rs.Find("Code = '" & rsRedefine2.Fields("Code").Value & "'", 0, SearchDirectionEnum.adSearchForward, 1)
                    If Not rs.EOF Then
                        rs.Fields("Code").Value = rsRedefine2.Fields("Code").Value
                        rs.Fields("Seq").Value = rsRedefine2.Fields("Seq").Value
                        rs.Fields("Description").Value = rsRedefine2.Fields("Description").Value
                        rs.Update()
                    End If
                    rs = Nothing
                    rsRedefine2.MoveNext()
                Loop
            End If
        End If

        Return rsCodelist

    End Function

    ''' <summary>
    ''' Reopens the POLCODES.SDB archive on every hit and converts the stored document contents from
    ''' ADTG bytes to a recordset. Names absent from the index return Nothing, which GetCodeList's
    ''' branching relies on.
    ''' </summary>
    Private Function GetCodesCacheDBItem(ByVal sItemName As String) As ADODB.Recordset
        ' Returns a matching CacheDB item in an ADO recordset.

        If mclsBRADATECIndexes Is Nothing Then
            ' Option Strict Off lets the IDictionary returned here be assigned to the
            ' Dictionary-typed field.
            mclsBRADATECIndexes = GetCodesBRADATECIndexes()
        End If

        Dim nBRADATECIndex As Integer
        Dim rs As ADODB.Recordset
        Dim sPolCodeSDBPath As String
        Dim cls As BelnoBex.CSISDBArchive
        Dim clsDoc As BelnoBex.CSISDBDocument

        If mclsBRADATECIndexes.TryGetValue(sItemName, nBRADATECIndex) Then
            sPolCodeSDBPath = mclsAgency.ResolvePath("\Global\Config\POLCODES.SDB")
            cls = BelnoBex.CSISDBArchive.OpenArchive(sPolCodeSDBPath)
            clsDoc = cls.GetDocument(nBRADATECIndex)
            rs = MelviVan.CADOConverter.AdtgBytesToRecordset(clsDoc.Contents)
            Return rs
        Else
            ' Key not in dictionary, we are done.
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Reads the persisted definition recordset of item names and archive indexes. Only the first
    ''' row for each ItemName is kept; later duplicates are ignored rather than raising on Add.
    ''' </summary>
    Private Function GetCodesBRADATECIndexes() As IDictionary(Of String, Integer)
        Dim rs As ADODB.Recordset
        Dim nBRADATECIndex As Integer
        Dim sItemName As String
        Dim dicts As IDictionary(Of String, Integer)

        dicts = New Dictionary(Of String, Integer)

        rs = New ADODB.Recordset
        ' Opening with a file path loads a saved recordset file, so no connection is involved.
        rs.Open(mclsAgency.ResolvePath("\Global\Config\CacheDBDef_POLCODES.adtg"))
        Do While rs.EOF = False
            sItemName = rs.Fields("ItemName").Value
            If (dicts.ContainsKey(sItemName) = False) Then
                nBRADATECIndex = rs.Fields("BRADATECIndex").Value
                dicts.Add(sItemName, nBRADATECIndex)
            End If
            rs.MoveNext()
        Loop
        rs.Close()

        Return dicts
    End Function

    ''' <summary>
    ''' Trims the value and doubles single quotes so it can sit inside a SQL string literal, e.g. "
    ''' A'B " becomes "A''B".
    ''' </summary>
    Private Function SqlText(ByVal sValue As String) As String
        Return Replace(Trim(sValue), "'", "''")
    End Function

    ''' <summary>
    ''' The Collection's first item is rsTemp, an in-memory recordset listing the SISAliasCdName of
    ''' each loaded list. The remaining items are code list recordsets keyed by SISCdName. Three
    ''' passes run in order: general rows (CodeType G, no state), state rows (S) and company rows
    ''' (C), so later passes act on the results of earlier ones.
    ''' </summary>
    Public Function FetchCodes(ByVal sLOBCd As String, Optional ByVal sSubLine As String = "", Optional ByVal sStateCd As String = "", Optional ByVal sCompanyId As String = "", Optional ByVal sSource As String = "", Optional ByVal sSISCdName As String = "") As Collection

        Dim bFirst As Boolean
        Dim cls As PhxLibS.CSISDBFile
        Dim clsCodelistD As PhxLibS.CSISDBFile.BRADATECDocument
        Dim col As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection
        cls = New PhxLibS.CSISDBFile(mclsAgency)
        Dim rs As ADODB.Recordset
        Dim rsTemp As ADODB.Recordset = New ADODB.Recordset
        Dim sName As String
        Dim sNameNoDelimit As String
        Dim sTempSQL As String


        ' Try to create the CODES recordset in memory.
        rsTemp.Fields.Append("RecordsetName", DataTypeEnum.adVarChar, 1000)
        rsTemp.Open()

        ' Each non-blank filter is appended, and bFirst records that a condition already exists so
        ' the next gets AND. Example: LOB "HO" and source "P" give "WHERE  LOBCd = 'HO'  AND
        ' SourceType in ('P', 'S') ".
        sTempSQL = "SELECT * FROM POLCodeList WHERE "
        If Trim(sLOBCd) <> "" Then
            sTempSQL = sTempSQL & " LOBCd = '" & SqlText(sLOBCd) & "' "
            bFirst = True
        End If

        If Trim(sSubLine) <> "" Then
            If bFirst Then
                sTempSQL = sTempSQL & " AND Subline = '" & SqlText(sSubLine) & "' "
            Else
                sTempSQL = sTempSQL & " Subline = '" & SqlText(sSubLine) & "' "
            End If
            bFirst = True
        End If

        If Trim(sSource) <> "" Then
            If bFirst Then
                sTempSQL = sTempSQL & " AND SourceType in ('" & SqlText(sSource) & "', 'S') "
            Else
                sTempSQL = sTempSQL & " SourceType in ('" & SqlText(sSource) & "', 'S') "
            End If
            bFirst = True
        End If

        If Trim(sSISCdName) <> "" Then
            If bFirst Then
                sTempSQL = sTempSQL & " AND SISAliasCdName = '" & SqlText(sSISCdName) & "' "
            Else
                sTempSQL = sTempSQL & " SISAliasCdName = '" & SqlText(sSISCdName) & "' "
            End If
            bFirst = True
        End If

        ' Filters without any state clause; this is the base of the state-specific query.
        sNameNoDelimit = sTempSQL

        If bFirst Then
            sTempSQL = sTempSQL & " AND (StateCd is NULL OR StateCd = '') "
        Else
            sTempSQL = sTempSQL & " (StateCd is NULL OR StateCd = '') "
        End If
        ' sTempSQL keeps the empty-state clause and is reused as the base for the company query,
        ' so company rows must also have no state.
        sName = sTempSQL

        If bFirst Then
            sName = sName & " AND CodeType = 'G'"
        Else
            sName = sName & " AND CodeType = 'G'"
        End If
        ' From here bFirst is always True, so every later company clause is joined with AND. The
        ' state clause is joined with AND only when an earlier filter was given.
        Dim bFilter As Boolean = bFirst
        bFirst = True

        ' General pass: rows with no state and CodeType G.
        rs = mclsAgency.DatabaseProxy.OpenADORecordset(sName, True)

        ' Get the SDB definition
        Try
            ' Failure to open the code TFile is rethrown with the original exception text in the
            ' message.
            cls.Open("Global\Data\CODE.TFL")
        Catch ex As Exception
            Throw New Exception("CCodeList.CreateNewPolicy: Unable to open the  XFORM TFILE:" & vbNewLine _
                & ex.ToString)
        End Try

        ' Added without a key so it is always item 1, ahead of every code list.
        col.Add(rsTemp)

        ' fill the collection with general items
        Do While rs.EOF = False
            ' TFileId is the document number in CODE.TFL. Adding a second general row with an
            ' existing SISCdName makes Collection.Add throw, and that is not caught here.
            clsCodelistD = cls.GetDocument(rs.Fields("TFileId").Value)
            rsTemp.AddNew()
            rsTemp.Fields("recordsetname").Value = rs.Fields("SISAliasCdName").Value
            col.Add(CADOConverter.AdtgBytesToRecordset(clsCodelistD.Data), rs.Fields("SISCdName").Value)
            rs.MoveNext()
        Loop

        sName = sNameNoDelimit
        Dim rsClone As ADODB.Recordset

        ' Check if we got a state
        If Len(Trim(sStateCd)) > 0 Then

            ' add state code
            If bFilter Then
                ' With no earlier filters this gives "WHERE  StateCd = 'TX' AND CodeType = 'S'",
                ' using bFilter rather than bFirst for the AND choice.
                sName = sName & " AND StateCd = '" & SqlText(sStateCd) & "' AND CodeType = 'S'"
            Else
                sName = sName & " StateCd = '" & SqlText(sStateCd) & "' AND CodeType = 'S'"
            End If
            bFirst = True

            ' open Special Codes
            rs = mclsAgency.DatabaseProxy.OpenADORecordset(sName, True)
            Do While rs.EOF = False

                ' check what to do with the records overrideInd = A or O
                If rs.Fields("OverrideInd").Value = "A" Then
                    ' Requires a list already collected under the same SISCdName, since col.Item
                    ' runs outside the Try. The new list is the state document's rows followed by
                    ' the collected rows.
                    rsClone = AppendRecset(rs.Fields("TFileId").Value, rs.Fields("SISCdName").Value, col.Item(rs.Fields("SISCdName").Value), cls)

                    ' remove general & primary items of the collection
                    Try
                        ' If the key is missing, Remove throws and the rsTemp lookup and delete
                        ' are skipped, but the re-add below still runs. A Find miss leaves EOF, so
                        ' Delete throws and is swallowed.
                        col.Remove(rs.Fields("SISCdName").Value)
                        rsTemp.Find("Recordsetname = '" & rs.Fields("SISAliasCdName").Value & "'", 0, SearchDirectionEnum.adSearchForward, 1)
                        rsTemp.Delete(AffectEnum.adAffectCurrent)
                    Catch
                    End Try

                    ' re-add to collection
                    rsTemp.AddNew()
                    rsTemp.Fields("recordsetname").Value = rs.Fields("SISAliasCdName").Value
                    col.Add(rsClone, rs.Fields("SISCdName").Value)

                ElseIf rs.Fields("OverrideInd").Value = "O" Then

                    ' remove general & primary items of the collection
                    Try
                        col.Remove(rs.Fields("SISCdName").Value)
                        rsTemp.Find("Recordsetname = '" & rs.Fields("SISAliasCdName").Value & "'", 0, SearchDirectionEnum.adSearchForward, 1)
                        rsTemp.Delete(AffectEnum.adAffectCurrent)
                    Catch
                    End Try

                    ' re-add to collection
                    clsCodelistD = cls.GetDocument(rs.Fields("TFileId").Value)
                    rsTemp.AddNew()
                    rsTemp.Fields("recordsetname").Value = rs.Fields("SISAliasCdName").Value
                    col.Add(CADOConverter.AdtgBytesToRecordset(clsCodelistD.Data), rs.Fields("SISCdName").Value)
                End If
                rs.MoveNext()
            Loop
        End If

        ' reset the name for the company code section
        sName = sTempSQL

        ' add company-code 
        If Trim(sCompanyId) <> "" Then
            If bFirst Then
                ' Because bFirst is True and sTempSQL already ends with the empty-state clause,
                ' this is always joined with AND after that clause.
                sName = sName & " AND CompanyId = '" & SqlText(sCompanyId) & "' AND CodeType = 'C' "
            Else
                sName = sName & " CompanyId = '" & SqlText(sCompanyId) & "' AND CodeType = 'C' "
            End If
            bFirst = True

            ' open Special Codes
            rs = mclsAgency.DatabaseProxy.OpenADORecordset(sName, True)
            Do While rs.EOF = False

                ' check what to do with the records overrideInd = A or O
                If rs.Fields("OverrideInd").Value = "A" Then
                    ' Passes SISAliasCdName where the state pass passes SISCdName; AppendRecset
                    ' does not read that argument, so the result is the same. The list it appends
                    ' to may already carry state changes.
                    rsClone = AppendRecset(rs.Fields("TFileId").Value, rs.Fields("SISAliasCdName").Value, col.Item(rs.Fields("SISCdName").Value), cls)

                    ' remove general & primary items of the collection
                    Try
                        col.Remove(rs.Fields("SISCdName").Value)
                        rsTemp.Find("Recordsetname = '" & rs.Fields("SISAliasCdName").Value & "'", 0, SearchDirectionEnum.adSearchForward, 1)
                        rsTemp.Delete(AffectEnum.adAffectCurrent)
                    Catch
                    End Try

                    ' re-add to collection
                    rsTemp.AddNew()
                    rsTemp.Fields("recordsetname").Value = rs.Fields("SISAliasCdName").Value
                    col.Add(rsClone, rs.Fields("SISCdName").Value)

                ElseIf rs.Fields("OverrideInd").Value = "O" Then

                    ' remove general & primary items of the collection
                    Try
                        col.Remove(rs.Fields("SISCdName").Value)
                        rsTemp.Find("Recordsetname = '" & rs.Fields("SISAliasCdName").Value & "'", 0, SearchDirectionEnum.adSearchForward, 1)
                        rsTemp.Delete(AffectEnum.adAffectCurrent)
                    Catch
                    End Try

                    ' re-add to collection
                    clsCodelistD = cls.GetDocument(rs.Fields("TFileId").Value)
                    rsTemp.AddNew()
                    rsTemp.Fields("recordsetname").Value = rs.Fields("SISAliasCdName").Value
                    col.Add(CADOConverter.AdtgBytesToRecordset(clsCodelistD.Data), rs.Fields("SISCdName").Value)
                End If
                rs.MoveNext()
            Loop
        End If

        Return col

    End Function

    Public Function GetStateCodes() As ADODB.Recordset
        Try
            Return mclsAgency.DatabaseProxy.OpenADORecordset("select StateCode,StateName from vSYS_State", True)
        Catch ex As Exception
            ' Rethrows with a message and keeps the original as the inner exception.
            Throw New Exception("CCodeList.GetStateCodes: Unable to get state codes" & vbNewLine _
                & ex.ToString, ex)
        End Try
    End Function

    ''' <summary>
    ''' Loads document lDocId from the TFile, then appends each row of rsColCodes after the
    ''' document's own rows, copying Code, Seq and Description. sDocName is not read. rsColCodes is
    ''' left at EOF. If the conversion gives Nothing, Nothing is returned and nothing is appended.
    ''' </summary>
    Private Function AppendRecset(ByVal lDocId As Integer, ByVal sDocName As String, ByVal rsColCodes As ADODB.Recordset, ByRef clsTFile As PhxLibS.CSISDBFile) As ADODB.Recordset

        Dim clsDoc As PhxLibS.CSISDBFile.BRADATECDocument
        Dim rs As Recordset
        Dim rsTmp As ADODB.Recordset
        'Get the document
        clsDoc = clsTFile.GetDocument(lDocId)

        rs = MelviVan.CADOConverter.AdtgBytesToRecordset(clsDoc.Data)


        If Not rs Is Nothing Then
            rsColCodes.MoveFirst()
            Do While rsColCodes.EOF = False
                rsTmp = rs
                rsTmp.AddNew()
                rsTmp.Fields("Code").Value = rsColCodes.Fields("Code").Value
                rsTmp.Fields("Seq").Value = rsColCodes.Fields("Seq").Value
                rsTmp.Fields("Description").Value = rsColCodes.Fields("Description").Value
                rsTmp.Update()
                rsColCodes.MoveNext()
                rsTmp = Nothing
            Loop
        End If

        AppendRecset = rs

    End Function

End Class
