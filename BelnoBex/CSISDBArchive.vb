' Public entry point for an archive. The factory methods build a CSmartArchiveReaderWriter and
' then create or open the file through it. The other members hand off to that reader/writer, after
' rejecting document IDs that are not positive.
Imports System.IO

Public Class CSISDBArchive
  ''' <summary>
  ''' Used for new archives when neither the caller nor the server setting gives a nonzero version.
  ''' </summary>
  Private Const LATEST_ARCHIVE_FORMAT_VERSION As Integer = 4

  Private mclsReaderWriter As CArchiveReaderWriter
  Private mbUseCompression As Boolean
  Private mbUseEncryption As Boolean

  ''' <summary>
  ''' Shared by every archive in the process; CSmartArchiveReaderWriter ORs it with the server
  ''' setting when it picks a reader/writer for version 2.
  ''' </summary>
  Private Shared mbUseCOMFallback As Boolean = False
  Public Shared Property UseCOMFallback() As Boolean
    Get
      Return mbUseCOMFallback
    End Get
    Set(ByVal value As Boolean)
      mbUseCOMFallback = value
    End Set
  End Property

  ''' <summary>
  ''' The version is resolved in order: the caller's nonzero value, then the server setting, then 4.
  ''' With the setting at 3, CreateArchive(p) builds version 3; with it at 0, version 4. An
  ''' unsupported value such as 5 throws InvalidOperationException from Create.
  ''' </summary>
  Public Shared Function CreateArchive(ByVal sPath As String, Optional ByVal iVersion As Integer = 0) As CSISDBArchive
    If iVersion = 0 Then iVersion = MelviVan.CServerSettings.BRADATECCreateVersion
    If iVersion = 0 Then iVersion = LATEST_ARCHIVE_FORMAT_VERSION
    Dim clsArchive As New CSISDBArchive(sPath, iVersion)
    clsArchive.Create()
    Return clsArchive
  End Function

  Public Shared Function OpenArchive(ByVal sPath As String) As CSISDBArchive
    ' Passes 0 because opening reads the version from the file itself.
    Dim clsArchive As New CSISDBArchive(sPath, 0)
    clsArchive.Open()
    Return clsArchive
  End Function

  Private Sub New(ByVal sPath As String, ByVal iVersion As Integer)
    mclsReaderWriter = New CSmartArchiveReaderWriter(sPath, iVersion)

    mbUseCompression = True
    mbUseEncryption = False
  End Sub

  Friend Sub Create()
    mclsReaderWriter.CreateArchive()
  End Sub

  Friend Sub Open()
    mclsReaderWriter.OpenArchive()
  End Sub

  Public ReadOnly Property ArchivePath() As String
    Get
      Return mclsReaderWriter.ArchivePath
    End Get
  End Property

  Public Property UseCompression() As Boolean
    Get
      Return mbUseCompression
    End Get
    Set(ByVal bUse As Boolean)
      mbUseCompression = bUse
    End Set
  End Property

  Public Property UseEncryption() As Boolean
    Get
      Return mbUseEncryption
    End Get
    Set(ByVal bUse As Boolean)
      mbUseEncryption = bUse
    End Set
  End Property

  Public ReadOnly Property CreateTime() As DateTime
    Get
      Return mclsReaderWriter.GetCreateTime()
    End Get
  End Property

  Public ReadOnly Property DocumentCount() As Integer
    Get
      Return mclsReaderWriter.GetDocumentCount()
    End Get
  End Property

  Public ReadOnly Property ArchiveSize() As Long
    Get
      Return mclsReaderWriter.GetArchiveSize()
    End Get
  End Property

  Public Function AddDocument(ByVal clsDocument As CSISDBDocument) As Integer
    ' CreateTime is stamped before validation, so a rejected document still has its CreateTime
    ' overwritten.
    clsDocument.CreateTime = DateTime.Now()

    If clsDocument.Contents Is Nothing OrElse _
        clsDocument.Contents.Length = 0 Then Throw New ArgumentException("Document contents must be present with length > 0.")

    Return mclsReaderWriter.PutDocument(clsDocument)
  End Function

  Public Sub Compact()
    mclsReaderWriter.CompactArchive()
  End Sub

  Public Sub DeleteDocument(ByVal iDocumentID As Integer)
    ' Valid IDs start at 1, the same rule DocumentExists applies to GetCurrentDocumentID's result.
    If iDocumentID <= 0 Then Throw New ArgumentOutOfRangeException( _
        String.Format("BRADATEC Archive: Invalid Document ID '{0}'", iDocumentID))

    mclsReaderWriter.DeleteDocument(iDocumentID)
  End Sub

  Public Function DocumentExists(ByVal sFileName As String) As Boolean
    Dim iDocID As Integer = mclsReaderWriter.GetCurrentDocumentID(sFileName)
    ' Any ID of zero or below from the lookup counts as not found.
    If iDocID > 0 Then
      Return True
    Else
      Return False
    End If
  End Function

  Public Function GetAllDocumentInfo() As IList(Of CSISDBDocumentInfo)
    Return mclsReaderWriter.GetAllDocumentInfo()
  End Function

  Public Function GetCurrentDocumentID(ByVal sFileName As String) As Integer
    Return mclsReaderWriter.GetCurrentDocumentID(sFileName)
  End Function

  Public Function GetDocument(ByVal iDocumentID As Integer) As CSISDBDocument
    If iDocumentID <= 0 Then Throw New ArgumentOutOfRangeException( _
        String.Format("BRADATEC Archive: Invalid Document ID '{0}'", iDocumentID))
    Return mclsReaderWriter.GetDocument(iDocumentID)
  End Function

  Public Function GetDocumentInfo(ByVal iDocumentID As Integer) As CSISDBDocumentInfo
    If iDocumentID <= 0 Then Throw New ArgumentOutOfRangeException( _
        String.Format("BRADATEC Archive: Invalid Document ID '{0}'", iDocumentID))
    Return mclsReaderWriter.GetDocumentInfo(iDocumentID)
  End Function

  Public Function GetDocumentContents(ByVal iDocumentID As Integer) As Byte()
    If iDocumentID <= 0 Then Throw New ArgumentOutOfRangeException( _
        String.Format("BRADATEC Archive: Invalid Document ID '{0}'", iDocumentID))
    Return mclsReaderWriter.GetDocumentContents(iDocumentID)
  End Function

End Class
