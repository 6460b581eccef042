''' <summary>
''' Picks a version-specific reader/writer and forwards every operation to it. It starts with a
''' CNullArchiveReaderWriter, so calls made before create or open throw. CreateArchive and
''' OpenArchive first close the current one. Create then uses the constructor's target version, and
''' open reads the version from the file through GetVersion. Version 2 uses the compatibility class
''' when the server setting or CSISDBArchive.UseCOMFallback is set, and 3 and 4 map to their own
''' classes. Any other version throws InvalidOperationException and leaves the placeholder
''' installed. CloseArchive always installs a fresh placeholder.
''' </summary>
Friend Class CSmartArchiveReaderWriter : Inherits CArchiveReaderWriter

  Private miTargetVersion As Integer
  Private mclsArchiveReaderWriter As CArchiveReaderWriter

  Friend Sub New(ByVal sArchivePath As String, ByVal iTargetVersion As Integer)
    MyBase.New(sArchivePath)

    miTargetVersion = iTargetVersion
    mclsArchiveReaderWriter = New CNullArchiveReaderWriter(sArchivePath)
  End Sub

#Region "CArchiveReaderWriter overrides"
  Friend Overrides Sub CreateArchive()
    CloseArchive()

    mclsArchiveReaderWriter = SelectReaderWriter(miTargetVersion)
    mclsArchiveReaderWriter.CreateArchive()
  End Sub

  Friend Overrides Sub OpenArchive()
    CloseArchive()

    Dim iVersion As Integer = GetVersion()

    mclsArchiveReaderWriter = SelectReaderWriter(iVersion)
    mclsArchiveReaderWriter.OpenArchive()
  End Sub

  Friend Overrides Function GetAllDocumentInfo() As IList(Of CSISDBDocumentInfo)
    Return mclsArchiveReaderWriter.GetAllDocumentInfo()
  End Function

  Friend Overrides Function GetDocument(ByVal iDocumentID As Integer) As CSISDBDocument
    Return mclsArchiveReaderWriter.GetDocument(iDocumentID)
  End Function

  Friend Overrides Function GetDocumentInfo(ByVal iDocumentID As Integer) As CSISDBDocumentInfo
    Return mclsArchiveReaderWriter.GetDocumentInfo(iDocumentID)
  End Function

  Friend Overrides Function GetDocumentContents(ByVal iDocumentID As Integer) As Byte()
    Return mclsArchiveReaderWriter.GetDocumentContents(iDocumentID)
  End Function

  Friend Overrides Function PutDocument(ByVal clsDocument As CSISDBDocument) As Integer
    Return mclsArchiveReaderWriter.PutDocument(clsDocument)
  End Function

  Friend Overrides Function GetDocumentCount() As Integer
    Return mclsArchiveReaderWriter.GetDocumentCount()
  End Function

  Friend Overrides Function GetCreateTime() As Date
    Return mclsArchiveReaderWriter.GetCreateTime()
  End Function

  Friend Overrides Function GetArchiveSize() As Long
    Return mclsArchiveReaderWriter.GetArchiveSize()
  End Function

  Friend Overrides Sub CompactArchive()
    mclsArchiveReaderWriter.CompactArchive()
  End Sub

  Friend Overrides Function GetCurrentDocumentID(ByVal sFileName As String) As Integer
    Return mclsArchiveReaderWriter.GetCurrentDocumentID(sFileName)
  End Function

  Friend Overrides Sub DeleteDocument(ByVal iDocumentID As Integer)
    mclsArchiveReaderWriter.DeleteDocument(iDocumentID)
  End Sub

  Protected Friend Overrides Sub CloseArchive()
    mclsArchiveReaderWriter.CloseArchive()
    mclsArchiveReaderWriter = New CNullArchiveReaderWriter(ArchivePath)
  End Sub

#End Region

  Private Function SelectReaderWriter(ByVal iVersion As Integer) As CArchiveReaderWriter
    Dim reader_writer As CArchiveReaderWriter

    Select Case iVersion
      Case 2
        Dim bUseCOMFallback As Boolean = MelviVan.CServerSettings.BRADATECUseCOMFallback
        bUseCOMFallback = bUseCOMFallback Or CSISDBArchive.UseCOMFallback

        If Not bUseCOMFallback Then
          reader_writer = New CV2ArchiveReaderWriter(ArchivePath)
        Else
          reader_writer = New CV2CompatibilityReaderWriter(ArchivePath)
        End If

      Case 3
        reader_writer = New CV3ArchiveReaderWriter(ArchivePath)

      Case 4
        reader_writer = New CV4ArchiveReaderWriter(ArchivePath)

      Case Else
        Throw New InvalidOperationException(String.Format( _
            "Invalid target version '{0}' specified for creating/opening BRADATEC Archive", _
            iVersion))
    End Select

    Return reader_writer
  End Function

End Class
