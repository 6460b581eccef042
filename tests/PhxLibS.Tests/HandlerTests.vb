Imports System.IO
Imports PhxLibS
Imports Xunit

''' <summary>
''' Joining the Agency collection shares one AgencyFixture, so the registry, key pair and credential
''' file are set up once for these tests.
''' </summary>
<Collection("Agency")>
Public Class HandlerTests

    Private ReadOnly mclsAgency As CAgency

    Public Sub New(ByVal clsFixture As AgencyFixture)
        mclsAgency = clsFixture.Agency
    End Sub

    ''' <summary>Runs the method and reads the reply as the client does, from its bytes.</summary>
    Private Function CallHandler(ByVal clsHandler As IPhxHandler, ByVal clsMethod As CPhxMethod) As Object
        ' The reply is rebuilt from its Param bytes at offset 0, so only what went on the wire is
        ' checked.
        Return New CPhxParam(clsHandler.HandleCall(Nothing, clsMethod, mclsAgency, 1).Param, 0).DeSerializeParamData()
    End Function

    <Fact>
    Public Sub ServerFileSavesFetchesCopiesAndDeletesAFile()
        Dim clsFile As New CServerFile
        Dim bytaData() As Byte = {1, 2, 3}

        ' Object 3 method 1 saves the bytes under the agency folder. False refuses an overwrite,
        ' and -1 is the reply on success.
        Assert.Equal(-1, CallHandler(clsFile, Request(3, 1, "GLOBAL\Files\a.bin", bytaData, False)))
        Dim clsFetch As CPhxMethod = Request(3, 2, "GLOBAL\Files\a.bin")
        Assert.Equal(bytaData, CallHandler(clsFile, clsFetch))
        ' After the fetch the state param reads "EOF".
        Assert.Equal("EOF", clsFetch.Params(1).DeSerializeParamData())
        ' Method 4 copies the first path to the second. Method 7 then answers True for the copy,
        ' and False after method 3 deletes it.
        Assert.Equal(-1, CallHandler(clsFile, Request(3, 4, "GLOBAL\Files\a.bin", "GLOBAL\Files\b.bin")))
        Assert.Equal(True, CallHandler(clsFile, Request(3, 7, "GLOBAL\Files\b.bin")))
        Assert.Equal(-1, CallHandler(clsFile, Request(3, 3, "GLOBAL\Files\b.bin", True)))
        Assert.Equal(False, CallHandler(clsFile, Request(3, 7, "GLOBAL\Files\b.bin")))
    End Sub

    <Fact>
    Public Sub ServerFileRefusesToOverwriteWithoutTheFlag()
        Dim clsFile As New CServerFile
        CallHandler(clsFile, Request(3, 1, "GLOBAL\Files\c.bin", New Byte() {1}, False))
        ' A second save to the same path with the flag False throws an error containing "already
        ' exists".
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() CallHandler(clsFile, Request(3, 1, "GLOBAL\Files\c.bin", New Byte() {2}, False)))
        Assert.Contains("already exists", ex.Message)
    End Sub

    <Fact>
    Public Sub SISDBFileCreatesAnArchiveAndAddsAndFetchesADocument()
        Dim clsFile As New CSISDBFile
        Dim sArchive As String = "GLOBAL\Archive\test.sdb"
        ' DateToBytes fills the six bytes sent as the document date.
        Dim bytaDate(5) As Byte
        CPhxCommUtil.DateToBytes(#12/15/2026 10:30:00 AM#, bytaDate, 0)
        ' The archive path is resolved under the agency's server directory, so its folder is made
        ' first.
        Directory.CreateDirectory(Path.Combine(mclsAgency.ServerDirectory, "GLOBAL", "Archive"))

        ' Object 13 method 7 creates the archive and replies 1.
        Assert.Equal(1, CallHandler(clsFile, Request(13, 7, sArchive)))
        ' Method 4 adds policy.al3 with its contents as the last param and returns the new
        ' document id.
        Dim iID As Integer = CInt(CallHandler(clsFile, Request(13, 4, sArchive, "ADMIN", bytaDate, 2, "policy.al3", "B1", "Policy", New Byte() {7, 8, 9})))
        Assert.True(iID > 0)
        ' The document is fetched once by file name and once by the id just returned.
        Assert.Equal(New Byte() {7, 8, 9}, CallHandler(clsFile, Request(13, 1, sArchive, "policy.al3")))
        Assert.Equal(New Byte() {7, 8, 9}, CallHandler(clsFile, Request(13, 1, sArchive, iID)))
    End Sub

End Class
