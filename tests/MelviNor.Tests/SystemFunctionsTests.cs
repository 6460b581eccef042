/*
 * Checks the MelviNor system helpers: temp folder creation, reporting of a failed directory
 * creation, path joining, random-number bounds and trimming of null-terminated strings.
 */
using System.IO;
using MelviNor;
using Xunit;

public class SystemFunctionsTests
{
    [Fact]
    public void GetTempDirectoryCreatesAFreshNumberedFolder()
    {
        string sDir = CSystemFunctions.GetTempDirectory();
        Assert.True(Directory.Exists(sDir));
        // The folder name must end in dir, then three or four digits, then .tmp.
        Assert.Matches(@"dir\d{3,4}\.tmp$", sDir);
        Directory.Delete(sDir);
    }

    [Fact]
    public void CreateDirectoryReportsFailureAsFalse()
    {
        string sFile = Path.GetTempFileName();
        // A path under an existing file cannot become a directory, and the helper reports that as
        // false rather than throwing.
        Assert.False(CSystemFunctions.CreateDirectory(Path.Combine(sFile, "sub")));
        File.Delete(sFile);
    }

    [Fact]
    public void BuildPathJoinsWithOneBackslash()
    {
        Assert.Equal(@"C:\Temp\a.txt", CSystemFunctions.BuildPath(@"C:\Temp", @"\a.txt"));
        Assert.Equal(@"C:\Temp\a.txt", CSystemFunctions.BuildPath(@"C:\Temp\", "a.txt"));
        Assert.Equal("a.txt", CSystemFunctions.BuildPath("", "a.txt"));
        Assert.Equal(@"C:\Temp", CSystemFunctions.BuildPath(@"C:\Temp", ""));
    }

    [Fact]
    public void GetRandomNumberStaysWithinBothBounds()
    {
        for (int i = 0; i < 200; i++)
            Assert.InRange(CSystemFunctions.GetRandomNumber(3, 5), 3, 5);
    }

    [Fact]
    public void NTrimCutsAtTheFirstNullAndTrims()
    {
        var fn = new MSystemFunctions();
        // Everything from the first null character on is dropped and the surrounding spaces are
        // trimmed, so " junk" never appears.
        Assert.Equal(@"C:\Temp\", fn.SYS_NTrim(" C:\\Temp\\\0 junk  "));
        Assert.Equal("abc", fn.SYS_NTrim("abc   "));
        Assert.Equal(Path.GetTempPath(), fn.SYS_GetTempPath());
    }
}
