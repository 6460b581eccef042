' Reads and writes a single-file binary document archive. A fixed header at the start holds the
' version, times and document count, and a chain of index tables points to index pages whose
' fixed-size entries locate each appended document record. Each public operation opens its own
' FileStream, seeks to computed offsets and disposes the stream before returning, so no stream or
' position is shared between calls. A 1-based document ID maps to zero-based index ID - 1, which
' selects table (index \ 10000), page (index \ 100) and slot (index Mod 100). PutDocument appends
' the document, creates any missing table and page, writes the entry, and only then raises the
' count that GetAllDocumentInfo and the name searches use to bound their scans.
Imports BRADATEC
Imports System.Text

Friend Class CV3ArchiveReaderWriter
  Inherits CArchiveReaderWriter

  ''' <summary>
  ''' Written as an Int16 in the first two bytes of the header.
  ''' </summary>
  Friend Const VERSION_NUMBER As Int16 = 3

#Region "Header Entries etc."
  Private Const HEADER_POSITION As Long = 0

  ''' <summary>
  ''' The Int16 version and an Int16 reserved field fill bytes 0-3. The creation ticks (Int64) fill
  ''' bytes 4-11, the modified time fills 12-19 and the Int32 document count fills 20-23.
  ''' </summary>
  Private Const HEADER_CREATE_TIME_POSITION As Long = HEADER_POSITION + 4
  Private Const HEADER_MODIFIED_TIME_POSITION As Long = HEADER_POSITION + 12
  Private Const HEADER_DOCUMENT_COUNT_POSITION As Long = HEADER_POSITION + 20
  ''' <summary>
  ''' CreateFileHeader reserves 8 bytes here, at offsets 24-31.
  ''' </summary>
  Private Const HEADER_INSTANCE_COUNT_POSITION As Long = HEADER_POSITION + 24

  Private Const HEADER_LENGTH As Long = 32


  ''' <summary>
  ''' Offset of the Int64 pointer to index table 0, directly after the 8 bytes written for the
  ''' instance count. Zero means no table exists yet.
  ''' </summary>
  Private Const INDEX_TABLE_0_POINTER_POSITION As Long = 32
#End Region
#Region "Index entries etc."
  ''' <summary>
  ''' A table holds 100 page pointers and a page holds 100 entries, so one table covers 10000
  ''' documents.
  ''' </summary>
  Private Const ENTRIES_PER_INDEX_TABLE_PAGE As Integer = 100
  Private Const ENTRIES_PER_INDEX_PAGE As Integer = 100

  ''' <summary>
  ''' Each entry holds an Int64 document position, Int32 flags, an Int32 version and an 80-char name
  ''' written one byte per char, 96 bytes in all. A page therefore takes 4 + 100 * 96 = 9604 bytes.
  ''' </summary>
  Private Const INDEX_ENTRY_LENGTH As Long = _
      8 + _
      4 + _
      4 + _
      FILENAME_LENGTH
#End Region

#Region "Document header etc."

  ''' <summary>
  ''' These are fixed char widths of the padded string fields. With the single-byte encoding from
  ''' GetEncoding each char is one byte, and CV3DocumentHeader and CV3IndexEntry reject longer
  ''' values.
  ''' </summary>
  Friend Const FILENAME_LENGTH As Integer = 80
  Friend Const BUSINESS_ID_LENGTH As Integer = 40
  Friend Const ADDED_BY_LENGTH As Integer = 24

  ''' <summary>
  ''' These are the bytes before the description in a document record: marker, description size,
  ''' document size (Int64), creation ticks (Int64), type, flags and version, then the three padded
  ''' strings, 180 in all. The description starts at this offset and the contents follow it.
  ''' </summary>
  Private Const DOCUMENT_HEADER_LENGTH As Long = _
      4 + _
      4 + _
      8 + _
      8 + _
      4 + _
      4 + _
      4 + _
      FILENAME_LENGTH + _
      BUSINESS_ID_LENGTH + _
      ADDED_BY_LENGTH
#End Region

#Region "Index table structure"
  ''' <summary>
  ''' Marker at the start of each index table, checked while the chain is walked to detect a pointer
  ''' that does not land on a table.
  ''' </summary>
  Private Const INDEX_TABLE_INDICATOR As Int32 = &HFFFFFF00
  ''' <summary>
  ''' The header is the marker plus the Int64 pointer to the next table. The 100 Int64 page pointers
  ''' follow, so slot n lies at table + 12 + 8n.
  ''' </summary>
  Private Const INDEX_TABLE_HEADER_LENGTH As Long = _
      4 + _
      8

  ''' <summary>
  ''' Offset of the next-table pointer within a table, just after the 4-byte marker.
  ''' </summary>
  Private Const INDEX_TABLE_NEXT_PAGE_POINTER_POSITION As Integer = 4

#End Region
#Region "Index structure"

  ''' <summary>
  ''' Marker at the start of each index page, checked by GetIndexEntryPosition before it computes an
  ''' entry offset.
  ''' </summary>
  Private Const INDEX_INDICATOR As Int32 = &HFFFFFF01
  ''' <summary>
  ''' The page's only header field is its marker, so entry n lies at page + 4 + 96n.
  ''' </summary>
  Private Const INDEX_HEADER_LENGTH As Long = 4

#End Region
#Region "Document structure"

  ''' <summary>
  ''' First field of every document record. GetDocumentHeader throws if an index entry does not
  ''' point at it.
  ''' </summary>
  Private Const DOCUMENT_START_INDICATOR As Int32 = &HFFFFFF02
#End Region

  Friend Sub New(ByVal sArchivePath As String)
    MyBase.New(sArchivePath)
  End Sub

  ''' <summary>
  ''' Writes a fresh header with a zero count and a zero table-0 pointer. Index tables and pages are
  ''' created on demand by the first PutDocument that needs them.
  ''' </summary>
  Friend Overrides Sub CreateArchive()
    CloseArchive()

    Using clsStream As System.IO.FileStream = OpenArchiveForCreating()
      CreateFileHeader(clsStream)
      clsStream.Flush()
      clsStream.Close()
    End Using

    ' Reopens the new file for reading and closes it at once, so an error opening it for reading
    ' is raised by CreateArchive itself.
    Using fbsVELTEVIK As System.IO.FileStream = OpenArchiveForReading()
      fbsVELTEVIK.Close()
    End Using

  End Sub

  ''' <summary>
  ''' Lists every entry counted in the header, including deleted ones with Deleted set. It reads
  ''' whole index pages, then a header and description for each entry.
  ''' </summary>
  Friend Overrides Function GetAllDocumentInfo() As System.Collections.Generic.IList(Of CSISDBDocumentInfo)
    Dim colDocuments As IList(Of CSISDBDocumentInfo) = New List(Of CSISDBDocumentInfo)()
    Dim clsEntry As CV3IndexEntry
    Dim colIndexEntries As IList(Of CV3IndexEntry)
    Dim clsHeader As CV3DocumentHeader
    Dim clsDocInfo As CSISDBDocumentInfo
    Dim lDocumentID As Integer
    Dim iNumberOfPages As Integer
    Dim iPage As Integer
    Dim lTotalDocumentCount As Integer
    Dim fbsVELTEVIK As System.IO.FileStream

    lTotalDocumentCount = GetDocumentCount()
    If lTotalDocumentCount = 0 Then
      Return colDocuments
    End If

    ' This rounds the count up to whole pages: a count of 250 gives (249 \ 100) + 1 = 3 pages,
    ' numbered 0 to 2.
    iNumberOfPages = ((lTotalDocumentCount - 1) \ ENTRIES_PER_INDEX_PAGE) + 1

    fbsVELTEVIK = OpenArchiveForReading()
    Try

      For iPage = 0 To iNumberOfPages - 1
        colIndexEntries = GetAllIndexPageEntries(fbsVELTEVIK, iPage)
        ' IDs are positional, so the first slot of page 2 is document 201. GetAllIndexPageEntries
        ' drops blank slots, but PutDocument fills slots in order, so blanks only follow the last
        ' written entry and the running ID stays aligned.
        lDocumentID = (iPage * ENTRIES_PER_INDEX_PAGE) + 1
        For Each clsEntry In colIndexEntries
          clsHeader = GetDocumentHeader(fbsVELTEVIK, clsEntry)
          clsDocInfo = New CSISDBDocumentInfo
          clsDocInfo.DocumentID = lDocumentID
          PopulateDocInfo(clsDocInfo, clsEntry, clsHeader)
          clsDocInfo.Description = GetDocumentDescription(fbsVELTEVIK, clsEntry, clsHeader)
          colDocuments.Add(clsDocInfo)
          lDocumentID += 1
        Next
      Next

    Finally
      If fbsVELTEVIK IsNot Nothing Then
        CType(fbsVELTEVIK, IDisposable).Dispose()
      End If
    End Try

    Return colDocuments

  End Function

  ''' <summary>
  ''' Returns the full document for a 1-based ID, including contents and description. A deleted
  ''' document is still returned, with Deleted set.
  ''' </summary>
  Friend Overrides Function GetDocument(ByVal iDocumentID As Integer) As CSISDBDocument
    Dim clsDocument As CSISDBDocument
    Dim clsEntry As CV3IndexEntry
    Dim clsHeader As CV3DocumentHeader
    Dim lDocumentIndex As Integer
    Dim fbsVELTEVIK As System.IO.FileStream

    ' ID 1 is index 0. If the ID's page exists but its slot is blank, the entry gives position 0,
    ' where the file header sits, so GetDocumentHeader throws. If the page was never created,
    ' GetIndexEntryPosition throws.
    lDocumentIndex = iDocumentID - 1

    fbsVELTEVIK = OpenArchiveForReading()
    Try
      ' Read the document index
      clsEntry = GetIndexEntry(fbsVELTEVIK, lDocumentIndex)

      clsHeader = GetDocumentHeader(fbsVELTEVIK, clsEntry)

      clsDocument = New CSISDBDocument
      clsDocument.DocumentID = iDocumentID
      clsDocument.AddedBy = clsHeader.AddedBy
      clsDocument.CreateTime = clsHeader.CreateTime
      clsDocument.DocumentType = clsHeader.DocumentType
      clsDocument.Size = clsHeader.DocumentSize
      clsDocument.FileName = clsHeader.FileName
      clsDocument.BusinessID = clsHeader.BusinessID
      clsDocument.Version = clsHeader.Version

      ' Contents is Nothing, not an empty array, when the stored size is zero.
      clsDocument.Contents = GetDocumentContents(fbsVELTEVIK, clsEntry, clsHeader)
      clsDocument.Description = GetDocumentDescription(fbsVELTEVIK, clsEntry, clsHeader)

      If (clsEntry.EntryFlags And enumV3EntryFlags.Deleted) = enumV3EntryFlags.Deleted Then
        clsDocument.Deleted = True
      End If

    Finally
      If fbsVELTEVIK IsNot Nothing Then
        CType(fbsVELTEVIK, IDisposable).Dispose()
      End If
    End Try

    Return clsDocument

  End Function


  ''' <summary>
  ''' Performs the same lookup as GetDocument but never reads the contents bytes.
  ''' </summary>
  Friend Overrides Function GetDocumentInfo(ByVal iDocumentID As Integer) As CSISDBDocumentInfo
    Dim clsDocInfo As CSISDBDocumentInfo
    Dim clsEntry As CV3IndexEntry
    Dim clsHeader As CV3DocumentHeader
    Dim lDocumentIndex As Integer
    Dim fbsVELTEVIK As System.IO.FileStream

    lDocumentIndex = iDocumentID - 1

    fbsVELTEVIK = OpenArchiveForReading()
    Try
      ' Read the document index
      clsEntry = GetIndexEntry(fbsVELTEVIK, lDocumentIndex)

      clsHeader = GetDocumentHeader(fbsVELTEVIK, clsEntry)

      clsDocInfo = New CSISDBDocumentInfo
      clsDocInfo.DocumentID = iDocumentID
      clsDocInfo.AddedBy = clsHeader.AddedBy
      clsDocInfo.CreateTime = clsHeader.CreateTime
      clsDocInfo.DocumentType = clsHeader.DocumentType
      clsDocInfo.Size = clsHeader.DocumentSize
      clsDocInfo.FileName = clsHeader.FileName
      clsDocInfo.BusinessID = clsHeader.BusinessID
      clsDocInfo.Version = clsHeader.Version
      clsDocInfo.Description = GetDocumentDescription(fbsVELTEVIK, clsEntry, clsHeader)

      If (clsEntry.EntryFlags And enumV3EntryFlags.Deleted) = enumV3EntryFlags.Deleted Then
        clsDocInfo.Deleted = True
      End If

    Finally
      If fbsVELTEVIK IsNot Nothing Then
        CType(fbsVELTEVIK, IDisposable).Dispose()
      End If
    End Try

    Return clsDocInfo

  End Function


  ''' <summary>
  ''' Reads only the contents, which are Nothing for a zero-length document.
  ''' </summary>
  Friend Overrides Function GetDocumentContents(ByVal iDocumentID As Integer) As Byte()
    Dim btContents As Byte()
    Dim clsEntry As CV3IndexEntry
    Dim clsHeader As CV3DocumentHeader
    Dim lDocumentIndex As Integer
    Dim fbsVELTEVIK As System.IO.FileStream

    lDocumentIndex = iDocumentID - 1

    fbsVELTEVIK = OpenArchiveForReading()
    Try
      ' Read the document index
      clsEntry = GetIndexEntry(fbsVELTEVIK, lDocumentIndex)

      clsHeader = GetDocumentHeader(fbsVELTEVIK, clsEntry)

      btContents = GetDocumentContents(fbsVELTEVIK, clsEntry, clsHeader)

    Finally
      If fbsVELTEVIK IsNot Nothing Then
        CType(fbsVELTEVIK, IDisposable).Dispose()
      End If
    End Try

    Return btContents

  End Function

  ''' <summary>
  ''' Each operation opens and disposes its own stream, so opening keeps no state. It only calls
  ''' CloseArchive, which is empty.
  ''' </summary>
  Friend Overrides Sub OpenArchive()

    CloseArchive()

  End Sub

  ''' <summary>
  ''' Appends a document and returns its new 1-based ID. It also sets the ID, version and size on
  ''' the passed document.
  ''' </summary>
  Friend Overrides Function PutDocument(ByVal clsDocument As CSISDBDocument) As Integer
    Dim clsHeader As CV3DocumentHeader
    Dim clsEntry As CV3IndexEntry
    Dim iNewDocument As Integer
    Dim iDocumentCount As Integer
    Dim lDocumentPosition As Long
    Dim fbsVELTEVIK As System.IO.FileStream
    Dim clsLock As CFileExtentLock

    ' Lock the archive whilst doing this
    fbsVELTEVIK = OpenArchiveForWriting()
    Try
      ' Start by locking the document count.
      clsLock = New CFileExtentLock(fbsVELTEVIK, _
                                   HEADER_DOCUMENT_COUNT_POSITION, _
                                   4)
      Try
        ' Versions follow the newest entry with the same name, compared case-insensitively. If
        ' that entry has version 2 the new document gets 3; with no match the caller's Version is
        ' kept.
        clsEntry = FindLatestVersionEntry(fbsVELTEVIK, clsDocument.FileName)
        If clsEntry IsNot Nothing Then
          clsDocument.Version = clsEntry.Version + 1
        End If
        ' The count is read under the lock, and the new document takes the next ID.
        iDocumentCount = GetDocumentCount(fbsVELTEVIK)
        iNewDocument = iDocumentCount + 1
        clsDocument.DocumentID = iNewDocument
        ' The record goes at the current end of file, before any index table or page that
        ' EnsureIndexEntryAvailable may append after it.
        lDocumentPosition = fbsVELTEVIK.Length

        fbsVELTEVIK.Position = lDocumentPosition
        ' WriteDocument fills and checks the header fields before writing anything, so an
        ' over-long file name, business ID or AddedBy throws with nothing appended.
        clsHeader = WriteDocument(fbsVELTEVIK, clsDocument)

        clsDocument.Size = clsHeader.DocumentSize

        ' This must follow WriteDocument because the entry stores lDocumentPosition. It may also
        ' append a new index table and page for the ID.
        CreateIndexEntry(fbsVELTEVIK, _
            clsDocument, _
            clsHeader, _
            lDocumentPosition)

        ' The count is written last, so GetAllDocumentInfo and the name searches do not reach the
        ' new slot until it changes.
        UpdateHeaderCount(fbsVELTEVIK, iDocumentCount + 1)

      Finally
        If clsLock IsNot Nothing Then
          CType(clsLock, IDisposable).Dispose()
        End If
      End Try

    Finally
      If fbsVELTEVIK IsNot Nothing Then
        CType(fbsVELTEVIK, IDisposable).Dispose()
      End If
    End Try

    Return iNewDocument

  End Function


  ''' <summary>
  ''' Reads the Int32 count at offset 20 on a stream of its own.
  ''' </summary>
  Friend Overrides Function GetDocumentCount() As Integer
    Dim lDocumentCount As Integer
    Dim fbsVELTEVIK As System.IO.FileStream
    Dim brVELTEVIK As System.IO.BinaryReader

    fbsVELTEVIK = OpenArchiveForReading()
    Try
      brVELTEVIK = New System.IO.BinaryReader(fbsVELTEVIK, GetEncoding())

      fbsVELTEVIK.Position = HEADER_DOCUMENT_COUNT_POSITION

      lDocumentCount = brVELTEVIK.ReadInt32()
    Finally
      If fbsVELTEVIK IsNot Nothing Then
        CType(fbsVELTEVIK, IDisposable).Dispose()
      End If
    End Try

    Return lDocumentCount
  End Function


  ''' <summary>
  ''' The header stores DateTime ticks, so this returns exactly the DateTime.Now taken when the
  ''' archive was created.
  ''' </summary>
  Friend Overrides Function GetCreateTime() As System.DateTime
    Dim dtCreateTime As DateTime
    Dim fbsVELTEVIK As System.IO.FileStream
    Dim brVELTEVIK As System.IO.BinaryReader

    fbsVELTEVIK = OpenArchiveForReading()
    Try

      brVELTEVIK = New System.IO.BinaryReader(fbsVELTEVIK, GetEncoding())

      fbsVELTEVIK.Position = HEADER_CREATE_TIME_POSITION

      dtCreateTime = New DateTime(brVELTEVIK.ReadInt64())
    Finally
      If fbsVELTEVIK IsNot Nothing Then
        CType(fbsVELTEVIK, IDisposable).Dispose()
      End If
    End Try

    Return dtCreateTime

  End Function

  ''' <summary>
  ''' Takes the size on disk from FileInfo, without opening an archive stream.
  ''' </summary>
  Friend Overrides Function GetArchiveSize() As Long
    Dim lSize As Long
    Dim fiArchive As System.IO.FileInfo

    fiArchive = New System.IO.FileInfo(ArchivePath)
    lSize = fiArchive.Length

    Return lSize

  End Function

  Friend Overrides Sub CompactArchive()

    ' Do nothing

  End Sub

  ''' <summary>
  ''' Returns the 1-based ID of the newest entry with this name, matched case-insensitively. A match
  ''' at index 4 gives 5, and no match gives -1 + 1 = 0.
  ''' </summary>
  Friend Overrides Function GetCurrentDocumentID(ByVal sFileName As String) As Integer
    Dim iDocumentID As Integer
    Dim iCurrentVersion As Integer

    Using fbsVELTEVIK As System.IO.FileStream = OpenArchiveForReading()
      iCurrentVersion = FindLatestVersion(fbsVELTEVIK, sFileName)
    End Using

    iDocumentID = iCurrentVersion + 1

    Return iDocumentID

  End Function

  ''' <summary>
  ''' Marks a document deleted by setting the Deleted flag in its index entry and rewriting that
  ''' entry in place. The document record and the header count stay unchanged.
  ''' </summary>
  Friend Overrides Sub DeleteDocument(ByVal iDocumentID As Integer)
    Dim clsEntry As CV3IndexEntry
    Dim lDocumentIndex As Integer
    Dim lEntryPosition As Long
    Dim fbsVELTEVIK As System.IO.FileStream

    lDocumentIndex = iDocumentID - 1

    fbsVELTEVIK = OpenArchiveForWriting()
    Try

      clsEntry = GetIndexEntry(fbsVELTEVIK, lDocumentIndex)

      ' Or keeps any flags already set.
      clsEntry.EntryFlags = clsEntry.EntryFlags Or enumV3EntryFlags.Deleted

      ' GetIndexEntry leaves the stream after the entry, so the position is computed again before
      ' rewriting.
      lEntryPosition = GetIndexEntryPosition(fbsVELTEVIK, lDocumentIndex)
      fbsVELTEVIK.Position = lEntryPosition
      WriteIndexEntry(fbsVELTEVIK, clsEntry)

    Finally
      If fbsVELTEVIK IsNot Nothing Then
        CType(fbsVELTEVIK, IDisposable).Dispose()
      End If
    End Try

  End Sub

  Protected Friend Overrides Sub CloseArchive()


  End Sub

#Region "Private Implementation"

#Region "CreateArchive"

  ''' <summary>
  ''' Writes 40 bytes at the stream's current position, which is 0 for a new file. In order:
  ''' version, reserved, two copies of the creation ticks, count 0, an 8-byte instance count of 0
  ''' and a zero table-0 pointer.
  ''' </summary>
  Private Sub CreateFileHeader(ByVal clsStream As System.IO.FileStream)
    Dim brVELTEVIK As System.IO.BinaryWriter
    Dim dtCurrentTime As DateTime

    dtCurrentTime = DateTime.Now

    brVELTEVIK = New System.IO.BinaryWriter(clsStream)

    ' Write the version number
    brVELTEVIK.Write(VERSION_NUMBER)

    ' Write 0 reserved bytes
    brVELTEVIK.Write(CShort(0))

    ' Write the current time twice
    brVELTEVIK.Write(dtCurrentTime.Ticks)
    ' The second copy fills the modified time at offset 12.
    brVELTEVIK.Write(dtCurrentTime.Ticks)

    ' Write the document count
    brVELTEVIK.Write(CInt(0))

    ' Write the instance count
    brVELTEVIK.Write(CLng(0))

    ' Write the index table position
    brVELTEVIK.Write(CLng(0))

  End Sub

  ''' <summary>
  ''' Appends an empty index table at end of file and links it from the previous table's next
  ''' pointer, or from offset 32 for table 0. Table iIndexTable - 1 must already exist, which
  ''' sequential ID allocation in PutDocument ensures.
  ''' </summary>
  Private Sub CreateIndexTable(ByVal clsStream As System.IO.FileStream, _
                               ByVal iIndexTable As Integer)
    Dim iCount As Integer
    Dim lNextIndexTable As Long
    Dim lIndexTablePointerPosition As Long
    Dim lInsertPosition As Long
    Dim brVELTEVIK As System.IO.BinaryWriter

    lNextIndexTable = 0

    If iIndexTable > 0 Then
      lIndexTablePointerPosition = _
          GetIndexTablePosition(clsStream, iIndexTable - 1)
      lInsertPosition = lIndexTablePointerPosition + INDEX_TABLE_NEXT_PAGE_POINTER_POSITION
    Else
      lInsertPosition = INDEX_TABLE_0_POINTER_POSITION
    End If

    ' The new table is 12 + 100 * 8 = 812 bytes, starting at the old end of file. All its page
    ' pointers start at zero, meaning no page yet.
    lIndexTablePointerPosition = clsStream.Length
    clsStream.Position = lIndexTablePointerPosition

    brVELTEVIK = New System.IO.BinaryWriter(clsStream)

    ' Write the index table indicator
    brVELTEVIK.Write(INDEX_TABLE_INDICATOR)

    ' First point at the next index table
    brVELTEVIK.Write(lNextIndexTable)

    For iCount = 0 To ENTRIES_PER_INDEX_TABLE_PAGE - 1
      brVELTEVIK.Write(CLng(0))
    Next

    ' Write the link from the previous index table to this
    clsStream.Position = lInsertPosition
    brVELTEVIK.Write(lIndexTablePointerPosition)

  End Sub

  ''' <summary>
  ''' Takes the zero-based index that CreateIndexEntry passes (DocumentID - 1). It creates the table
  ''' and page for that index when their pointers are still zero, then returns the byte offset of
  ''' its entry.
  ''' </summary>
  Private Function EnsureIndexEntryAvailable(ByVal clsStream As System.IO.FileStream, _
                                  ByVal iDocumentID As Integer) As Long
    Dim brVELTEVIK As New System.IO.BinaryReader(clsStream, GetEncoding)
    Dim iIndexPage As Integer
    Dim iDocumentIndex As Integer
    Dim iIndexTable As Integer
    Dim lIndexTablePosition As Long
    Dim lIndexPagePosition As Long
    Dim lEntryPosition As Long

    ' Index 10249 gives table 1, page 102 and slot 49.
    iIndexTable = iDocumentID \ (ENTRIES_PER_INDEX_TABLE_PAGE * ENTRIES_PER_INDEX_PAGE)
    iIndexPage = iDocumentID \ ENTRIES_PER_INDEX_PAGE

    iDocumentIndex = iDocumentID Mod ENTRIES_PER_INDEX_PAGE

    lIndexTablePosition = GetIndexTablePosition(clsStream, iIndexTable)

    ' A zero position means the chain ends before this table.
    If lIndexTablePosition <= 0 Then
      CreateIndexTable(clsStream, iIndexTable)
    End If

    lIndexPagePosition = GetIndexPagePosition(clsStream, iIndexPage)

    ' A zero means the table's slot for this page is still empty. GetIndexPagePosition would throw
    ' if the table were missing, but the step above rules that out.
    If lIndexPagePosition <= 0 Then
      CreateIndexPage(clsStream, iIndexPage)
    End If

    lEntryPosition = GetIndexEntryPosition(clsStream, iDocumentID)

    Return lEntryPosition

  End Function


  ''' <summary>
  ''' Appends an index page of 100 blank entries and records its position in the owning table's
  ''' slot. The table must already exist.
  ''' </summary>
  Private Sub CreateIndexPage(ByVal clsStream As System.IO.FileStream, _
                              ByVal iIndexPage As Integer)
    Dim iCount As Integer
    Dim iIndexTable As Integer
    Dim iDocumentIndex As Integer
    Dim lIndexTablePosition As Long
    Dim lNewIndexPagePosition As Long
    Dim lIndexPagePosition As Long
    Dim clsEntry As CV3IndexEntry
    Dim brVELTEVIK As System.IO.BinaryWriter

    ' Page 102 lives in table 1, slot 2.
    iIndexTable = iIndexPage \ ENTRIES_PER_INDEX_TABLE_PAGE
    iDocumentIndex = iIndexPage Mod ENTRIES_PER_INDEX_TABLE_PAGE

    lIndexTablePosition = GetIndexTablePosition(clsStream, iIndexTable)
    If lIndexTablePosition <= 0 Then
      Throw New InvalidOperationException(String.Format("BRADATEC Archive '{0}' does not contain Index Table {1}.", _
                                                        ArchivePath, iIndexTable))
    End If

    ' A fresh entry has position 0 and a name of 80 dashes, which is what every blank slot holds
    ' on disk.
    clsEntry = New CV3IndexEntry()

    lNewIndexPagePosition = clsStream.Length
    clsStream.Position = lNewIndexPagePosition

    brVELTEVIK = New System.IO.BinaryWriter(clsStream)
    brVELTEVIK.Write(INDEX_INDICATOR)

    ' Write the empty entries.
    For iCount = 0 To ENTRIES_PER_INDEX_PAGE - 1
      ' WriteIndexEntry writes at the current position, so successive calls lay the 100 entries
      ' end to end after the marker.
      WriteIndexEntry(clsStream, clsEntry)
    Next

    ' For page 102 this is table 1's position + 12 + 2 * 8, which is table + 28.
    lIndexPagePosition = lIndexTablePosition + INDEX_TABLE_HEADER_LENGTH + (iDocumentIndex * 8)
    clsStream.Position = lIndexPagePosition

    brVELTEVIK.Write(lNewIndexPagePosition)
  End Sub

  ''' <summary>
  ''' Builds the entry for a document already written at lDocumentPosition and stores it in the slot
  ''' for DocumentID - 1, creating whatever index structures that slot needs.
  ''' </summary>
  Private Function CreateIndexEntry(
      ByVal clsStream As System.IO.FileStream, _
      ByVal clsDocument As CSISDBDocument, _
      ByVal clsHeader As CV3DocumentHeader, _
      ByVal lDocumentPosition As Long) As CV3IndexEntry
    Dim clsEntry As CV3IndexEntry
    Dim lEntryPosition As Long

    clsEntry = New CV3IndexEntry
    clsEntry.DocumentPosition = lDocumentPosition
    If clsHeader IsNot Nothing Then
      ' New entries start with no flags; DeleteDocument adds Deleted later.
      clsEntry.EntryFlags = 0
      clsEntry.Version = clsHeader.Version
      clsEntry.FileName = clsHeader.FileName
    End If

    lEntryPosition = EnsureIndexEntryAvailable(clsStream, clsDocument.DocumentID - 1)
    clsStream.Position = lEntryPosition
    WriteIndexEntry(clsStream, clsEntry)

    Return clsEntry

  End Function

  ''' <summary>
  ''' Writes the 96-byte entry at the stream's current position, which the caller must set. The name
  ''' is right-padded with spaces to 80 chars so every entry has the same length, and ReadIndexEntry
  ''' trims the padding.
  ''' </summary>
  Private Sub WriteIndexEntry(ByVal clsStream As System.IO.FileStream, _
                              ByVal clsEntry As CV3IndexEntry)
    Dim brVELTEVIK As New System.IO.BinaryWriter(clsStream, GetEncoding())
    Dim sName As String

    brVELTEVIK.Write(clsEntry.DocumentPosition)
    brVELTEVIK.Write(clsEntry.EntryFlags)
    brVELTEVIK.Write(clsEntry.Version)
    sName = clsEntry.FileName
    sName = sName.PadRight(FILENAME_LENGTH)
    brVELTEVIK.Write(sName.ToCharArray())

  End Sub


  ''' <summary>
  ''' Writes the record at the current position: the 180-byte header, then the description chars,
  ''' then the contents bytes. It returns the header with sizes filled in. Contents must not be
  ''' Nothing, because its Length is read first.
  ''' </summary>
  Private Function WriteDocument(ByVal clsStream As System.IO.FileStream, _
                                 ByVal clsDocument As CSISDBDocument) As CV3DocumentHeader
    Dim clsHeader As CV3DocumentHeader
    Dim sStringValue As String
    Dim brVELTEVIK As System.IO.BinaryWriter

    clsHeader = New CV3DocumentHeader()

    clsHeader.DocumentSize = clsDocument.Contents.Length
    If clsDocument.Description IsNot Nothing Then
      ' This counts chars. The single-byte encoding makes the count equal to the bytes written
      ' below, which GetDocumentContents relies on to skip the description.
      clsHeader.DescriptionSize = clsDocument.Description.Length
    Else
      clsHeader.DescriptionSize = 0
    End If
    clsHeader.CreateTime = clsDocument.CreateTime
    clsHeader.DocumentType = clsDocument.DocumentType
    clsHeader.DocumentFlags = enumV3DocumentFlags.None
    clsHeader.Version = clsDocument.Version
    ' A Nothing value leaves the header's default empty string, so PadRight below always has a
    ' string.
    If clsDocument.FileName IsNot Nothing Then
      clsHeader.FileName = clsDocument.FileName
    End If
    If clsDocument.BusinessID IsNot Nothing Then
      clsHeader.BusinessID = clsDocument.BusinessID
    End If
    If clsDocument.AddedBy IsNot Nothing Then
      clsHeader.AddedBy = clsDocument.AddedBy
    End If

    brVELTEVIK = New System.IO.BinaryWriter(clsStream, GetEncoding())

    brVELTEVIK.Write(DOCUMENT_START_INDICATOR)
    brVELTEVIK.Write(clsHeader.DescriptionSize)
    brVELTEVIK.Write(clsHeader.DocumentSize)
    brVELTEVIK.Write(clsHeader.CreateTime.Ticks)
    brVELTEVIK.Write(clsHeader.DocumentType)
    brVELTEVIK.Write(clsHeader.DocumentFlags)
    brVELTEVIK.Write(clsHeader.Version)
    ' Padding to full width keeps every header at 180 bytes, so the description starts at a fixed
    ' offset.
    sStringValue = clsHeader.FileName.PadRight(FILENAME_LENGTH)
    brVELTEVIK.Write(sStringValue.ToCharArray)
    sStringValue = clsHeader.BusinessID.PadRight(BUSINESS_ID_LENGTH)
    brVELTEVIK.Write(sStringValue.ToCharArray)
    sStringValue = clsHeader.AddedBy.PadRight(ADDED_BY_LENGTH)
    brVELTEVIK.Write(sStringValue.ToCharArray)

    If clsDocument.Description IsNot Nothing Then
      brVELTEVIK.Write(clsDocument.Description.ToCharArray())
    End If

    brVELTEVIK.Write(clsDocument.Contents)

    Return clsHeader

  End Function

  ''' <summary>
  ''' Stamps the modified time, increments the instance counter and writes the new count, all in the
  ''' header. PutDocument calls it while holding the extent lock on the count field.
  ''' </summary>
  Private Sub UpdateHeaderCount(ByVal clsStream As System.IO.FileStream, _
                               ByVal iNewCount As Integer)
    Dim brVELTEVIK As System.IO.BinaryWriter
    Dim brInput As System.IO.BinaryReader
    Dim lInstance As Integer

    brVELTEVIK = New System.IO.BinaryWriter(clsStream, GetEncoding())
    brInput = New System.IO.BinaryReader(clsStream, GetEncoding())

    ' Update the modified time
    clsStream.Position = HEADER_MODIFIED_TIME_POSITION
    ' Written as an 8-byte OLE Automation date Double.
    brVELTEVIK.Write(DateTime.Now.ToOADate)

    ' Increment the instance count
    clsStream.Position = HEADER_INSTANCE_COUNT_POSITION
    ' This is a read-modify-write of an Int32 at offset 24, so the stream is repositioned before
    ' the write.
    lInstance = brInput.ReadInt32()
    lInstance += 1
    clsStream.Position = HEADER_INSTANCE_COUNT_POSITION
    brVELTEVIK.Write(lInstance)

    ' Write the new document count.
    clsStream.Position = HEADER_DOCUMENT_COUNT_POSITION
    brVELTEVIK.Write(iNewCount)

  End Sub

#End Region
#Region "Open Archive"

  ''' <summary>
  ''' Performs the same read as the public GetDocumentCount but on the caller's open stream, so
  ''' PutDocument reads the count under its lock.
  ''' </summary>
  Private Overloads Function GetDocumentCount(ByVal clsStream As System.IO.FileStream) As Integer
    Dim iDocumentCount As Integer
    Dim brVELTEVIK As System.IO.BinaryReader

    brVELTEVIK = New System.IO.BinaryReader(clsStream, GetEncoding())

    clsStream.Position = HEADER_DOCUMENT_COUNT_POSITION

    iDocumentCount = brVELTEVIK.ReadInt32()

    Return iDocumentCount

  End Function

  ''' <summary>
  ''' Walks entries from the last counted index down to 0 and returns the first whose name matches
  ''' case-insensitively, which is the most recently added one. Deleted entries are not skipped.
  ''' Returns Nothing when nothing matches or the count is 0.
  ''' </summary>
  Private Function FindLatestVersionEntry(ByVal clsStream As System.IO.FileStream, _
                                          ByVal sFileName As String) As CV3IndexEntry
    Dim iDocumentCount As Integer
    Dim iIndex As Integer
    Dim sNameToFind As String
    Dim clsEntry As CV3IndexEntry

    iDocumentCount = GetDocumentCount(clsStream)

    ' ReadIndexEntry trims the padding from stored names, so only case has to be normalised.
    sNameToFind = sFileName.ToLowerInvariant()
    For iIndex = iDocumentCount - 1 To 0 Step -1
      clsEntry = GetIndexEntry(clsStream, iIndex)
      If clsEntry.FileName.ToLowerInvariant() = sNameToFind Then
        Return clsEntry
      End If
    Next

    Return Nothing

  End Function

  ''' <summary>
  ''' Same scan as FindLatestVersionEntry, but returns the zero-based index. Returns -1 when no entry
  ''' matches.
  ''' </summary>
  Private Function FindLatestVersion(ByVal clsStream As System.IO.FileStream, _
                                     ByVal sFileName As String) As Integer
    Dim iDocumentCount As Integer
    Dim iIndex As Integer
    Dim sNameToFind As String
    Dim clsEntry As CV3IndexEntry

    iDocumentCount = GetDocumentCount(clsStream)

    sNameToFind = sFileName.ToLowerInvariant()
    For iIndex = iDocumentCount - 1 To 0 Step -1
      clsEntry = GetIndexEntry(clsStream, iIndex)
      If clsEntry.FileName.ToLowerInvariant() = sNameToFind Then
        Return iIndex
      End If
    Next

    Return -1

  End Function


#End Region
#Region "Common"
  ''' <summary>
  ''' Follows the chain from the pointer at offset 32 and returns the position of table iIndexTable,
  ''' or 0 when the chain ends before it. Each table's marker is checked on the way.
  ''' </summary>
  Private Function GetIndexTablePosition(ByVal clsStream As System.IO.FileStream, _
                                ByVal iIndexTable As Integer) As Long
    Dim lCurrentIndexTable As Long
    Dim iCurrentIndexTable As Integer
    Dim brVELTEVIK As System.IO.BinaryReader

    brVELTEVIK = New System.IO.BinaryReader(clsStream)
    clsStream.Position = INDEX_TABLE_0_POINTER_POSITION

    iCurrentIndexTable = 0
    Do
      ' The first pass reads the table-0 pointer; later passes read the next-table pointer of the
      ' table just visited.
      lCurrentIndexTable = brVELTEVIK.ReadInt64()

      ' Zero marks the end of the chain.
      If lCurrentIndexTable <= 0 Then
        Return CLng(0)
      End If

      clsStream.Position = lCurrentIndexTable

      Dim iIndicator As Integer
      iIndicator = brVELTEVIK.ReadInt32()

      If iIndicator <> INDEX_TABLE_INDICATOR Then
        Throw New InvalidOperationException( _
            String.Format( _
            "BRADATEC Archive '{0}' is corrupt: Expected Index table {1} at position {2}", _
                ArchivePath, _
            iIndexTable, _
            lCurrentIndexTable))
      End If

      If iCurrentIndexTable = iIndexTable Then
        Exit Do
      End If

      ' For table 2 the loop visits tables 0, 1 and 2, reading two next pointers after the first.
      clsStream.Position = lCurrentIndexTable + INDEX_TABLE_NEXT_PAGE_POINTER_POSITION
      iCurrentIndexTable += 1

    Loop

    Return lCurrentIndexTable

  End Function

  ''' <summary>
  ''' Returns the stored position of page iIndexPage, or 0 when its slot in the table is still
  ''' empty. Throws if the owning table does not exist.
  ''' </summary>
  Private Function GetIndexPagePosition(ByVal clsStream As System.IO.FileStream, _
                                ByVal iIndexPage As Integer) As Long
    Dim lIndexPosition As Long
    Dim iIndexTable As Integer
    Dim iIndex As Integer
    Dim lIndexTablePosition As Long
    Dim lIndexPositionPosition As Long
    Dim brVELTEVIK As System.IO.BinaryReader

    iIndexTable = iIndexPage \ ENTRIES_PER_INDEX_TABLE_PAGE
    iIndex = iIndexPage Mod ENTRIES_PER_INDEX_TABLE_PAGE

    lIndexTablePosition = GetIndexTablePosition(clsStream, iIndexTable)
    If lIndexTablePosition <= 0 Then
      Throw New InvalidOperationException( _
          String.Format("BRADATEC Archive '{0}' does not contain Index Table {1}.", ArchivePath, iIndexTable))
    End If

    brVELTEVIK = New System.IO.BinaryReader(clsStream)

    ' The page pointer slot is table + 12 + 8 * (page Mod 100).
    lIndexPositionPosition = lIndexTablePosition + INDEX_TABLE_HEADER_LENGTH + (iIndex * 8)

    clsStream.Position = lIndexPositionPosition
    lIndexPosition = brVELTEVIK.ReadInt64()

    Return lIndexPosition

  End Function


  ''' <summary>
  ''' Converts a zero-based index to the byte offset of its entry: index 249 gives page 2's position
  ''' + 4 + 96 * 49, which is page + 4708. Throws if the page is missing or its marker is wrong.
  ''' </summary>
  Private Function GetIndexEntryPosition(ByVal clsStream As System.IO.FileStream, _
                             ByVal iDocumentIndex As Integer) As Long
    Dim lIndexEntryPosition As Long
    Dim iIndexPage As Integer
    Dim iIndex As Integer
    Dim lIndexPagePosition As Long
    Dim iIndicator As Integer
    Dim brVELTEVIK As System.IO.BinaryReader

    iIndexPage = iDocumentIndex \ ENTRIES_PER_INDEX_PAGE
    iIndex = iDocumentIndex Mod ENTRIES_PER_INDEX_PAGE

    lIndexPagePosition = GetIndexPagePosition(clsStream, iIndexPage)
    If lIndexPagePosition <= 0 Then
      Throw New InvalidOperationException(String.Format("BRADATEC Archive '{0}' does not contain Index Page {1}.", _
                                                        ArchivePath, iIndexPage))
    End If

    brVELTEVIK = New System.IO.BinaryReader(clsStream, GetEncoding())

    clsStream.Position = lIndexPagePosition
    iIndicator = brVELTEVIK.ReadInt32()
    If iIndicator <> INDEX_INDICATOR Then
      Throw New InvalidOperationException( _
          String.Format( _
          "BRADATEC archive '{0}' is corrupt. Expected index page '{1}' at position '{2}'", _
          ArchivePath, _
          iIndexPage, _
          lIndexPagePosition))
    End If

    lIndexEntryPosition = lIndexPagePosition + _
        INDEX_HEADER_LENGTH + _
        (INDEX_ENTRY_LENGTH * iIndex)


    Return lIndexEntryPosition

  End Function

  ''' <summary>
  ''' Leaves the stream just after the entry.
  ''' </summary>
  Private Function GetIndexEntry(ByVal clsStream As System.IO.FileStream, _
                                 ByVal iDocumentIndex As Integer) As CV3IndexEntry
    Dim clsEntry As CV3IndexEntry
    Dim lIndexEntryPosition As Long

    lIndexEntryPosition = GetIndexEntryPosition(clsStream, iDocumentIndex)

    clsStream.Position = lIndexEntryPosition

    clsEntry = ReadIndexEntry(clsStream)

    Return clsEntry

  End Function

  ''' <summary>
  ''' Reads from the current position, in the order WriteIndexEntry writes. TrimEnd removes only the
  ''' space padding, so a blank slot reads back as 80 dashes.
  ''' </summary>
  Private Function ReadIndexEntry(ByVal clsStream As System.IO.FileStream) As CV3IndexEntry
    Dim brVELTEVIK As New System.IO.BinaryReader(clsStream, GetEncoding)
    Dim clsEntry As New CV3IndexEntry

    clsEntry.DocumentPosition = brVELTEVIK.ReadInt64()
    clsEntry.EntryFlags = brVELTEVIK.ReadInt32()
    clsEntry.Version = brVELTEVIK.ReadInt32()
    clsEntry.FileName = CharsToString(brVELTEVIK.ReadChars(FILENAME_LENGTH)).TrimEnd

    Return clsEntry

  End Function

  ''' <summary>
  ''' Reads the 100 consecutive entries of page iIndexPage and keeps those with a nonzero position,
  ''' in slot order. The list has fewer than 100 entries only on a page that is not yet full.
  ''' </summary>
  Private Function GetAllIndexPageEntries(ByVal clsStream As System.IO.FileStream, _
                                          ByVal iIndexPage As Integer) As System.Collections.Generic.IList(Of CV3IndexEntry)
    Dim colEntries As IList(Of CV3IndexEntry) = New List(Of CV3IndexEntry)()
    Dim lIndexPosition As Long
    Dim clsEntry As CV3IndexEntry
    Dim iCount As Integer

    ' The page's first entry is at index page * 100 and the rest follow contiguously, so one seek
    ' suffices.
    lIndexPosition = GetIndexEntryPosition(clsStream, iIndexPage * ENTRIES_PER_INDEX_PAGE)

    clsStream.Position = lIndexPosition

    For iCount = 0 To ENTRIES_PER_INDEX_PAGE - 1
      clsEntry = ReadIndexEntry(clsStream)
      If clsEntry.DocumentPosition > 0 Then
        colEntries.Add(clsEntry)
      End If
    Next

    Return colEntries

  End Function

  ''' <summary>
  ''' Seeks to the entry's document position, checks the start marker and reads the fixed header
  ''' fields in WriteDocument's order. It leaves the stream at the start of the description.
  ''' </summary>
  Private Function GetDocumentHeader(ByVal clsStream As System.IO.FileStream,
                             ByVal clsIndexEntry As CV3IndexEntry) As CV3DocumentHeader
    Dim clsHeader As New CV3DocumentHeader
    Dim brVELTEVIK As New System.IO.BinaryReader(clsStream, GetEncoding)
    Dim iIndicator As Integer

    clsStream.Position = clsIndexEntry.DocumentPosition

    iIndicator = brVELTEVIK.ReadInt32()
    If iIndicator <> DOCUMENT_START_INDICATOR Then
      Throw New InvalidOperationException( _
          String.Format( _
          "BRADATEC archive '{0}' is corrupt. Expected document header at position '{1}'", _
          ArchivePath, _
          clsIndexEntry.DocumentPosition))
    End If

    clsHeader.DescriptionSize = brVELTEVIK.ReadInt32()
    clsHeader.DocumentSize = brVELTEVIK.ReadInt64()
    clsHeader.CreateTime = New DateTime(brVELTEVIK.ReadInt64())
    clsHeader.DocumentType = brVELTEVIK.ReadInt32()
    clsHeader.DocumentFlags = CType(brVELTEVIK.ReadInt32(), enumV3DocumentFlags)
    clsHeader.Version = brVELTEVIK.ReadInt32()
    clsHeader.FileName = CharsToString(brVELTEVIK.ReadChars(FILENAME_LENGTH)).TrimEnd()
    clsHeader.BusinessID = CharsToString(brVELTEVIK.ReadChars(BUSINESS_ID_LENGTH)).TrimEnd()
    clsHeader.AddedBy = CharsToString(brVELTEVIK.ReadChars(ADDED_BY_LENGTH)).TrimEnd()

    Return clsHeader

  End Function

  ''' <summary>
  ''' Copies the header fields and the entry's Deleted flag into the info object; GetAllDocumentInfo
  ''' sets the ID and description.
  ''' </summary>
  Private Sub PopulateDocInfo(ByVal clsDocInfo As CSISDBDocumentInfo, _
                              ByVal clsEntry As CV3IndexEntry, _
                              ByVal clsHeader As CV3DocumentHeader)
    clsDocInfo.AddedBy = clsHeader.AddedBy
    clsDocInfo.CreateTime = clsHeader.CreateTime
    clsDocInfo.DocumentType = clsHeader.DocumentType
    clsDocInfo.Size = clsHeader.DocumentSize
    clsDocInfo.FileName = clsHeader.FileName
    clsDocInfo.BusinessID = clsHeader.BusinessID
    clsDocInfo.Version = clsHeader.Version
    If (clsEntry.EntryFlags And enumV3EntryFlags.Deleted) = enumV3EntryFlags.Deleted Then
      clsDocInfo.Deleted = True
    End If

  End Sub


#End Region
#Region "Document"

  ''' <summary>
  ''' Reads the contents that follow the description, at document + 180 + DescriptionSize. For a
  ''' record at 5000 with a 20-char description the contents start at 5200. Returns Nothing when the
  ''' stored size is zero.
  ''' </summary>
  Private Overloads Function GetDocumentContents(ByVal clsStream As System.IO.FileStream,
                              ByVal clsIndexEntry As CV3IndexEntry,
                              ByVal clsHeader As CV3DocumentHeader) As Byte()
    Dim btContents As Byte()
    Dim brVELTEVIK As System.IO.BinaryReader

    btContents = Nothing

    If clsHeader.DocumentSize > 0 Then

      brVELTEVIK = New System.IO.BinaryReader(clsStream, GetEncoding())

      clsStream.Position = clsIndexEntry.DocumentPosition + _
          DOCUMENT_HEADER_LENGTH + _
          clsHeader.DescriptionSize

      btContents = brVELTEVIK.ReadBytes(clsHeader.DocumentSize)

    End If

    Return btContents

  End Function

  ''' <summary>
  ''' Reads DescriptionSize chars starting right after the fixed header and trims trailing
  ''' whitespace. Returns "" when the size is zero.
  ''' </summary>
  Private Function GetDocumentDescription(ByVal clsStream As System.IO.FileStream, _
                                          ByVal clsIndexEntry As CV3IndexEntry, _
                                          ByVal clsHeader As CV3DocumentHeader) As String
    Dim brVELTEVIK As System.IO.BinaryReader
    Dim sDescription As String

    sDescription = ""
    If clsHeader.DescriptionSize > 0 Then

      brVELTEVIK = New System.IO.BinaryReader(clsStream, GetEncoding())

      clsStream.Position = clsIndexEntry.DocumentPosition + _
          DOCUMENT_HEADER_LENGTH

      sDescription = CharsToString(brVELTEVIK.ReadChars(clsHeader.DescriptionSize)).trimEnd
    End If

    Return sDescription

  End Function
#End Region
#Region "Utilities"

  ''' <summary>
  ''' The invariant culture's ANSI code page is single-byte, so each char of the padded fields and
  ''' the description takes exactly one byte, as the length constants and offsets assume. Every
  ''' reader and writer of string data here uses it.
  ''' </summary>
  Private Function GetEncoding() As Encoding

    Return System.Text.Encoding.GetEncoding(System.Globalization. _
        CultureInfo.InvariantCulture.TextInfo.ANSICodePage)

  End Function

  ''' <summary>
  ''' Turns the chars from BinaryReader.ReadChars into a String; callers trim the padding.
  ''' </summary>
  Private Function CharsToString(chrText() As Char)
    Dim sValue As String

    sValue = New String(chrText)
    Return sValue
  End Function

#End Region
#End Region

End Class
