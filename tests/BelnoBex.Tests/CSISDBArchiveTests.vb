<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Archives in a temp folder. CServerSettings reads HKLM\SOFTWARE\VELTEVIK\PartnerXEServer\Install,
''' so a Mono registry values file (MONO_REGISTRY_PATH) is made before anything reads the registry;
''' its BRADATEC values are left out, so their defaults apply.
''' </summary>
Public Class CSISDBArchiveTests
    Implements IDisposable

    ''' <summary>
    ''' MakeRoot runs once, in the shared initializer, before any test instance exists. That way the
    ''' registry variable is set before any test code can reach CServerSettings, and every per-test
    ''' folder sits under this one root.
    ''' </summary>
    Private Shared ReadOnly msRoot As String = MakeRoot()
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own GUID subfolder, and
    ''' archives from different tests never share a path.
    ''' </summary>
    Private ReadOnly msDir As String = Path.Combine(msRoot, Guid.NewGuid.ToString("N"))

    Private Shared Function MakeRoot() As String
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), "belnobex_" & Guid.NewGuid.ToString("N"))
        ' Mono's file-based registry keeps each key as a folder holding a values.xml, so these
        ' lowercase segments mirror the key path under LocalMachine.
        Dim sKey As String = Path.Combine(sRoot, "registry", "LocalMachine", "software", "veltevik", "partnerxeserver", "install")
        Directory.CreateDirectory(sKey)
        ' An empty values element makes the key exist with no values in it.
        File.WriteAllText(Path.Combine(sKey, "values.xml"), "<values></values>")
        ' This must be set before the first registry access in the process, which is why it
        ' happens here and not in a test.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(sRoot, "registry"))
        Return sRoot
    End Function

    Public Sub New()
        Directory.CreateDirectory(msDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' UseCOMFallback is shared state, so it is reset after every test and a compatibility-path
        ' test cannot leak it into the next one. Test parallelization is disabled for the
        ' assembly, so no two tests flip it at once.
        CSISDBArchive.UseCOMFallback = False
        ' The recursive delete removes the archive together with any exported or imported files.
        Directory.Delete(msDir, True)
    End Sub

    Private ReadOnly Property ArchivePath() As String
        Get
            Return Path.Combine(msDir, "archive.sdb")
        End Get
    End Property

    ''' <summary>
    ''' Every field is derived from the name, so a test can check a value such as Description "about
    ''' b.txt" without keeping the document.
    ''' </summary>
    Private Shared Function NewDocument(ByVal sName As String, ByVal sText As String) As CSISDBDocument
        Dim clsDocument As New CSISDBDocument
        clsDocument.FileName = sName
        clsDocument.Description = "about " & sName
        clsDocument.BusinessID = "B-" & sName
        clsDocument.AddedBy = "tester"
        ' ASCII bytes let Text turn the contents back into the same string.
        clsDocument.Contents = Encoding.ASCII.GetBytes(sText)
        Return clsDocument
    End Function

    Private Shared Function Text(ByVal abyt As Byte()) As String
        Return Encoding.ASCII.GetString(abyt)
    End Function

    <Theory>
    <InlineData(2)>
    <InlineData(3)>
    <InlineData(4)>
    Public Sub EachFormatStoresFindsAndDeletes(ByVal iVersion As Integer)
        ' Formats 2, 3 and 4 run the same assertions. IDs start at 1 and rise by one for each add,
        ' whatever the name.
        Dim clsArchive As CSISDBArchive = CSISDBArchive.CreateArchive(ArchivePath, iVersion)
        Assert.Equal(1, clsArchive.AddDocument(NewDocument("a.txt", "first")))
        Assert.Equal(2, clsArchive.AddDocument(NewDocument("b.txt", "second")))
        ' "A.TXT" differs from "a.txt" only in case. Since GetCurrentDocumentID("a.txt") later
        ' returns 3, name lookup ignores case and the newest document wins.
        Assert.Equal(3, clsArchive.AddDocument(NewDocument("A.TXT", "first again")))

        ' Reopening from the file proves the three adds were written to disk.
        clsArchive = CSISDBArchive.OpenArchive(ArchivePath)
        Assert.Equal(3, clsArchive.DocumentCount)
        Dim clsDocument As CSISDBDocument = clsArchive.GetDocument(2)
        Assert.Equal("b.txt", clsDocument.FileName)
        Assert.Equal("about b.txt", clsDocument.Description)
        Assert.Equal("second", Text(clsDocument.Contents))
        Assert.Equal("first again", Text(clsArchive.GetDocumentContents(3)))
        Assert.Equal(3, clsArchive.GetAllDocumentInfo().Count)
        Assert.Equal(3, clsArchive.GetCurrentDocumentID("a.txt"))
        ' An unknown name yields zero or less rather than an exception.
        Assert.True(clsArchive.GetCurrentDocumentID("missing.txt") <= 0)
        Assert.False(clsArchive.DocumentExists("missing.txt"))
        Assert.Equal(DateTime.Today, clsArchive.CreateTime.Date)

        ' Deleting only marks the entry: document 1 is still returned with Deleted set, and
        ' document 2 is untouched.
        clsArchive.DeleteDocument(1)
        Assert.True(clsArchive.GetDocumentInfo(1).Deleted)
        Assert.False(clsArchive.GetDocumentInfo(2).Deleted)
    End Sub

    <Fact>
    Public Sub CompatibilityPathWritesWhatTheV2ReaderReads()
        ' The compatibility path is used to create, write and read the format-2 file.
        CSISDBArchive.UseCOMFallback = True
        Dim clsArchive As CSISDBArchive = CSISDBArchive.CreateArchive(ArchivePath, 2)
        Assert.Equal(1, clsArchive.AddDocument(NewDocument("a.txt", "first")))
        Assert.Equal(2, clsArchive.AddDocument(NewDocument("b.txt", "second")))
        clsArchive = CSISDBArchive.OpenArchive(ArchivePath)
        Assert.Equal("second", Text(clsArchive.GetDocumentContents(2)))
        Assert.Equal("a.txt", clsArchive.GetDocument(1).FileName)
        Assert.Equal(2, clsArchive.GetCurrentDocumentID("B.TXT"))
        Assert.False(clsArchive.DocumentExists("missing.txt"))

        ' Switching the flag off makes the same file go through the native reader, so both paths
        ' must agree on the format-2 layout.
        CSISDBArchive.UseCOMFallback = False
        clsArchive = CSISDBArchive.OpenArchive(ArchivePath)
        Assert.Equal(2, clsArchive.DocumentCount)
        Assert.Equal("about a.txt", clsArchive.GetDocument(1).Description)
        Assert.Equal("second", Text(clsArchive.GetDocumentContents(2)))
        Assert.Equal(2, clsArchive.GetCurrentDocumentID("b.txt"))
    End Sub

    <Fact>
    Public Sub CompatibilityPathDeletesWhatItAdded()
        ' Here the delete goes through the compatibility path and is checked through the native
        ' reader.
        CSISDBArchive.UseCOMFallback = True
        Dim clsArchive As CSISDBArchive = CSISDBArchive.CreateArchive(ArchivePath, 2)
        clsArchive.AddDocument(NewDocument("a.txt", "first"))
        clsArchive.AddDocument(NewDocument("b.txt", "second"))
        clsArchive.DeleteDocument(1)

        CSISDBArchive.UseCOMFallback = False
        clsArchive = CSISDBArchive.OpenArchive(ArchivePath)
        Assert.True(clsArchive.GetDocumentInfo(1).Deleted)
        Assert.False(clsArchive.GetDocumentInfo(2).Deleted)
    End Sub

    <Fact>
    Public Sub BRADATECReadsTheV2WritersFile()
        ' The native writer produces a format-2 file, which the separate CSISDB class in the other
        ' namespace must then read.
        Dim clsArchive As CSISDBArchive = CSISDBArchive.CreateArchive(ArchivePath, 2)
        clsArchive.AddDocument(NewDocument("a.txt", "first"))
        clsArchive.AddDocument(NewDocument("b.txt", "second"))
        clsArchive.AddDocument(NewDocument("a.txt", "first again"))

        Dim clsDB As New BRADATEC.CSISDB
        ' LastErrorDesc is the assertion message, so a failed open reports its reason.
        Assert.True(clsDB.OpenFile(ArchivePath), clsDB.LastErrorDesc)
        Assert.Equal(3L, clsDB.ItemCount())
        Dim clsDocument As BRADATEC.CSISDBDocument = clsDB.Document(2)
        Assert.Equal("b.txt", clsDocument.DocumentName)
        Assert.Equal("about b.txt", clsDocument.Description)
        Assert.Equal("second", Text(clsDocument.Document))
        ' This reader also matches "A.txt" without regard to case and returns the newest ID, 3, as
        ' a Long.
        Assert.Equal(3L, clsDB.FindCurrentDocument("A.txt"))
        Assert.Equal(DateTime.Today, clsDB.DateCreated.Date)
    End Sub

    <Fact>
    Public Sub SecondWriterWaitsForTheFirst()
        Dim clsArchive As CSISDBArchive = CSISDBArchive.CreateArchive(ArchivePath, 4)
        Dim tskAdd As Task(Of Integer)
        ' FileShare.Read lets others read but not write, so the archive's write cannot get in
        ' while this stream is open.
        Using fsOther As New FileStream(ArchivePath, FileMode.Open, FileAccess.ReadWrite, FileShare.Read)
            tskAdd = Task.Run(Function() clsArchive.AddDocument(NewDocument("a.txt", "first")))
            ' After 300 ms the add has not finished, so it waits instead of failing.
            Assert.False(tskAdd.Wait(300))
        End Using
        ' Once the stream is closed, the add completes within 5 s and still receives ID 1.
        Assert.True(tskAdd.Wait(5000))
        Assert.Equal(1, tskAdd.Result)
    End Sub

    <Fact>
    Public Sub ExportKeepsTheStoredNameInsideTheFolder()
        Dim sSource As String = Path.Combine(msDir, "source.bin")
        File.WriteAllText(sSource, "imported")
        Dim clsDocument As New CSISDBDocument
        clsDocument.ImportFile(sSource)

        ' ExportFile names the output after the stored FileName, not after the imported source
        ' file.
        clsDocument.FileName = "copy.bin"
        clsDocument.ExportFile(msDir)
        Assert.Equal("imported", File.ReadAllText(Path.Combine(msDir, "copy.bin")))

        clsDocument.FileName = Path.Combine("..", "escaped.bin")
        Assert.Throws(Of InvalidOperationException)(Sub() clsDocument.ExportFile(msDir))
        Assert.False(File.Exists(Path.Combine(msRoot, "escaped.bin")))
    End Sub
End Class
