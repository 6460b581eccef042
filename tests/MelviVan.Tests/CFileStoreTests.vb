''' <summary>
''' Tests CLocalFileStore, which keeps files under a root folder, and CFileUtility.MakeUniqueFile,
''' each in a fresh folder from CTestEnvironment.NewFolder after Init. The store must throw
''' IOException when deleting or reading a missing file. It must throw ArgumentException for any
''' path that resolves outside its root, including a sibling such as storeX whose name merely starts
''' with the root's name. MakeUniqueFile returns a free path unchanged; otherwise it inserts the
''' first unused number before the extension, giving report.1.txt when report.txt and report.0.txt
''' both exist.
''' </summary>
Public Class CFileStoreTests
    Public Sub New()
        CTestEnvironment.Init()
    End Sub

    <Fact>
    Public Sub LocalFileStorePutsGetsListsAndDeletes()
        Dim clsStore As New CLocalFileStore(Path.Combine(CTestEnvironment.NewFolder(), "store"))
        clsStore.PutFile("a.txt", New Byte() {1, 2})
        clsStore.PutFile("b.dat", New Byte() {3})

        Assert.Equal(New Byte() {1, 2}, clsStore.GetFileAsBytes("a.txt"))
        Dim lsFiles As IList(Of String) = clsStore.GetFileList("", "*.txt", False)
        Assert.Equal({"a.txt"}, lsFiles.Select(Function(s) Path.GetFileName(s)))

        clsStore.DeleteFile("a.txt")
        Assert.False(clsStore.CheckFileExists("a.txt"))
        Assert.Throws(Of IOException)(Sub() clsStore.DeleteFile("a.txt"))
        Assert.Throws(Of IOException)(Function() clsStore.GetFileAsBytes("a.txt"))
    End Sub

    <Fact>
    Public Sub LocalFileStoreRefusesPathsOutsideItsRoot()
        Dim sRoot As String = CTestEnvironment.NewFolder()
        Dim clsStore As New CLocalFileStore(Path.Combine(sRoot, "store"))
        Assert.Throws(Of ArgumentException)(Sub() clsStore.PutFile(Path.Combine("..", "escape.txt"), New Byte() {1}))
        Assert.Throws(Of ArgumentException)(Sub() clsStore.PutFile(Path.Combine("..", "storeX", "escape.txt"), New Byte() {1}))
        Assert.False(File.Exists(Path.Combine(sRoot, "escape.txt")))
    End Sub

    <Fact>
    Public Sub MakeUniqueFileNumbersTakenNames()
        Dim sFolder As String = CTestEnvironment.NewFolder()
        Dim sPath As String = Path.Combine(sFolder, "report.txt")
        Assert.Equal(sPath, CFileUtility.MakeUniqueFile(sPath))
        File.WriteAllText(sPath, "x")
        File.WriteAllText(Path.Combine(sFolder, "report.0.txt"), "x")
        Assert.Equal(Path.Combine(sFolder, "report.1.txt"), CFileUtility.MakeUniqueFile(sPath))
    End Sub
End Class
