/*
 * Tests rules the controllers apply without a database: importing licence files, building
 * full-text search strings, streaming a blob column, mapping device logs, reading project names,
 * and generating recurrence dates. Rows come from DataTable readers, and a zip package is written
 * into a MemoryStream with ZipOutputStream. One private mapping method is reached by reflection.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using Cybevex.Controller;
using Cybevex.Model;
using ICSharpCode.SharpZipLib.Zip;
using Xunit;

namespace Cybevex.Controller.Tests
{
    /// <summary>
    /// Rules the controllers apply before and after the data layer; none of these reach a database.
    /// </summary>
    public class ControllerRulesTests
    {
        [Fact]
        public void LicenceFileWithoutTokenIsInvalid()
        {
            // The JSON has a type and a tenancy key but no token; the import reports Invalid
            // instead of throwing.
            var license = LicenseController.ImportLicenseFile("{\"type\":\"Standard\",\"tenancyKey\":\"k\"}", Guid.NewGuid());

            Assert.Equal(LicenseType.Invalid, license.Type);
            Assert.False(license.IsValid);
        }

        [Fact]
        public void LicenceFileWithWrongSignatureIsNotAuthorised()
        {
            // Every field is present and the expiry is far off, so only the token fails. That
            // gives NotAuthorised, which is kept apart from Invalid for a missing token.
            string file = "{\"token\":\"forged\",\"tenancyKey\":\"k\",\"type\":\"Standard\",\"expiryUTC\":\"2999-01-01\"}";

            var license = LicenseController.ImportLicenseFile(file, Guid.NewGuid());

            Assert.Equal(LicenseType.NotAuthorised, license.Type);
            Assert.False(license.IsValid);
        }

        [Fact]
        public void FullTextConditionJoinsTermsAndNegations()
        {
            // Terms are quoted and joined with AND, a leading minus becomes AND NOT, and a quoted
            // phrase stays one term.
            Assert.Equal("\"foo\" AND NOT \"bar\" AND \"a b\"", DbUtils.PrepareFullTextString("foo -bar \"a b\""));
            // When the first term is a negation, the whole result is empty, including the positive
            // term after it.
            Assert.Equal("", DbUtils.PrepareFullTextString("-foo bar"));
        }

        [Fact]
        public void ReadStreamCopiesTheWholeColumnInChunks()
        {
            // 20000 bytes whose values cycle through 0 to 255, so a chunk lost, repeated or copied
            // out of order would not match.
            var data = Enumerable.Range(0, 20000).Select(i => (byte)i).ToArray();
            var table = new DataTable();
            table.Columns.Add("Data", typeof(byte[]));
            table.Rows.Add(new object[] { data });

            using (var dr = table.CreateDataReader())
            using (var output = new MemoryStream())
            {
                // The reader must be on the row before ReadStream reads column 0.
                dr.Read();
                DbUtils.ReadStream(dr, 0, output);
                Assert.Equal(data, output.ToArray());
            }
        }

        [Fact]
        public void DeviceLogMapsBlankNumbersToNullAndUnknownAccuracy()
        {
            var table = new DataTable();
            foreach (var name in new[] { "BrowserVersionMajor", "BrowserVersionMinor", "Browser", "City", "Country", "CountryCode", "Device",
                "IPAddress", "Languages", "Latitude", "Longitude", "LocationAccuracy", "LoginTimeUtc", "Model", "OS", "OSVersionMajor",
                "OSVersionMinor", "Platform", "Region", "RegionCode", "TimeZone", "PostalCode" })
            {
                table.Columns.Add(name, typeof(string));
            }
            // Only four columns are given values here, so every other column stays DBNull.
            var row = table.NewRow();
            // An empty string where a number is expected maps to null.
            row["BrowserVersionMajor"] = "";
            row["Latitude"] = "1.5";
            row["Languages"] = "en,fr";
            // Text that names no known accuracy maps to Unknown.
            row["LocationAccuracy"] = "nonsense";
            row["LoginTimeUtc"] = new DateTime(2020, 1, 2).ToString();
            table.Rows.Add(row);

            var log = new AnalyticsDeviceLog();
            using (var dr = table.CreateDataReader())
            {
                dr.Read();
                // FillLog is a non-public static method, so it is invoked by reflection with the
                // log and the reader as its two arguments.
                typeof(AnalyticsController).GetMethod("FillLog", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { log, dr });
            }

            Assert.Null(log.BrowserVersionMajor);
            Assert.Equal(1.5m, log.Latitude);
            // Longitude was never set, so its DBNull also maps to null.
            Assert.Null(log.Longitude);
            // The comma-separated languages are split into an array.
            Assert.Equal(new[] { "en", "fr" }, log.Languages);
            Assert.Equal(LocationAccuracy.Unknown, log.LocationAccuracy);
        }

        [Fact]
        public void ProjectNamesComeFromPackageOrXmlAndFailSoftly()
        {
            var guid = Guid.NewGuid();
            // Plain project XML gives its template guid and name from HeaderInfo.
            var xml = Encoding.UTF8.GetBytes("<Project><HeaderInfo><TemplateGuid>" + guid + "</TemplateGuid><Name>Form A</Name></HeaderInfo></Project>");
            var fromXml = ProjectController.GetProjectNames(xml).Single();
            Assert.Equal(guid, fromXml.SourceProjectGuid);
            Assert.Equal("Form A", fromXml.Name);

            var package = new MemoryStream();
            // IsStreamOwner false leaves the MemoryStream open when the zip stream is disposed,
            // and that disposal finishes the archive.
            using (var zip = new ZipOutputStream(package) { IsStreamOwner = false })
            {
                zip.PutNextEntry(new ZipEntry("projects.xml"));
                var entry = Encoding.UTF8.GetBytes("<Projects><Project Name=\"Form B\" Guid=\"" + guid + "\" Version=\"3\" /></Projects>");
                zip.Write(entry, 0, entry.Length);
            }
            // A zip is read through its projects.xml entry; Version comes through as text, and no
            // import date is set.
            var fromPackage = ProjectController.GetProjectNames(package.ToArray()).Single();
            Assert.Equal("Form B", fromPackage.Name);
            Assert.Equal("3", fromPackage.Version);
            Assert.Null(fromPackage.ImportModifiedDateUtc);

            // Bytes that are neither XML nor a zip give one entry with an empty guid and name
            // instead of an exception.
            var broken = ProjectController.GetProjectNames(Encoding.UTF8.GetBytes("not xml")).Single();
            Assert.Equal(Guid.Empty, broken.SourceProjectGuid);
            Assert.Equal(string.Empty, broken.Name);
        }

        [Fact]
        public void MonthlyPatternWithIntervalTwoRunsEverySecondMonth()
        {
            // Interval 2 with month day 15, starting in January, gives January, March and May.
            // RepeatCount 3 caps the list, and the 9:00 start time is kept on each date.
            var pattern = new RecurrencePattern { Frequency = RecurrencePattern.FrequencyEnum.Monthly, Interval = 2, StartDateUtc = new DateTime(2020, 1, 15, 9, 0, 0), RepeatCount = 3 };
            pattern.ByMonthDay.Add("15");

            // Generation starts from the pattern's own start, which is itself the first date
            // returned.
            var dates = RecurrencePatternController.GeneratePattern(pattern, pattern.StartDateUtc);

            Assert.Equal(new[] { new DateTime(2020, 1, 15, 9, 0, 0), new DateTime(2020, 3, 15, 9, 0, 0), new DateTime(2020, 5, 15, 9, 0, 0) }, dates);
        }

        [Fact]
        public void YearlyPatternKeepsItsIntervalAndSkipsYearsWithoutTheDay()
        {
            // Every other year on the first of June gives three dates, two years apart.
            var everyOtherYear = new RecurrencePattern { Frequency = RecurrencePattern.FrequencyEnum.Yearly, Interval = 2, StartDateUtc = new DateTime(2020, 6, 1), RepeatCount = 3 };
            everyOtherYear.ByMonth.Add("6");
            everyOtherYear.ByMonthDay.Add("1");
            // With interval 1 and day 29 of February, the three years between have no such day.
            // They are skipped rather than moved to another day, so the second date falls four
            // years after the first.
            var leapDay = new RecurrencePattern { Frequency = RecurrencePattern.FrequencyEnum.Yearly, StartDateUtc = new DateTime(2020, 2, 29), RepeatCount = 2 };
            leapDay.ByMonth.Add("2");
            leapDay.ByMonthDay.Add("29");

            Assert.Equal(new[] { new DateTime(2020, 6, 1), new DateTime(2022, 6, 1), new DateTime(2024, 6, 1) }, RecurrencePatternController.GeneratePattern(everyOtherYear, everyOtherYear.StartDateUtc));
            Assert.Equal(new[] { new DateTime(2020, 2, 29), new DateTime(2024, 2, 29) }, RecurrencePatternController.GeneratePattern(leapDay, leapDay.StartDateUtc));
        }
    }
}
