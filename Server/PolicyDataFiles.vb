Imports System.IO
Imports System.Xml
Imports ADODB
Imports BelnoBex
Imports TalleVo

''' <summary>
''' Makes the policy engine's data files in the server's folder (the seeded agency's home path) from
''' their text source, PolicyData.xml, when they are missing or older than it: the document archives
''' that 010 PHXPolicyCfg, 009 PhxPolenv and 015 TalleVo open (CONVERSION.SDB with the node
''' definitions, the lines' nodes, XSet structures and AL3 layouts; POLCODES.SDB, CODE.TFL,
''' XFORM.TFL), the code list index CacheDBDef_POLCODES.adtg and the compare's record definition
''' RECDEF.DAT. Each is written as the code reads it: archives through 014 BelnoBex, recordsets in
''' the ADODB stand-in's ADTG form, XSets through 015's CXDB. Paths keep the letter case the code
''' names them in.
''' </summary>
Public Module PolicyDataFiles

    ''' <summary>Makes every file of the source that sFolder lacks or has older than the source.</summary>
    Public Sub Make(ByVal sFolder As String)
        Dim sSource As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PolicyData.xml")
        Dim clsSource As New XmlDocument
        clsSource.Load(sSource)
        For Each clsFile As XmlElement In clsSource.DocumentElement.SelectNodes("*")
            Dim sPath As String = Path.Combine(sFolder, clsFile.GetAttribute("Path").Replace("/"c, Path.DirectorySeparatorChar))
            If File.Exists(sPath) AndAlso File.GetLastWriteTimeUtc(sPath) >= File.GetLastWriteTimeUtc(sSource) Then Continue For
            File.Delete(sPath)
            Directory.CreateDirectory(Path.GetDirectoryName(sPath))
            If clsFile.Name = "Archive" Then
                Dim clsArchive As CSISDBArchive = CSISDBArchive.CreateArchive(sPath)
                Dim clsRecordsets As New Dictionary(Of String, Recordset)(StringComparer.OrdinalIgnoreCase)
                For Each clsItem As XmlElement In clsFile.SelectNodes("*")
                    Dim clsDocument As New CSISDBDocument
                    clsDocument.FileName = clsItem.GetAttribute("Name")
                    clsDocument.AddedBy = "PolicyData.xml"
                    Select Case clsItem.Name
                        Case "Recordset"
                            clsRecordsets(clsDocument.FileName) = MakeRecordset(clsItem)
                            clsDocument.Contents = MelviVan.CADOConverter.RecordsetToAdtgBytes(clsRecordsets(clsDocument.FileName))
                        Case "XSet"
                            clsDocument.Contents = MakeXSet(clsItem, clsRecordsets(clsItem.GetAttribute("NodeDef")))
                        Case Else
                            clsDocument.Contents = Text.Encoding.ASCII.GetBytes(clsItem.InnerText.Trim())
                    End Select
                    clsArchive.AddDocument(clsDocument)
                Next
            ElseIf clsFile.Name = "Text" Then
                File.WriteAllText(sPath, clsFile.InnerText.Trim() & Environment.NewLine)
            Else
                File.WriteAllBytes(sPath, MelviVan.CADOConverter.RecordsetToAdtgBytes(MakeRecordset(clsFile)))
            End If
        Next
    End Sub

    ''' <summary>
    ''' A recordset of the Fields list ("Name type [size]; ..."), one row per Row element, each field
    ''' an attribute of the same name (absent: Null).
    ''' </summary>
    Private Function MakeRecordset(ByVal clsSpec As XmlElement) As Recordset
        Dim rs As Recordset = OpenRecordset(clsSpec.GetAttribute("Fields"), Nothing)
        For Each clsRow As XmlElement In clsSpec.SelectNodes("Row")
            rs.AddNew()
            For Each clsField As Field In rs.Fields
                If clsRow.HasAttribute(clsField.Name) Then clsField.Value = clsRow.GetAttribute(clsField.Name)
            Next
            rs.Update()
        Next
        If rs.RecordCount > 0 Then rs.MoveFirst()
        Return rs
    End Function

    Private Function OpenRecordset(ByVal sFields As String, ByVal clsChapters As Dictionary(Of String, Recordset)) As Recordset
        Dim rs As New Recordset
        For Each sField As String In sFields.Split(";"c)
            Dim saParts() As String = sField.Trim().Split(" "c)
            If saParts(0).Length = 0 Then Continue For
            rs.Fields.Append(saParts(0), FieldType(saParts(1)), If(saParts.Length > 2, CInt(saParts(2)), 0), FieldAttributeEnum.adFldIsNullable)
        Next
        If clsChapters IsNot Nothing Then
            For Each sChapter As String In clsChapters.Keys
                rs.Fields.Append(sChapter, DataTypeEnum.adChapter, 0, FieldAttributeEnum.adFldIsNullable)
            Next
        End If
        rs.Open(Type.Missing, Type.Missing, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockOptimistic, -1)
        If clsChapters IsNot Nothing Then
            For Each kvp As KeyValuePair(Of String, Recordset) In clsChapters
                rs.Fields(kvp.Key).Value = kvp.Value
            Next
        End If
        Return rs
    End Function

    Private Function FieldType(ByVal sType As String) As DataTypeEnum
        Select Case sType
            Case "int" : Return DataTypeEnum.adInteger
            Case "smallint" : Return DataTypeEnum.adSmallInt
            Case "bit" : Return DataTypeEnum.adBoolean
            Case "char" : Return DataTypeEnum.adChar
            Case "date" : Return DataTypeEnum.adDate
            Case "currency" : Return DataTypeEnum.adCurrency
            Case Else : Return DataTypeEnum.adVarChar
        End Select
    End Function

    ''' <summary>
    ''' An empty XSet of the line (the structure that CreateNewXSet starts from): one recordset per
    ''' Node, each the five link columns and its Fields; a node whose path has a parent is a chapter
    ''' of the parent's recordset; the top nodes go to CXDB.CreatePolicyXSetAsXSet.
    ''' </summary>
    Private Function MakeXSet(ByVal clsSpec As XmlElement, ByVal rsNodeDef As Recordset) As Byte()
        Const LINK_FIELDS As String = "XSETID int; ParentXSETID int; RefXSETID int; PKGRefXSETID int; LinkInd bit; "
        Dim clsXDB As New CXDB
        If Not clsXDB.Initialize(rsNodeDef.Clone()) Then Throw New InvalidDataException("The node definition is incomplete.")

        ' A node follows its parent in the source; taken backwards, children come first, so that
        ' each parent is opened with its chapters.
        Dim clsNodes As New List(Of XmlElement)
        For Each clsNode As XmlElement In clsSpec.SelectNodes("Node")
            clsNodes.Insert(0, clsNode)
        Next
        Dim clsChapters As New Dictionary(Of String, Dictionary(Of String, Recordset))
        Dim clsTop As New List(Of KeyValuePair(Of String, Recordset))
        For Each clsNode As XmlElement In clsNodes
            Dim sPath As String = clsNode.GetAttribute("Path")
            Dim clsOwn As Dictionary(Of String, Recordset) = Nothing
            clsChapters.TryGetValue(sPath, clsOwn)
            Dim rs As Recordset = OpenRecordset(LINK_FIELDS & clsNode.GetAttribute("Fields"), clsOwn)
            Dim iDot As Integer = sPath.LastIndexOf("."c)
            If iDot < 0 Then
                rs.Properties("Reshape Name").Value = sPath
                clsTop.Insert(0, New KeyValuePair(Of String, Recordset)(sPath, rs))
            Else
                If Not clsChapters.ContainsKey(sPath.Substring(0, iDot)) Then clsChapters(sPath.Substring(0, iDot)) = New Dictionary(Of String, Recordset)
                clsChapters(sPath.Substring(0, iDot))(sPath.Substring(iDot + 1)) = rs
            End If
        Next

        Dim colNodes As VBA.Collection = clsXDB.CreateVBACollection()
        Dim rsHeader As Recordset = OpenRecordset("SourceType char 1; ControllingStateCd char 2; LOB varchar 6; LOBType char 1; " & _
            "CompanyId varchar 20; NAICCode varchar 15; LastXSETID int; TransStatus varchar 6; DatabaseKey int; XSETVersion smallint", Nothing)
        rsHeader.AddNew()
        For Each clsField As Field In rsHeader.Fields
            clsField.Value = If(clsField.Type = DataTypeEnum.adVarChar OrElse clsField.Type = DataTypeEnum.adChar, clsSpec.GetAttribute(clsField.Name), CObj(0))
        Next
        rsHeader.Fields("XSETVersion").Value = 221
        rsHeader.Update()
        colNodes.Add(rsHeader, "XSETHeader")
        For Each kvp As KeyValuePair(Of String, Recordset) In clsTop
            colNodes.Add(kvp.Value, kvp.Key)
        Next
        Dim rsNodeHeader As Recordset = OpenRecordset("NodeId varchar 4; NodeName varchar 50; NodeStart int; NodeSize int", Nothing)
        Dim clsXSet As CXSet = clsXDB.CreatePolicyXSetAsXSet(colNodes, clsSpec.GetAttribute("LOB"), clsSpec.GetAttribute("LOBType"), 221, rsNodeHeader)
        If clsXSet Is Nothing Then Throw New InvalidDataException("The XSet '" & clsSpec.GetAttribute("Name") & "' names a node the node definition lacks.")
        Return clsXDB.XSetToBytes(clsXSet)
    End Function

End Module
