Imports System.Text
Imports System.IO
Imports BRADATEC

Partial Friend Class CV2ArchiveReaderWriter
	Inherits CArchiveReaderWriter

#Region "Constants"

	Friend Const VERSION_NUMBER As Short = 2

	''' <summary>
	''' File layout: the 26-byte header, then 1000 four-byte index page pointers, then index pages
	''' and documents appended in the order they are added.
	''' </summary>
	Private Const HEADER_POSITION As Int64 = 0
	''' <summary>
	''' Header bytes: version Short 2, created OA date 8, modified OA date 8, document count Int32
	''' 4, instance count Int32 4, making 26.
	''' </summary>
	Private Const HEADER_LENGTH As Int64 = 26
	Private Const INDEX_PAGE_POINTERS_POSITION As Int64 = 26
	Private Const ENTRIES_PER_INDEX_PAGE As Int32 = 100
	''' <summary>
	''' 1000 pointers of 100 entries each cap the index at 100,000 document slots.
	''' </summary>
	Private Const INDEX_PAGE_POINTER_COUNT As Int32 = 1000
	Private Const INDEX_PAGE_POINTERS_LENGTH As Int64 = INDEX_PAGE_POINTER_COUNT * 4
	''' <summary>
	''' 26 + 1000 * 4 = 4026, which is where the first index page is created.
	''' </summary>
	Private Const DATA_START_POSITION As Int64 = _
	  INDEX_PAGE_POINTERS_POSITION + INDEX_PAGE_POINTERS_LENGTH

	' Page and index entry positions
	Private Const PAGE_HEADER_LENGTH As Int64 = 14
	''' <summary>
	''' Entry layout in bytes: AddedBy 20, CheckOutID 4, position 4, description size 2, document
	''' size 4, create time 8, type 1, FileName 80, BusinessID 40, flags 4, reserved 20, making 187.
	''' </summary>
	Private Const INDEX_ENTRY_LENGTH As Int64 = 187
	''' <summary>
	''' 187 * 100 = 18,700 bytes of entries per page, following the 14-byte page header.
	''' </summary>
	Private Const INDEX_PAGE_CONTENT_LENGTH As Int64 = _
	   INDEX_ENTRY_LENGTH * ENTRIES_PER_INDEX_PAGE

	Private Const HEADER_CREATE_TIME_POSITION As Int64 = 2
	Private Const HEADER_MODIFIED_TIME_POSITION As Int64 = 10
	Private Const HEADER_DOCUMENT_COUNT_POSITION As Int64 = 18
	Private Const HEADER_INSTANCE_COUNT_POSITION As Int64 = 22

	' Page header
	Private Const PAGE_HEADER_NEXT_PAGE_POSITION_POSITION As Int64 = 6
	''' <summary>
	''' The in-use count is written as a 2-byte Short at this page offset.
	''' </summary>
	Private Const PAGE_HEADER_ENTRIES_IN_USE_POSITION As Int64 = 12

	' Index entry
	Friend Const ADDED_BY_LENGTH As Integer = 20
	Friend Const CHECKOUT_ID_LENGTH As Integer = 4
	Friend Const FILENAME_LENGTH As Integer = 80
	Friend Const BUSINESS_ID_LENGTH As Integer = 40
	Friend Const INDEX_ENTRY_RESERVED_LENGTH As Integer = 20

	' Document header
	Private Const DOCUMENT_HEADER_LENGTH As Int64 = 137

	Private Const INDEX_INDICATOR As UInt16 = &HFF00
	Private Const DOCUMENT_START_INDICATOR As UInt16 = &HFF01
	Private Const DOCUMENT_END_INDICATOR As UInt16 = &HFF02

#End Region

	Friend Sub New(ByVal sArchivePath As String)
		MyBase.New(sArchivePath)

	End Sub

#Region "Friend Methods"

	Friend Overrides Sub CreateArchive()
		' Close the archive and delete any current file
		CloseArchive()

		Using fs As System.IO.FileStream = OpenArchiveForCreating()
			'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
			' Create all initial parts of the file
			'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
			CreateFileHeader(fs)
			CreateIndexPagePointers(fs)
			' The first index page always starts at DATA_START_POSITION, so page 0 exists even in
			' an empty archive.
			CreateIndexPage(fs, 0, DATA_START_POSITION)
		End Using
	End Sub

	Friend Overrides Function GetAllDocumentInfo() As System.Collections.Generic.IList(Of CSISDBDocumentInfo)
		Dim clsDocInfo As CSISDBDocumentInfo
		Dim oIndexEntries As IList(Of CV2IndexEntry)
		Dim clsHeader As CV2DocumentHeader
		Dim clsAllDocInfo As System.Collections.Generic.IList(Of CSISDBDocumentInfo)

		clsAllDocInfo = New List(Of CSISDBDocumentInfo)

		' Get the count of documents
		Dim iCount As Integer = Me.GetDocumentCount()

		' Quit if no documents
		If iCount = 0 Then Return clsAllDocInfo

		' Determine number of index pages
		Dim iIndexPageCount As Integer = ((iCount - 1) \ ENTRIES_PER_INDEX_PAGE) + 1

		' Open archive
		Using fs As FileStream = Me.OpenArchiveForReading()

			' Loop through each page
			For iIndexPage As Integer = 0 To iIndexPageCount - 1

				' Get all index page entries
				oIndexEntries = GetAllIndexPageEntries(fs, iIndexPage)

				' Determine doc ID
				Dim iDocumentID As Integer = (iIndexPage * ENTRIES_PER_INDEX_PAGE) + 1

				' Get all entries in page
				For Each clsIndexEntry As CV2IndexEntry In oIndexEntries
					clsHeader = GetDocumentHeader(fs, clsIndexEntry)

					clsDocInfo = New CSISDBDocumentInfo
					clsDocInfo.DocumentID = iDocumentID
					PopulateDocInfo(clsDocInfo, clsIndexEntry, clsHeader)
					clsDocInfo.Description = GetDocumentDescription(fs, clsIndexEntry, clsHeader)

					clsAllDocInfo.Add(clsDocInfo)

					iDocumentID += 1
				Next

			Next

		End Using

		Return clsAllDocInfo

	End Function

	Friend Overrides Function GetDocument(ByVal iDocumentID As Integer) As CSISDBDocument
		Dim clsDocument As CSISDBDocument
		Dim clsIndexEntry As CV2IndexEntry
		Dim clsHeader As CV2DocumentHeader

		' Document IDs are 1-based, while index slots are 0-based.
		Dim iDocumentIndex As Integer = iDocumentID - 1

		' Open archive
		Using fs As FileStream = Me.OpenArchiveForReading()

			' Read the index entry
			clsIndexEntry = GetIndexEntry(fs, iDocumentIndex)

			' Read the document header
			clsHeader = GetDocumentHeader(fs, clsIndexEntry)

			' Populate return value
			clsDocument = New CSISDBDocument
			clsDocument.DocumentID = iDocumentID

			' Add doc info
			PopulateDocInfo(clsDocument, clsIndexEntry, clsHeader)

			' Get contents
			clsDocument.Contents = GetDocumentContents(fs, clsIndexEntry, clsHeader)

			' Get description
			clsDocument.Description = GetDocumentDescription(fs, clsIndexEntry, clsHeader)

			'check the checkout ID flag for a X. Only version 2 archive documents can be deleted.
			If clsIndexEntry.CheckOutID.StartsWith("X") = True Then
				clsDocument.Deleted = True
			End If

		End Using

		' Return contents
		Return clsDocument

	End Function

	Friend Overrides Function GetDocumentInfo(ByVal iDocumentID As Integer) As CSISDBDocumentInfo
		Dim clsDocInfo As CSISDBDocumentInfo
		Dim clsIndexEntry As CV2IndexEntry
		Dim clsHeader As CV2DocumentHeader

		Dim iDocumentIndex As Integer = iDocumentID - 1

		' Open archive
		Using fs As FileStream = Me.OpenArchiveForReading()

			' Read the index entry
			clsIndexEntry = GetIndexEntry(fs, iDocumentIndex)

			' Read the document header
			clsHeader = GetDocumentHeader(fs, clsIndexEntry)

			' Populate return value
			clsDocInfo = New CSISDBDocumentInfo
			clsDocInfo.DocumentID = iDocumentID

			' Add doc info
			PopulateDocInfo(clsDocInfo, clsIndexEntry, clsHeader)

			' Get description
			clsDocInfo.Description = GetDocumentDescription(fs, clsIndexEntry, clsHeader)

			'check the checkout ID flag for a X. Only version 2 archive documents can be deleted.
			If clsIndexEntry.CheckOutID.StartsWith("X") = True Then
				clsDocInfo.Deleted = True
			End If

		End Using

		' Return contents
		Return clsDocInfo

	End Function

	Friend Overrides Function GetDocumentContents(ByVal iDocumentID As Integer) As Byte()
		Dim clsIndexEntry As CV2IndexEntry
		Dim clsHeader As CV2DocumentHeader

		Dim iDocumentIndex As Integer = iDocumentID - 1
		Dim bytContents As Byte() = Nothing

		Using fs As FileStream = Me.OpenArchiveForReading()

			' Read the index entry
			clsIndexEntry = GetIndexEntry(fs, iDocumentIndex)

			' Read the document header
			clsHeader = GetDocumentHeader(fs, clsIndexEntry)

			bytContents = GetDocumentContents(fs, clsIndexEntry, clsHeader)

		End Using

		Return bytContents

	End Function

	Friend Overrides Sub OpenArchive()
		' Nothing to do, leave archive closed
		' Calling CloseArchive ensures file not locked
		CloseArchive()

	End Sub

	''' <summary>
	''' Order matters: the latest version is looked up before the count changes so the new document
	''' cannot match itself, the document and its index entry are written before the header count,
	''' and the count is raised last so readers never see an ID whose entry is incomplete.
	''' </summary>
	Friend Overrides Function PutDocument(clsDocument As CSISDBDocument) As Integer
		Dim clsHeader As CV2DocumentHeader
		Dim iCurrentDocCount As Integer
		Dim iCurrentDocID As Integer
		Dim iOldDocID As Integer
		Dim lPosition As Long

		' Open the archive
		Using fs As System.IO.FileStream = Me.OpenArchiveForWriting()

			' Lock the document count for our session to prevent multiple processes from using the
			' same document ID
			Using OtherSessionLocking As New CFileExtentLock(fs, HEADER_DOCUMENT_COUNT_POSITION, 4)

				' Lookup the most recent version of the document (before updating the document count)
				iOldDocID = FindLatestVersion(fs, clsDocument.FileName)

				' Get ID of next document
				iCurrentDocCount = GetDocumentCount(fs)
				iCurrentDocID = iCurrentDocCount + 1
				clsDocument.DocumentID = iCurrentDocID

				' Go to the end of the file
				lPosition = fs.Length
				' Documents are always appended. When a new index page is needed, it is created
				' after this document, at the new end of file.
				fs.Position = lPosition

				' Write the document
				clsHeader = WriteDocument(fs, clsDocument)

				' Update size on caller-supplied object
				clsDocument.Size = clsHeader.DocumentSize

				' Create a document index
				CreateIndexEntry(fs, clsDocument, clsHeader, lPosition)

				' Supercede old document
				If iOldDocID >= 0 Then
					SupercedeDocument(fs, iOldDocID, iCurrentDocCount)
				End If

				SetIndexEntryCount(fs, iCurrentDocCount)

				' Update header count
				UpdateHeaderCount(fs, iCurrentDocCount + 1)

			End Using

		End Using

		' Return the ID
		Return iCurrentDocID

	End Function

	Friend Overrides Function GetDocumentCount() As Integer
		Dim clsReader As BinaryReader
		Dim iCount As Integer

		Using fs As FileStream = Me.OpenArchiveForReading()

			' Read the count at the count position
			clsReader = New BinaryReader(fs, GetEncoding())
			fs.Position = HEADER_DOCUMENT_COUNT_POSITION
			iCount = clsReader.ReadInt32()

		End Using

		' Return count
		Return iCount

	End Function

	Friend Overrides Function GetCreateTime() As DateTime
		Dim clsReader As BinaryReader
		Dim dtmCreated As DateTime

		Using fs As FileStream = Me.OpenArchiveForReading()

			' Read the time at the create time position
			clsReader = New BinaryReader(fs, GetEncoding())
			fs.Position = HEADER_CREATE_TIME_POSITION
			' Times are stored as OLE Automation date doubles.
			dtmCreated = DateTime.FromOADate(clsReader.ReadDouble())

		End Using

		' Return time
		Return dtmCreated

	End Function

	Friend Overrides Function GetArchiveSize() As Long
		Dim clsInfo As FileInfo = New FileInfo(Me.ArchivePath)
		Dim lngSize As Long = clsInfo.Length
		Return lngSize
	End Function

	Friend Overrides Sub CompactArchive()
		' Not well suited to V2 archive, so do nothing

	End Sub

	Friend Overrides Function GetCurrentDocumentID(sFileName As String) As Integer
		' Calculate the current document ID for a given file name
		Dim iIndex As Integer
		Dim iID As Integer

		Using fs As FileStream = Me.OpenArchiveForReading()
			iIndex = FindLatestVersion(fs, sFileName)
		End Using

		' A missing file name gives -1 from the search, so this returns 0.
		iID = iIndex + 1

		' Leave document ID as zero if not found in archive
		Return iID
	End Function

	Friend Overrides Sub DeleteDocument(iDocumentID As Integer)
		' Delete an active document
		Dim iDocumentIndex As Integer = iDocumentID - 1
		Dim clsIndexEntry As CV2IndexEntry
		Dim lngEntryLocation As Long

		Using fs As FileStream = Me.OpenArchiveForWriting()

			' Mark the document as deleted
			clsIndexEntry = Me.GetIndexEntry(fs, iDocumentIndex)
			' Deleting only writes "X" into the check-out field. The document bytes stay in the
			' file and the ID keeps its slot, so later IDs do not shift.
			clsIndexEntry.CheckOutID = "X"

			' Determine where to write index entry
			lngEntryLocation = GetIndexEntryPosition(fs, iDocumentIndex)

			' Write the new index entry (only the CheckOutID will have changed)
			fs.Position = lngEntryLocation
			WriteIndexEntry(fs, clsIndexEntry)


		End Using

	End Sub

#End Region

#Region "Protected/Private Methods - Close Archive"

	Protected Friend Overrides Sub CloseArchive()
		' Nothing to do, leave archive closed

	End Sub

#End Region

#Region "Private Methods - Create Archive"

	Private Sub CreateFileHeader(ByVal clsStream As FileStream)
		Dim clsWriter As BinaryWriter
		Dim dtmNow As DateTime = DateTime.Now

		' Write the header to the start of the file
		clsStream.Position = HEADER_POSITION

		clsWriter = New BinaryWriter(clsStream)

		' Write version
		clsWriter.Write(VERSION_NUMBER)

		' Write date/time created
		clsWriter.Write(dtmNow.ToOADate())

		' Write last modified
		clsWriter.Write(dtmNow.ToOADate())

		' Write doc count
		Dim iCount As Integer = 0
		clsWriter.Write(iCount)

		' Write instance count
		clsWriter.Write(iCount)

	End Sub

	Private Sub CreateIndexPagePointers(ByVal clsStream As FileStream)
		Dim clsWriter As BinaryWriter
		Dim iValue As Integer = 0

		clsStream.Position = INDEX_PAGE_POINTERS_POSITION
		clsWriter = New BinaryWriter(clsStream)

		For i As Integer = 0 To INDEX_PAGE_POINTER_COUNT - 1
			clsWriter.Write(iValue)
		Next

	End Sub

	Private Function EnsureIndexEntryAvailable(ByVal clsStream As FileStream, ByVal iDocumentIndex As Integer) As Long
		' Returns the position of the index entry for the specified document that is about to be added to the archive. 
		' Creates an index page if needed
		Dim lPosition As Long
		Dim iIndexPage As Integer
		Dim iPageEntry As Integer
		Dim iPagePosition As Integer
		Dim iPageOffset As Integer
		Dim clsReader As BinaryReader

		' Determine which page and entry
		iIndexPage = iDocumentIndex \ ENTRIES_PER_INDEX_PAGE
		iPageEntry = iDocumentIndex Mod ENTRIES_PER_INDEX_PAGE

		' Get position of page
		clsReader = New BinaryReader(clsStream, GetEncoding())
		iPagePosition = GetIndexPagePosition(clsStream, iIndexPage)

		' Create new page if needed
		If iPagePosition < 0 Then

			' Create the index page. Only expected position is at end of file.
			iPagePosition = CType(clsStream.Length, Int32)

			CreateIndexPage(clsStream, iIndexPage, iPagePosition)

		End If

		' Get the position of the new entry
		iPageOffset = PAGE_HEADER_LENGTH + (INDEX_ENTRY_LENGTH * iPageEntry)
		' Entry offset is 14 + 187 * entry; for example, document index 250 is entry 50 of page 2,
		' at page start + 9364.
		lPosition = iPagePosition + iPageOffset

		Return lPosition

	End Function

	Private Sub SetIndexEntryCount(ByVal clsStream As FileStream, ByVal iDocumentIndex As Integer)
		' Sets the number of entries in the index page for the newly created document in the archive. 
		' The clsStream position is at the end of the document written
		Dim iIndexPage As Integer
		Dim iPageEntry As Short
		Dim iPagePosition As Integer
		Dim clsWriter As BinaryWriter

		' Determine which page and entry
		iIndexPage = iDocumentIndex \ ENTRIES_PER_INDEX_PAGE
		' The in-use count is the 1-based slot number of the entry just written; for example,
		' document index 250 sets page 2's count to 51.
		iPageEntry = CShort((iDocumentIndex Mod ENTRIES_PER_INDEX_PAGE) + 1)

		' Get position of page
		iPagePosition = GetIndexPagePosition(clsStream, iIndexPage)

		' Update count if page found
		If iPagePosition >= 0 Then

			' Update the entry count on the index page
			clsWriter = New BinaryWriter(clsStream, GetEncoding())
			clsStream.Position = iPagePosition + PAGE_HEADER_ENTRIES_IN_USE_POSITION
			clsWriter.Write(iPageEntry)

		End If

	End Sub

	Private Sub CreateIndexPage(ByVal clsStream As FileStream, ByVal iIndexPageIndex As Integer, ByVal lPosition As Long)
		Dim clsWriter As BinaryWriter
		Dim iPosition As Integer
		Dim lPagePointerPosition As Long

		clsWriter = New BinaryWriter(clsStream)

		' Get position to store pointer for next page
		iPosition = CInt(CheckFileLimit(lPosition))
		' For example, page 3's pointer slot is at 26 + 3 * 4 = 38.
		lPagePointerPosition = INDEX_PAGE_POINTERS_POSITION + (iIndexPageIndex * 4)

		' Write the page header
		CreatePageHeader(clsStream, lPosition)

		' Create a blank index page
		CreateIndexPageContent(clsStream, lPosition + PAGE_HEADER_LENGTH)

		' Write pointer at end of file
		clsStream.Position = lPagePointerPosition
		' The page's position is stored plus one, so zero keeps meaning "no page" in the pointer
		' table.
		clsWriter.Write(iPosition + 1)

		' Page 0 has no predecessor. Every later page is linked from the previous page's header.
		If iIndexPageIndex > 0 Then
			UpdateIndexPageNextPagePointer(clsStream, iIndexPageIndex - 1, iPosition)
		End If

	End Sub

	Private Sub UpdateIndexPageNextPagePointer(ByVal clsStream As FileStream, ByVal iIndexPageIndex As Integer, ByVal iPosition As Integer)
		' Store the position of the next index page (the page following the page supplied)
		Dim clsWriter As BinaryWriter
		Dim lPageIndexPosition As Long
		Dim lNextPagePointerPosition As Long
		Dim iStoredPosition As Integer


		' Get position of page
		clsWriter = New BinaryWriter(clsStream, GetEncoding())
		lPageIndexPosition = GetIndexPagePosition(clsStream, iIndexPageIndex)

		' Get position to store pointer for next page
		lNextPagePointerPosition = lPageIndexPosition + PAGE_HEADER_NEXT_PAGE_POSITION_POSITION

		' Store value with offset
		iStoredPosition = iPosition + 1

		' Write pointer at end of file
		clsStream.Position = lNextPagePointerPosition
		clsWriter.Write(iStoredPosition)

	End Sub

	Private Sub SupercedeDocument(ByVal clsStream As FileStream, ByVal iOldDocumentIndex As Integer, ByVal iNewDocumentIndex As Integer)
		Dim clsOldIndexEntry As CV2IndexEntry
		Dim iCheckOutID As Integer = iNewDocumentIndex + 1
		Dim iPosition As Integer

		' Limit to 4 digits
		If iCheckOutID >= 10000 Then
			Throw New InvalidOperationException("Exceeded SDB V2 limit: SDB archives with versioned documents cannot exceed 10,000 document entries")
		End If

		' Read the old index entry
		clsOldIndexEntry = GetIndexEntry(clsStream, iOldDocumentIndex)
		' The old entry's check-out field receives the new document's 1-based ID as four digits;
		' for example, new index 41 is stored as "0042". Entries marked this way are not treated
		' as deleted, because only a leading "X" means deleted.
		clsOldIndexEntry.CheckOutID = String.Format("{0:D4}", iCheckOutID)

		iPosition = GetIndexEntryPosition(clsStream, iOldDocumentIndex)
		clsStream.Position = iPosition
		WriteIndexEntry(clsStream, clsOldIndexEntry)

	End Sub

	Private Sub CreatePageHeader(ByVal clsStream As FileStream, ByVal lPosition As Long)
		Dim clsWriter As BinaryWriter
		Dim iGarbage As Integer = 0

		clsWriter = New BinaryWriter(clsStream)

		' Lock the file extent for our session
		Using OtherSessionLocking As New CFileExtentLock(clsStream, lPosition, PAGE_HEADER_LENGTH)

			' Write the page header
			clsStream.Position = lPosition

			' Write index indicator
			clsWriter.Write(INDEX_INDICATOR)

			' Write next page pointer (including offset)
			iGarbage = CInt(PAGE_HEADER_LENGTH + INDEX_PAGE_CONTENT_LENGTH)
			clsWriter.Write(iGarbage)

			' Write lngEntriesInUse
			iGarbage = 0
			clsWriter.Write(iGarbage)

			' Write entry count
			iGarbage = ENTRIES_PER_INDEX_PAGE
			clsWriter.Write(iGarbage)

			' Write unused space
			iGarbage = 0
			clsWriter.Write(iGarbage)

		End Using

	End Sub

	Private Sub CreateIndexPageContent(ByVal clsStream As FileStream, ByVal lPosition As Long)
		Dim clsIndexEntry As CV2IndexEntry

		' Write an empty index page
		clsIndexEntry = New CV2IndexEntry()

		clsStream.Position = lPosition

		For iEntry As Integer = 0 To ENTRIES_PER_INDEX_PAGE - 1
			WriteIndexEntry(clsStream, clsIndexEntry)
		Next

	End Sub

	Private Function CreateIndexEntry(ByVal clsStream As FileStream, ByVal clsDocument As CSISDBDocument, ByVal clsHeader As CV2DocumentHeader, ByVal lDocumentPosition As Int64) As CV2IndexEntry
		Dim clsIndexEntry As New CV2IndexEntry()
		Dim lEntryPosition As Int64

		clsIndexEntry.DocumentPosition = CType(lDocumentPosition, Integer)

		' Add document header data
		If Not clsHeader Is Nothing Then
			clsIndexEntry.DescriptionSize = clsHeader.DescriptionSize
			clsIndexEntry.DocumentSize = clsHeader.DocumentSize
			clsIndexEntry.CreateTime = clsHeader.CreateTime
			clsIndexEntry.DocumentType = clsHeader.DocumentType
			clsIndexEntry.FileName = clsHeader.FileName
			clsIndexEntry.BusinessID = clsHeader.BusinessID
		End If

		' Add doc info supplied by database server, if any
		If Not clsDocument Is Nothing Then
			If Not clsDocument.AddedBy Is Nothing Then
				clsIndexEntry.AddedBy = clsDocument.AddedBy
			End If
		End If

		' Get the index entry position
		lEntryPosition = EnsureIndexEntryAvailable(clsStream, clsDocument.DocumentID - 1)

		' Write the entry
		clsStream.Position = lEntryPosition
		WriteIndexEntry(clsStream, clsIndexEntry)

		' Return the entry just created
		Return clsIndexEntry

	End Function

	Private Sub WriteIndexEntry(ByVal clsStream As FileStream, ByVal clsEntry As CV2IndexEntry)
		Dim clsWriter As BinaryWriter
		Dim stPadded As String

		' Write the index entry at the current position
		clsWriter = New BinaryWriter(clsStream, GetEncoding())

		' Write the addedby
		stPadded = clsEntry.AddedBy.PadRight(ADDED_BY_LENGTH)
		clsWriter.Write(stPadded.ToCharArray())

		' Write the checkout ID
		stPadded = clsEntry.CheckOutID.PadRight(CHECKOUT_ID_LENGTH)
		clsWriter.Write(stPadded.ToCharArray())

		' Always store position with extra byte so we can easily identify an unused entry (which would have value of zero)
		clsWriter.Write(clsEntry.DocumentPosition + 1)

		' Write the document header data - length of header is 137 bytes.
		clsWriter.Write(clsEntry.DescriptionSize)
		clsWriter.Write(clsEntry.DocumentSize)
		clsWriter.Write(clsEntry.CreateTime.ToOADate())
		clsWriter.Write(clsEntry.DocumentType)

		' Filename is padded in archive for faster deletion
		stPadded = clsEntry.FileName.PadRight(FILENAME_LENGTH)
		clsWriter.Write(stPadded.ToCharArray())

		stPadded = clsEntry.BusinessID.PadRight(BUSINESS_ID_LENGTH)
		clsWriter.Write(stPadded.ToCharArray())

		clsWriter.Write(clsEntry.DocumentFlags)

		stPadded = clsEntry.Reserved.PadRight(INDEX_ENTRY_RESERVED_LENGTH)
		clsWriter.Write(stPadded.ToCharArray())

	End Sub

	Private Function WriteDocument(ByVal clsStream As FileStream, ByVal clsDocument As CSISDBDocument) As CV2DocumentHeader
		Dim clsHeader As New CV2DocumentHeader()
		Dim clsWriter As BinaryWriter
		Dim stPadded As String

		' Update the header
		clsHeader.DocumentSize = clsDocument.Contents.Length

		If Not clsDocument.Description Is Nothing Then
			' CShort throws an OverflowException for a description longer than 32,767 characters,
			' and that happens before anything is written.
			clsHeader.DescriptionSize = CShort(clsDocument.Description.Length)
		Else
			clsHeader.DescriptionSize = 0
		End If

		clsHeader.CreateTime = clsDocument.CreateTime
		clsHeader.DocumentType = clsDocument.DocumentType
		If Not clsDocument.FileName Is Nothing Then
			clsHeader.FileName = clsDocument.FileName
		End If

		If Not clsDocument.BusinessID Is Nothing Then
			clsHeader.BusinessID = clsDocument.BusinessID
		End If

		' Write the header
		clsWriter = New BinaryWriter(clsStream, GetEncoding())

		clsWriter.Write(DOCUMENT_START_INDICATOR)
		clsWriter.Write(clsHeader.DocumentSize)
		clsWriter.Write(clsHeader.DescriptionSize)
		clsWriter.Write(clsHeader.CreateTime.ToOADate())
		clsWriter.Write(clsHeader.DocumentType)

		stPadded = clsHeader.FileName.PadRight(FILENAME_LENGTH)
		clsWriter.Write(stPadded.ToCharArray())

		stPadded = clsHeader.BusinessID.PadRight(BUSINESS_ID_LENGTH)
		clsWriter.Write(stPadded.ToCharArray())

		If Not clsDocument.Description Is Nothing Then
			clsWriter.Write(clsDocument.Description.ToCharArray())
		End If

		' The end indicator follows the contents, so the next document or index page begins
		' DocumentSize + DescriptionSize + 139 bytes after this one's start.
		clsWriter.Write(clsDocument.Contents)

		clsWriter.Write(DOCUMENT_END_INDICATOR)

		' Return the header object
		Return clsHeader
	End Function

	Private Sub UpdateHeaderCount(ByVal clsStream As FileStream, ByVal iNewCount As Integer)
		Dim clsWriter As BinaryWriter
		Dim clsReader As BinaryReader
		Dim iCount As Integer

		' Update the header
		clsWriter = New BinaryWriter(clsStream, GetEncoding())
		clsReader = New BinaryReader(clsStream, GetEncoding())

		' Update time
		clsStream.Position = HEADER_MODIFIED_TIME_POSITION
		' Modified time is stored as an OLE Automation date, matching the created time.
		clsWriter.Write(DateTime.Now.ToOADate())

		' Increment instance count
		clsStream.Position = HEADER_INSTANCE_COUNT_POSITION
		' The instance count goes up by one on every add, independent of the document count.
		iCount = clsReader.ReadInt32()
		iCount += 1
		clsStream.Position = HEADER_INSTANCE_COUNT_POSITION
		clsWriter.Write(iCount)

		' Set new document count
		clsStream.Position = HEADER_DOCUMENT_COUNT_POSITION
		clsWriter.Write(iNewCount)

	End Sub

#End Region

#Region "Private Methods - Get Document Info & Content"

	Private Overloads Function GetDocumentCount(ByVal clsStream As FileStream) As Integer
		Dim clsReader As BinaryReader
		Dim iCount As Integer

		' Read the count at the count position
		clsReader = New BinaryReader(clsStream, GetEncoding())
		clsStream.Position = HEADER_DOCUMENT_COUNT_POSITION
		iCount = clsReader.ReadInt32()

		Return iCount

	End Function

	Private Function FindLatestVersion(ByVal clsStream As FileStream, sFileName As String) As Integer
		'returns the latest version of a document with a given filename; searches backward from end of index
		Dim clsIndexEntry As CV2IndexEntry
		Dim iDocumentCount As Integer = GetDocumentCount(clsStream)
		Dim iDocumentIndex As Integer
		Dim sFileNameToCheck As String

		sFileNameToCheck = sFileName.ToLowerInvariant

		' The search runs backward so the highest-numbered, newest entry wins. It matches
		' superseded and deleted entries too, and returns a 0-based index, or -1 if nothing
		' matches.
		For iDocumentIndex = iDocumentCount - 1 To 0 Step -1

			' Read the index entry
			clsIndexEntry = GetIndexEntry(clsStream, iDocumentIndex)

			' File names compare case-insensitively, so "A.PDF" and "a.pdf" are versions of the
			' same document.
			If (clsIndexEntry.FileName.ToLowerInvariant = sFileNameToCheck) Then
				Return iDocumentIndex

			End If

		Next

		Return -1
	End Function

	Private Function GetIndexPagePosition(ByVal clsStream As FileStream, ByVal iIndexPage As Integer) As Long
		Dim lPosition As Long
		Dim clsReader As BinaryReader
		Dim iStoredPosition As Integer

		' Get the stored position
		clsReader = New BinaryReader(clsStream)
		' Pointer slot for page n is at 26 + 4n. An unset slot holds zero, so this returns -1.
		clsStream.Position = INDEX_PAGE_POINTERS_POSITION + (iIndexPage * 4)
		iStoredPosition = clsReader.ReadInt32()

		' Subtract offset
		lPosition = iStoredPosition - 1

		Return lPosition

	End Function

	Private Function GetIndexEntryPosition(ByVal clsStream As FileStream, ByVal iDocumentIndex As Integer) As Long
		Dim clsReader As BinaryReader
		Dim lPosition As Long
		Dim iIndexPage As Integer
		Dim iPageEntry As Integer
		Dim iPagePosition As Integer
		Dim shtIndicator As UInt16

		' Determine which page and entry
		iIndexPage = iDocumentIndex \ ENTRIES_PER_INDEX_PAGE
		iPageEntry = iDocumentIndex Mod ENTRIES_PER_INDEX_PAGE

		' Get position of page
		iPagePosition = CType(GetIndexPagePosition(clsStream, iDocumentIndex \ ENTRIES_PER_INDEX_PAGE), Integer)

		' An unset pointer gives -1, and the lowest real page position is 4026, so any value not
		' above zero means the page was never created.
		If iPagePosition <= 0 Then
			' No index page for document. Must have never been created.
			' or archive is corrupt
			Throw New InvalidOperationException(String.Format("Document ID '{0}' does not exist in BRADATEC archive '{1}'", iDocumentIndex + 1, _
			  ArchivePath))
		Else
			' Confirm that the page is an index page
			clsStream.Position = iPagePosition
			clsReader = New BinaryReader(clsStream, GetEncoding())
			shtIndicator = clsReader.ReadUInt16

			' The indicator check catches a pointer that lands somewhere other than an index page
			' before any entry is read from it.
			If shtIndicator <> INDEX_INDICATOR Then
				Throw New InvalidOperationException(String.Format("BRADATEC archive '{0}' is corrupt. Expected index page '{1}' at position '{2}'", _
				  ArchivePath, iIndexPage, iPagePosition))
			End If
		End If

		' Get position of entry
		lPosition = CInt(iPagePosition + PAGE_HEADER_LENGTH + (INDEX_ENTRY_LENGTH * iPageEntry))
		Return lPosition

	End Function

	Private Function GetIndexEntry(ByVal clsStream As FileStream, ByVal iDocumentIndex As Integer) As CV2IndexEntry
		Dim iEntryPosition As Integer
		Dim clsIndexEntry As CV2IndexEntry

		' Get the entry position and seek
		iEntryPosition = CType(GetIndexEntryPosition(clsStream, iDocumentIndex), Integer)
		clsStream.Position = iEntryPosition

		' Read the entry
		clsIndexEntry = ReadIndexEntry(clsStream)

		Return clsIndexEntry

	End Function

	Private Function ReadIndexEntry(ByVal clsStream As FileStream) As CV2IndexEntry
		Dim clsReader As BinaryReader
		Dim clsIndexEntry As CV2IndexEntry

		clsReader = New BinaryReader(clsStream, GetEncoding())
		clsIndexEntry = New CV2IndexEntry()

		' Read the addedby
		clsIndexEntry.AddedBy = CharsToString(clsReader.ReadChars(ADDED_BY_LENGTH)).TrimEnd()

		' Read the checkout ID
		clsIndexEntry.CheckOutID = CharsToString(clsReader.ReadChars(CHECKOUT_ID_LENGTH)).TrimEnd()

		' Always read position noting one byte extra value
		clsIndexEntry.DocumentPosition = clsReader.ReadInt32() - 1

		clsIndexEntry.DescriptionSize = clsReader.ReadInt16()
		clsIndexEntry.DocumentSize = clsReader.ReadInt32()
		clsIndexEntry.CreateTime = DateTime.FromOADate(clsReader.ReadDouble())
		clsIndexEntry.DocumentType = clsReader.ReadByte()

		' Filename is padded in archive for faster deletion
		clsIndexEntry.FileName = CharsToString(clsReader.ReadChars(FILENAME_LENGTH)).TrimEnd()

		clsIndexEntry.BusinessID = CharsToString(clsReader.ReadChars(BUSINESS_ID_LENGTH)).TrimEnd()

		clsIndexEntry.DocumentFlags = clsReader.ReadInt32()

		clsIndexEntry.Reserved = CharsToString(clsReader.ReadChars(INDEX_ENTRY_RESERVED_LENGTH)).TrimEnd()

		' Return the entry
		Return clsIndexEntry

	End Function

	Private Function GetAllIndexPageEntries(ByVal clsStream As FileStream, ByVal iIndexPage As Integer) As IList(Of CV2IndexEntry)
		Dim clsIndexEntries As IList(Of CV2IndexEntry)
		Dim clsIndexEntry As CV2IndexEntry
		Dim lngPagePosition As Integer

		' Create collection of objects
		clsIndexEntries = New List(Of CV2IndexEntry)

		' Get the index page entry
		lngPagePosition = CType(GetIndexEntryPosition(clsStream, iIndexPage * ENTRIES_PER_INDEX_PAGE), Integer)

		' Seek to the beginning of the page
		clsStream.Position = lngPagePosition

		' Read the index page entries
		For iEntry As Integer = 0 To ENTRIES_PER_INDEX_PAGE - 1

			' Read the entry
			clsIndexEntry = ReadIndexEntry(clsStream)

			' Add the entry
			If clsIndexEntry.DocumentPosition > 0 Then
				clsIndexEntries.Add(clsIndexEntry)
			End If
		Next

		Return clsIndexEntries

	End Function

	Private Function GetDocumentHeader(ByVal clsStream As FileStream, ByVal clsIndexEntry As CV2IndexEntry) As CV2DocumentHeader
		Dim clsReader As BinaryReader
		Dim clsHeader As New CV2DocumentHeader()
		Dim shtIndicator As UInt16

		clsReader = New BinaryReader(clsStream, GetEncoding())

		' Seek to the beginning of the document header
		clsStream.Position = clsIndexEntry.DocumentPosition

		' Check the indicator
		shtIndicator = clsReader.ReadUInt16

		If shtIndicator <> DOCUMENT_START_INDICATOR Then
			Throw New InvalidOperationException(String.Format("BRADATEC archive '{0}' is corrupt. Expected document header at position '{1}'", ArchivePath, _
			  clsIndexEntry.DocumentPosition))
		End If

		' Read the header data
		clsHeader.DocumentSize = clsReader.ReadInt32()
		clsHeader.DescriptionSize = clsReader.ReadInt16()
		clsHeader.CreateTime = DateTime.FromOADate(clsReader.ReadDouble())
		clsHeader.DocumentType = clsReader.ReadByte()

		' Filename is padded in archive for faster deletion
		clsHeader.FileName = CharsToString(clsReader.ReadChars(FILENAME_LENGTH)).TrimEnd()

		clsHeader.BusinessID = CharsToString(clsReader.ReadChars(BUSINESS_ID_LENGTH)).TrimEnd()

		' Return the header
		Return clsHeader

	End Function

	Private Sub PopulateDocInfo(ByVal clsDocInfo As CSISDBDocumentInfo, ByVal clsEntry As CV2IndexEntry, ByVal clsHeader As CV2DocumentHeader)
		clsDocInfo.AddedBy = clsEntry.AddedBy
		clsDocInfo.CreateTime = clsHeader.CreateTime
		clsDocInfo.DocumentType = clsHeader.DocumentType
		clsDocInfo.Size = clsEntry.DocumentSize

		clsDocInfo.FileName = clsHeader.FileName

		clsDocInfo.BusinessID = clsHeader.BusinessID

		If clsEntry.CheckOutID.StartsWith("X") Then
			clsDocInfo.Deleted = True
		End If

	End Sub

	Private Overloads Function GetDocumentContents(ByVal clsStream As FileStream, ByVal clsIndexEntry As CV2IndexEntry, ByVal clsHeader As CV2DocumentHeader) As Byte()
		Dim clsReader As BinaryReader
		Dim bytContents As Byte() = Nothing

		' Seek to the beginning of the document contents
		If clsHeader.DocumentSize > 0 Then

			clsReader = New BinaryReader(clsStream, GetEncoding())
			' The document header is 137 bytes: start indicator 2, document size 4, description
			' size 2, create time 8, type 1, FileName 80, BusinessID 40. The description
			' characters follow it, then the contents.
			clsStream.Position = clsIndexEntry.DocumentPosition + DOCUMENT_HEADER_LENGTH + clsHeader.DescriptionSize

			' Read the contents
			bytContents = clsReader.ReadBytes(clsHeader.DocumentSize)

		End If

		Return bytContents

	End Function

	Private Function GetDocumentDescription(ByVal clsStream As FileStream, ByVal clsIndexEntry As CV2IndexEntry, ByVal clsHeader As CV2DocumentHeader) As String
		Dim clsReader As BinaryReader
		Dim stDescription As String = ""

		If clsHeader.DescriptionSize > 0 Then

			' Read the document description
			clsReader = New BinaryReader(clsStream, GetEncoding())
			' The description starts right after the 137-byte document header. Its length in
			' characters equals its length in bytes.
			clsStream.Position = clsIndexEntry.DocumentPosition + DOCUMENT_HEADER_LENGTH
			stDescription = CharsToString(clsReader.ReadChars(clsHeader.DescriptionSize)).TrimEnd()

		End If

		Return stDescription
	End Function

#End Region

	Private Function CheckFileLimit(ByVal lPosition As Int64) As UInt32

		' Positions are stored as Int32 plus one, so the file cannot grow past this limit and
		' still address its pages.
		If lPosition <= UInt32.MaxValue Then
			Return CType(lPosition, UInt32)
		Else
			Throw New InvalidOperationException(String.Format("BRADATEC archive '{0}' has hit the 2GB limit for V2 archives", _
			  ArchivePath))
		End If
	End Function

#Region "General Private Methods"

	Private Function GetEncoding() As Encoding
		' The invariant culture's ANSI code page is single-byte, so each character is exactly one
		' byte. Every fixed field length and DOCUMENT_HEADER_LENGTH depend on this.
		Return Encoding.GetEncoding(System.Globalization.CultureInfo.InvariantCulture.TextInfo.ANSICodePage)
	End Function

	Private Function CharsToString(ByVal chrText() As Char) As Object
		Dim stText As String = New String(chrText)
		Return stText
	End Function

#End Region

End Class
