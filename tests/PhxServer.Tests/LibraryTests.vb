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

    Private ReadOnly mclsServer As ServerFixture

    Public Sub New(ByVal clsServer As ServerFixture)
        mclsServer = clsServer
    End Sub

#Region " Document store "

    <Fact>
    Public Sub DocumentsStoredInAFolderAreListedAndReadBackByteForByte()
        Dim iClientID As Integer = Session(1601)
        Dim dtDay As Date = #1/6/2031#
        Dim bytaMedia() As Byte = Contents(1000, 1)
        Dim bytaArchived() As Byte = Contents(300000, 2)

        Dim iInMedia As Integer = StoreDocument(iClientID, dtDay, "media.txt", 1601, 12, 1, False, bytaMedia)
        Dim iArchived As Integer = StoreDocument(iClientID, dtDay, "archived.pdf", 1601, 12, 1, True, bytaArchived)

        Dim clsRows As List(Of Dictionary(Of String, Object)) = ServerFixture.Rows(CType(Result(iClientID, 4, 8, 0, DayBytes(dtDay)).DeSerializeParamData(), ADODB.Recordset))
        Assert.Equal({"media.txt", "archived.pdf"}, clsRows.Select(Function(r) CStr(r("FileName"))).ToArray())
        Assert.Equal(0, CInt(clsRows(0)("TFileIndex")))
        Assert.True(CInt(clsRows(1)("TFileIndex")) > 0)
        Assert.Equal(bytaMedia, ReadDocument(iClientID, iInMedia))
        Assert.Equal(bytaArchived, ReadDocument(iClientID, iArchived))
    End Sub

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

        Assert.Equal(-1, Result(iClientID, 4, 14, iDocumentID, 1604, 12, 6, 0).DeSerializeParamData())

        Assert.Empty(Search(iClientID, 1603, 0, 0, 0))
        Assert.Equal({"moved.pdf"}, Search(iClientID, 1604, 12, 6, 0))
    End Sub

    <Fact>
    Public Sub DeleteRemovesADocumentAndItsFileButNotAnArchivedOne()
        Dim iClientID As Integer = Session(1605)
        Dim dtDay As Date = #1/9/2031#
        Dim iInMedia As Integer = StoreDocument(iClientID, dtDay, "gone.txt", 1605, 12, 1, False, Contents(10, 8))
        Dim iArchived As Integer = StoreDocument(iClientID, dtDay, "kept.txt", 1605, 12, 1, True, Contents(10, 9))
        Dim sMediaFile As String = Path.Combine(mclsServer.AgencyFolder, "TFILE", "20310109", CStr(ItemOf(iInMedia)))
        Assert.True(File.Exists(sMediaFile))

        Assert.True(CBool(Result(iClientID, 4, 20, iInMedia).DeSerializeParamData()))
        Assert.Null(mclsServer.Row("Agency", "SELECT * FROM TFDocument WHERE TFDocumentID = @ID", "@ID", iInMedia))
        Assert.False(File.Exists(sMediaFile))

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

        Assert.True(CInt(mclsServer.Row("Agency", "SELECT TFileIndex FROM TFItem WHERE TFDocumentID = @ID", "@ID", iDocumentID)("TFileIndex")) > 0)
        Assert.Equal(bytaContents, ReadDocument(iClientID, iDocumentID))
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, False, AddMethod(dtDay, "late.txt", 1606, 12, 1, False, Contents(10, 11)))
        Assert.Contains("Folder is closed", ServerFixture.ErrorText(clsReply.Methods(0).Params(1)))
    End Sub

    ''' <summary>Files a document through the store's Add (on the test media) and returns its TFDocumentID.</summary>
    Private Function StoreDocument(ByVal iClientID As Integer, ByVal dtDay As Date, ByVal sFileName As String, ByVal iOwnerID As Integer, _
            ByVal iObjectType As Integer, ByVal iObjectTypeID As Integer, ByVal bImmediate As Boolean, ByVal bytaContents() As Byte) As Integer
        Result(iClientID, 4, 7, Path.Combine(mclsServer.AgencyFolder, "media"), "Library", 1)
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, False, AddMethod(dtDay, sFileName, iOwnerID, iObjectType, iObjectTypeID, bImmediate, bytaContents))
        Assert.Equal(100, clsReply.MessageType)
        Return CInt(CStr(clsReply.Methods(0).Params(2).DeSerializeParamData()).Split("|"c)(0))
    End Function

    Private Shared Function AddMethod(ByVal dtDay As Date, ByVal sFileName As String, ByVal iOwnerID As Integer, ByVal iObjectType As Integer, _
            ByVal iObjectTypeID As Integer, ByVal bImmediate As Boolean, ByVal bytaContents() As Byte) As CPhxMethod
        Return ServerFixture.Method(4, 1, sFileName, IO.Path.GetExtension(sFileName).TrimStart("."c), "a test document", 0, iOwnerID, _
            iObjectType, iObjectTypeID, 0, iOwnerID, 0, DayBytes(dtDay), bImmediate, bytaContents, DayBytes(#1/1/1900#), "", 0)
    End Function

    ''' <summary>
    ''' Reads a document's current contents through the store's Fetch, page by page (the first call
    ''' names the fetch, the following ones ask for its next pages).
    ''' </summary>
    Private Function ReadDocument(ByVal iClientID As Integer, ByVal iDocumentID As Integer) As Byte()
        Dim clsContents As New List(Of Byte)
        Dim sFetchID As String = ""
        Dim iLast As Integer
        Do
            Dim clsRequest As New CRPCBag
            clsRequest.AddLong(iDocumentID)
            clsRequest.AddBoolean(False)
            clsRequest.AddLong(0)
            clsRequest.AddBoolean(False)
            clsRequest.AddString(sFetchID)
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
        For Each iValue As Integer In {0, 0, iOwnerID, iObjectType, iObjectTypeID, eClass}
            clsRequest.AddLong(iValue)
        Next
        Dim clsDocuments As New CTFDocuments(Nothing)
        clsDocuments.RPCData = ServerFixture.Bag(Result(iClientID, 4, 19, clsRequest))
        Return clsDocuments.Cast(Of DictionaryEntry).Select(Function(e) CType(e.Value, CTFDocument).Filename).OrderBy(Function(s) s).ToArray()
    End Function

    Private Function ItemOf(ByVal iDocumentID As Integer) As Integer
        Return CInt(mclsServer.Row("Agency", "SELECT Curr_TFItemID FROM TFDocument WHERE TFDocumentID = @ID", "@ID", iDocumentID)("Curr_TFItemID"))
    End Function

#End Region

#Region " Helpers "

    Private Function Session(ByVal iSessionID As Short) As Integer
        Return mclsServer.AddSession(iSessionID, iSessionID, "LIBRARY")
    End Function

    ''' <summary>Sends one method and returns its result param, the call having succeeded.</summary>
    Private Function Result(ByVal iClientID As Integer, ByVal iObjType As Integer, ByVal iMethodType As Integer, ByVal ParamArray oaValues() As Object) As CPhxParam
        Dim clsReply As ServerFixture.CReply = mclsServer.Send(iClientID, False, ServerFixture.Method(iObjType, iMethodType, oaValues))
        If clsReply.MessageType <> 100 Then Assert.Fail(ServerFixture.ErrorText(clsReply.Methods(0).Params(1)))
        Return clsReply.Methods(0).Params(2)
    End Function

    ''' <summary>A date as the packets carry it (CPhxCommUtil.DateToBytes).</summary>
    Private Shared Function DayBytes(ByVal dtDay As Date) As Byte()
        Dim bytaDate(5) As Byte
        CPhxCommUtil.DateToBytes(dtDay, bytaDate, 0)
        Return bytaDate
    End Function

    Private Shared Function Contents(ByVal iLength As Integer, ByVal iSeed As Integer) As Byte()
        Dim bytaContents(iLength - 1) As Byte
        Dim clsRandom As New Random(iSeed)
        clsRandom.NextBytes(bytaContents)
        Return bytaContents
    End Function

#End Region

End Class
