/*
 * Exercises the CSISDB document container against a real file in a fresh temporary folder:
 * creating it, adding documents through CSISDBDocument, reopening, deleting and compressing,
 * locking, content search, and file import and export. Most tests write with one CSISDB object and
 * then read back with a second one that calls OpenFile, so what they check is what the file holds,
 * not state kept in memory. The version 1 tests pass 0 as CreateFile's second argument and repeat
 * the add, read, compress and open checks on that layout.
 */
using System;
using System.IO;
using System.Text;
using BRADATEC;
using Xunit;

public class CSISDBTests : IDisposable
{
    /// <summary>
    /// xUnit builds a new instance for each test, so every test gets its own folder; the
    /// constructor creates it and Dispose removes it with everything in it.
    /// </summary>
    private readonly string msDir = Path.Combine(Path.GetTempPath(), "bradatec_" + Guid.NewGuid().ToString("N"));
    private string Spec => Path.Combine(msDir, "archive.sdb");

    public CSISDBTests() { Directory.CreateDirectory(msDir); }
    public void Dispose() { Directory.Delete(msDir, true); }

    /// <summary>
    /// Fills every field the tests read back from the name, so "a.txt" gets the description "about
    /// a.txt" and the business ID "B-a.txt". AddDocument's second argument is the negation of
    /// bVersioned, so a versioned add passes false. The return value is the new document's number,
    /// which the tests expect to run 1, 2, 3 in the order of adding.
    /// </summary>
    private static long Add(CSISDB clsDB, string sName, string sText, bool bVersioned = false)
    {
        CSISDBDocument clsDocument = clsDB.NewDocument();
        clsDocument.DocumentName = sName;
        clsDocument.Description = "about " + sName;
        clsDocument.BusinessID = "B-" + sName;
        clsDocument.AddedBy = "tester";
        clsDocument.Document = Encoding.ASCII.GetBytes(sText);
        return clsDB.AddDocument(clsDocument, !bVersioned);
    }

    [Fact]
    public void CreateAddReadFindAndReopen()
    {
        var clsDB = new CSISDB();
        Assert.True(clsDB.CreateFile(Spec), clsDB.LastErrorDesc);
        Assert.Equal(1, Add(clsDB, "a.txt", "first"));
        Assert.Equal(2, Add(clsDB, "b.txt", "second"));
        // The versioned add uses the upper-case name A.TXT, yet FindCurrentDocument("a.txt") below
        // returns 3. So the name is matched without regard to case, and the newest version is the
        // one found.
        Assert.Equal(3, Add(clsDB, "A.TXT", "first again", true));

        var clsReopened = new CSISDB();
        Assert.True(clsReopened.OpenFile(Spec), clsReopened.LastErrorDesc);
        Assert.Equal(3, clsReopened.ItemCount());
        CSISDBDocument clsDocument = clsReopened.Document(2);
        Assert.Equal("b.txt", clsDocument.DocumentName);
        Assert.Equal("about b.txt", clsDocument.Description);
        Assert.Equal("second", Encoding.ASCII.GetString(clsDocument.Document));
        Assert.Equal(3, clsReopened.FindCurrentDocument("a.txt"));
        Assert.Equal(0, clsReopened.FindCurrentDocument("missing.txt"));
        // ItemInfo returns lines separated by Environment.NewLine; the seventh line for document 1
        // must begin with 0003, the number of its newer version.
        Assert.StartsWith("0003", clsReopened.ItemInfo(1).Split(new[] { Environment.NewLine }, StringSplitOptions.None)[6]);
        byte[] abtContents = null;
        // DocumentContents fills the array passed by ref and returns whether it succeeded.
        Assert.True(clsReopened.DocumentContents(3, ref abtContents));
        Assert.Equal("first again", Encoding.ASCII.GetString(abtContents));
        Assert.Equal(DateTime.Today, clsReopened.DateCreated.Date);
    }

    [Fact]
    public void DeleteThenCompressKeepsTheOthers()
    {
        var clsDB = new CSISDB();
        clsDB.CreateFile(Spec);
        Add(clsDB, "a.txt", "first");
        Add(clsDB, "b.txt", "second");
        Add(clsDB, "c.txt", "third");
        // The size is taken before the delete, to compare with the size after the later add.
        long lSize = new FileInfo(Spec).Length;

        clsDB = new CSISDB();
        clsDB.OpenFile(Spec);
        Assert.True(clsDB.DeleteDocument(1), clsDB.LastErrorDesc);
        Assert.True(clsDB.CompressTFile(), clsDB.LastErrorDesc);

        var clsReopened = new CSISDB();
        Assert.True(clsReopened.OpenFile(Spec), clsReopened.LastErrorDesc);
        Assert.Equal(2, clsReopened.ItemCount());
        // After compressing, the surviving documents are renumbered from 1 and keep their old
        // order.
        Assert.Equal("second", Encoding.ASCII.GetString(clsReopened.Document(1).Document));
        Assert.Equal("third", Encoding.ASCII.GetString(clsReopened.Document(2).Document));
        // The next document goes in after the old end of file, beyond the moved ones.
        Assert.Equal(3, Add(clsReopened, "d.txt", "fourth"));
        Assert.True(new FileInfo(Spec).Length > lSize);
    }

    [Fact]
    public void AddThenDeleteOnOneObjectTakes()
    {
        var clsDB = new CSISDB();
        clsDB.CreateFile(Spec);
        Add(clsDB, "a.txt", "first");
        Add(clsDB, "b.txt", "second");
        // The delete and the compress run on the object that created the file and added to it,
        // with no reopen in between.
        Assert.True(clsDB.DeleteDocument(1), clsDB.LastErrorDesc);
        Assert.True(clsDB.CompressTFile(), clsDB.LastErrorDesc);
        Assert.Equal(1, clsDB.ItemCount());
    }

    [Fact]
    public void BusinessIDReadsBackAsStored()
    {
        var clsDB = new CSISDB();
        clsDB.CreateFile(Spec);
        Add(clsDB, "a.txt", "first");
        Assert.Equal("B-a.txt", clsDB.Document(1).BusinessID);
    }

    [Fact]
    public void CompressRenumbersTheVersionLinksOfMovedEntries()
    {
        var clsDB = new CSISDB();
        clsDB.CreateFile(Spec);
        Add(clsDB, "a.txt", "first");
        Add(clsDB, "b.txt", "second");
        // Document 3 is a new version of document 1. Deleting 2 and compressing moves 3 into place
        // 2, and both the link in document 1's info and FindCurrentDocument must follow it to 2.
        Add(clsDB, "a.txt", "first again", true);
        clsDB = new CSISDB();
        clsDB.OpenFile(Spec);
        Assert.True(clsDB.DeleteDocument(2), clsDB.LastErrorDesc);
        Assert.True(clsDB.CompressTFile(), clsDB.LastErrorDesc);

        var clsReopened = new CSISDB();
        clsReopened.OpenFile(Spec);
        Assert.StartsWith("0002", clsReopened.ItemInfo(1).Split(new[] { Environment.NewLine }, StringSplitOptions.None)[6]);
        Assert.Equal(2, clsReopened.FindCurrentDocument("a.txt"));
    }

    [Fact]
    public void LockRefusesASecondCheckOut()
    {
        var clsDB = new CSISDB();
        clsDB.CreateFile(Spec);
        Add(clsDB, "a.txt", "first");
        Assert.True(clsDB.LockDocument(1), clsDB.LastErrorDesc);
        // A second lock on the same document fails and leaves a message that calls it checked out.
        Assert.False(clsDB.LockDocument(1));
        Assert.Contains("checked out", clsDB.LastErrorDesc);
    }

    [Fact]
    public void SearchRaisesSearchFoundForEachMatch()
    {
        var clsDB = new CSISDB();
        clsDB.CreateFile(Spec);
        Add(clsDB, "a.txt", "no match here");
        Add(clsDB, "b.txt", "the needle is here");
        Add(clsDB, "c.txt", "another needle");
        var lFound = new System.Collections.Generic.List<long>();
        // The handler runs once per match; the IDs must arrive in document order, 2 then 3, and
        // document 1 must not be reported.
        clsDB.SearchFound += e => lFound.Add(e.DocumentID);
        Assert.True(clsDB.SearchContentsFor("needle", 0));
        Assert.Equal(new long[] { 2, 3 }, lFound);
        Assert.True(clsDB.DocumentContains(2, "needle"));
        Assert.False(clsDB.DocumentContains(1, "needle"));
    }

    [Fact]
    public void ImportReadsAFileOthersMayOnlyRead()
    {
        string sSource = Path.Combine(msDir, "in.txt");
        File.WriteAllText(sSource, "contents");
        var clsDocument = new CSISDBDocument();
        // The source stays open for reading with FileShare.Read while ImportFile runs, so the
        // import succeeds only if it opens the file without asking for write access.
        using (new FileStream(sSource, FileMode.Open, FileAccess.Read, FileShare.Read))
        {
            Assert.True(clsDocument.ImportFile(sSource), clsDocument.LastErrorDesc);
        }
        Assert.Equal("contents", Encoding.ASCII.GetString(clsDocument.Document));
        // Size is the byte count of the imported contents, 8 for "contents".
        Assert.Equal(8, clsDocument.Size);
        // ExportFile takes the folder and the file name as separate arguments.
        Assert.True(clsDocument.ExportFile(msDir, "out.txt"), clsDocument.LastErrorDesc);
        Assert.Equal("contents", File.ReadAllText(Path.Combine(msDir, "out.txt")));
    }

    // Created without flags, a container is version 1, the older index layout.
    [Fact]
    public void Version1ContainerAddsReadsBackAndReopens()
    {
        var clsDB = new CSISDB();
        Assert.True(clsDB.CreateFile(Spec, 0), clsDB.LastErrorDesc);
        // In the version 1 layout, document numbers still start at 1, and a document can be read
        // on the same object straight after it is added.
        Assert.Equal(1, Add(clsDB, "a.txt", "first"));
        Assert.Equal(2, Add(clsDB, "b.txt", "second"));
        Assert.Equal("second", Encoding.ASCII.GetString(clsDB.Document(2).Document));

        var clsReopened = new CSISDB();
        Assert.True(clsReopened.OpenFile(Spec), clsReopened.LastErrorDesc);
        Assert.Equal(2, clsReopened.ItemCount());
        Assert.Equal("second", Encoding.ASCII.GetString(clsReopened.Document(2).Document));
        Assert.Equal(1, clsReopened.FindCurrentDocument("a.txt"));
    }

    [Fact]
    public void Version1CompressMovesTheKeptDocuments()
    {
        var clsDB = new CSISDB();
        clsDB.CreateFile(Spec, 0);
        Add(clsDB, "a.txt", "first");
        Add(clsDB, "b.txt", "second");
        Add(clsDB, "c.txt", "third");
        // The delete and the compress run on the creating object; the reopen then checks that
        // documents 2 and 3 moved down to places 1 and 2 with their contents intact.
        Assert.True(clsDB.DeleteDocument(1), clsDB.LastErrorDesc);
        Assert.True(clsDB.CompressTFile(), clsDB.LastErrorDesc);

        var clsReopened = new CSISDB();
        Assert.True(clsReopened.OpenFile(Spec), clsReopened.LastErrorDesc);
        Assert.Equal("second", Encoding.ASCII.GetString(clsReopened.Document(1).Document));
        Assert.Equal("third", Encoding.ASCII.GetString(clsReopened.Document(2).Document));
    }

    [Fact]
    public void Version1OpenFailsOnADamagedIndexPage()
    {
        var clsDB = new CSISDB();
        clsDB.CreateFile(Spec, 0);
        Add(clsDB, "a.txt", "first");
        using (var oStream = new FileStream(Spec, FileMode.Open))
        {
            oStream.Position = 26;  // the first index page's indicator
            // Two zero bytes over the indicator are enough for OpenFile to refuse the file by
            // returning false rather than throwing.
            oStream.Write(new byte[2], 0, 2);
        }
        Assert.False(new CSISDB().OpenFile(Spec));
    }
}
