Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Cybevex.Extension.Datasource
Imports Cybevex.Model
Imports Cybevex.QAWizard
Imports Cybevex.QAWizard.Design
Imports Microsoft.Extensions.Configuration
Imports Microsoft.Practices.ServiceLocation
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Namespace Cybevex.DatasourceBuiltin.Tests

    ''' <summary>
    ''' The legacy providers load as Produce loads them: an Extensions entry naming LegacyDatasource
    ''' of the provider, with its Name under LegacyDatasources, in the locator Produce builds; the
    ''' database is the SQL Server stand-in run in-process.
    ''' </summary>
    Public Class LegacyDatasourceTests

        ''' <summary>
        ''' One folder per test run, named with a hyphen-free GUID, holds the settings file and
        ''' every data file the tests write, so separate runs never read each other's files.
        ''' </summary>
        Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "LegacyTests" & Guid.NewGuid().ToString("N"))

        ''' <summary>
        ''' Runs once, before the first test, and sets up process-wide state: the database server,
        ''' the global service locator and the extension registry. The assembly attribute turns off
        ''' parallel tests because every test shares this state.
        ''' </summary>
        Shared Sub New()
            ' Binding to port 0 makes the OS choose a free loopback port. The probe is stopped
            ' right away so that the server can bind to that port.
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            ' A background thread does not keep the test process alive after the tests finish.
            Dim server As New Thread(Sub() SqlServer.Program.Main({port.ToString()})) With {.IsBackground = True}
            server.Start()
            ' Gives the server time to start listening before anything connects to it.
            Thread.Sleep(300)

            Directory.CreateDirectory(Folder)
            ' The `{0}` is filled with a provider class name. The result is the assembly-qualified
            ' name of the generic `LegacyDatasource` closed over that provider, written in the
            ' backtick-1 and double-bracket form.
            Dim legacy = "Cybevex.Datasource.LegacyDatasource`1[[Cybevex.DatasourceBuiltin.{0}, Cybevex.DatasourceBuiltin.App]], Cybevex.Controller"
            ' The keys under LegacyDatasources are the same assembly-qualified provider names that
            ' the Extensions entries close over. Their Name values, "Legacy CSV" and "Legacy XML",
            ' are what `Query` passes to `GetDatasource`.
            File.WriteAllText(Path.Combine(Folder, "appsettings.json"),
                "{ ""ConnectionStrings"": { ""DefaultConnection"": ""Server=127.0.0.1," & port & ";Database=Cybevex;User Id=sa;Password=x;"" }," &
                " ""LegacyDatasources"": { ""Cybevex.DatasourceBuiltin.CsvDatasourceProvider, Cybevex.DatasourceBuiltin.App"": { ""Name"": ""Legacy CSV"" }," &
                " ""Cybevex.DatasourceBuiltin.XmlDatasourceProvider, Cybevex.DatasourceBuiltin.App"": { ""Name"": ""Legacy XML"" } }," &
                " ""Extensions"": { ""Csv"": """ & String.Format(legacy, "CsvDatasourceProvider") & """, ""Xml"": """ & String.Format(legacy, "XmlDatasourceProvider") & """ } }")
            Dim module_ As New Cybevex.Common.Web.ServiceModule()
            ' Binds the configuration built from the folder's appsettings.json as a singleton, so
            ' any code that resolves `IConfigurationRoot` through the locator reads these
            ' settings.
            module_.BindSingleton(GetType(IConfigurationRoot), New ConfigurationBuilder().SetBasePath(Folder).AddJsonFile("appsettings.json").Build())
            Dim locator As New BasicIocLocator(module_)
            ' The locator is installed before the extensions are loaded below, so that loading
            ' resolves services from this module.
            ServiceLocator.SetLocatorProvider(Function() locator)
            ' Clearing first leaves only the entries loaded from this configuration in the
            ' registry.
            ExtensionService.ExtensionService.ClearExtensions()
            ExtensionService.ExtensionService.LoadExtensions()
        End Sub

        ''' <summary>
        ''' Looks up the datasource by its configured Name, runs one query with empty ids and a
        ''' default authentication, and blocks on `.Result` to get the table.
        ''' </summary>
        Private Shared Function Query(name As String, connectionString As String, dataObject As String, criteria As DataFilter) As DataTable
            Return ExtensionService.ExtensionService.GetDatasource(name, Guid.Empty).GetDataAsync(connectionString, New Query With {.DataObjectQuery = dataObject},
                criteria, New Authentication(), New DatasourceProperties(Guid.Empty, Guid.Empty, Guid.Empty, Nothing)).Result
        End Function

        <Fact>
        Public Sub CsvRowsAreFilteredByTheCriteria()
            Dim file = Path.Combine(Folder, "people.csv")
            ' Has a header row, which `hdr=1` declares. City is Oslo, Bergen and Oslo, so a
            ' NotEqualTo "Oslo" filter keeps only Bob.
            IO.File.WriteAllText(file, "Name,City" & vbLf & "Ann,Oslo" & vbLf & "Bob,Bergen" & vbLf & "Bea,Oslo" & vbLf)

            Dim table = Query("Legacy CSV", "csv=" & file & ";hdr=1", "",
                New DataFilter With {.DataFilterType = ClauseType.Comparison, .FieldName = "City", .CompareType = ComparisonType.NotEqualTo, .FieldValue = "Oslo"})

            Assert.Equal({"Bob"}, table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))))
        End Sub

        <Fact>
        Public Sub CsvDateUpToADayLeavesOutTheNextMidnight()
            Dim file = Path.Combine(Folder, "visits.csv")
            ' Ann is seen at 10:00 on the filter date and Bob at midnight of the next day. The
            ' assertion expects a LessThanOrEquals on a bare date to keep Ann and drop Bob.
            IO.File.WriteAllText(file, "Name,Seen" & vbLf & "Ann,2024-03-05 10:00:00" & vbLf & "Bob,2024-03-06 00:00:00" & vbLf)

            Dim table = Query("Legacy CSV", "csv=" & file & ";hdr=1", "",
                New DataFilter With {.DataFilterType = ClauseType.Comparison, .FieldName = "Seen", .CompareType = ComparisonType.LessThanOrEquals, .FieldValue = "2024-03-05"})

            Assert.Equal({"Ann"}, table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))))
        End Sub

        <Fact>
        Public Sub XmlElementsAreReadThroughTheirSchema()
            ' The schema types age as xs:int, and the test checks that this becomes an Integer
            ' column.
            IO.File.WriteAllText(Path.Combine(Folder, "people.xsd"),
                "<xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema""><xs:element name=""people""><xs:complexType><xs:sequence>" &
                "<xs:element name=""person"" maxOccurs=""unbounded""><xs:complexType><xs:sequence><xs:element name=""name"" type=""xs:string""/>" &
                "<xs:element name=""age"" type=""xs:int""/></xs:sequence></xs:complexType></xs:element></xs:sequence></xs:complexType></xs:element></xs:schema>")
            IO.File.WriteAllText(Path.Combine(Folder, "people.xml"), "<people><person><name>Ann</name><age>30</age></person><person><name>Bob</name><age>41</age></person></people>")

            ' The data object "people\person" selects the person elements under the people root,
            ' so there is one row per person.
            Dim table = Query("Legacy XML", "xml=" & Path.Combine(Folder, "people.xml") & ";xsd=" & Path.Combine(Folder, "people.xsd"), "people\person", Nothing)

            Assert.Equal({"Ann", "Bob"}, table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("name"))))
            Assert.Equal(GetType(Integer), table.Columns("age").DataType)
        End Sub

        <Fact>
        Public Sub AnXmlIntegerPastTheInt32RangeIsRead()
            IO.File.WriteAllText(Path.Combine(Folder, "counts.xsd"),
                "<xs:schema xmlns:xs=""http://www.w3.org/2001/XMLSchema""><xs:element name=""counts""><xs:complexType><xs:sequence>" &
                "<xs:element name=""count"" type=""xs:integer"" maxOccurs=""unbounded""/></xs:sequence></xs:complexType></xs:element></xs:schema>")
            ' 3000000000 is greater than Int32.MaxValue (2147483647), so an xs:integer column must
            ' hold it in a wider type. The text content is read from a column named "text()".
            IO.File.WriteAllText(Path.Combine(Folder, "counts.xml"), "<counts><count>7</count><count>3000000000</count></counts>")

            Dim table = Query("Legacy XML", "xml=" & Path.Combine(Folder, "counts.xml") & ";xsd=" & Path.Combine(Folder, "counts.xsd"), "counts\count", Nothing)

            Assert.Equal({7D, 3000000000D}, table.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("text()"))))
        End Sub

        <Fact>
        Public Sub AMissingXmlFileIsReportedAsAQueryError()
            ' Neither the XML file nor the schema exists. The assertion expects a
            ' `CybevexDatasourceException` whose message starts with "Error querying XML".
            Dim missing = "xml=" & Path.Combine(Folder, "missing.xml") & ";xsd=" & Path.Combine(Folder, "missing.xsd")

            Dim failure = Assert.Throws(Of Cybevex.Datasource.CybevexDatasourceException)(Function() Query("Legacy XML", missing, "people\person", Nothing))

            Assert.StartsWith("Error querying XML", failure.Message)
        End Sub
    End Class
End Namespace
