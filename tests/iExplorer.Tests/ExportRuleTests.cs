using iExplorer.Utilities;
using Xunit;

namespace iExplorer.Tests
{
    public class ExportRuleTests
    {
        [Fact]
        public void CsvRowsQuoteEveryValueAndEscapeQuotes()
        {
            Assert.Equal("\"Anna\",\"say \\\"hi\\\"\",\"\"", IEBackupUtilities.JoinValuesAsCSVRow("Anna", "say \"hi\"", null));
        }

        [Theory]
        [InlineData("+1 (555) 123-4567", "555-123-4567", true)]
        [InlineData("+49 (0)30 1234567", "+49 30 1234567", true)]
        [InlineData("+44 20 7946 0958", "+1 20 7946 0958", false)]
        [InlineData("", null, false)]
        public void PhoneNumbersMatchAcrossFormats(string a, string b, bool same)
        {
            Assert.Equal(same, IEBackupUtilities.phoneNumbersAreSame(a, b));
        }
    }
}
