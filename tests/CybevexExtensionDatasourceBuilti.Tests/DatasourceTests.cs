/*
 * Queries the built-in datasources (CSV, JSON, XML, SQL Server, RSS Feed) through the extension
 * service and checks the rows they return. Each test writes its input files into a fresh temporary
 * folder, or serves a feed from a loopback HttpListener. QueryAsync then looks the datasource up
 * by name and calls GetDataAsync with the connection string, query text, optional filter and
 * object type. Where builds the single comparison filter most tests use. Several tests expect a
 * DatasourceException, rather than rows, where a filter or setting cannot be used.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using Cybevex.Extension.Datasource;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.Extension.BuiltinTests;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;
using Xunit;

namespace Cybevex.Extension.DatasourceBuiltin.Tests
{
    public class DatasourceTests
    {
        /// <summary>
        /// Loads the DatasourceBuiltin extensions and starts the in-process database once, before
        /// the first test of this class.
        /// </summary>
        static DatasourceTests()
        {
            TestSetup.LoadProduceExtensions("Cybevex.Extension.DatasourceBuiltin");
        }

        /// <summary>
        /// Every call passes empty credentials and DatasourceProperties with empty guids and no
        /// schema text. The XML namespace and SQL Server tests make their own call because they
        /// need a schema or a login. objectType is Guid.Empty unless a test gives one.
        /// </summary>
        private static Task<DataTable> QueryAsync(string name, string connectionString, string query, DataFilter criteria = null, Guid objectType = default(Guid))
        {
            var datasource = ExtensionService.ExtensionService.GetDatasource(name, Guid.Empty);
            return datasource.GetDataAsync(connectionString, new Query { DataObjectQuery = query, ObjectType = objectType }, criteria,
                new Authentication(), new DatasourceProperties(Guid.Empty, Guid.Empty, Guid.Empty, null));
        }

        /// <summary>
        /// Builds a filter with one comparison of a field against a value, the only filter shape
        /// these tests use.
        /// </summary>
        private static DataFilter Where(string field, ComparisonType compare, string value)
        {
            return new DataFilter { DataFilterType = ClauseType.Comparison, FieldName = field, CompareType = compare, FieldValue = value };
        }

        [Fact]
        public async Task CsvRowsAreFilteredByTheCriteria()
        {
            var file = Path.Combine(TestSetup.TempFolder(), "people.csv");
            // A header plus three rows. With hdr=1 the first line gives the column names, and
            // BeginsWith "B" keeps Bob and Bea in file order while Ann is dropped.
            File.WriteAllText(file, "Name,City\nAnn,Oslo\nBob,Bergen\nBea,Oslo\n");

            var table = await QueryAsync("CSV", "csv=" + file + ";hdr=1", "", Where("Name", ComparisonType.BeginsWith, "B"));

            Assert.Equal(new[] { "Bob", "Bea" }, table.Rows.Cast<DataRow>().Select(r => (string)r["Name"]));
        }

        [Fact]
        public async Task CsvFilterThatCannotBeAppliedFailsInsteadOfReturningEveryRow()
        {
            var file = Path.Combine(TestSetup.TempFolder(), "people.csv");
            File.WriteAllText(file, "Name,City\nAnn,Oslo\nBob,Bergen\n");

            // Contains with "B*b" is a value the CSV filter cannot apply; the query must throw
            // rather than fall back to unfiltered rows.
            await Assert.ThrowsAsync<DatasourceException>(() => QueryAsync("CSV", "csv=" + file + ";hdr=1", "", Where("Name", ComparisonType.Contains, "B*b")));
        }

        [Fact]
        public async Task CsvFooterLineThatFailsToParseLeavesTheLastDataRow()
        {
            var file = Path.Combine(TestSetup.TempFolder(), "people.csv");
            // The last line opens a quote it never closes, so it cannot be parsed.
            // skipfooterrows=1 must still drop that line and keep Bob, the last data row.
            File.WriteAllText(file, "Name,City\nAnn,Oslo\nBob,Bergen\n\"Total,2\n");

            var table = await QueryAsync("CSV", "csv=" + file + ";hdr=1;skipfooterrows=1", "");

            Assert.Equal(new[] { "Ann", "Bob" }, table.Rows.Cast<DataRow>().Select(r => (string)r["Name"]));
        }

        [Fact]
        public async Task CsvWithFewerRowsThanFooterLinesGivesNoRows()
        {
            var file = Path.Combine(TestSetup.TempFolder(), "people.csv");
            // Only the header is present, so there are zero data rows and one footer line to skip;
            // the result must be an empty table, not an error.
            File.WriteAllText(file, "Name,City\n");

            var table = await QueryAsync("CSV", "csv=" + file + ";hdr=1;skipfooterrows=1", "");

            Assert.Empty(table.Rows);
        }

        [Fact]
        public async Task CsvWithoutItsFileSettingFailsAsAQueryError()
        {
            // The connection string has no csv= entry, so there is no file to read; the failure
            // surfaces as a DatasourceException with the generic query message.
            var error = await Assert.ThrowsAsync<DatasourceException>(() => QueryAsync("CSV", "hdr=1", ""));
            Assert.Equal("Error querying CSV", error.Message);
        }

        // Writes people.xml and its schema, whose repeated person holds the given elements, and
        // gives the XML source's connection string for the two files.
        private static string PeopleFiles(string personElements, string xml)
        {
            var folder = TestSetup.TempFolder();
            File.WriteAllText(Path.Combine(folder, "people.xsd"),
                "<xs:schema xmlns:xs=\"http://www.w3.org/2001/XMLSchema\"><xs:element name=\"people\"><xs:complexType><xs:sequence>" +
                "<xs:element name=\"person\" maxOccurs=\"unbounded\"><xs:complexType><xs:sequence>" + personElements +
                "</xs:sequence></xs:complexType></xs:element></xs:sequence></xs:complexType></xs:element></xs:schema>");
            File.WriteAllText(Path.Combine(folder, "people.xml"), xml);
            // The connection string names the data file with xml= and the schema with xsd=.
            return "xml=" + Path.Combine(folder, "people.xml") + ";xsd=" + Path.Combine(folder, "people.xsd");
        }

        private static string JsonVisits()
        {
            // The schema declares an array of objects with string name and seen fields; seen holds
            // date-and-time text.
            var folder = TestSetup.TempFolder();
            File.WriteAllText(Path.Combine(folder, "visits.schema.json"),
                "{\"type\":\"array\",\"items\":{\"type\":\"object\",\"properties\":{\"name\":{\"type\":\"string\"},\"seen\":{\"type\":\"string\"}}}}");
            File.WriteAllText(Path.Combine(folder, "visits.json"),
                "[{\"name\":\"Ann\",\"seen\":\"2024-03-05 10:00:00\"},{\"name\":\"Bob\",\"seen\":\"2024-03-06 00:00:00\"}]");
            return "json=" + Path.Combine(folder, "visits.json") + ";schema=" + Path.Combine(folder, "visits.schema.json");
        }

        [Fact]
        public async Task JsonDateUpToADayLeavesOutTheNextMidnight()
        {
            // Columns are named by JSON path, such as "$[].seen". Ann was seen at ten in the
            // morning of the filter day and Bob at the next midnight. A comparison "up to" a date
            // must therefore stop before that midnight, leaving only Ann.
            var table = await QueryAsync("JSON", JsonVisits(), "", Where("$[].seen", ComparisonType.LessThanOrEquals, "2024-03-05"));

            Assert.Equal(new[] { "Ann" }, table.Rows.Cast<DataRow>().Select(r => (string)r["$[].name"]));
        }

        [Fact]
        public async Task JsonFilterThatCannotBeBuiltFailsInsteadOfReturningEveryRow()
        {
            // A comparison with no field name cannot be built into a JSON filter, and the query
            // must throw instead of returning both rows.
            await Assert.ThrowsAsync<DatasourceException>(() => QueryAsync("JSON", JsonVisits(), "", Where(null, ComparisonType.Equals, "Ann")));
        }

        [Fact]
        public async Task XmlElementsAreReadThroughTheirSchema()
        {
            // The query is a backslash-separated path to the repeated element. The schema types
            // age as xs:int, so GreaterThan "35" keeps only Bob at 41. His age cell equals the
            // boxed int 41 only if the column is typed from the schema rather than read as text.
            var table = await QueryAsync("XML", PeopleFiles("<xs:element name=\"name\" type=\"xs:string\"/><xs:element name=\"age\" type=\"xs:int\"/>", "<people><person><name>Ann</name><age>30</age></person><person><name>Bob</name><age>41</age></person></people>"),
                "people\\person", Where("age", ComparisonType.GreaterThan, "35"), new Guid("6A5B9DB1-058B-4B1E-B7DD-FDF64EE10CA3"));

            var row = Assert.Single(table.Rows.Cast<DataRow>());
            Assert.Equal("Bob", row["name"]);
            Assert.Equal(41, row["age"]);
        }

        [Fact]
        public async Task XmlQueryKeepsItsPredicate()
        {
            // The bracketed predicate stays part of the path, so only Bob is returned with no
            // filter given.
            var table = await QueryAsync("XML", PeopleFiles("<xs:element name=\"name\" type=\"xs:string\"/>", "<people><person><name>Ann</name></person><person><name>Bob</name></person></people>"),
                "people\\person[name='Bob']", null, new Guid("6A5B9DB1-058B-4B1E-B7DD-FDF64EE10CA3"));

            Assert.Equal("Bob", Assert.Single(table.Rows.Cast<DataRow>())["name"]);
        }

        [Fact]
        public async Task XmlEndsWithKeepsOnlyValuesEndingSo()
        {
            // "Ann" and "Annika" share a start; EndsWith "nn" keeps only Ann.
            var table = await QueryAsync("XML", PeopleFiles("<xs:element name=\"name\" type=\"xs:string\"/>", "<people><person><name>Ann</name></person><person><name>Annika</name></person></people>"),
                "people\\person", Where("name", ComparisonType.EndsWith, "nn"), new Guid("6A5B9DB1-058B-4B1E-B7DD-FDF64EE10CA3"));

            Assert.Equal("Ann", Assert.Single(table.Rows.Cast<DataRow>())["name"]);
        }

        [Fact]
        public async Task SqlServerSignsInWithAPasswordHoldingASemicolon()
        {
            var datasource = ExtensionService.ExtensionService.GetDatasource("SQL Server", Guid.Empty);
            var connectionString = ServiceLocator.Current.GetInstance<IConfigurationRoot>().GetConnectionString("DefaultConnection");

            // The password "x;y" holds the connection-string separator, and the login must reach
            // the server intact. The test passes when the "People" query returns an empty table
            // rather than failing.
            var table = await datasource.GetDataAsync(connectionString, new Query { DataObjectQuery = "People", ObjectType = new Guid("f9ece567-045f-4ee9-abf7-718cb0d22d97") }, null,
                new Authentication { Username = "sa", Password = "x;y" }, new DatasourceProperties(Guid.Empty, Guid.Empty, Guid.Empty, null));

            Assert.Empty(table.Rows);
        }

        [Fact]
        public async Task XmlHierarchyKeepsAFieldNamedLikeARepeatedOneOnItsOwnRow()
        {
            // tag repeats, and tagline merely starts with the same letters. The single row must
            // still carry tagline as its own field holding "Hello".
            var table = await QueryAsync("XML", PeopleFiles("<xs:element name=\"tag\" type=\"xs:string\" maxOccurs=\"unbounded\"/><xs:element name=\"tagline\" type=\"xs:string\"/>", "<people><person><tag>a</tag><tag>b</tag><tagline>Hello</tagline></person></people>"),
                "people\\person", null, new Guid("CFF4010B-32D3-4F3B-9518-70F72A403297"));

            Assert.Equal("Hello", Assert.Single(table.Rows.Cast<DataRow>())["tagline"]);
        }

        [Fact]
        public async Task XmlWithAnUploadedSchemaKeepsTheNamespaceItsDefaultPrefixNames()
        {
            var folder = TestSetup.TempFolder();
            // The XML uses a default namespace and the connection string has no xsd= entry; the
            // schema text comes instead in the last DatasourceProperties argument.
            File.WriteAllText(Path.Combine(folder, "people.xml"), "<people xmlns=\"urn:p\"><person><name>Ann</name></person><person><name>Bob</name></person></people>");
            var schema = "<xs:schema xmlns:xs=\"http://www.w3.org/2001/XMLSchema\" targetNamespace=\"urn:p\" xmlns=\"urn:p\" elementFormDefault=\"qualified\"><xs:element name=\"people\"><xs:complexType><xs:sequence>" +
                "<xs:element name=\"person\" maxOccurs=\"unbounded\"><xs:complexType><xs:sequence><xs:element name=\"name\" type=\"xs:string\"/>" +
                "</xs:sequence></xs:complexType></xs:element></xs:sequence></xs:complexType></xs:element></xs:schema>";

            // defaultPrefix=p names the document's default namespace, so both the query path and
            // the result columns carry the "p:" prefix.
            var table = await ExtensionService.ExtensionService.GetDatasource("XML", Guid.Empty).GetDataAsync("xml=" + Path.Combine(folder, "people.xml") + ";defaultPrefix=p",
                new Query { DataObjectQuery = "p:people\\p:person", ObjectType = new Guid("6A5B9DB1-058B-4B1E-B7DD-FDF64EE10CA3") }, null,
                new Authentication(), new DatasourceProperties(Guid.Empty, Guid.Empty, Guid.Empty, schema));

            Assert.Equal(new[] { "Ann", "Bob" }, table.Rows.Cast<DataRow>().Select(r => (string)r["p:name"]));
        }

        [Fact]
        public async Task RssItemsAreReadFromTheFeed()
        {
            string url;
            using (var listener = TestSetup.Listen(out url))
            {
                // The server task must be running before the query, since GetContext blocks until
                // the single request arrives; the feed holds two items.
                var serving = Task.Run(() =>
                {
                    var context = listener.GetContext();
                    var body = Encoding.UTF8.GetBytes("<?xml version=\"1.0\"?><rss version=\"2.0\"><channel><title>News</title>" +
                        "<item><title>First</title><link>http://example.org/1</link></item>" +
                        "<item><title>Second</title><link>http://example.org/2</link></item></channel></rss>");
                    context.Response.OutputStream.Write(body, 0, body.Length);
                    context.Response.Close();
                });

                // After the query returns, awaiting the server task surfaces any error it hit; the
                // item titles come back in feed order.
                var table = await QueryAsync("RSS Feed", url + "feed", "feed");
                await serving;
                Assert.Equal(new[] { "First", "Second" }, table.Rows.Cast<DataRow>().Select(r => r["title"].ToString()));
            }
        }
    }
}
