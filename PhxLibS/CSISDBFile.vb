Imports MelviVan
Imports BelnoBex
Imports System.Text

''' <summary>
''' Serves remote calls against a single-file document archive. HandleCall reads the caller's state
''' string and the archive file spec from the first two request parameters, then picks an operation
''' by method type and packs the result into a new CPhxParam. Every archive operation works on
''' mclsBRADATEC, so Open or CreateNew must set it first; the public methods return False or 0, or
''' throw, when it is Nothing. For the get, list, update, add and delete operations, HandleCall
''' drops the archive with Close after the call, and also when the call fails. BRADATECDocument
''' carries document fields between the request parameters and the archive's CSISDBDocument records.
''' </summary>
Public Class CSISDBFile
  Implements IPhxHandler
  Private Const OBJTYPE As Integer = 13000
  ''' <summary>
  ''' Resolves request file specs into real paths for Open and CreateNew; HandleCall replaces it
  ''' with the caller's agency on every call.
  ''' </summary>
  Private mclsAgency As CAgency

  ''' <summary>
  ''' Values must match clsMethod.MethodType; any other value reaches Case Else, which reports
  ''' ObjType * 1000 + MethodType, so ObjType 13 with MethodType 9 is reported as 13009.
  ''' </summary>
  Private Enum enumMethodType
    eGetDocument = 1
    eGetDocumentList = 2
    eUpdateDocument = 3
    eAddDocument = 4
    eDeleteDocument = 5
    eCompressFile = 6
    eCreateFile = 7
  End Enum

  ''' <summary>
  ''' BRADATECFile method state. Contains the last error message (if applicable)
  ''' </summary>
  Private msState As String
  Private miErrCode As Integer
  Private msLastError As String

  ''' <summary>
  ''' Round-trips the caller's state: it is read from parameter 1 at the start of HandleCall and
  ''' written back to parameter 1 before returning. No member shown here changes it in between.
  ''' </summary>
  Private Property State() As String
    Get
      State = msState
    End Get
    Set(ByVal Value As String)
      msState = Value
    End Set
  End Property

  'To be filled in depending upon where the BRADATEC file was opened from
  'This assures that when a dependent file is retrieved from the server
  'the file can be located (by resolving relative paths)
  Private msSourcePath As String
  ''' <summary>
  ''' The currently open archive, or Nothing; Open and CreateNew set it and Close clears it.
  ''' </summary>
  Private mclsBRADATEC As CSISDBArchive

  Public Sub New()
    MyBase.New()
  End Sub

  ''' <summary>
  ''' Handy for direct use of the public methods; HandleCall overwrites the agency anyway.
  ''' </summary>
  Public Sub New(ByVal clsAgency As CAgency)
    MyBase.New()
    mclsAgency = clsAgency
  End Sub

  Public Function HandleCall(ByVal bytaPhxReq() As Byte, ByVal clsMethod As CPhxMethod, ByVal clsAgency As CAgency, ByVal iEmployeeId As Integer) As CPhxParam Implements IPhxHandler.HandleCall
    ' ******************************************************************************
    '   Routine:   CSISDBFile.HandleCall
    '
    'Returns: Status code or phONE error code
    '
    'Description:
    '   Based upon method reference supplied, executes method
    '
    ' Modification history:
    '
    '  Date      Reason
    ' 10/22/03   Routine created
    ' ******************************************************************************

    Dim clsPhxParam As New CPhxParam
    Dim blnOpen As Boolean
    Dim clsDoc As BRADATECDocument
    Dim sFileSpec As String
    Dim sFileName As String
    Dim lIndexID As Integer

    ' Using the agency from this call means ResolvePath works relative to the caller's agency, not
    ' whichever one was stored before.
    mclsAgency = clsAgency

    Try
      With clsMethod

        ' Parameter layout: 1 is state, 2 is the archive file spec, and the meaning of 3 onward
        ' depends on the method type.
        State = .Params.Item(1).DeSerializeParamData(False)
        sFileSpec = .Params.Item(2).DeSerializeParamData(False)

        Select Case .MethodType
          Case enumMethodType.eGetDocument
            If Open(sFileSpec) Then
              blnOpen = True

              ' Parameter 3 may be a file name or an index ID; a name is first turned into the
              ' current document ID of that name, then fetched the same way.
              If .Params.Item(3).PType = MPhxDefs.enumcommParamType.paramString Then
                sFileName = .Params.Item(3).DeSerializeParamData(False)
                clsDoc = GetDocument(sFileName)
              Else
                lIndexID = .Params.Item(3).DeSerializeParamData(False)
                clsDoc = GetDocument(lIndexID)
              End If

              ' Only the document bytes go back; the metadata is not serialized.
              clsPhxParam.SerializeBinaryParam(clsDoc.Data)
            End If

          Case enumMethodType.eGetDocumentList
            If Open(sFileSpec) Then
              blnOpen = True
              clsPhxParam.SerializeStringParam(DocumentListing())
            End If

          Case enumMethodType.eUpdateDocument
            ' Parameter 3 is the index ID of the version being replaced; parameters 4 to 8 carry
            ' the new fields and contents. All are read before the archive is opened, so malformed
            ' input fails before the file is touched.
            clsDoc = New BRADATECDocument()
            clsDoc.SetIndexID(.Params.Item(3).DeSerializeParamData(False))
            clsDoc.DocumentType = .Params.Item(4).DeSerializeParamData(False)
            clsDoc.FileName = .Params.Item(5).DeSerializeParamData(False)
            clsDoc.BusinessID = .Params.Item(6).DeSerializeParamData(False)
            clsDoc.Description = .Params.Item(7).DeSerializeParamData(False)
            clsDoc.Data = CType(.Params.Item(8).DeSerializeParamData(True), Byte())

            If Open(sFileSpec) Then
              blnOpen = True

              If UpdateDocument(clsDoc) Then
                ' UpdateDocument has already moved clsDoc onto the new version's index ID, so the
                ' caller gets the new ID, not the one it sent.
                clsPhxParam.SerializeBinaryParam(clsDoc.IndexID)
              End If
            End If

          Case enumMethodType.eAddDocument
            clsDoc = New BRADATECDocument()
            clsDoc.AddedBy = .Params.Item(3).DeSerializeParamData(False)
            ' The date arrives as a byte array and is decoded from offset 0.
            clsDoc.DateAdded = CPhxCommUtil.BytesToDate(CType(.Params.Item(4).DeSerializeParamData(True), Byte()), 0)
            clsDoc.DocumentType = .Params.Item(5).DeSerializeParamData(False)
            clsDoc.FileName = .Params.Item(6).DeSerializeParamData(False)
            clsDoc.BusinessID = .Params.Item(7).DeSerializeParamData(False)
            clsDoc.Description = .Params.Item(8).DeSerializeParamData(False)
            clsDoc.Data = CType(.Params.Item(9).DeSerializeParamData(True), Byte())

            If Open(sFileSpec) Then
              blnOpen = True

              ' AddDocument returns 0 when nothing was stored; then no result is serialized and
              ' the caller receives an empty CPhxParam.
              If AddDocument(clsDoc) > 0 Then
                clsPhxParam.SerializeIntegerParam(clsDoc.IndexID)
              End If
            End If

          Case enumMethodType.eDeleteDocument
            If Open(sFileSpec) Then
              blnOpen = True

              If DeleteDocument(.Params.Item(3).DeSerializeParamData(False)) Then
                ' A nonzero parameter 4 asks for compaction after the delete; the -1 success
                ' result is written only if that compaction also reports success.
                If .Params(4).DeSerializeParamData(False) <> 0 Then
                  If Compress() Then
                    clsPhxParam.SerializeIntegerParam(-1)
                  End If
                Else
                  clsPhxParam.SerializeIntegerParam(-1)
                End If
              End If
            End If

          Case enumMethodType.eCompressFile
            If Open(sFileSpec) Then
              If Compress() Then
                clsPhxParam.SerializeIntegerParam(1)
              End If
            End If

          Case enumMethodType.eCreateFile
            ' CreateNew either returns True or throws, and leaves the new archive open in
            ' mclsBRADATEC.
            If CreateNew(sFileSpec) Then
              clsPhxParam.SerializeIntegerParam(1)
            End If

          Case Else
            Throw New Exception("Not implemented MethodRef: " & CStr(.ObjType * 1000 + .MethodType))
        End Select

        ' The archive is released before the state is written back, so parameter 1 is updated even
        ' though no archive remains held.
        If blnOpen Then
          Close()
        End If

        .Params.Item(1).SerializeStringParam(State)

        Return clsPhxParam
      End With
    Catch ex As Exception
      ' Releases the archive on failure too; the message is rethrown with a prefix, but the
      ' original exception is not attached, so only its message survives.
      If blnOpen Then
        Close()
      End If
      Throw New Exception("<CServerFile.HandleCall> " & ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Looks up the current document ID for the name; an ID of 0 or less means no such name, which
  ''' throws instead of returning Nothing.
  ''' </summary>
  Public Function GetDocument(ByVal sFileName As String) As BRADATECDocument
    If Not mclsBRADATEC Is Nothing Then
      Dim lCurrentID As Integer
      lCurrentID = mclsBRADATEC.GetCurrentDocumentID(sFileName)
      If lCurrentID > 0 Then
        Return GetDocument(lCurrentID)
      Else
        Throw New Exception("BRADATECFile '" & sFileName & "' does not exist with archive.")
      End If
    Else
      Throw New Exception("Fatal Logic Error: 'mclsBRADATEC' not instantiated while attempting to fetch '" & sFileName & "'.")
    End If
  End Function

  ''' <summary>
  ''' Valid only while an archive is open.
  ''' </summary>
  Public ReadOnly Property ItemCount() As Integer
    Get
      Return mclsBRADATEC.DocumentCount
    End Get
  End Property

  ''' <summary>
  ''' Copies the archive record's fields into a fresh BRADATECDocument. A record marked Deleted is
  ''' treated the same as a missing one, so deleted versions can't be fetched by index.
  ''' </summary>
  Public Function GetDocument(ByVal lIndexID As Integer) As BRADATECDocument
    Dim clsFile As CSISDBDocument
    Dim clsReturn As New BRADATECDocument()

    If Not mclsBRADATEC Is Nothing Then

      clsFile = mclsBRADATEC.GetDocument(lIndexID)

      If Not clsFile Is Nothing AndAlso Not clsFile.Deleted Then
        clsReturn.AddedBy = clsFile.AddedBy
        clsReturn.BusinessID = clsFile.BusinessID
        clsReturn.DateAdded = clsFile.CreateTime
        clsReturn.Description = clsFile.Description
        clsReturn.DocumentType = clsFile.DocumentType
        clsReturn.FileName = clsFile.FileName
        clsReturn.Data = clsFile.Contents
        clsReturn.SetIndexID(clsFile.DocumentID)
      Else
        Throw New Exception("BRADATECFile Index '" & lIndexID.ToString & "' does not exist within archive.")
      End If

      Return clsReturn
    Else
      Throw New Exception("Fatal Logic Error: 'mclsBRADATEC' not instantiated while attempting get document index '" & lIndexID.ToString & "'.")
    End If
  End Function

  ''' <summary>
  ''' Needs an open archive. Deleted records are skipped, so an archive with only deleted records
  ''' yields "&lt;BRADATEC&gt;&lt;/BRADATEC&gt;"; otherwise each live record adds one Document
  ''' element, for example "&lt;Document&gt;&lt;IndexID&gt;5&lt;/IndexID&gt;...&lt;/Document&gt;".
  ''' </summary>
  Public Function DocumentListing() As String
    Dim sbXML As New StringBuilder
    For Each clsInfo As CSISDBDocumentInfo In mclsBRADATEC.GetAllDocumentInfo()
      If Not clsInfo.Deleted Then
        sbXML.Append("<Document>" & XMLElement("IndexID", clsInfo.DocumentID) & XMLElement("FileName", clsInfo.FileName))
        sbXML.Append(XMLElement("DocumentType", clsInfo.DocumentType) & XMLElement("BusinessID", clsInfo.BusinessID))
        sbXML.Append(XMLElement("Description", clsInfo.Description) & XMLElement("AddedBy", clsInfo.AddedBy))
        ' The "s" format gives the sortable pattern yyyy-MM-ddTHH:mm:ss, independent of the
        ' server's culture.
        sbXML.Append(XMLElement("DateAdded", clsInfo.CreateTime.ToString("s")) & XMLElement("DataLength", clsInfo.Size) & "</Document>")
      End If
    Next
    Return "<BRADATEC>" & sbXML.ToString & "</BRADATEC>"
  End Function

  ''' <summary>
  ''' Escaping replaces &lt;, &gt;, &amp;, quotes and apostrophes so user text can't break the
  ''' markup; numeric arguments are turned into strings on the way in.
  ''' </summary>
  Private Shared Function XMLElement(ByVal sName As String, ByVal sValue As String) As String
    Return "<" & sName & ">" & Security.SecurityElement.Escape(sValue) & "</" & sName & ">"
  End Function

  ''' <summary>
  ''' Stores the new contents as a new version (under the name given) with the old one's AddedBy, then
  ''' deletes the old one; clsDoc is left with the new version's Index ID.
  ''' </summary>
  Public Function UpdateDocument(ByVal clsDoc As BRADATECDocument) As Boolean
    If Not mclsBRADATEC Is Nothing Then
      Dim lOldIndexID As Integer = clsDoc.IndexID
      clsDoc.AddedBy = mclsBRADATEC.GetDocumentInfo(lOldIndexID).AddedBy
      ' The old version is deleted only after the add succeeds, so a failed add leaves the
      ' original intact. Returns the default False when no archive is open or the add stores
      ' nothing.
      If AddDocument(clsDoc) > 0 Then
        mclsBRADATEC.DeleteDocument(lOldIndexID)
        Return True
      End If
    End If
  End Function

  ''' <summary>
  ''' Returns the new index ID, or the default 0 when no archive is open or the archive returns 0 or
  ''' less; in that case clsDoc keeps its previous index ID.
  ''' </summary>
  Public Function AddDocument(ByVal clsDoc As BRADATECDocument) As Integer
    If Not mclsBRADATEC Is Nothing Then
      Dim clsDocuement As New CSISDBDocument
      Dim lIndexID As Integer

      clsDocuement.AddedBy = clsDoc.AddedBy
      clsDocuement.BusinessID = clsDoc.BusinessID
      clsDocuement.CreateTime = clsDoc.DateAdded
      clsDocuement.Description = clsDoc.Description
      clsDocuement.DocumentType = clsDoc.DocumentType
      clsDocuement.FileName = clsDoc.FileName

      clsDocuement.Contents = clsDoc.Data
      lIndexID = mclsBRADATEC.AddDocument(clsDocuement)

      If lIndexID > 0 Then
        'On a successful add, mark the VB object with the
        'Index ID of the file in the VELTEVIK archive.
        clsDoc.SetIndexID(lIndexID)
        Return lIndexID
      End If
    End If
  End Function

  ''' <summary>
  ''' False only when no archive is open; otherwise True once the archive's delete returns.
  ''' </summary>
  Public Function DeleteDocument(ByVal lIndexID As Integer) As Boolean
    If Not mclsBRADATEC Is Nothing Then
      mclsBRADATEC.DeleteDocument(lIndexID)
      Return True
    End If
  End Function


  ''' <summary>
  ''' Same contract as DeleteDocument: False only when no archive is open.
  ''' </summary>
  Public Function Compress() As Boolean
    If Not mclsBRADATEC Is Nothing Then
      mclsBRADATEC.Compact()
      Return True
    End If
  End Function


  ''' <summary>
  ''' The resolved path comes from the agency; the new archive replaces any archive held in
  ''' mclsBRADATEC.
  ''' </summary>
  Public Function CreateNew(ByVal sFileSpec As String) As Boolean
    Dim sResolvedFile As String

    sResolvedFile = mclsAgency.ResolvePath(sFileSpec)
    mclsBRADATEC = CSISDBArchive.CreateArchive(sResolvedFile, 0)
    Return True

  End Function

  ''' <summary>
  ''' Returns True or throws, never False, so the If Open(...) branches in HandleCall always run
  ''' when it returns. The existence check makes a missing file report its resolved path.
  ''' </summary>
  Public Function Open(ByVal sFileSpec As String) As Boolean
    Try
      Dim sResolvedFile As String

      sResolvedFile = mclsAgency.ResolvePath(sFileSpec)
      If IO.File.Exists(sResolvedFile) Then
        mclsBRADATEC = CSISDBArchive.OpenArchive(sResolvedFile)
      Else
        Throw New Exception("BRADATEC File '" & sResolvedFile & "' does not exist.")
      End If
    Catch x As Exception
      Throw New Exception(x.Message)
    End Try
    Return True
  End Function

  ''' <summary>
  ''' Only drops the reference; nothing is written or flushed here.
  ''' </summary>
  Public Function Close() As Boolean
    mclsBRADATEC = Nothing
    Return True
  End Function

  ''' <summary>
  ''' Flat carrier for one document; IndexID can be set only inside this assembly, through
  ''' SetIndexID.
  ''' </summary>
  Public Class BRADATECDocument
    Private mbaData() As Byte
    Private msAddedBy As String
    Private mdtDateAdded As Date
    Private mbytDocumentType As Byte
    Private msFileName As String
    Private msBusinessID As String
    Private msDescription As String

    Private mlIndexID As Integer

    Public Sub New()
      MyBase.New()
    End Sub

    Public Property Data() As Byte()
      Get
        Return mbaData
      End Get
      Set(ByVal Value As Byte())
        mbaData = Value
      End Set
    End Property

    ''' <summary>
    ''' Requires Data to be set; it does not check for Nothing.
    ''' </summary>
    Public ReadOnly Property DataLength() As Integer
      Get
        Return mbaData.Length
      End Get
    End Property

    Public Property AddedBy() As String
      Get
        Return msAddedBy
      End Get
      Set(ByVal Value As String)
        msAddedBy = Value
      End Set
    End Property

    Public Property DateAdded() As Date
      Get
        Return mdtDateAdded
      End Get
      Set(ByVal Value As Date)
        mdtDateAdded = Value
      End Set
    End Property

    Public Property DocumentType() As Byte
      Get
        Return mbytDocumentType
      End Get
      Set(ByVal Value As Byte)
        mbytDocumentType = Value
      End Set
    End Property

    Public Property FileName() As String
      Get
        Return msFileName
      End Get
      Set(ByVal Value As String)
        msFileName = Value
      End Set
    End Property

    Public Property BusinessID() As String
      Get
        Return msBusinessID
      End Get
      Set(ByVal Value As String)
        msBusinessID = Value
      End Set
    End Property

    Public Property Description() As String
      Get
        Return msDescription
      End Get
      Set(ByVal Value As String)
        msDescription = Value
      End Set
    End Property

    ''' <summary>
    ''' Requires Description to be set, and the length is narrowed to Short.
    ''' </summary>
    Public ReadOnly Property DescriotionLength() As Short
      Get
        Return msDescription.Length
      End Get
    End Property

    ''' <summary>
    ''' Stays 0 until SetIndexID is called after a fetch or a successful add.
    ''' </summary>
    Public ReadOnly Property IndexID() As Integer
      Get
        Return mlIndexID
      End Get
    End Property

    Friend Sub SetIndexID(ByVal Value As Integer)
      mlIndexID = Value
    End Sub

  End Class
End Class
