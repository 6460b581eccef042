/*
 * Loads AL3 files through CAL3ArchiveInfo, both from a plain file and from a zip. The tests check
 * how a message is split into policies, how a transaction with no 5BPI is flagged, and how a
 * header, trailer or group order out of form is reported. TwoPolicies holds two transactions in
 * one message, and the second has no 5BPI.
 */
using System.IO;
using Ionic.Zip;
using Xunit;
using static ZENNEZO.Tests.AL3Text;

namespace ZENNEZO.Tests
{
    public class CAL3ArchiveInfoTests
    {
        private static readonly string TwoPolicies = Lines(Header("CONTR00001", "000042"),
            Transaction("PCH"), PolicyInfo("POL-1", "HOME"), Insured("JOHN", "DOE"),
            Transaction("PCH"), Insured("JANE", "ROE"),
            Trailer());

        [Fact]
        public void LoadSplitsTheFileIntoPoliciesAndFlagsTheInvalidOne()
        {
            CAL3ArchiveInfo clsArchive = new CAL3ArchiveInfo();
            string sFile = TempFile(TwoPolicies);

            // The file stays open on another handle that shares only reading, and Load is still
            // expected to read it.
            using (File.Open(sFile, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                // One of the two policies lacks a 5BPI, which gives lrInvalidPolicies.
                Assert.Equal(CAL3ArchiveInfo.eAL3LoadResult.lrInvalidPolicies, clsArchive.Load(sFile));
            }

            Assert.Equal(2, clsArchive.PolicyCount);
            // The invalid policy is reported on the policy itself, not among the archive's error
            // messages.
            Assert.Equal(0, clsArchive.GetErrorMessages().Count);
            CAL3FileInfo clsFile = clsArchive.Files.Item(1);
            Assert.True(clsFile.IsInValidFormat);
            Assert.Equal(1, clsFile.InvalidPolicyCount);
            CAL3PolicyInfo clsValid = clsFile.Policies.Item(1);
            Assert.True(clsValid.IsValid);
            Assert.Equal("POL-1", clsValid.PolicyNumber);
            Assert.Equal("CONTR00001", clsValid.ContractNo);
            Assert.Equal("000042", clsValid.MessageNumber);
            Assert.Equal("JOHN DOE", clsValid.InsuredFName);
            Assert.StartsWith("1MHG", clsValid.AL3Data);
            CAL3PolicyInfo clsInvalid = clsFile.Policies.Item(2);
            Assert.False(clsInvalid.IsValid);
            Assert.Equal("Missing 5BPI", clsInvalid.ValidationErrors.Item(1).Description);
        }

        [Fact]
        public void LoadReadsEachFileOfAZipArchive()
        {
            // TempFile("") only supplies a new folder; the zip is saved beside the empty file
            // under a .zip name.
            string sZip = Path.ChangeExtension(TempFile(""), ".zip");
            using (ZipFile clsZip = new ZipFile())
            {
                clsZip.AddEntry("download.al3", System.Text.Encoding.GetEncoding(1252).GetBytes(TwoPolicies));
                clsZip.Save(sZip);
            }
            CAL3ArchiveInfo clsArchive = new CAL3ArchiveInfo();

            Assert.Equal(CAL3ArchiveInfo.eAL3LoadResult.lrInvalidPolicies, clsArchive.Load(sZip));

            Assert.Equal(2, clsArchive.PolicyCount);
            // The file entry is expected to take the name of the zip entry it came from.
            Assert.Equal("download.al3", Path.GetFileName(clsArchive.Files.Item(1).FilePath));
            Assert.Equal("POL-1", clsArchive.Files.Item(1).Policies.Item(1).PolicyNumber);
        }

        [Theory]
        [InlineData("no trailer", MConstants.CST_MSG_BAD_MESSAGE_TRAILER)]
        [InlineData("no header", MConstants.CST_MSG_BAD_MESSAGE_HEADER)]
        [InlineData("group before 2TRG", MConstants.CST_MSG_BAD_2TRG)]
        public void LoadReportsAMessageOutOfForm(string sCase, string sMessage)
        {
            // There is one text per case: no trailer, no header, or a 5BPI before the first 2TRG.
            string sText = sCase == "no trailer" ? Lines(Header("C1", "1"), Transaction("PCH"), PolicyInfo("P1", "HOME"), Insured("A", "B"))
                : sCase == "no header" ? Lines(Transaction("PCH"), PolicyInfo("P1", "HOME"), Insured("A", "B"), Trailer())
                : Lines(Header("C1", "1"), PolicyInfo("P1", "HOME"), Transaction("PCH"), PolicyInfo("P2", "HOME"), Insured("A", "B"), Trailer());
            CAL3ArchiveInfo clsArchive = new CAL3ArchiveInfo();

            Assert.Equal(CAL3ArchiveInfo.eAL3LoadResult.lrInvalidFormat, clsArchive.Load(TempFile(sText)));

            // A malformed message is expected to give exactly one error, carrying its message
            // constant and Error severity.
            Assert.Equal(1, clsArchive.GetErrorMessages().Count);
            Assert.Equal(sMessage, clsArchive.GetErrorMessages().Item(1).Description);
            Assert.Equal(CException.enumExceptionSeverity.Error, clsArchive.GetErrorMessages().Item(1).Severity);
        }
    }
}
