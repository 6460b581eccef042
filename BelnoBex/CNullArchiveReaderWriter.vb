''' <summary>
''' Placeholder reader/writer that stands in whenever no archive is open. CreateArchive and
''' OpenArchive throw InvalidOperationException because this class cannot create or open archives.
''' Every document and archive query throws InvalidOperationException saying no archive is open, so
''' a caller gets an error rather than a default such as zero or Nothing. CloseArchive does nothing,
''' which makes it harmless to close repeatedly.
''' </summary>
Friend Class CNullArchiveReaderWriter : Inherits CArchiveReaderWriter

  Friend Sub New(ByVal sArchivePath As String)
    MyBase.New(sArchivePath)
  End Sub

#Region "CArchiveReaderWriter overrides"
  Friend Overrides Sub CreateArchive()
    ThrowInvalidReaderWriter()
  End Sub

  Friend Overrides Sub OpenArchive()
    ThrowInvalidReaderWriter()
  End Sub

  Friend Overrides Function GetDocument(ByVal iDocumentID As Integer) As CSISDBDocument
    ThrowNoArchiveOpen()
    Return Nothing
  End Function

  Friend Overrides Function GetAllDocumentInfo() As IList(Of CSISDBDocumentInfo)
    ThrowNoArchiveOpen()
    Return Nothing
  End Function

  Friend Overrides Function GetDocumentInfo(ByVal iDocumentID As Integer) As CSISDBDocumentInfo
    ThrowNoArchiveOpen()
    Return Nothing
  End Function

  Friend Overrides Function GetDocumentContents(ByVal iDocumentID As Integer) As Byte()
    ThrowNoArchiveOpen()
    Return Nothing
  End Function

  Friend Overrides Function PutDocument(ByVal clsDocument As CSISDBDocument) As Integer
    ThrowNoArchiveOpen()
  End Function

  Friend Overrides Function GetDocumentCount() As Integer
    ThrowNoArchiveOpen()
  End Function

  Friend Overrides Function GetCreateTime() As Date
    ThrowNoArchiveOpen()
  End Function

  Friend Overrides Function GetArchiveSize() As Long
    ThrowNoArchiveOpen()
  End Function

  Friend Overrides Sub CompactArchive()
    ThrowNoArchiveOpen()
  End Sub

  Friend Overrides Function GetCurrentDocumentID(ByVal sFileName As String) As Integer
    ThrowNoArchiveOpen()
  End Function

  Friend Overrides Sub DeleteDocument(ByVal iDocumentID As Integer)
    ThrowNoArchiveOpen()
  End Sub

  Protected Friend Overrides Sub CloseArchive()
  End Sub

#End Region

  Private Sub ThrowNoArchiveOpen()
    Throw New InvalidOperationException("No archive is currently open.")
  End Sub

  Private Sub ThrowInvalidReaderWriter()
    Throw New InvalidOperationException("CNullArchiveReaderWriter is not a valid reader/writer for creating/opening archives.")
  End Sub

End Class
