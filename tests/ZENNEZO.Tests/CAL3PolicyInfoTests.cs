/*
 * Loads single transactions into CAL3PolicyInfo and checks the summary it gives: the insured sort
 * name and fax, and how the automation level and transaction type choose the processor type and
 * validity.
 */
using Xunit;
using static ZENNEZO.Tests.AL3Text;

namespace ZENNEZO.Tests
{
    public class CAL3PolicyInfoTests
    {
        [Fact]
        public void LoadSummarizesOneTransaction()
        {
            // Besides 2TRG, 5BPI and 5BIS, the text has a 5PPH group, expected to set
            // PriorPolicyExists, and a 6COM FAX entry.
            string sText = Lines(Transaction("PCH", "3", "P"), PolicyInfo("FL-778", "FLOOD"), Insured("ANN", "LEE"),
                Group("5PPH", 130, 57, "FL-700", 120, "20240301"),
                Group("6COM", 340, 31, "FAX", 36, "555 123 4567 12"));
            CAL3PolicyInfo clsPolicy = new CAL3PolicyInfo();
            bool bFatal = false;

            Assert.True(clsPolicy.Load(sText, ref bFatal));

            Assert.Equal("FL-778", clsPolicy.PolicyNumber);
            Assert.Equal("12345", clsPolicy.NAICCode);
            Assert.Equal("FLDP", clsPolicy.LOBCode);
            Assert.Equal("PCH", clsPolicy.TransactionType);
            Assert.Equal("0007", clsPolicy.SequenceNumber);
            Assert.Equal("20240301", clsPolicy.EffectiveDate);
            // The sort name is expected as the last name, a space and the first initial, so LEE
            // and ANN give "LEE A".
            Assert.Equal("LEE A", clsPolicy.InsuredSortName);
            Assert.True(clsPolicy.PriorPolicyExists);
            // "555 123 4567 12" is expected to split into the digits 5551234567 and the extension
            // 12.
            Assert.Equal("5551234567", clsPolicy.InsuredFax);
            Assert.Equal("12", clsPolicy.InsuredFaxExt);
            Assert.Equal(CAL3PolicyInfo.enumPolicyProcessorTypes.Policy, clsPolicy.ProcessorType);
        }

        [Theory]
        [InlineData("ACME", "555 123 456", "ACME", "555123456")]
        [InlineData("JOHN SMITH JR", "555 123 4567", "SMITH", "5551234567")]
        public void LoadSortsACompanyInsuredByItsNameAndTakesAShortFax(string sName, string sFax, string sSortName, string sFaxNumber)
        {
            // The C at 31 and the name at 32 make a company insured. The cases expect ACME to sort
            // as ACME, JOHN SMITH JR to sort as SMITH, and a nine-digit fax to be kept whole.
            string sText = Lines(Transaction("PCH", "3", "P"), PolicyInfo("FL-778", "FLOOD"),
                Group("5BIS", 200, 11, "B10001", 17, "5BPIF10001", 31, "C", 32, sName),
                Group("6COM", 340, 31, "FAX", 36, sFax));
            CAL3PolicyInfo clsPolicy = new CAL3PolicyInfo();
            bool bFatal = false;

            Assert.True(clsPolicy.Load(sText, ref bFatal));

            Assert.Equal(sSortName, clsPolicy.InsuredSortName);
            Assert.Equal(sFaxNumber, clsPolicy.InsuredFax);
        }

        [Theory]
        [InlineData("1", "PCH", CAL3PolicyInfo.enumPolicyProcessorTypes.CompanyMessages, true)]
        [InlineData("3", "COM", CAL3PolicyInfo.enumPolicyProcessorTypes.Commission, true)]
        [InlineData("3", "BND", CAL3PolicyInfo.enumPolicyProcessorTypes.eProcessorCImportOtherLogic, true)]
        [InlineData("3", "XYZ", CAL3PolicyInfo.enumPolicyProcessorTypes.eProcessorCImportOtherLogic, false)]
        [InlineData("3", "NBQ", CAL3PolicyInfo.enumPolicyProcessorTypes.ptPrimary, false)]
        public void ProcessorTypeFollowsAutomationLevelAndTransactionType(string sLevel, string sType, CAL3PolicyInfo.enumPolicyProcessorTypes eExpected, bool bValid)
        {
            CAL3PolicyInfo clsPolicy = new CAL3PolicyInfo();
            bool bFatal = false;

            // The text is a lone 2TRG with the level at 22 and the type at 168. Level 1 is
            // expected to decide the type on its own, and XYZ and NBQ are expected to load as not
            // valid.
            Assert.Equal(bValid, clsPolicy.Load(Lines(Transaction(sType, sLevel)), ref bFatal));

            Assert.Equal(eExpected, clsPolicy.ProcessorType);
        }
    }
}
