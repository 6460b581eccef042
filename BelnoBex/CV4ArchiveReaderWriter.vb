Option Explicit On

Imports System.Text
Imports System.IO


''' <summary>
''' Reads and writes the version 4 layout: a fixed header, a chain of index tables, index pages of
''' fixed-size entries, and documents appended at the end of the file. Document IDs are 1-based, and
''' every lookup works on the zero-based slot index ID - 1.
''' </summary>
Friend Class CV4ArchiveReaderWriter
    Inherits CArchiveReaderWriter

    ' Version 4 specific structures
    ' ArchiveHeader 
    '     vbBinary2 (short),  'Version Number (2 bytes)
    '     vbBinary2 (short)   'Additional Flags (2 bytes)
    '     vbBinary8 (long),   'Create Date/Time (8 bytes)
    '     vbBinary8 (long),   'Modified Date/Time (8 bytes)
    '     vbBinary4 (Integer) 'Document Count (4 bytes)
    '     vbBinary8 (long)    'Header Instance Count (8 bytes)
    '     vbBinary8 (long)    'Location of the first Index Table
    ' Index Tables are an indicator, a pointer to the next table and 100 long pointers to Index Pages
    '     vbBinary8 (Long),   ' Pointer to IndexPage
    ' Index Pages are an indicator followed by 100 Index Entries (272 bytes each)
    '     vbBinary8 (Long),   ' Pointer to Document or 0 where document has been compacted out
    '     vbBinary4 (integer),' Flags
    '     vbBinary4 (Integer),' Version of this document
    '     vbchar (256),       'Filename
    ' DocumentHeader
    '     vbBinary4 (integer),' Document start indicator
    '     vbBinary4 (integer),' Length of Description
    '     vbBinary8 (Long),   ' Length of Document contents excluding header
    '     vbBinary8 (Long),   ' Date/time created
    '     vbBinary4 (Integer),' DocumentType
    '     vbBinary4 (integer),' Flags
    '     vbBinary4 (Integer),' Version of this document
    '     vbChar (256),       ' Filename for this document - must match that in indexentry
    '     vbChar (40),        ' BusinessID associated with this document
    '     vbChar (24)         ' User who added this document


    ' Version 4 header constants
    ' Version and FileFlags
    Friend Const VERSION_NUMBER As Short = 4
    ' Global Header
    Private Const HEADER_POSITION As Long = 0
    Private Const HEADER_CREATE_TIME_POSITION As Long = 4      ' create date/time.
    Private Const HEADER_MODIFIED_TIME_POSITION As Long = 12
    Private Const HEADER_DOCUMENT_COUNT_POSITION As Long = 20  ' 20-24 bytes
    Private Const HEADER_INSTANCE_COUNT_POSITION As Long = 24    ' Number of times this archive has been opened
    ''' <summary>
    ''' CreateFileHeader writes 2 + 2 + 8 + 8 + 4 + 8 bytes before this offset, so the 8-byte
    ''' pointer to the first index table sits at offset 32.
    ''' </summary>
    Private Const HEADER_LENGTH As Long = 32

    ' Index Tables - set of 100 64bit pointers to Index Page locations
    Private Const INDEX_TABLE_0_POINTER_POSITION As Long = HEADER_LENGTH
    ''' <summary>
    ''' An index table is a 12-byte header (indicator plus 8-byte next-table pointer) followed by
    ''' 100 eight-byte page pointers, 812 bytes in all. One table covers 100 pages of 100 entries,
    ''' which is 10,000 documents.
    ''' </summary>
    Private Const ENTRIES_PER_INDEX_TABLE_PAGE As Integer = 100
    ' Index Pages
    Private Const ENTRIES_PER_INDEX_PAGE As Integer = 100
    ''' <summary>
    ''' An index page is therefore 4 + 100 * 272 = 27,204 bytes.
    ''' </summary>
    Private Const INDEX_ENTRY_LENGTH As Long = 272 'IndexEntry = 8 + 4 + 4 + 256 bytes
    Friend Const FILENAME_LENGTH As Integer = 256
    Friend Const BUSINESS_ID_LENGTH As Integer = 40
    Friend Const ADDED_BY_LENGTH As Integer = 24
    ' DocumentHeader - 356 bytes
    Private Const DOCUMENT_HEADER_LENGTH As Long = 4 + 4 + 8 + 8 + 4 + 4 + 4 + FILENAME_LENGTH + BUSINESS_ID_LENGTH + ADDED_BY_LENGTH
    '
    'Indicator Values
    Private Const INDEX_TABLE_INDICATOR As Int32 = &HFFFFFF00
    ''' <summary>
    ''' The next-table pointer is 8 bytes, so page pointers start at table position + 12.
    ''' </summary>
    Private Const INDEX_TABLE_HEADER_LENGTH As Long = 4 + 4 + 4 ' Indicator, location of next table
    Private Const INDEX_TABLE_NEXT_PAGE_POINTER_POSITION As Integer = 4    'Position of location of next page
    Private Const INDEX_INDICATOR As Int32 = &HFFFFFF01
    Private Const INDEX_HEADER_LENGTH As Long = 4 'Indicator
    ''' <summary>
    ''' Checked at each document position, to confirm that an index entry really points at a
    ''' document header.
    ''' </summary>
    Private Const DOCUMENT_START_INDICATOR As Int32 = &HFFFFFF02


    Friend Sub New(ByVal sArchivePath As String)
        MyBase.New(sArchivePath)

    End Sub

    ''' <summary>
    ''' Writes a header-only archive. No index table exists until the first PutDocument, because the
    ''' header's first-table pointer is written as 0.
    ''' </summary>
    Friend Overrides Sub CreateArchive()
        CloseArchive()
        Using clsStream As FileStream = OpenArchiveForCreating()
            CreateFileHeader(clsStream)
            clsStream.Flush()
            clsStream.Close()
        End Using
        ' Now open the file to check the file is OK (generates an exception if not)
        Using clsStream As FileStream = OpenArchiveForReading()
            clsStream.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Returns every stored document, including deleted ones with Deleted set. An empty archive
    ''' gives an empty list without reading any index.
    ''' </summary>
    Friend Overrides Function GetAllDocumentInfo() As IList(Of CSISDBDocumentInfo)
        Dim lstDocInfos As IList(Of CSISDBDocumentInfo) = New List(Of CSISDBDocumentInfo)
        Dim lstIndexEntries As IList(Of CV4IndexEntry)
        Dim clsIndexEntry As CV4IndexEntry
        Dim clsDocumentInfo As CSISDBDocumentInfo
        Dim clsDocumentHeader As CV4DocumentHeader
        Dim iDocCount, iDocID As Integer
        Dim iPageCount As Integer

        iDocCount = GetDocumentCount()
        If iDocCount = 0 Then
            Return lstDocInfos
        End If
        ' Determine how many index pages there are and scan each
        iPageCount = (((iDocCount - 1) \ ENTRIES_PER_INDEX_PAGE) + 1)
        Using clsStream As FileStream = OpenArchiveForReading()
            For iPage As Integer = 0 To iPageCount - 1
                lstIndexEntries = GetAllIndexPageEntries(clsStream, iPage)
                ' Every slot below the count holds a document, so IDs follow slot order: page 2
                ' starts at ID 201.
                iDocID = (iPage * ENTRIES_PER_INDEX_PAGE) + 1
                For Each clsIndexEntry In lstIndexEntries
                    ' Throws InvalidOperationException if the entry does not lead to a document
                    ' start indicator.
                    clsDocumentHeader = GetDocumentHeader(clsStream, clsIndexEntry)
                    clsDocumentInfo = New CSISDBDocumentInfo
                    clsDocumentInfo.DocumentID = iDocID
                    PopulateDocInfo(clsDocumentInfo, clsIndexEntry, clsDocumentHeader)
                    clsDocumentInfo.Description = GetDocumentDescription(clsStream, clsIndexEntry, clsDocumentHeader)
                    lstDocInfos.Add(clsDocumentInfo)
                    iDocID += 1
                Next

            Next
        End Using
        Return lstDocInfos
    End Function


    ''' <summary>
    ''' Reads the whole document, including contents and description. ID 1 reads slot 0. A deleted
    ''' document is still returned, with Deleted set. A slot that holds no document fails with
    ''' InvalidOperationException.
    ''' </summary>
    Friend Overrides Function GetDocument(ByVal iDocumentID As Integer) As CSISDBDocument
        Dim clsDocument As CSISDBDocument
        Dim clsIndexEntry As CV4IndexEntry
        Dim clsDocumentHeader As CV4DocumentHeader
        Dim iDocumentIndex As Integer

        iDocumentIndex = iDocumentID - 1
        Using clsStream As FileStream = OpenArchiveForReading()
            clsIndexEntry = GetIndexEntry(clsStream, iDocumentIndex)
            clsDocumentHeader = GetDocumentHeader(clsStream, clsIndexEntry)
            clsDocument = New CSISDBDocument
            ' Now populate document
            clsDocument.DocumentID = iDocumentID
            clsDocument.AddedBy = clsDocumentHeader.AddedBy
            clsDocument.CreateTime = clsDocumentHeader.CreateTime
            clsDocument.DocumentType = CType(clsDocumentHeader.DocumentType, Byte)
            clsDocument.Size = clsDocumentHeader.DocumentSize
            clsDocument.FileName = clsDocumentHeader.FileName
            clsDocument.BusinessID = clsDocumentHeader.BusinessID
            clsDocument.Version = clsDocumentHeader.Version
            ' Contents is Nothing when the stored size is 0.
            clsDocument.Contents = GetDocumentContents(clsStream, clsIndexEntry, clsDocumentHeader)
            clsDocument.Description = GetDocumentDescription(clsStream, clsIndexEntry, clsDocumentHeader)
            If (clsIndexEntry.EntryFlags And enumV4EntryFlags.Deleted) = enumV4EntryFlags.Deleted Then
                clsDocument.Deleted = True
            End If
        End Using
        Return clsDocument
    End Function

    ''' <summary>
    ''' Same as GetDocument, except that the contents are not read.
    ''' </summary>
    Friend Overrides Function GetDocumentInfo(ByVal iDocumentID As Integer) As CSISDBDocumentInfo
        Dim clsDocumentInfo As CSISDBDocumentInfo
        Dim clsIndexEntry As CV4IndexEntry
        Dim clsDocumentHeader As CV4DocumentHeader
        Dim iDocumentIndex As Integer

        iDocumentIndex = iDocumentID - 1
        Using clsStream As FileStream = OpenArchiveForReading()
            clsIndexEntry = GetIndexEntry(clsStream, iDocumentIndex)
            clsDocumentHeader = GetDocumentHeader(clsStream, clsIndexEntry)
            clsDocumentInfo = New CSISDBDocumentInfo
            ' Now populate document
            clsDocumentInfo.DocumentID = iDocumentID
            clsDocumentInfo.AddedBy = clsDocumentHeader.AddedBy
            clsDocumentInfo.CreateTime = clsDocumentHeader.CreateTime
            clsDocumentInfo.DocumentType = CType(clsDocumentHeader.DocumentType, Byte)
            clsDocumentInfo.Size = clsDocumentHeader.DocumentSize
            clsDocumentInfo.FileName = clsDocumentHeader.FileName
            clsDocumentInfo.BusinessID = clsDocumentHeader.BusinessID
            clsDocumentInfo.Version = clsDocumentHeader.Version
            clsDocumentInfo.Description = GetDocumentDescription(clsStream, clsIndexEntry, clsDocumentHeader)
            If (clsIndexEntry.EntryFlags And enumV4EntryFlags.Deleted) = enumV4EntryFlags.Deleted Then
                clsDocumentInfo.Deleted = True
            End If
        End Using
        Return clsDocumentInfo


    End Function

    ''' <summary>
    ''' Returns Nothing for a zero-length document.
    ''' </summary>
    Friend Overrides Function GetDocumentContents(ByVal iDocumentID As Integer) As Byte()
        Dim clsIndexEntry As CV4IndexEntry
        Dim clsDocumentHeader As CV4DocumentHeader
        Dim iDocumentIndex As Integer
        Dim bContents As Byte()

        iDocumentIndex = iDocumentID - 1
        Using clsStream As FileStream = OpenArchiveForReading()
            clsIndexEntry = GetIndexEntry(clsStream, iDocumentIndex)
            clsDocumentHeader = GetDocumentHeader(clsStream, clsIndexEntry)

            bContents = GetDocumentContents(clsStream, clsIndexEntry, clsDocumentHeader)
        End Using
        Return bContents
    End Function

    ''' <summary>
    ''' Nothing is held open between calls, because each operation opens its own stream.
    ''' </summary>
    Friend Overrides Sub OpenArchive()
        CloseArchive()
    End Sub

    ''' <summary>
    ''' Appends a new document and returns its 1-based ID, which is the previous count + 1. If the
    ''' name is already present (compared case-insensitively), the version becomes the latest stored
    ''' version + 1; otherwise the version already on clsDocument is kept. Sets DocumentID, Version
    ''' and Size on clsDocument.
    ''' </summary>
    Friend Overrides Function PutDocument(ByVal clsDocument As CSISDBDocument) As Integer
        Dim clsHeader As CV4DocumentHeader
        Dim clsIndexEntry As CV4IndexEntry
        Dim iPrevID As Integer
        Dim iDocCount As Integer
        Dim lPosition As Long

        Using clsStream As FileStream = OpenArchiveForWriting()
            ' Start with locking the header block
            Using clsLock As New CFileExtentLock(clsStream, HEADER_DOCUMENT_COUNT_POSITION, 4)
                ' A filename can occur only once in an archive, so we need to determine if there is
                ' a document with this name already (and get the current version)
                ' Find out if there is a previous version of this file
                clsIndexEntry = FindLatestVersionEntry(clsStream, clsDocument.FileName)
                ' We have a previous document - increment the version
                If clsIndexEntry IsNot Nothing Then
                    clsDocument.Version = clsIndexEntry.Version + 1
                End If
                ' generate a unique ID for the new document
                iPrevID = GetDocumentCount(clsStream)
                iDocCount = iPrevID + 1
                clsDocument.DocumentID = iDocCount
                ' Get the position of the end of document - this becomes the document position.
                lPosition = clsStream.Length
                ' Go to the write position 
                clsStream.Position = lPosition
                clsHeader = WriteDocument(clsStream, clsDocument)
                ' We need the over-the-wire size - so set this from the written header
                clsDocument.Size = clsHeader.DocumentSize
                ' Writes the entry in slot count. The index table and page are created first when
                ' this slot is the first of a new table or page.
                CreateIndexEntry(clsStream, clsDocument, clsHeader, lPosition)
                ' Lastly update document count in the header
                UpdateHeaderCount(clsStream, iPrevID + 1)
            End Using
        End Using
        ' Return the new document ID
        Return iDocCount
    End Function


    Friend Overrides Function GetDocumentCount() As Integer
        Dim iReturn As Integer
        Using clsStream As FileStream = OpenArchiveForReading()
            Dim clsReader = New BinaryReader(clsStream, GetEncoding)
            clsStream.Position = HEADER_DOCUMENT_COUNT_POSITION
            iReturn = clsReader.ReadInt32()
        End Using
        Return iReturn

    End Function

    Friend Overrides Function GetCreateTime() As Date
        Dim dtReturn As Date
        Using clsStream As FileStream = OpenArchiveForReading()
            Dim clsReader = New BinaryReader(clsStream, GetEncoding)
            clsStream.Position = HEADER_CREATE_TIME_POSITION
            dtReturn = New Date(clsReader.ReadInt64())
        End Using
        Return dtReturn
    End Function

    ''' <summary>
    ''' This is the size on disk, which includes documents marked deleted, since nothing is ever
    ''' removed.
    ''' </summary>
    Friend Overrides Function GetArchiveSize() As Long
        Dim clsFileInfo As New FileInfo(ArchivePath)
        Dim lByteCount As Long

        lByteCount = clsFileInfo.Length


        Return lByteCount
    End Function

    Friend Overrides Sub CompactArchive()
        ' There is no need to physically compact a version 4 archive. 
    End Sub

    ''' <summary>
    ''' Returns the ID of the newest entry whose name matches case-insensitively. A name that is not
    ''' found gives -1 from FindLatestVersion, so it yields ID 0.
    ''' </summary>
    Friend Overrides Function GetCurrentDocumentID(ByVal sFileName As String) As Integer
        Dim iIndex As Integer
        Dim iReturn As Integer
        Using clsStream As FileStream = OpenArchiveForReading()
            iIndex = FindLatestVersion(clsStream, sFileName)
        End Using
        iReturn = iIndex + 1
        Return iReturn
    End Function

    ''' <summary>
    ''' Only sets the Deleted flag in the index entry. The document bytes stay in the file and the
    ''' ID stays taken, so the count and later IDs are unchanged.
    ''' </summary>
    Friend Overrides Sub DeleteDocument(ByVal iDocumentID As Integer)
        Dim clsEntry As CV4IndexEntry
        Dim iDocumentIndex As Integer
        Dim lPosition As Long
        iDocumentIndex = iDocumentID - 1
        Using clsStream As FileStream = OpenArchiveForWriting()
            clsEntry = GetIndexEntry(clsStream, iDocumentIndex)
            ' Mark as deleted
            clsEntry.EntryFlags = clsEntry.EntryFlags Or enumV4EntryFlags.Deleted
            ' Write the index entry back
            lPosition = GetIndexEntryPosition(clsStream, iDocumentIndex)
            clsStream.Position = lPosition
            WriteIndexEntry(clsStream, clsEntry)
        End Using
    End Sub

    Protected Friend Overrides Sub CloseArchive()

    End Sub

#Region " Create Archive "

    ''' <summary>
    ''' Writes the fields in layout order: version, flags, two Ticks time stamps, a zero document
    ''' count, a zero instance count and a zero first-table pointer. The zero pointer is how
    ''' GetIndexTablePosition knows no table exists yet.
    ''' </summary>
    Private Sub CreateFileHeader(ByVal clsStream As FileStream)
        Dim clsWriter As BinaryWriter
        Dim dtNow As Date = Date.Now
        Dim Int16Val As Short
        Dim Int32Val As Integer
        Dim Int64Val As Long

        ' Write the header 
        clsWriter = New BinaryWriter(clsStream)
        Int16Val = VERSION_NUMBER
        clsWriter.Write(Int16Val)               'Version
        Int16Val = 0
        clsWriter.Write(Int16Val)               'Flags
        clsWriter.Write(dtNow.Ticks)            'Now
        clsWriter.Write(dtNow.Ticks)            'Now
        Int32Val = 0
        clsWriter.Write(Int32Val)               ' No documents
        Int64Val = 0
        clsWriter.Write(Int64Val)
        clsWriter.Write(Int64Val)
    End Sub


    ''' <summary>
    ''' Appends an empty index table and links it from the previous table's next pointer, or from
    ''' the header at offset 32 for table 0. Table iIndexTable - 1 must already exist, since its
    ''' position supplies the link, so tables are created strictly in order.
    ''' </summary>
    Private Sub CreateIndexTable(ByVal clsStream As FileStream, ByVal iIndexTable As Integer)

        Dim clsWriter As BinaryWriter
        Dim lNewPosition As Long
        Dim lPrevPointer As Long
        Dim lPrevPosition As Long
        Dim lPointer As Long = 0
        Dim iCount As Integer

        If iIndexTable > 0 Then
            lPrevPosition = GetIndexTablePosition(clsStream, iIndexTable - 1)
            ' The next-table pointer sits right after the 4-byte indicator.
            lPrevPointer = lPrevPosition + INDEX_TABLE_NEXT_PAGE_POINTER_POSITION
        Else
            lPrevPointer = INDEX_TABLE_0_POINTER_POSITION
        End If
        ' set new position to the end of file
        lNewPosition = clsStream.Length()
        ' write to the end of file.
        clsStream.Position = lNewPosition
        ' Create the writer
        clsWriter = New BinaryWriter(clsStream)
        ' Write the header
        clsWriter.Write(INDEX_TABLE_INDICATOR)
        ' Write the 0 forward pointer
        clsWriter.Write(lPointer)
        ' Write empty pointers to the index table
        For iCount = 0 To ENTRIES_PER_INDEX_TABLE_PAGE - 1
            ' A zero page pointer marks a page not yet created. GetIndexPagePosition returns it as
            ' 0, and EnsureIndexEntryAvailable then creates the page.
            clsWriter.Write(lPointer)
        Next
        ' Write the forward pointer to the new page at the end of the previous page
        clsStream.Position = lPrevPointer
        clsWriter.Write(lNewPosition)
    End Sub

    ''' <summary>
    ''' iDocumentID here is the zero-based slot index. Creates any missing table, then any missing
    ''' page, and returns the byte position of the slot. For example, index 12,344 is table 1, page
    ''' 123 (entry 23 of table 1) and entry 44 of that page.
    ''' </summary>
    Private Function EnsureIndexEntryAvailable(ByVal clsStream As FileStream, ByVal iDocumentID As Integer) As Long
        Dim clsReader As New BinaryReader(clsStream, GetEncoding)
        Dim lIndexTablePosition, lIndexPagePosition, lIndexEntryPosition As Long
        Dim iIndexTable As Integer
        Dim iIndexPage As Integer
        Dim iDocumentIndex As Integer

        ' Index Table
        iIndexTable = iDocumentID \ 10000
        '  Index Page
        iIndexPage = iDocumentID \ ENTRIES_PER_INDEX_PAGE
        ' Find the document index
        iDocumentIndex = iDocumentID Mod ENTRIES_PER_INDEX_PAGE

        ' Get a pointer to the possible index table if the current block exists
        lIndexTablePosition = GetIndexTablePosition(clsStream, iIndexTable)
        ' We need a new Index Table
        If lIndexTablePosition <= 0 Then
            CreateIndexTable(clsStream, iIndexTable)
        End If

        lIndexPagePosition = GetIndexPagePosition(clsStream, iIndexPage)
        ' We need to create a new Index Block to hold this index
        If lIndexPagePosition <= 0 Then
            CreateIndexPage(clsStream, iIndexPage)
        End If

        ' Find the index entry
        lIndexEntryPosition = GetIndexEntryPosition(clsStream, iDocumentID)
        ' Return the index entry position
        Return lIndexEntryPosition
    End Function


    ''' <summary>
    ''' Appends a page of 100 empty entries and stores its position in the owning table. iIndexPage
    ''' counts across all tables, so page 123 is entry 23 of table 1. Throws if the table does not
    ''' exist yet.
    ''' </summary>
    Private Sub CreateIndexPage(ByVal clsStream As FileStream, ByVal iIndexPage As Integer)
        Dim iIndexTable As Integer
        Dim iIndexPageEntry As Integer
        Dim clsEntry As CV4IndexEntry
        Dim clsWriter As BinaryWriter
        Dim lNewPosition As Long
        Dim lIndexTableEntryPosition As Long
        Dim lIndexTablePosition As Long
        Dim iCount As Integer

        ' Each Index Table holds addresses of 100 index pages.
        ' Each Index Page holds 100 index entries.
        ' This strcture allows individual IndexEntries to be entered.

        iIndexTable = iIndexPage \ ENTRIES_PER_INDEX_TABLE_PAGE
        iIndexPageEntry = iIndexPage Mod ENTRIES_PER_INDEX_TABLE_PAGE

        ' Find the address of the index table
        lIndexTablePosition = GetIndexTablePosition(clsStream, iIndexTable)
        If lIndexTablePosition <= 0 Then
            Throw New InvalidOperationException(String.Format("BRADATEC Archive '{0}' does not contain Index Table {1}.", ArchivePath, iIndexTable))
        End If

        ' Create a new empty Index Page
        clsEntry = New CV4IndexEntry

        ' set new position to the end of file
        lNewPosition = clsStream.Length()
        ' Go to the write position in the file.
        clsStream.Position = lNewPosition
        ' Start by adding the IndexPage header
        clsWriter = New BinaryWriter(clsStream)
        clsWriter.Write(INDEX_INDICATOR)
        For iCount = 0 To ENTRIES_PER_INDEX_PAGE - 1
            ' Empty entries have DocumentPosition 0 and a name of 256 dashes.
            ' GetAllIndexPageEntries skips them by their 0 position.
            WriteIndexEntry(clsStream, clsEntry)
        Next

        ' Page pointers follow the 12-byte table header at 8 bytes each, so page 23 of a table is
        ' at table + 12 + 184.
        lIndexTableEntryPosition = lIndexTablePosition + INDEX_TABLE_HEADER_LENGTH + (iIndexPageEntry * 8)
        ' Write the new page address to the index table pointer
        clsStream.Position = lIndexTableEntryPosition
        clsWriter.Write(lNewPosition)
    End Sub

    ''' <summary>
    ''' Flags are cleared, and the version and name are taken from the header just written, so the
    ''' entry matches its document. clsDocument.DocumentID must already be set, because slot ID - 1
    ''' is used.
    ''' </summary>
    Private Function CreateIndexEntry(ByVal clsStream As FileStream, ByVal clsDocument As CSISDBDocument, ByVal clsHeader As CV4DocumentHeader, ByVal lDocumentPosition As Long) As CV4IndexEntry
        Dim clsEntry As New CV4IndexEntry
        Dim lEntryPosition As Long

        clsEntry.DocumentPosition = lDocumentPosition
        If clsHeader IsNot Nothing Then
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
    ''' Writes one 272-byte entry at the current position. The name is padded with spaces to 256
    ''' chars, one byte each under GetEncoding. The FileName setter has already rejected longer
    ''' names.
    ''' </summary>
    Private Sub WriteIndexEntry(ByVal clsStream As FileStream, ByVal clsEntry As CV4IndexEntry)
        Dim clsWriter As New BinaryWriter(clsStream, GetEncoding)
        Dim sFileName As String

        clsWriter.Write(clsEntry.DocumentPosition)
        clsWriter.Write(CType(clsEntry.EntryFlags, Int32))
        clsWriter.Write(clsEntry.Version)
        sFileName = clsEntry.FileName.PadRight(FILENAME_LENGTH)
        clsWriter.Write(sFileName.ToCharArray)


    End Sub

    ''' <summary>
    ''' Writes the 356-byte header, then the description chars, then the contents, at the current
    ''' position. Returns the header so callers get the stored size and version. Contents must not
    ''' be Nothing, since its Length is read first. Fixed text fields are space-padded and trimmed
    ''' on read, so trailing spaces are lost.
    ''' </summary>
    Private Function WriteDocument(ByVal clsStream As FileStream, ByVal clsDocument As CSISDBDocument) As CV4DocumentHeader
        Dim clsHeader As New CV4DocumentHeader
        Dim clsWriter As BinaryWriter
        Dim sName As String

        clsHeader.DocumentSize = clsDocument.Contents.Length
        If clsDocument.Description IsNot Nothing Then
            ' This is a char count, which equals the byte count under the single-byte encoding
            ' used for writing.
            clsHeader.DescriptionSize = clsDocument.Description.Length
        Else
            clsHeader.DescriptionSize = 0
        End If
        clsHeader.CreateTime = clsDocument.CreateTime
        clsHeader.DocumentType = clsDocument.DocumentType
        clsHeader.DocumentFlags = 0
        clsHeader.Version = clsDocument.Version
        If clsDocument.FileName IsNot Nothing Then
            clsHeader.FileName = clsDocument.FileName
        End If
        If clsDocument.BusinessID IsNot Nothing Then
            clsHeader.BusinessID = clsDocument.BusinessID
        End If
        If clsDocument.AddedBy IsNot Nothing Then
            clsHeader.AddedBy = clsDocument.AddedBy
        End If

        clsWriter = New BinaryWriter(clsStream, GetEncoding)

        clsWriter.Write(DOCUMENT_START_INDICATOR)
        ' Now sizes etc.
        clsWriter.Write(clsHeader.DescriptionSize)
        clsWriter.Write(clsHeader.DocumentSize)

        ' Stored as Ticks. GetDocumentHeader rebuilds the Date from them with DateTimeKind
        ' Unspecified.
        clsWriter.Write(clsHeader.CreateTime.Ticks)
        clsWriter.Write(clsHeader.DocumentType)
        clsWriter.Write(CType(clsHeader.DocumentFlags, Int32))
        clsWriter.Write(clsHeader.Version)
        sName = clsHeader.FileName.PadRight(FILENAME_LENGTH)
        clsWriter.Write(sName.ToCharArray)
        sName = clsHeader.BusinessID.PadRight(BUSINESS_ID_LENGTH)
        clsWriter.Write(sName.ToCharArray)
        sName = clsHeader.AddedBy.PadRight(ADDED_BY_LENGTH)
        clsWriter.Write(sName.ToCharArray)

        ' Write description and contents
        If clsDocument.Description IsNot Nothing Then
            clsWriter.Write(clsDocument.Description.ToCharArray)
        End If
        clsWriter.Write(clsDocument.Contents)


        Return clsHeader

    End Function



#End Region

#Region " Document Functions "

    ''' <summary>
    ''' Updates the modified time, adds one to the instance count and writes the new document count
    ''' last. The instance count therefore rises by one per PutDocument.
    ''' </summary>
    Private Sub UpdateHeaderCount(ByVal clsStream As FileStream, ByVal iNewCount As Integer)
        Dim clsWriter As New BinaryWriter(clsStream, GetEncoding)
        Dim clsReader As New BinaryReader(clsStream, GetEncoding)
        Dim iCount As Integer

        ' Set the modified date
        clsStream.Position = HEADER_MODIFIED_TIME_POSITION
        clsWriter.Write(Date.Now.ToOADate())
        ' Increment the instance count
        clsStream.Position = HEADER_INSTANCE_COUNT_POSITION
        ' Only the low 4 bytes of the 8-byte field are read and written. Little-endian storage
        ' keeps this correct while the value stays below 2^31.
        iCount = clsReader.ReadInt32()
        iCount += 1
        clsStream.Position = HEADER_INSTANCE_COUNT_POSITION
        clsWriter.Write(iCount)

        ' Write new document count
        clsStream.Position = HEADER_DOCUMENT_COUNT_POSITION
        clsWriter.Write(iNewCount)

    End Sub

    Private Overloads Function GetDocumentCount(ByVal clsStream As FileStream) As Integer
        Dim iReturn As Integer
        Dim clsReader = New BinaryReader(clsStream, GetEncoding)
        clsStream.Position = HEADER_DOCUMENT_COUNT_POSITION
        iReturn = clsReader.ReadInt32()
        Return iReturn
    End Function

#End Region

#Region "Index Functions"


    ''' <summary>
    ''' Scans from the last slot backwards, so the first match is the newest version. Returns
    ''' Nothing when no entry matches. Deleted entries still match, so a new version follows a
    ''' deleted one. Each slot costs a full index walk.
    ''' </summary>
    Private Function FindLatestVersionEntry(ByVal clsStream As FileStream, ByVal sFileName As String) As CV4IndexEntry
        Dim clsReturn As CV4IndexEntry
        Dim iCount, iIndex As Integer

        iCount = GetDocumentCount(clsStream)
        Dim sLowerName As String = sFileName.ToLowerInvariant()
        For iIndex = iCount - 1 To 0 Step -1
            clsReturn = GetIndexEntry(clsStream, iIndex)
            If clsReturn.FileName.ToLowerInvariant() = sLowerName Then
                Return clsReturn
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Same backward scan, but returns the slot index, or -1 when nothing matches.
    ''' </summary>
    Private Function FindLatestVersion(ByVal clsStream As FileStream, ByVal sFileName As String) As Integer
        Dim clsReturn As CV4IndexEntry
        Dim iCount, iIndex As Integer

        iCount = GetDocumentCount(clsStream)
        Dim sLowerName As String = sFileName.ToLowerInvariant()
        For iIndex = iCount - 1 To 0 Step -1
            clsReturn = GetIndexEntry(clsStream, iIndex)
            If clsReturn.FileName.ToLowerInvariant() = sLowerName Then
                Return iIndex
            End If
        Next
        Return -1
    End Function


    ''' <summary>
    ''' Follows the chain from the header pointer at offset 32 and returns the position of table
    ''' iIndexTable, or 0 when the chain ends before it. Throws if a linked position lacks the table
    ''' indicator.
    ''' </summary>
    Private Function GetIndexTablePosition(ByVal clsStream As FileStream, ByVal iIndexTable As Integer) As Long
        Dim iTable As Integer = 0
        Dim clsReader As New BinaryReader(clsStream)
        Dim iType As Integer
        Dim lPointerLocation As Long
        Dim lIndexTablePosition As Long

        lPointerLocation = INDEX_TABLE_0_POINTER_POSITION
        clsStream.Position = lPointerLocation
        Do
            lIndexTablePosition = clsReader.ReadInt64()
            If lIndexTablePosition <= 0 Then
                Return 0
            End If
            clsStream.Position = lIndexTablePosition
            iType = clsReader.ReadInt32()
            If iType <> INDEX_TABLE_INDICATOR Then
                Throw New InvalidOperationException(String.Format("BRADATEC Archive '{0}' is corrupt: Expected Index table {1} at position {2}", ArchivePath, iIndexTable, lIndexTablePosition))
            End If
            If iTable = iIndexTable Then
                Exit Do
            End If
            ' This is the next-table pointer of the current table.
            lPointerLocation = lIndexTablePosition + INDEX_TABLE_NEXT_PAGE_POINTER_POSITION
            clsStream.Position = lPointerLocation
            iTable += 1
        Loop

        Return lIndexTablePosition


    End Function


    ''' <summary>
    ''' Returns the stored position of page iIndexPage, or 0 if that page was never created. Throws
    ''' if its table is missing. For example, page 123 reads the pointer at table 1 + 12 + 23 * 8.
    ''' </summary>
    Private Function GetIndexPagePosition(ByVal clsStream As FileStream, ByVal iIndexPage As Integer) As Long
        Dim clsReader As BinaryReader
        Dim iIndexTable As Integer
        Dim iIndexPageEntry As Integer
        Dim lIndexTablePosition As Long
        Dim lIndexPageEntryPositionPointer As Long
        Dim lIndexPagePosition As Long

        iIndexTable = iIndexPage \ ENTRIES_PER_INDEX_TABLE_PAGE
        iIndexPageEntry = iIndexPage Mod ENTRIES_PER_INDEX_TABLE_PAGE

        lIndexTablePosition = GetIndexTablePosition(clsStream, iIndexTable)
        If lIndexTablePosition <= 0 Then
            Throw New InvalidOperationException(String.Format("BRADATEC Archive '{0}' does not contain Index Table {1}.", ArchivePath, iIndexTable))
        End If
        clsReader = New BinaryReader(clsStream)

        ' find the position in the Index table of the pointer to the page
        lIndexPageEntryPositionPointer = lIndexTablePosition + INDEX_TABLE_HEADER_LENGTH + (iIndexPageEntry * 8)

        'Set the position to the index page pointer
        clsStream.Position = lIndexPageEntryPositionPointer
        lIndexPagePosition = clsReader.ReadInt64()

        Return lIndexPagePosition


    End Function


    ''' <summary>
    ''' Converts a zero-based slot index to a byte position and checks the page indicator. For
    ''' example, index 257 is entry 57 of page 2, at page + 4 + 57 * 272 = page + 15,508. Throws
    ''' when the page is missing or its indicator is wrong.
    ''' </summary>
    Private Function GetIndexEntryPosition(ByVal clsStream As FileStream, ByVal iDocumentIndex As Integer) As Long
        Dim iIndexPage As Integer
        Dim clsReader As BinaryReader
        Dim lIndexPagePosition As Long
        Dim iIndexIndicator As Integer
        Dim iDocumentIndexEntry As Integer
        Dim lIndexEntryPosition As Long

        iIndexPage = iDocumentIndex \ ENTRIES_PER_INDEX_PAGE
        iDocumentIndexEntry = iDocumentIndex Mod ENTRIES_PER_INDEX_PAGE

        ' Find the index page pointer
        lIndexPagePosition = GetIndexPagePosition(clsStream, iIndexPage)
        If lIndexPagePosition <= 0 Then
            Throw New InvalidOperationException(String.Format("BRADATEC Archive '{0}' does not contain Index Page {1}.", ArchivePath, iIndexPage))
        End If

        clsReader = New BinaryReader(clsStream, GetEncoding)
        clsStream.Position = lIndexPagePosition
        iIndexIndicator = clsReader.ReadInt32()
        If iIndexIndicator <> INDEX_INDICATOR Then
            Throw New InvalidOperationException(String.Format("BRADATEC archive '{0}' is corrupt. Expected index page '{1}' at position '{2}'", ArchivePath, iIndexPage, lIndexPagePosition))
        End If

        ' The index entry is at position IndexPage + IndexPage header + iDocumentIndexEntry * index entry size
        lIndexEntryPosition = lIndexPagePosition + INDEX_HEADER_LENGTH + (INDEX_ENTRY_LENGTH * iDocumentIndexEntry)

        Return lIndexEntryPosition

    End Function


    Private Function GetIndexEntry(ByVal clsStream As FileStream, ByVal iDocumentIndex As Integer) As CV4IndexEntry
        Dim clsReturn As CV4IndexEntry
        Dim lIndexEntryPosition As Long

        ' Find the position of the index entry
        lIndexEntryPosition = GetIndexEntryPosition(clsStream, iDocumentIndex)
        clsStream.Position = lIndexEntryPosition
        clsReturn = ReadIndexEntry(clsStream)
        Return clsReturn

    End Function


    ''' <summary>
    ''' Reads one 272-byte entry from the current position. Trailing spaces are trimmed from the
    ''' name, so an empty slot returns its 256 dashes.
    ''' </summary>
    Private Function ReadIndexEntry(ByVal clsStream As FileStream) As CV4IndexEntry
        Dim clsEntry As CV4IndexEntry
        Dim clsReader As New BinaryReader(clsStream, GetEncoding)

        clsEntry = New CV4IndexEntry

        clsEntry.DocumentPosition = clsReader.ReadInt64
        clsEntry.EntryFlags = CType(clsReader.ReadInt32, enumV4EntryFlags)
        clsEntry.Version = clsReader.ReadInt32
        clsEntry.FileName = CharsToString(clsReader.ReadChars(FILENAME_LENGTH)).TrimEnd()

        Return clsEntry
    End Function

    ''' <summary>
    ''' Returns, in slot order, only the entries with DocumentPosition above 0, which leaves out
    ''' unused slots at the end of the last page. The page must exist.
    ''' </summary>
    Private Function GetAllIndexPageEntries(ByVal clsStream As FileStream, ByVal iIndexPage As Integer) As IList(Of CV4IndexEntry)
        Dim clsEntry As CV4IndexEntry
        Dim lReturn As IList(Of CV4IndexEntry) = New List(Of CV4IndexEntry)
        Dim lPosition As Long
        Dim iCount As Integer


        lPosition = GetIndexEntryPosition(clsStream, iIndexPage * ENTRIES_PER_INDEX_PAGE)
        clsStream.Position = lPosition
        For iCount = 0 To ENTRIES_PER_INDEX_PAGE - 1
            clsEntry = ReadIndexEntry(clsStream)

            If clsEntry.DocumentPosition > 0 Then
                lReturn.Add(clsEntry)
            End If
        Next
        Return lReturn
    End Function


#End Region


#Region " Document Header Functions "
    ''' <summary>
    ''' Reads the fixed header at DocumentPosition and checks the start indicator. A 0 position
    ''' lands on the archive header, which fails that check.
    ''' </summary>
    Private Function GetDocumentHeader(ByVal clsStream As FileStream, ByVal clsIndexEntry As CV4IndexEntry) As CV4DocumentHeader
        Dim clsReturn As New CV4DocumentHeader
        Dim clsReader As New BinaryReader(clsStream, GetEncoding)
        Dim iVal As Integer

        clsStream.Position = clsIndexEntry.DocumentPosition
        iVal = clsReader.ReadInt32()
        If iVal <> DOCUMENT_START_INDICATOR Then
            Throw New InvalidOperationException(String.Format("BRADATEC archive '{0}' is corrupt. Expected document header at position '{1}'", ArchivePath, clsIndexEntry.DocumentPosition))
        End If

        clsReturn.DescriptionSize = clsReader.ReadInt32
        clsReturn.DocumentSize = clsReader.ReadInt64
        clsReturn.CreateTime = New Date(clsReader.ReadInt64)
        clsReturn.DocumentType = clsReader.ReadInt32
        clsReturn.DocumentFlags = CType(clsReader.ReadInt32, enumV4DocumentFlags)
        clsReturn.Version = clsReader.ReadInt32

        clsReturn.FileName = CharsToString(clsReader.ReadChars(FILENAME_LENGTH)).TrimEnd()
        clsReturn.BusinessID = CharsToString(clsReader.ReadChars(BUSINESS_ID_LENGTH)).TrimEnd()
        clsReturn.AddedBy = CharsToString(clsReader.ReadChars(ADDED_BY_LENGTH)).TrimEnd()



        Return clsReturn
    End Function

    Private Sub PopulateDocInfo(ByVal clsDocInfo As CSISDBDocumentInfo, ByVal clsEntry As CV4IndexEntry, ByVal clsHeader As CV4DocumentHeader)
        clsDocInfo.AddedBy = clsHeader.AddedBy
        clsDocInfo.CreateTime = clsHeader.CreateTime
        clsDocInfo.DocumentType = CType(clsHeader.DocumentType, Byte)
        clsDocInfo.Size = clsHeader.DocumentSize
        clsDocInfo.FileName = clsHeader.FileName
        clsDocInfo.BusinessID = clsHeader.BusinessID
        clsDocInfo.Version = clsHeader.Version
        If (clsEntry.EntryFlags And enumV4EntryFlags.Deleted) = enumV4EntryFlags.Deleted Then
            clsDocInfo.Deleted = True
        End If

    End Sub

    ''' <summary>
    ''' Contents start after the 356-byte header and the description. For example, a 10-char
    ''' description puts them at document + 366.
    ''' </summary>
    Private Overloads Function GetDocumentContents(ByVal clsStream As FileStream, ByVal clsIndexEntry As CV4IndexEntry, ByVal clsHeader As CV4DocumentHeader) As Byte()
        Dim bContents As Byte() = Nothing
        Dim lPosition As Long


        If clsHeader.DocumentSize > 0 Then
            Dim clsReader As New BinaryReader(clsStream, GetEncoding)
            lPosition = clsIndexEntry.DocumentPosition + DOCUMENT_HEADER_LENGTH + clsHeader.DescriptionSize
            clsStream.Position = lPosition
            bContents = clsReader.ReadBytes(CType(clsHeader.DocumentSize, Integer))
        End If
        Return bContents
    End Function
    ''' <summary>
    ''' Returns "" when there is no description. Trailing whitespace is trimmed.
    ''' </summary>
    Private Function GetDocumentDescription(ByVal clsStream As FileStream, ByVal clsIndexEntry As CV4IndexEntry, ByVal clsHeader As CV4DocumentHeader) As String
        Dim clsReader As BinaryReader
        Dim sReturn As String = ""
        Dim lPosition As Long

        If clsHeader.DescriptionSize > 0 Then
            clsReader = New BinaryReader(clsStream, GetEncoding())
            lPosition = clsIndexEntry.DocumentPosition + DOCUMENT_HEADER_LENGTH
            clsStream.Position = lPosition
            sReturn = CharsToString(clsReader.ReadChars(clsHeader.DescriptionSize)).TrimEnd
        End If
        Return sReturn
    End Function

#End Region

#Region " Utility Functions "
    ''' <summary>
    ''' Uses the invariant culture's single-byte ANSI code page, so each char of a fixed-width field
    ''' takes one byte and field lengths are also byte counts. Chars outside this code page do not
    ''' round-trip.
    ''' </summary>
    Private Function GetEncoding() As System.Text.Encoding
        Return System.Text.Encoding.GetEncoding(System.Globalization.CultureInfo.InvariantCulture.TextInfo().ANSICodePage)
    End Function
    ' Utility function to convert uncoded chars to Unicode strings.
    Private Function CharsToString(ByVal chrText() As Char) As Object
        Return New String(chrText)
    End Function

#End Region


End Class
