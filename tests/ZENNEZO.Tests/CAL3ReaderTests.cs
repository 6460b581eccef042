/*
 * Drives CAL3Reader over strings. MoveFirst and MoveNext step group by group and return false at
 * the end, exposing each group's name and data, and GetNiceField reads a field by its 1-based
 * start and length.
 */
using Xunit;
using static ZENNEZO.Tests.AL3Text;

namespace ZENNEZO.Tests
{
    public class CAL3ReaderTests
    {
        [Theory]
        [InlineData("\r\n")]
        [InlineData("")]
        public void ReadsGroupsAndExpandsCompressedRuns(string sEnd)
        {
            // "\u00fa0AA" stands for ten A's, so the 14 characters of the last group expand to 20.
            string sText = Group("1MHG", 20, 8, "?x", 12, " y ") + "\r\n" + "5BPI020\u00fa0AAxyz" + "\r\n"
                + Group("2TRG", 15, 8, "bb") + "\r\n" + "5BIS020\u00fa0ABxyz" + sEnd;
            // The last group is read both with and without a closing CRLF, and both forms are
            // expected to give the same groups.
            CAL3Reader clsReader = new CAL3Reader();
            clsReader.OpenString(sText);

            Assert.True(clsReader.MoveFirst());
            // By default, a field holding "?x" reads as empty and " y " comes back trimmed; the
            // extra arguments return "?x" as written.
            Assert.Equal("", clsReader.GetNiceField(8, 2));
            Assert.Equal("y", clsReader.GetNiceField(12, 3));
            Assert.Equal("?x", clsReader.GetNiceField(8, 2, true, false));
            Assert.True(clsReader.MoveNext());
            Assert.Equal("5BPI020AAAAAAAAAAxyz", clsReader.Data);
            Assert.True(clsReader.MoveNext());
            Assert.Equal("2TRG", clsReader.Group);
            Assert.True(clsReader.MoveNext());
            Assert.Equal("5BIS020BBBBBBBBBBxyz", clsReader.Data);
            Assert.False(clsReader.MoveNext());
        }

        [Fact]
        public void ReadsAFileWhoseLinesEndInLFAlone()
        {
            CAL3Reader clsReader = new CAL3Reader();
            clsReader.OpenString(Group("1MHG", 20) + "\n" + Group("5BPI", 15, 8, "ab") + "\n" + Group("2TRG", 15) + "\n");

            Assert.True(clsReader.MoveFirst());
            Assert.True(clsReader.MoveNext());
            Assert.Equal("5BPI", clsReader.Group);
            Assert.Equal("ab", clsReader.GetNiceField(8, 2));
            Assert.True(clsReader.MoveNext());
            Assert.Equal("2TRG", clsReader.Group);
            Assert.False(clsReader.MoveNext());
        }

        [Fact]
        public void StopsAtAShortTrailerAndAtAGroupCutShort()
        {
            CAL3Reader clsReader = new CAL3Reader();
            // 3MTG012 claims 12 characters but only 9 follow; the reader is expected to return
            // them as they are and then stop.
            clsReader.OpenString(Group("2TRG", 15) + "\r\n" + "3MTG012c ");

            Assert.True(clsReader.MoveFirst());
            Assert.True(clsReader.MoveNext());
            Assert.Equal("3MTG012c ", clsReader.Data);
            Assert.False(clsReader.MoveNext());

            // A 5BPI cut to 20 of its 30 characters is expected to end the reading rather than be
            // returned.
            clsReader.OpenString(Group("2TRG", 15) + "\r\n" + Group("5BPI", 30).Substring(0, 20));
            Assert.True(clsReader.MoveFirst());
            Assert.False(clsReader.MoveNext());
        }
    }
}
