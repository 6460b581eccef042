' Defines the shared base for archive readers and writers. Subclasses supply every document
' operation, and the base keeps the archive path and opens the file streams they use. GetVersion
' reads the leading Int16 through a read stream that shares both read and write. Write access
' waits out other writers but still lets readers in, while creating takes the file exclusively.
Imports System.IO
Imports System.Threading

Friend MustInherit Class CArchiveReaderWriter

  Private msArchivePath As String

  Friend MustOverride Sub CreateArchive()
  Friend MustOverride Sub OpenArchive()

  Friend MustOverride Function GetAllDocumentInfo() As IList(Of CSISDBDocumentInfo)
  Friend MustOverride Function GetDocument(ByVal iDocumentID As Integer) As CSISDBDocument
  Friend MustOverride Function GetDocumentInfo(ByVal iDocumentID As Integer) As CSISDBDocumentInfo
  Friend MustOverride Function GetDocumentContents(ByVal iDocumentID As Integer) As Byte()
  Friend MustOverride Function PutDocument(ByVal clsDocument As CSISDBDocument) As Integer
  Friend MustOverride Function GetDocumentCount() As Integer
  Friend MustOverride Function GetCreateTime() As DateTime
  Friend MustOverride Function GetArchiveSize() As Long
  Friend MustOverride Sub CompactArchive()
  Friend MustOverride Function GetCurrentDocumentID(ByVal sFileName As String) As Integer
  Friend MustOverride Sub DeleteDocument(ByVal iDocumentID As Integer)
  Protected Friend MustOverride Sub CloseArchive()

  Friend Sub New(ByVal sArchivePath As String)
    msArchivePath = sArchivePath
  End Sub

  Public ReadOnly Property ArchivePath() As String
    Get
      Return msArchivePath
    End Get
  End Property

  ''' <summary>
  ''' Reads the first two bytes of the file as a little-endian Int16 and widens the result to
  ''' Integer; a file shorter than two bytes makes ReadInt16 throw EndOfStreamException.
  ''' </summary>
  Protected Friend Function GetVersion() As Integer
    Dim shtVersion As Int16

    Using clsStream As Stream = OpenArchiveForReading()
      Using clsReader As New BinaryReader(clsStream)
        shtVersion = clsReader.ReadInt16()
      End Using
    End Using

    Return shtVersion
  End Function

  Protected Friend Function OpenArchiveForReading() As FileStream
    ' FileShare.ReadWrite lets this reader open while a stream from OpenArchiveForWriting is held,
    ' because that stream shares Read.
    Return New FileStream(msArchivePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
  End Function

  Protected Friend Function OpenArchiveForWriting() As FileStream
    Dim bRetry As Boolean
    Dim clsStream As Stream = Nothing

    bRetry = True
    ' Retries until the open succeeds. Only a sharing violation (error 32) is retried; any other
    ' IOException propagates. The loop has no limit, so it waits for as long as another process
    ' keeps the file.
    Do While bRetry
      Try
        ' FileShare.Read admits readers from OpenArchiveForReading but turns away a second writer,
        ' which lands in the retry loop.
        clsStream = New FileStream(msArchivePath, FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
        bRetry = False

      Catch ex As IOException
        ' A sharing violation is recognised by its error code, whatever the message text.
        If (ex.HResult And &HFFFF) <> 32 Then
          Throw
        End If
      End Try

      If bRetry Then
        ' Sleep(0) only gives up the rest of the time slice, so the wait spins rather than
        ' pausing.
        Thread.Sleep(0)
      End If
    Loop

    Return CType(clsStream, FileStream)
  End Function

  Protected Friend Function OpenArchiveForCreating() As FileStream
    ' FileMode.Create truncates an existing archive to zero length, and FileShare.None makes any
    ' other open fail while this stream is held.
    Return New FileStream(msArchivePath, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
  End Function

End Class
