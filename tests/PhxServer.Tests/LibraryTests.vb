Imports MelviVan
Imports PhxLibS

''' <summary>
''' 001 PhxLibS's own handlers through the started server: the document store (object 4), server files
''' (3) and archives (13), activities (19), application settings (17), the licence (34), and an
''' employee's permissions as a handler reads them. Each test has its own session (IDs 1600-1699) and
''' data of its own: folder days in 2031, owners and users numbered from 1600.
''' </summary>
<Collection("Server")>
Public Class LibraryTests

    ''' <summary>
    ''' Server fixture shared by every test in the "Server" collection, so all tests here talk to
    ''' one running server and one set of databases; this is why each test keeps to its own session
    ''' ID, owner and user numbers and its own day in 2031.
    ''' </summary>
    Private ReadOnly mclsServer As ServerFixture

    ''' <summary>
    ''' xUnit passes the collection fixture in and builds a fresh instance for each test, so this
    ''' reference is the only state a test gets from outside.
    ''' </summary>
    Public Sub New(ByVal clsServer As ServerFixture)
        mclsServer = clsServer
    End Sub

#Region " Document store "

    ''' <summary>
    ''' The 300000-byte document is larger than one 256 KiB page, so reading it back takes
    ''' ReadDocument through more than one fetch call, while the 1000-byte one fits in a single
    ''' page. Filing without bImmediate leaves TFileIndex at 0; filing with it gives a positive
    ''' index.
    ''' </summary>
    <Fact>
    Public Sub DocumentsStoredInAFolderAreListedAndReadBackByteForByte()
        Dim iClientID As Integer = Session(1601)
        Dim dtDay As Date = #1/6/2031#
        Dim bytaMedia() As Byte = Contents(1000, 1)
        Dim bytaArchived() As Byte = Contents(300000, 2)

        Dim iInMedia As Integer = StoreDocument(iClientID, dtDay, "media.txt", 1601, 12, 1, False, bytaMedia)
        Dim iArchived As Integer = StoreDocument(iClientID, dtDay, "archived.pdf", 1601, 12, 1, True, bytaArchived)

        ' Method 8 lists the folder of one day, with the day given as packet date bytes; the
        ' assertion expects the rows in the order the documents were stored.
        Dim clsRows As List(Of Dictionary(Of String, Object)) = ServerFixture.Rows(CType(Result(iClientID, 4, 8, 0, DayBytes(dtDay)).DeSerializeParamData(), ADODB.Recordset))
        Assert.Equal({"media.txt", "archived.pdf"}, clsRows.Select(Function(r) CStr(r("FileName"))).ToArray())
        Assert.Equal(0, CInt(clsRows(0)("TFileIndex")))
        Assert.True(CInt(clsRows(1)("TFileIndex")) > 0)
        Assert.Equal(bytaMedia, ReadDocument(iClientID, iInMedia))
        Assert.Equal(bytaArchived, ReadDocument(iClientID, iArchived))
    End Sub

    ''' <summary>
    ''' Three documents belong to owner 1602, with object types 12, 4 and 11, and one of type 12
    ''' belongs to owner 1699, which none of these searches may return. The policy class matches
    ''' types 12 and 4 but not 11, the client class matches 11 alone, and a search by type 12 and ID
    ''' 77 with class 0 finds only policy.pdf. Search sorts the names, so the server's order does
    ''' not matter.
    ''' </summary>
    <Fact>
    Public Sub SearchFindsAnOwnersDocumentsByClassAndByObject()
        Dim iClientID As Integer = Session(1602)
        Dim dtDay As Date = #1/7/2031#
        StoreDocument(iClientID, dtDay, "policy.pdf", 1602, 12, 77, False, Contents(10, 3))
        StoreDocument(iClientID, dtDay, "changes.txt", 1602, 4, 77, False, Contents(10, 4))
        StoreDocument(iClientID, dtDay, "profile.doc", 1602, 11, 0, False, Contents(10, 5))
        StoreDocument(iClientID, dtDay, "other.pdf", 1699, 12, 77, False, Contents(10, 6))

        Assert.Equal({"changes.txt", "policy.pdf"}, Search(iClientID, 1602, 0, 0, CTFileSystem.enumTFObjectClass.tfclassPolicy))
        Assert.Equal({"profile.doc"}, Search(iClientID, 1602, 0, 0, CTFileSystem.enumTFObjectClass.tfclassClient))
        Assert.Equal({"policy.pdf"}, Search(iClientID, 1602, 12, 77, 0))
    End Sub

    <Fact>
    Public Sub MovedDocumentBelongsToItsNewOwner()
        Dim iClientID As Integer = Session(1603)
        Dim iDocumentID As Integer = StoreDocument(iClientID, #1/8/2031#, "moved.pdf", 1603, 12, 5, False, Contents(10, 7))

        ' Method 14 takes the document, the new owner, the object type, the object ID and a
        ' reference (0 here); the handler reports success as -1.
        Assert.Equal(-1, Result(iClientID, 4, 14, iDocumentID, 1604, 12, 6, 0).DeSerializeParamData())

        ' The old owner 1603 is left with nothing, and the new owner 1604 has the document under
        ' type 12, ID 6.
        Assert.Empty(Search(iClientID, 1603, 0, 0, 0))
        Assert.Equal({"moved.pdf"}, Search(iClientID, 1604, 12, 6, 0))
    End Sub

    <Fact>
    Public Sub CopiesOfADocumentInTheOpenDayAndOfAnArchivedOneCarryTheirContentsIntoTheClosedDay()
        Dim iClientID As Integer = Session(1607)
        Dim dtDay As Date = #1/14/2031#
        Dim bytaMedia() As Byte = Contents(100, 15)
        Dim bytaArchived() As Byte = Contents(100, 16)
        Dim iInMedia As Integer = StoreDocument(iClientID, dtDay, "open.txt", 1607, 12, 1, False, bytaMedia)
        Dim iArchived As Integer = StoreDocument(iClientID, dtDay, "archived.txt", 1607, 12, 1, True, bytaArchived)

        ' Method 13 copies a document to owner 1608, type 12, ID 2, and returns the new document's
        ' ID; one copy is made of the open document and one of the archived one.
        Dim iCopy As Integer = CInt(Result(iClientID, 4, 13, iInMedia, 1608, 12, 2, 0).DeSerializeParamData())
        Dim iArchivedCopy As Integer = CInt(Result(iClientID, 4, 13, iArchived, 1608, 12, 2, 0).DeSerializeParamData())
        Assert.Equal(bytaMedia, ReadDocument(iClientID, iCopy))
        ' The test expects method 21 to give a positive number for the copy and checks nothing
        ' further about it.
        Assert.True(CInt(Result(iClientID, 4, 21, iCopy).DeSerializeParamData()) > 0)

        ' Method 4 closes the day, given as an MM/dd/yyyy string, for the owner; after it the
        ' original, its copy and the copy of the archived document must still read back byte for
        ' byte.
        Assert.Equal(-1, Result(iClientID, 4, 4, "01/14/2031", 1607).DeSerializeParamData())
        Assert.Equal(bytaMedia, ReadDocument(iClientID, iInMedia))
        Assert.Equal(bytaMedia, ReadDocument(iClientID, iCopy))
        Assert.Equal(bytaArchived, ReadDocument(iClientID, iArchivedCopy))
    End Sub

    <Fact>
    Public Sub DeleteRemovesADocumentAndItsFileButNotAnArchivedOne()
        Dim iClientID As Integer = Session(1605)
        Dim dtDay As Date = #1/9/2031#
        Dim iInMedia As Integer = StoreDocument(iClientID, dtDay, "gone.txt", 1605, 12, 1, False, Contents(10, 8))
        Dim iArchived As Integer = StoreDocument(iClientID, dtDay, "kept.txt", 1605, 12, 1, True, Contents(10, 9))
        ' The media file sits at AgencyFolder\TFILE\yyyyMMdd\<current item ID>, so 9 January 2031
        ' gives the folder 20310109. Checking that it exists first is what lets the later
        ' File.Exists show that method 20 removed it.
        Dim sMediaFile As String = Path.Combine(mclsServer.AgencyFolder, "TFILE", "20310109", CStr(ItemOf(iInMedia)))
        Assert.True(File.Exists(sMediaFile))

        Assert.True(CBool(Result(iClientID, 4, 20, iInMedia).DeSerializeParamData()))
        Assert.Null(mclsServer.Row("Agency", "SELECT * FROM TFDocument WHERE TFDocumentID = @ID", "@ID", iInMedia))
        Assert.False(File.Exists(sMediaFile))

        ' The refusal for an archived document comes in a reply that Result accepts as a success,
        ' with the message in the result param itself. The document row must stay in place.
        Assert.Equal("TFile has already been archived and cannot be removed!", ServerFixture.ErrorText(Result(iClientID, 4, 20, iArchived)))
        Assert.NotNull(mclsServer.Row("Agency", "SELECT * FROM TFDocument WHERE TFDocumentID = @ID", "@ID", iArchived))
    End Sub

    <Fact>
    Public Sub ClosedDayHasItsDocumentsInTheArchiveAndTakesNoMore()
        Dim iClientID As Integer = Session(1606)
        Dim dtDay As Date = #1/10/2031#
        Dim bytaContents() As Byte = Contents(100, 10)
        Dim iDocumentID As Integer = StoreDocument(iClientID, dtDay, "day.txt", 1606, 12, 1, False, bytaContents)

        Assert.Equal(-1, Result(iClientID, 4, 4, "01/10/2031", 1606).DeSerializeParamData())

        ' After the close, the document's item has a positive TFileIndex, the same mark immediate
        ' filing gives in the first test.
        Assert.True(CInt(mclsServer.Row("Agency", "SELECT TFileIndex FROM TFItem WHERE TFDocumentID = @ID", "@ID", iDocumentID)("TFileIndex")) > 0)
        Assert.Equal(bytaContents, ReadDocument(iClientID, iDocumentID))
        ' This call goes through Send instead of Result because an error reply is expected here
        ' and Result would fail the test on it; on such a reply Params(1) holds the error text.
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, False, AddMethod(dtDay, "late.txt", 1606, 12, 1, False, Contents(10, 11)))
        Assert.Contains("Folder is closed", ServerFixture.ErrorText(clsReply.Methods(0).Params(1)))
    End Sub

    <Fact>
    Public Sub ClosedDayArchivesEveryVersionFiledInIt()
        Dim iClientID As Integer = Session(1608)
        Dim dtDay As Date = #1/15/2031#
        Dim bytaFirst() As Byte = Contents(100, 17)
        Dim bytaSecond() As Byte = Contents(100, 18)
        Dim iDocumentID As Integer = StoreDocument(iClientID, dtDay, "versions.txt", 1608, 12, 1, False, bytaFirst)
        ' The first item ID has to be read before the update, because Curr_TFItemID then points at
        ' the new version.
        Dim iFirstItem As Integer = ItemOf(iDocumentID)
        ' A new version (Update) goes into the archive at once; the first stays in the media directory until the close.
        Result(iClientID, 4, 3, iDocumentID, iFirstItem, "versions.txt", "txt", "a test document", 0, 1608, 12, 1, 0, 1608, 0, _
               DayBytes(dtDay), bytaSecond, DayBytes(#1/1/1900#))

        ' After the close, the first version, read by its item ID with bVersion True, and the
        ' current version, read by document ID, must each give back their own bytes.
        Assert.Equal(-1, Result(iClientID, 4, 4, "01/15/2031", 1608).DeSerializeParamData())
        Assert.Equal(bytaFirst, ReadDocument(iClientID, iFirstItem, True))
        Assert.Equal(bytaSecond, ReadDocument(iClientID, iDocumentID))
    End Sub

    <Fact>
    Public Sub GroupOfAReferenceIsTheGroupOfItsDocuments()
        Dim iClientID As Integer = Session(1640)
        ' Method 15 creates a group named "group 1640" and returns its ID.
        Dim iGroupID As Integer = CInt(Result(iClientID, 4, 15, "group 1640").DeSerializeParamData())
        Dim iDocumentID As Integer = StoreDocument(iClientID, #1/13/2031#, "grouped.pdf", 1640, 12, 1, False, Contents(10, 14))
        ' Moved to the same owner and object under the reference 16400, then into the group.
        Result(iClientID, 4, 14, iDocumentID, 1640, 12, 1, 16400)
        Result(iClientID, 4, 23, iDocumentID, iGroupID)

        ' Method 22 looks up a group by reference. 16400, whose document was put into the group,
        ' gives the group's ID; 16401 has no document and gives 0.
        Assert.Equal(iGroupID, Result(iClientID, 4, 22, 16400).DeSerializeParamData())
        Assert.Equal(0, Result(iClientID, 4, 22, 16401).DeSerializeParamData())
    End Sub

    ''' <summary>Files a document through the store's Add (on the test media) and returns its TFDocumentID.</summary>
    Private Function StoreDocument(ByVal iClientID As Integer, ByVal dtDay As Date, ByVal sFileName As String, ByVal iOwnerID As Integer, _
            ByVal iObjectType As Integer, ByVal iObjectTypeID As Integer, ByVal bImmediate As Boolean, ByVal bytaContents() As Byte) As Integer
        ' The store is pointed at the test media folder before every Add, so no test depends on
        ' another having done it first.
        Result(iClientID, 4, 7, Path.Combine(mclsServer.AgencyFolder, "media"), "Library", 1)
        ' Send is used here rather than Result because the new ID arrives inside a '|'-separated
        ' string in Params(2), and only its first field is the ID: a reply "57|..." gives 57.
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, False, AddMethod(dtDay, sFileName, iOwnerID, iObjectType, iObjectTypeID, bImmediate, bytaContents))
        ' 100 is the reply type that Result also treats as success.
        Assert.Equal(100, clsReply.MessageType)
        Return CInt(CStr(clsReply.Methods(0).Params(2).DeSerializeParamData()).Split("|"c)(0))
    End Function

    Private Shared Function AddMethod(ByVal dtDay As Date, ByVal sFileName As String, ByVal iOwnerID As Integer, ByVal iObjectType As Integer, _
            ByVal iObjectTypeID As Integer, ByVal bImmediate As Boolean, ByVal bytaContents() As Byte) As CPhxMethod
        ' Arguments in the order method 4/1 reads them: the name, its extension without the dot
        ' ("media.txt" gives "txt"), a description, the owner (twice, at two places), the object
        ' type and ID, the day as packet bytes, bImmediate, the contents and a second date fixed
        ' at 1 January 1900. As the first test shows, bImmediate decides whether the document
        ' enters the archive when it is filed.
        Return ServerFixture.Method(4, 1, sFileName, IO.Path.GetExtension(sFileName).TrimStart("."c), "a test document", 0, iOwnerID, _
            iObjectType, iObjectTypeID, 0, iOwnerID, 0, DayBytes(dtDay), bImmediate, bytaContents, DayBytes(#1/1/1900#), "", 0)
    End Function

    ''' <summary>
    ''' Reads a document's current contents (or, with bVersion, those of the version iDocumentID names) through the
    ''' store's Fetch, page by page (the first call names the fetch, the following ones ask for its next pages).
    ''' </summary>
    Private Function ReadDocument(ByVal iClientID As Integer, ByVal iDocumentID As Integer, Optional ByVal bVersion As Boolean = False) As Byte()
        Dim clsContents As New List(Of Byte)
        Dim sFetchID As String = ""
        Dim iLast As Integer
        Do
            ' Each page is a new request: the document or item ID, the version flag, a zero long,
            ' False, the fetch ID (empty on the first call, then the one the last reply returned)
            ' and the page number.
            Dim clsRequest As New CRPCBag
            clsRequest.AddLong(iDocumentID)
            clsRequest.AddBoolean(bVersion)
            clsRequest.AddLong(0)
            clsRequest.AddBoolean(False)
            clsRequest.AddString(sFetchID)
            ' The page number is the bytes already gathered divided by 262144. With pages of that
            ' size, a 300000-byte document asks for page 0 and then, once 262144 bytes have
            ' arrived, for page 1.
            clsRequest.AddLong(clsContents.Count \ (256 * 1024))
            Dim clsReply As CRPCBag = ServerFixture.Bag(Result(iClientID, 4, 2, clsRequest))
            sFetchID = clsReply.GetString()
            iLast = clsReply.GetLong()
            clsContents.AddRange(clsReply.GetByteArray())
        Loop While clsContents.Count <= iLast
        Return clsContents.ToArray()
    End Function

    ''' <summary>The file names that the store's Search finds for an owner, in name order.</summary>
    Private Function Search(ByVal iClientID As Integer, ByVal iOwnerID As Integer, ByVal iObjectType As Integer, ByVal iObjectTypeID As Integer, _
            ByVal eClass As CTFileSystem.enumTFObjectClass) As String()
        Dim clsRequest As New CRPCBag
        ' Six longs: two leading zeros, then owner, object type, object ID and class; the tests
        ' pass 0 for the criteria they do not use.
        For Each iValue As Integer In {0, 0, iOwnerID, iObjectType, iObjectTypeID, eClass}
            clsRequest.AddLong(iValue)
        Next
        ' The reply bag is loaded into a CTFDocuments built with Nothing; it enumerates as
        ' DictionaryEntry pairs whose values are the CTFDocument objects.
        Dim clsDocuments As New CTFDocuments(Nothing)
        clsDocuments.RPCData = ServerFixture.Bag(Result(iClientID, 4, 19, clsRequest))
        Return clsDocuments.Cast(Of DictionaryEntry).Select(Function(e) CType(e.Value, CTFDocument).Filename).OrderBy(Function(s) s).ToArray()
    End Function

    Private Function ItemOf(ByVal iDocumentID As Integer) As Integer
        ' Reads the document's current item straight from the Agency database; the tests use it to
        ' build the media file path and to name an earlier version for ReadDocument.
        Return CInt(mclsServer.Row("Agency", "SELECT Curr_TFItemID FROM TFDocument WHERE TFDocumentID = @ID", "@ID", iDocumentID)("Curr_TFItemID"))
    End Function

#End Region

#Region " Server files and archives "

    <Fact>
    Public Sub FileSavedInTheAgencyFolderIsFetchedBackAndDeleted()
        Dim iClientID As Integer = Session(1610)
        Dim sFile As String = "Library\Files\saved.bin"
        Dim bytaContents() As Byte = Contents(5000, 12)

        ' Method 3/1 saves bytes at a path relative to the agency folder, with True as its last
        ' argument; -1 reports success.
        Assert.Equal(-1, Result(iClientID, 3, 1, sFile, bytaContents, True).DeSerializeParamData())

        ' The file is read from disk directly, to show that the backslash path maps to
        ' Library\Files\saved.bin under the agency folder.
        Assert.Equal(bytaContents, File.ReadAllBytes(Path.Combine(mclsServer.AgencyFolder, "Library", "Files", "saved.bin")))
        Assert.Equal(bytaContents, Result(iClientID, 3, 2, sFile).DeSerializeParamData())
        ' Method 3/7 checks whether the file exists: true after the save, false after the delete
        ' (method 3/3).
        Assert.True(CBool(Result(iClientID, 3, 7, sFile).DeSerializeParamData()))
        Assert.Equal(-1, Result(iClientID, 3, 3, sFile, True).DeSerializeParamData())
        Assert.False(CBool(Result(iClientID, 3, 7, sFile).DeSerializeParamData()))

        ' With no data, the file uploaded to the Temp folder under the ID is saved and taken away.
        Dim sUpload As String = Path.Combine(mclsServer.AgencyFolder, "Temp", "upload1610.tmp")
        Directory.CreateDirectory(Path.GetDirectoryName(sUpload))
        File.WriteAllBytes(sUpload, bytaContents)
        Assert.Equal(-1, Result(iClientID, 3, 1, sFile, New Byte() {}, True, "upload1610.tmp").DeSerializeParamData())
        ' The file saved from the upload must return the same bytes that were written to the Temp
        ' folder.
        Assert.Equal(bytaContents, Result(iClientID, 3, 2, sFile).DeSerializeParamData())
        Assert.False(File.Exists(sUpload))
    End Sub

    <Fact>
    Public Sub FileIsAppendedToAndItsLengthAndItsFolderAreRead()
        Dim iClientID As Integer = Session(1641)
        Dim sFile As String = "Library\Appended\log.bin"
        Dim bytaFirst() As Byte = Contents(300, 15)
        Dim bytaMore() As Byte = Contents(200, 16)
        Result(iClientID, 3, 1, sFile, bytaFirst, True)

        ' Method 3/6 appends to the existing file, so the contents become the 300 first bytes
        ' followed by the 200 new ones.
        Assert.Equal(-1, Result(iClientID, 3, 6, sFile, bytaMore).DeSerializeParamData())
        Assert.Equal(bytaFirst.Concat(bytaMore).ToArray(), Result(iClientID, 3, 2, sFile).DeSerializeParamData())
        ' Method 3/8 gives the file length: 300 + 200 = 500.
        Assert.Equal(500, Result(iClientID, 3, 8, sFile).DeSerializeParamData())
        ' Method 3/9 lists a folder: a count (1 here), then for each file its name, a string the
        ' test skips, and its contents.
        Dim clsFolder As CRPCBag = ServerFixture.Bag(Result(iClientID, 3, 9, "Library\Appended"))
        Assert.Equal(1, clsFolder.GetLong())
        Assert.Equal("log.bin", clsFolder.GetString())
        clsFolder.GetString()
        Assert.Equal(bytaFirst.Concat(bytaMore).ToArray(), clsFolder.GetByteArray())
    End Sub

    <Fact>
    Public Sub DocumentAddedToAnArchiveInTheAgencyFolderIsReadByNameAndIndexAndDeleted()
        Dim iClientID As Integer = Session(1611)
        Dim sArchive As String = "Library\Archives\letters.sdb"
        Dim bytaContents() As Byte = Contents(2000, 13)
        ' The archive's folder is created first; the archive is made inside it by method 13/7,
        ' which returns 1 here.
        Directory.CreateDirectory(Path.Combine(mclsServer.AgencyFolder, "Library", "Archives"))

        Assert.Equal(1, Result(iClientID, 13, 7, sArchive).DeSerializeParamData())
        ' Method 13/4 arguments: archive, adding user, date bytes, document type 3, file name,
        ' business ID, description and contents; it returns the new index.
        Dim iIndex As Integer = CInt(Result(iClientID, 13, 4, sArchive, "clerk", DayBytes(#1/6/2031#), 3, "letter.doc", "1611:1", _
            "a letter", bytaContents).DeSerializeParamData())

        ' Method 13/1 fetches by name when given a string and by index when given an integer; both
        ' must give the same bytes.
        Assert.Equal(bytaContents, Result(iClientID, 13, 1, sArchive, "letter.doc").DeSerializeParamData())
        Assert.Equal(bytaContents, Result(iClientID, 13, 1, sArchive, iIndex).DeSerializeParamData())
        Assert.Equal(-1, Result(iClientID, 13, 5, sArchive, iIndex, 1).DeSerializeParamData())
        ' The archive file is opened directly to check that method 13/5 (flag 1) leaves the entry
        ' marked Deleted, still present in GetDocumentInfo.
        Dim clsArchive As BelnoBex.CSISDBArchive = BelnoBex.CSISDBArchive.OpenArchive(Path.Combine(mclsServer.AgencyFolder, "Library", "Archives", "letters.sdb"))
        Assert.True(clsArchive.GetDocumentInfo(iIndex).Deleted)
    End Sub

    <Fact>
    Public Sub ArchiveListingHoldsEachDocumentNotDeleted()
        Dim iClientID As Integer = Session(1671)
        Dim sArchive As String = NewArchive(iClientID, "listed.sdb")
        Dim iGone As Integer = AddToArchive(iClientID, sArchive, "gone.doc", Contents(10, 14))
        Dim iKept As Integer = AddToArchive(iClientID, sArchive, "kept.doc", Contents(30, 15))
        ' gone.doc is deleted with flag 0 before the listing, so only kept.doc may appear.
        Result(iClientID, 13, 5, sArchive, iGone, 0)

        ' Method 13/2 returns the listing as an XML string.
        Dim clsListing As Xml.Linq.XElement = Xml.Linq.XElement.Parse(CStr(Result(iClientID, 13, 2, sArchive).DeSerializeParamData()))
        Assert.Equal("BRADATEC", clsListing.Name.LocalName)
        ' The description holds "&", so the listing parsing at all shows the text was escaped.
        ' Each Document element is joined from seven fields; DataLength is 30, the size of
        ' kept.doc's contents.
        Assert.Equal({iKept & "|kept.doc|3|B-kept.doc|about kept.doc & more|clerk|30"}, clsListing.Elements("Document").Select(Function(e) _
            String.Join("|", {"IndexID", "FileName", "DocumentType", "BusinessID", "Description", "AddedBy", "DataLength"}.Select(Function(s) e.Element(s).Value))))
        ' DateAdded is expected to be today, not the 6 January 2031 passed when adding.
        Assert.Equal(Date.Today, CDate(clsListing.Element("Document").Element("DateAdded").Value).Date)
    End Sub

    <Fact>
    Public Sub UpdatedArchiveDocumentIsANewVersionReadByNameAndItsNewIndex()
        Dim iClientID As Integer = Session(1672)
        Dim sArchive As String = NewArchive(iClientID, "updated.sdb")
        Dim iOld As Integer = AddToArchive(iClientID, sArchive, "memo.doc", Contents(10, 16))
        Dim bytaNew() As Byte = Contents(20, 17)

        ' Method 13/3 updates by old index: type, name, business ID, description and new contents.
        ' It returns a different index for the new version.
        Dim iNew As Integer = CInt(Result(iClientID, 13, 3, sArchive, iOld, 3, "memo.doc", "B-memo.doc", "the memo, again", bytaNew).DeSerializeParamData())

        Assert.NotEqual(iOld, iNew)
        Assert.Equal(bytaNew, Result(iClientID, 13, 1, sArchive, "memo.doc").DeSerializeParamData())
        Assert.Equal(bytaNew, Result(iClientID, 13, 1, sArchive, iNew).DeSerializeParamData())
        ' The old index no longer resolves; the name now leads to the new contents.
        Assert.Contains("does not exist", ArchiveError(iClientID, sArchive, iOld))
    End Sub

    <Fact>
    Public Sub DeletedArchiveDocumentIsFoundNeitherByIndexNorByName()
        Dim iClientID As Integer = Session(1673)
        Dim sArchive As String = NewArchive(iClientID, "deleted.sdb")
        Dim iGone As Integer = AddToArchive(iClientID, sArchive, "gone.doc", Contents(10, 18))
        Dim bytaKept() As Byte = Contents(10, 19)
        Dim iKept As Integer = AddToArchive(iClientID, sArchive, "kept.doc", bytaKept)

        ' Deleting with flag 0 must make the document unreachable both by index and by name, while
        ' the other document still reads back.
        Assert.Equal(-1, Result(iClientID, 13, 5, sArchive, iGone, 0).DeSerializeParamData())

        Assert.Contains("does not exist", ArchiveError(iClientID, sArchive, iGone))
        Assert.Contains("does not exist", ArchiveError(iClientID, sArchive, "gone.doc"))
        Assert.Equal(bytaKept, Result(iClientID, 13, 1, sArchive, iKept).DeSerializeParamData())
    End Sub

    ''' <summary>Makes an archive of the name in Library\Archives (object 13, method 7) and returns its path.</summary>
    Private Function NewArchive(ByVal iClientID As Integer, ByVal sName As String) As String
        ' CreateDirectory does nothing if the folder is already there, so several tests can call
        ' this.
        Directory.CreateDirectory(Path.Combine(mclsServer.AgencyFolder, "Library", "Archives"))
        Result(iClientID, 13, 7, "Library\Archives\" & sName)
        Return "Library\Archives\" & sName
    End Function

    ''' <summary>Adds a document of type 3 (method 4), described after its name, and returns its index.</summary>
    Private Function AddToArchive(ByVal iClientID As Integer, ByVal sArchive As String, ByVal sFileName As String, ByVal bytaContents() As Byte) As Integer
        ' The business ID "B-" & name and the description "about <name> & more" are the values
        ' ArchiveListingHoldsEachDocumentNotDeleted expects.
        Return CInt(Result(iClientID, 13, 4, sArchive, "clerk", DayBytes(#1/6/2031#), 3, sFileName, "B-" & sFileName, _
            "about " & sFileName & " & more", bytaContents).DeSerializeParamData())
    End Function

    ''' <summary>The error that getting a document (method 1, by index or by name) gives.</summary>
    Private Function ArchiveError(ByVal iClientID As Integer, ByVal sArchive As String, ByVal oDocument As Object) As String
        ' Send instead of Result, since an error reply is expected; its text is in Params(1).
        Return ServerFixture.ErrorText(mclsServer.Send(iClientID, False, ServerFixture.Method(13, 1, sArchive, oDocument)).Methods(0).Params(1))
    End Function

#End Region

#Region " Application settings "

    <Fact>
    Public Sub SettingSavedForAnEmployeeAndForTheAgencyIsReadBack()
        Dim iClientID As Integer = Session(1612)
        Const SETTING As String = "Library\Tests\Colour"

        ' The user's value is written twice; the second write ("red") must replace "blue", and the
        ' enterprise value is kept apart from it.
        Result(iClientID, 17, 2, SETTING, CAppSettings.enumAppSettingContextLevel.clUser, 1612, "blue")
        Result(iClientID, 17, 2, SETTING, CAppSettings.enumAppSettingContextLevel.clEnterprise, 1, "green")
        Result(iClientID, 17, 2, SETTING, CAppSettings.enumAppSettingContextLevel.clUser, 1612, "red")

        ' Method 17/1 prefixes a found value with "+".
        Assert.Equal("+red", Result(iClientID, 17, 1, SETTING, CAppSettings.enumAppSettingContextLevel.clUser, 1612).DeSerializeParamData())
        Assert.Equal("+green", Result(iClientID, 17, 1, SETTING, CAppSettings.enumAppSettingContextLevel.clEnterprise, 1).DeSerializeParamData())
        ' Method 17/4 with 1, 0 and 1612 returns a count, then for each entry two longs (level and
        ' ID), the path and the value. Only this test's path is kept, since the database is shared
        ' with other tests.
        Dim clsAll As CRPCBag = ServerFixture.Bag(Result(iClientID, 17, 4, 1, 0, 1612))
        Dim clsValues As New List(Of String)
        For i As Integer = 1 To clsAll.GetLong()
            Dim sContext As String = clsAll.GetLong() & ":" & clsAll.GetLong()
            Dim sPath As String = clsAll.GetString()
            Dim sValue As String = clsAll.GetString()
            If sPath = SETTING Then clsValues.Add(sContext & "=" & sValue)
        Next
        ' The enterprise entry shows as 4:1 and the user's as 32:1612, one each, with the
        ' enterprise first.
        Assert.Equal({"4:1=green", "32:1612=red"}, clsValues)
    End Sub

    <Fact>
    Public Sub SettingReadTellsAnEmptyValueFromAMissingOrDeletedOne()
        Dim iClientID As Integer = Session(1613)
        Const SETTING As String = "Library\Tests\Empty"
        Dim eUser As CAppSettings.enumAppSettingContextLevel = CAppSettings.enumAppSettingContextLevel.clUser

        ' "-" means no value exists; after saving an empty string the read gives "+" with nothing
        ' after it, and after the delete (17/3) it gives "-" again.
        Assert.Equal("-", Result(iClientID, 17, 1, SETTING, eUser, 1613).DeSerializeParamData())
        Result(iClientID, 17, 2, SETTING, eUser, 1613, "")
        Assert.Equal("+", Result(iClientID, 17, 1, SETTING, eUser, 1613).DeSerializeParamData())
        Result(iClientID, 17, 3, SETTING, eUser, 1613)
        Assert.Equal("-", Result(iClientID, 17, 1, SETTING, eUser, 1613).DeSerializeParamData())
    End Sub

#End Region

#Region " Licence "

    <Fact>
    Public Sub LicenceKeyIsReadAndAKeyTheChecksRefuseIsNotSaved()
        Dim iClientID As Integer = Session(1614)

        ' Method 34/6 checks a key and saves it only if the checks pass; this one is refused, so
        ' the call gives False.
        Assert.False(CBool(Result(iClientID, 34, 6, "ABCDEFG-HIJKLMN-OPQRSTU").DeSerializeParamData()))

        ' The key column for agency 1 in the system database stays empty, and method 34/7 reads it
        ' back as "".
        Assert.Equal("", mclsServer.Row("PHXSYS", "SELECT LicenseKey FROM RegServers WHERE AgencyID = 1")("LicenseKey"))
        Assert.Equal("", Result(iClientID, 34, 7).DeSerializeParamData())
    End Sub

    <Fact>
    Public Sub SlotsAreReadAndSavedWithTheirIDsAndNoneIsFreeWithoutALicence()
        Dim iClientID As Integer = Session(1615)
        ' A slot row is inserted straight into LICKEY so that a known machine name is among the
        ' slots.
        mclsServer.Execute("Agency", "INSERT INTO LICKEY (SlotNo, StationCode, MachineName, Value) VALUES (7, 'ST1615', 'PC-1615', '')")

        Dim clsSlots As List(Of CSlot) = Slots(iClientID)
        Assert.Contains("PC-1615", clsSlots.Select(Function(s) s.FixedName))
        ' GetAllSlots must return every LICKEY row, including rows other tests may have added.
        Assert.Equal(CInt(mclsServer.Row("Agency", "SELECT COUNT(*) AS N FROM LICKEY")("N")), clsSlots.Count)

        ' Saved back with a new slot: the slots keep their IDs, the new one gets its own.
        clsSlots.Add(New CSlot(0, 8, "ST1616", "", "PC-1616", "", ""))
        Dim clsSave As New CRPCBag
        ' The count goes in as an Integer, followed by one property bag per slot: the same shape
        ' Slots reads.
        clsSave.AddInteger(CShort(clsSlots.Count))
        For Each clsSlot As CSlot In clsSlots
            clsSave.AddPropertyBag(clsSlot.RPCData)
        Next
        ' Method 34/5 saves the whole slot list.
        Assert.True(CBool(Result(iClientID, 34, 5, clsSave).DeSerializeParamData()))
        Dim clsSaved As List(Of CSlot) = Slots(iClientID)
        Assert.Equal(clsSlots.Select(Function(s) s.FixedName).OrderBy(Function(s) s), clsSaved.Select(Function(s) s.FixedName).OrderBy(Function(s) s))
        ' Slots that already had an ID must come back with the same ID and name; the new slot,
        ' created with ID 0, is left out of this comparison.
        Assert.Equal(clsSlots.Where(Function(s) s.LicenseID > 0).Select(Function(s) s.LicenseID & s.FixedName).OrderBy(Function(s) s), _
                     clsSaved.Where(Function(s) s.FixedName <> "PC-1616").Select(Function(s) s.LicenseID & s.FixedName).OrderBy(Function(s) s))

        ' With no licence saved, method 34/2 reports False.
        Assert.False(CBool(Result(iClientID, 34, 2).DeSerializeParamData()))
    End Sub

    ''' <summary>The agency's licence slots (GetAllSlots).</summary>
    Private Function Slots(ByVal iClientID As Integer) As List(Of CSlot)
        ' The reply is a Short count followed by that many property bags, one per slot.
        Dim clsBag As CRPCBag = ServerFixture.Bag(Result(iClientID, 34, 3))
        Dim clsSlots As New List(Of CSlot)
        For i As Integer = 1 To clsBag.GetInteger()
            clsSlots.Add(New CSlot(clsBag.GetPropertyBag()))
        Next
        Return clsSlots
    End Function

#End Region

#Region " Activities "

    <Fact>
    Public Sub ActivitiesLoggedUnderAParentAreListedThere()
        Dim iClientID As Integer = Session(1620)
        ' The child is logged with the parent's ID and a failed status.
        Dim iParentID As Integer = LogActivity(iClientID, 0, "01/06/2031 10:00:00", 1620, CActivities.enumActivityStatus.eActivityStatusSuccess, "download", 1)
        Dim iChildID As Integer = LogActivity(iClientID, iParentID, "01/06/2031 10:01:00", 1620, CActivities.enumActivityStatus.eActivityStatusFail, "import failed", 10)

        ' Method 19/1 with parent 0 lists only top-level activities for the user and range; given
        ' the parent's ID, it lists only its children. Method 19/6 lists both.
        Assert.Equal({"download"}, Descriptions(Result(iClientID, 19, 1, "01/06/2031", "01/07/2031", 1620, 0, 0, 0)))
        Assert.Equal({"import failed"}, Descriptions(Result(iClientID, 19, 1, "01/06/2031", "01/07/2031", 1620, 0, 0, iParentID)))
        Assert.Equal({"download", "import failed"}, Descriptions(Result(iClientID, 19, 6, "01/06/2031", "01/07/2031", 1620, 0, 0, 0)))
        ' The failed child is stored with Status 2.
        Assert.Equal(2, CInt(mclsServer.Row("Agency", "SELECT Status FROM LOGActivity WHERE ActivityID = @ID", "@ID", iChildID)("Status")))
    End Sub

    <Fact>
    Public Sub SaveOfErrorsOnlyLogsTheFailedActivitiesAndGivesTheOthersNoID()
        Dim iClientID As Integer = Session(1621)
        Dim rsActivities As New ADODB.Recordset
        ' A disconnected ADO recordset is built in memory: fields must be appended before Open,
        ' and Description is a 100-character varchar.
        For Each sField As String In {"ParentActivityID", "ActivityType", "UserId", "Status", "ModuleID", "ApplicationID", "ObjectID", "ObjectType", "ActivityID"}
            rsActivities.Fields.Append(sField, ADODB.DataTypeEnum.adInteger)
        Next
        rsActivities.Fields.Append("StartTime", ADODB.DataTypeEnum.adDate)
        rsActivities.Fields.Append("EndTime", ADODB.DataTypeEnum.adDate)
        rsActivities.Fields.Append("Description", ADODB.DataTypeEnum.adVarChar, 100)
        rsActivities.Open()
        ' Two rows: a success described as "fine" and a failure described as "broken".
        For Each oaRow As Object() In {New Object() {CActivities.enumActivityStatus.eActivityStatusSuccess, "fine"}, _
                                       New Object() {CActivities.enumActivityStatus.eActivityStatusFail, "broken"}}
            rsActivities.AddNew()
            For Each sField As String In {"ParentActivityID", "ActivityType", "ModuleID", "ApplicationID", "ObjectID", "ObjectType", "ActivityID"}
                rsActivities.Fields(sField).Value = 0
            Next
            rsActivities.Fields("UserId").Value = 1621
            rsActivities.Fields("Status").Value = CInt(oaRow(0))
            rsActivities.Fields("Description").Value = oaRow(1)
            rsActivities.Fields("StartTime").Value = #1/7/2031 9:00:00 AM#
            rsActivities.Fields("EndTime").Value = #1/7/2031 9:01:00 AM#
            rsActivities.Update()
        Next
        ' MoveFirst puts the cursor back on the first row before the recordset is sent.
        rsActivities.MoveFirst()

        ' Method 19/2 with 1 returns the recordset with the IDs it assigned.
        Dim clsSaved As List(Of Dictionary(Of String, Object)) = ServerFixture.Rows(CType(Result(iClientID, 19, 2, 1, rsActivities).DeSerializeParamData(), ADODB.Recordset))

        ' The successful row gets ID 0; only the failed one is written to LOGActivity, where its
        ' ID matches the returned second row and its status is 2.
        Assert.Equal(0, CInt(clsSaved(0)("ActivityID")))
        Dim clsLogged As Dictionary(Of String, Object) = mclsServer.Row("Agency", "SELECT * FROM LOGActivity WHERE UserID = 1621")
        Assert.Equal({CInt(clsSaved(1)("ActivityID")), 2}, {CInt(clsLogged("ActivityID")), CInt(clsLogged("Status"))})
        Assert.Equal("broken", clsLogged("Description"))
        Assert.Equal(1, CInt(mclsServer.Row("Agency", "SELECT COUNT(*) AS N FROM LOGActivity WHERE UserID = 1621")("N")))
    End Sub

    <Fact>
    Public Sub CommunicationHistoryReadsADownloadsPoliciesAndExceptions()
        Dim iClientID As Integer = Session(1622)
        Dim iDownloadID As Integer = LogActivity(iClientID, 0, "01/08/2031 09:00:00", 1622, CActivities.enumActivityStatus.eActivityStatusSuccess, "download", 1)
        ' Each policy of the download logged with its type (InsertPolicyActivity, method 4).
        For Each oaRow As Object() In {New Object() {"P-1622-IN", 1}, New Object() {"P-1622-WARN", 2}, New Object() {"P-1622-DPA", 5}}
            ' Method 19/4 logs a policy under the download, with the policy number third and its
            ' type last: 1, 2 and 5 here.
            Result(iClientID, 19, 4, iDownloadID, "", oaRow(0), 0, "Insured", "01/08/2031", "0", "01/08/2031", "0", 0, 0, "", oaRow(1))
        Next

        ' Method 19/7 returns several recordsets packed into one raw param rather than a single
        ' value.
        Dim clsParam As CPhxParam = Result(iClientID, 19, 7, 0, 0, "01/08/2031 00:00:00", "01/08/2031 23:59:59", 0)

        Dim clsLists As New List(Of List(Of Dictionary(Of String, Object)))
        Dim iOffset As Integer = 6
        ' After six skipped leading bytes, each recordset is a 4-byte length followed by ADTG
        ' bytes. If the first is 1000 bytes long, the next length sits at 6 + 4 + 1000 = 1010. The
        ' loop stops once the offset reaches PLength.
        Do While iOffset < clsParam.PLength
            Dim iLength As Integer = CPhxCommUtil.BytesToNumber(clsParam.Param, iOffset, 4)
            Dim bytaRecordset(iLength - 1) As Byte
            Array.Copy(clsParam.Param, iOffset + 4, bytaRecordset, 0, iLength)
            clsLists.Add(ServerFixture.Rows(CADOConverter.AdtgBytesToRecordset(bytaRecordset)))
            iOffset += 4 + iLength
        Loop
        ' Sessions, ExceptionList, Companies, PolicyFileList, CommissionList, CompanyMessages, DPAList, ClaimFileList
        Assert.Equal(8, clsLists.Count)
        Assert.Contains(iDownloadID, clsLists(0).Select(Function(r) CInt(r("ActivityID"))))
        ' Type 2 is expected in list 1, type 1 in list 3 and type 5 in list 6, each only under
        ' this download's ActivityID.
        For Each oaList As Object() In {New Object() {1, "P-1622-WARN"}, New Object() {3, "P-1622-IN"}, New Object() {6, "P-1622-DPA"}}
            Assert.Equal({CStr(oaList(1))}, clsLists(CInt(oaList(0))).Where(Function(r) CInt(r("ActivityID")) = iDownloadID).Select(Function(r) CStr(r("PolicyNumber"))))
        Next
    End Sub

    <Fact>
    Public Sub PolicyActivityKeepsItsTransactionTypeAndMatchStatus()
        Dim iClientID As Integer = Session(1642)
        Dim iDownloadID As Integer = LogActivity(iClientID, 0, "01/09/2031 09:00:00", 1642, CActivities.enumActivityStatus.eActivityStatusSuccess, "download", 1)

        ' The policy is logged with match status 3 and transaction type "RWL" in the fourth and
        ' tenth places.
        Result(iClientID, 19, 4, iDownloadID, "", "P-1642", 3, "Insured", "01/09/2031", "RWL", "01/09/2031", "0", 0, 0, "", 1)

        Dim clsRow As Dictionary(Of String, Object) = mclsServer.Row("Agency", "SELECT * FROM LOGPolicyActivity WHERE ActivityID = @ID", "@ID", iDownloadID)
        ' Both are read back from LOGPolicyActivity as strings.
        Assert.Equal({"RWL", "3"}, {CStr(clsRow("TransactionType")), CStr(clsRow("MatchStatus"))})
    End Sub

    ''' <summary>Logs an activity of a minute (InsertActivity) and returns its ID.</summary>
    Private Function LogActivity(ByVal iClientID As Integer, ByVal iParentID As Integer, ByVal sStart As String, ByVal iUserID As Integer, _
            ByVal eStatus As CActivities.enumActivityStatus, ByVal sDescription As String, ByVal iModuleID As Integer) As Integer
        ' The end time is one minute after the start. The activity type is download and the
        ' application is the partner server; the last two arguments are 0.
        Return CInt(Result(iClientID, 19, 3, iParentID, CActivities.enumActivityTypes.eActivityDownload, sStart, CStr(CDate(sStart).AddMinutes(1)), _
            iUserID, eStatus, sDescription, iModuleID, CActivities.enumApplicationTypes.eApplicationPartnerServer, 0, 0).DeSerializeParamData())
    End Function

    Private Shared Function Descriptions(ByVal clsParam As CPhxParam) As String()
        ' Returns one Description per row, in row order.
        Return ServerFixture.Rows(CType(clsParam.DeSerializeParamData(), ADODB.Recordset)).Select(Function(r) CStr(r("Description"))).ToArray()
    End Function

#End Region

#Region " Permissions "

    <Fact>
    Public Sub EmployeesBranchPermissionsGrantWhatTheirSlotsHold()
        Dim iClientID As Integer = Session(1623)
        ' Character 43 holds the slots of permissions 169 to 172: 2 grants the first (letter editor access)
        ' and leaves the third (letter edit) unassigned.
        mclsServer.Execute("Agency", "INSERT INTO SecEmployeeBranch (EmployeeID, BranchID, ACList, RoleList) VALUES (1623, 1623, @ACList, 0)", _
            "@ACList", EncodedACList(New String("@"c, 42) & Chr(2)))

        ' The template manager's letter editor check (object 39, method 16): read 0, write 1.
        Assert.Equal({True, False, False}, {LetterEditorPermission(iClientID, 1623, 0), LetterEditorPermission(iClientID, 1623, 1), _
                                            LetterEditorPermission(iClientID, 1624, 0)})
    End Sub

    Private Function LetterEditorPermission(ByVal iClientID As Integer, ByVal iEmployeeID As Short, ByVal iCheck As Short) As Boolean
        Dim clsRequest As New CRPCBag
        ' Both the long and the string carry 1623, the ID the test's row uses; then the check and
        ' the employee.
        clsRequest.AddLong(1623)
        clsRequest.AddString("1623")
        clsRequest.AddInteger(iCheck)
        clsRequest.AddInteger(iEmployeeID)
        Return ServerFixture.Bag(Result(iClientID, 39, 16, clsRequest)).GetBoolean()
    End Function

    ''' <summary>
    ''' A permission list in the self-keyed form that CEncryption.Decode reads, with key 0: the length
    ''' around the key digits, and each byte as a pair of hex digits, one from the front and its mirror
    ''' from the back (the high one in front on every other byte), with the byte sum in the middle.
    ''' </summary>
    Friend Shared Function EncodedACList(ByVal sACList As String) As String
        ' Example for one character "A" (65): the front digit is 4 and the back digit is 1, the
        ' sum 65 gives the middle "41", so the word is "4411". The length 1 then wraps it as "10"
        ' + "4411" + "0" + "0".
        Const HEX_DIGITS As String = "0123456789ABCDEF"
        Dim iLength As Integer = sACList.Length
        ' The word holds two digits per character plus two for the sum: 43 characters give 88.
        Dim caWord(2 * iLength + 1) As Char
        Dim iSum As Integer = 0
        For i As Integer = 0 To iLength - 1
            Dim iByte As Integer = AscW(sACList(i))
            iSum += iByte
            ' Even positions put the high digit in front, odd ones the low digit.
            Dim iFront As Integer = If(i Mod 2 = 0, iByte \ 16, iByte Mod 16)
            Dim iBack As Integer = If(i Mod 2 = 0, iByte Mod 16, iByte \ 16)
            caWord(i) = HEX_DIGITS(iFront)
            caWord(caWord.Length - 1 - i) = HEX_DIGITS(iBack)
        Next
        ' Only the low byte of the sum is kept. For the test's 42 '@' (64) and one Chr(2), 2690
        ' gives 130, written "82".
        caWord(iLength) = HEX_DIGITS((iSum And &HFF) \ 16)
        caWord(iLength + 1) = HEX_DIGITS(iSum And 15)
        ' The length is split as its low digit first and its high digit last: 43 gives "B" and
        ' "2". Lengths of 256 or more, or character codes above 255, would index past HEX_DIGITS.
        Return HEX_DIGITS(iLength Mod 16) & "0" & New String(caWord) & "0" & HEX_DIGITS(iLength \ 16)
    End Function

#End Region

#Region " Helpers "

    Private Function Session(ByVal iSessionID As Short) As Integer
        ' The session ID is passed both as the session and as the user; the returned client ID
        ' addresses all of that test's calls.
        Return mclsServer.AddSession(iSessionID, iSessionID, "LIBRARY")
    End Function

    ''' <summary>Sends one method and returns its result param, the call having succeeded.</summary>
    Private Function Result(ByVal iClientID As Integer, ByVal iObjType As Integer, ByVal iMethodType As Integer, ByVal ParamArray oaValues() As Object) As CPhxParam
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, False, ServerFixture.Method(iObjType, iMethodType, oaValues))
        ' Any reply type other than 100 fails the test with the error text from Params(1);
        ' Params(2) holds the result.
        If clsReply.MessageType <> 100 Then Assert.Fail(ServerFixture.ErrorText(clsReply.Methods(0).Params(1)))
        Return clsReply.Methods(0).Params(2)
    End Function

    ''' <summary>A date as the packets carry it (CPhxCommUtil.DateToBytes).</summary>
    Private Shared Function DayBytes(ByVal dtDay As Date) As Byte()
        ' A six-byte buffer, which DateToBytes fills from offset 0.
        Dim bytaDate(5) As Byte
        CPhxCommUtil.DateToBytes(dtDay, bytaDate, 0)
        Return bytaDate
    End Function

    Private Shared Function Contents(ByVal iLength As Integer, ByVal iSeed As Integer) As Byte()
        Dim bytaContents(iLength - 1) As Byte
        ' The seeded Random makes the bytes the same on every run, and different seeds give
        ' different contents, so documents that were swapped would fail the byte comparisons.
        Dim clsRandom As New Random(iSeed)
        clsRandom.NextBytes(bytaContents)
        Return bytaContents
    End Function

#End Region

End Class
