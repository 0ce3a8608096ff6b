/*
 * Checks the shared helpers in Functions and DateHelper under a fixed en-US culture: number
 * parsing, date parsing that respects a time zone, file name and extension handling, connection
 * strings, parsing of bracketed references, and escaping for spreadsheets and XPath. The
 * constructor switches the current thread's culture, and Dispose restores the one captured when
 * the instance was built. xUnit creates a new instance for each test, so each test runs with this
 * setup and teardown. Every assertion that depends on separators or date order therefore sees the
 * same rules.
 */
using System;
using System.Data.SqlClient;
using System.Globalization;
using System.Threading;
using Xunit;

namespace Cybevex.Common.Tests
{
    public class FunctionsTests : IDisposable
    {
        /// <summary>
        /// Field initializers run before the constructor body, so this captures the runner's
        /// culture before it is replaced and Dispose can put it back.
        /// </summary>
        private readonly CultureInfo m_Culture = Thread.CurrentThread.CurrentCulture;

        public FunctionsTests()
        {
            Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
        }

        public void Dispose()
        {
            Thread.CurrentThread.CurrentCulture = m_Culture;
        }

        [Fact]
        public void NumbersAreOnlyWhatConvertToDecimalAndIntCanRead()
        {
            Assert.Equal(-12, Functions.FastStringToInt("-12"));
            // The two numeric arguments pick "12" out of "{s12}", skipping the brace and the
            // letter in front.
            Assert.Equal(12, Functions.FastStringToInt("{s12}", 2, 2));
            // A trailing letter throws instead of returning the digits read before it.
            Assert.Throws<FormatException>(() => Functions.FastStringToInt("1a"));
            // Under en-US the comma is a group separator, so "1,000.5" counts as numeric, while
            // exponent notation such as "1e3" does not.
            Assert.True(Functions.IsNumeric("1,000.5"));
            Assert.False(Functions.IsNumeric("1e3"));
            // Inputs that are not strings are judged too: both NaN and a bool are rejected.
            Assert.False(Functions.IsNumeric(double.NaN));
            Assert.False(Functions.IsNumeric(true));
            // A minus sign and a leading space each make the text fail as an unsigned integer.
            Assert.False(Functions.IsUInt("-1"));
            Assert.False(Functions.IsUInt(" 1"));
        }

        [Fact]
        public void DatesWithAZoneMoveIntoTheUsersZoneAndPlainDatesStay()
        {
            // A fixed UTC+2 zone with no daylight rules, so the expected shift is exactly two
            // hours on any date.
            var plus2 = TimeZoneInfo.CreateCustomTimeZone("Plus2", TimeSpan.FromHours(2), "Plus2", "Plus2");
            DateTime result = DateTime.MinValue;
            // The trailing Z marks the text as UTC, so 12:00 moves two hours into the given zone
            // and becomes 14:00.
            Assert.True(DateHelper.TryParseDate("2024-03-10T12:00:00Z", ref result, plus2, CultureInfo.InvariantCulture));
            Assert.Equal(new DateTime(2024, 3, 10, 14, 0, 0), result);
            // Text with no zone is taken as already in the user's zone and stays at 12:00; en-US
            // reads "3/10" as month then day.
            Assert.True(DateHelper.TryParseDate("3/10/2024 12:00", ref result, plus2, CultureInfo.CurrentCulture));
            Assert.Equal(new DateTime(2024, 3, 10, 12, 0, 0), result);
            // A failed parse returns false and leaves the ref value unchanged, which the next
            // assertion checks.
            Assert.False(DateHelper.TryParseDate("soon", ref result, plus2, CultureInfo.CurrentCulture));
            Assert.Equal(new DateTime(2024, 3, 10, 12, 0, 0), result);

            var utc = new DateTime(2024, 3, 10, 23, 5, 1, DateTimeKind.Utc);
            // A UTC value converted to the JS string form and back is equal in ticks, down to the
            // second.
            Assert.Equal(utc, DateHelper.UtcJsStringToDateTime(DateHelper.UtcDateTimeToJsString(utc)));
        }

        [Fact]
        public void FileNamesLoseForbiddenCharactersAndKeepTheirExtension()
        {
            // Each of / : * ? is replaced one for one by an underscore, and the extension
            // survives: "a/b:c*?.txt" gives "a_b_c__.txt".
            Assert.Equal("a_b_c__.txt", Functions.MakeValidFileName("a/b:c*?.txt"));
            // A dot in a directory name is not an extension; the file part "file" has none, so the
            // result is empty.
            Assert.Equal("", Functions.SafeGetExtension("dir.v2/file"));
            // Characters that are invalid in paths do not stop the extension from being found, and
            // its case is kept.
            Assert.Equal(".PNG", Functions.SafeGetExtension("a<b>.PNG"));
            // A null extension removes only the last one, leaving "report.final".
            Assert.Equal("report.final", Functions.SafeChangeExtension("report.final.pdf", null));
            // The image check ignores case; the content type is looked up by the extension with
            // its leading dot.
            Assert.True(Functions.HasImageExtension("x.JPG"));
            Assert.Equal("application/zip", Functions.GetFileContentType(".zip"));
        }

        [Fact]
        public void ProviderlessConnectionStringOpensInSqlClient()
        {
            // SqlConnectionStringBuilder rejects a Provider keyword, so reading the result back
            // proves Provider was dropped. The same read proves the quoted password still holds
            // its semicolon.
            string result = Functions.GetProviderlessConnectionString("Provider=SQLOLEDB.1;Data Source=srv;Password='a;b'");
            var builder = new SqlConnectionStringBuilder(result);
            Assert.Equal("srv", builder.DataSource);
            Assert.Equal("a;b", builder.Password);
        }

        [Fact]
        public void ReferencesAreFoundAndSplit()
        {
            // Only well-formed references count. The backslash-escaped "\[not]" and the lone "["
            // before "[q2]" are skipped, which leaves the two references in their order.
            Assert.Equal(new[] { "[q1.Name]", "[q2]" }, Functions.ParseExpressions("Dear [q1.Name], \\[not] [ [q2]"));
            bool hasAnswerRef;
            // "[q3.2|Alias]" yields "3" and reports an answer part, while "[quantity]" also starts
            // with q but comes back whole with no answer part.
            Assert.Equal("3", Functions.ExtractQuestionReference("[q3.2|Alias]", out hasAnswerRef));
            Assert.True(hasAnswerRef);
            Assert.Equal("quantity", Functions.ExtractQuestionReference("[quantity]", out hasAnswerRef));
            Assert.False(hasAnswerRef);
        }

        [Fact]
        public void ExportedTextIsEscapedOnlyWhereItCouldRunAsAFormula()
        {
            // A leading = gets an apostrophe in front, so the spreadsheet shows the text instead
            // of evaluating it.
            Assert.Equal("'=cmd", Functions.GetEscapedExcelFormula("=cmd"));
            // When the text is wrapped in double quotes, the apostrophe goes just after the
            // opening quote.
            Assert.Equal("\"'=1+2\"", Functions.GetEscapedExcelFormula("\"=1+2\""));
            // A plain negative number is left as it is, even though it starts with a minus sign.
            Assert.Equal("-5", Functions.GetEscapedExcelFormula("-5"));
            // An XPath 1.0 literal cannot hold both quote kinds, so the text is split and joined
            // with concat. Each piece is quoted with the kind it does not contain.
            Assert.Equal("concat('a', \"'\", 'b\"c')", Functions.XPathFilterEncode("a'b\"c"));
        }
    }
}
