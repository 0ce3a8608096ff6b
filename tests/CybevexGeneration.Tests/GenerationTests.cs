/*
 * Runs each document generator end to end on a small form. Each test builds a session with
 * Run.Start, sets answers through Run.Question (id 1 is "Name", id 2 is the repeated "Item"), and
 * builds a template object of the matching format. It then runs Generate and reads the written
 * file back, either as text or with the Open XML SDK. The tests share Run.Store's Template and the
 * locator's store binding. The layout test replaces that binding and restores it in a finally
 * block so later tests still read their templates from Run.Store.
 */
using System.IO;
using System.Linq;
using System.Text;
using Cybevex.Model;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using Xunit;
using S = DocumentFormat.OpenXml.Spreadsheet;
using W = DocumentFormat.OpenXml.Wordprocessing;
using D = DocumentFormat.OpenXml.Drawing;
using P = DocumentFormat.OpenXml.Presentation;

namespace Cybevex.Generation.Tests
{
    public class GenerationTests
    {
        [Fact]
        public void FillsTextTemplate()
        {
            // The arguments are the template format, question 1's placeholder text and the
            // placeholder type.
            var session = Run.Start(TemplateFormatType.Txt, "{{Name}}", PlaceholderType.Mustache);
            Run.Question(session, 1).Value = "Ada";
            var template = new TextDocument(new MemoryStream(Encoding.UTF8.GetBytes("Dear {{Name}},")));
            template.IsolatePlaceholders();

            // Single also checks that exactly one file was produced. FileName is the path that is
            // read back.
            var file = Run.Generate(new TextGeneration(), session, template, OutputType.Txt).Single();

            Assert.Equal("Dear Ada,", File.ReadAllText(file.FileName));
        }

        [Fact]
        public void LeavesPlaceholderTheAnswersDoNotHold()
        {
            var session = Run.Start(TemplateFormatType.Txt, "{{Name}}", PlaceholderType.Mustache);
            Run.Question(session, 1).Value = "Ada";
            var template = new TextDocument(new MemoryStream(Encoding.UTF8.GetBytes("{{Name}} {{Unknown}}")));
            template.IsolatePlaceholders();

            var file = Run.Generate(new TextGeneration(), session, template, OutputType.Txt).Single();

            // {{Unknown}} matches no question, so it is written out exactly as in the template
            // while {{Name}} is filled.
            Assert.Equal("Ada {{Unknown}}", File.ReadAllText(file.FileName));
        }

        [Fact]
        public void FillsSpreadsheetNamedRange()
        {
            // "Customer" here is the defined name that Templates.Xlsx points at cell B2, not cell
            // text.
            var session = Run.Start(TemplateFormatType.ExcelXlsx, "Customer", PlaceholderType.NamedRange);
            Run.Question(session, 1).Value = "Ada";
            var template = new Aspose.Cells.Workbook(Templates.Xlsx());

            var file = Run.Generate(new SpreadsheetGeneration(), session, template, OutputType.Xlsx).Single();

            using (var xlsx = SpreadsheetDocument.Open(file.FileName, false))
            {
                // The template only holds A2, so B2 exists here only if generation wrote the
                // answer into the named range.
                var cell = xlsx.WorkbookPart.WorksheetParts.Single().Worksheet.Descendants<S.Cell>().Single(c => c.CellReference == "B2");
                // A cell may store its text inline or as an index into the shared string table.
                // For example, SharedString with InnerText "0" reads the first shared item.
                string text = cell.DataType?.Value == S.CellValues.SharedString
                    ? xlsx.WorkbookPart.SharedStringTablePart.SharedStringTable.Elements<S.SharedStringItem>().ElementAt(int.Parse(cell.InnerText)).InnerText
                    : cell.InnerText;
                Assert.Equal("Ada", text);
            }
        }

        [Fact]
        public void FillsPresentationText()
        {
            var session = Run.Start(TemplateFormatType.PowerPointPptx, "{{Name}}", PlaceholderType.Mustache);
            Run.Question(session, 1).Value = "Ada";
            var template = new Aspose.Slides.Presentation(Templates.Pptx("Dear {{Name}}"));

            var file = Run.Generate(new PresentationGeneration(), session, template, OutputType.Pptx).Single();

            using (var pptx = PresentationDocument.Open(file.FileName, false))
            {
                // This gathers the text of every drawing paragraph on every slide. Contains passes
                // if any one of them equals "Dear Ada" exactly.
                var texts = pptx.PresentationPart.SlideParts.SelectMany(s => s.Slide.Descendants<D.Paragraph>()).Select(p => p.InnerText);
                Assert.Contains("Dear Ada", texts);
            }
        }

        [Fact]
        public void FillsXmlFromSchema()
        {
            // For the Xml type the placeholder is a backslash-separated element path into the
            // schema, here Customer under Order.
            var session = Run.Start(TemplateFormatType.Xsd, @"Order\Customer", PlaceholderType.Xml);
            Run.Question(session, 1).Value = "Ada";
            var schema = System.Xml.Schema.XmlSchema.Read(new StringReader(
                "<xs:schema xmlns:xs='http://www.w3.org/2001/XMLSchema'><xs:element name='Order'><xs:complexType><xs:sequence>" +
                "<xs:element name='Customer' type='xs:string'/><xs:element name='Note' type='xs:string'/></xs:sequence></xs:complexType></xs:element></xs:schema>"), null);

            var file = Run.Generate(new XmlGeneration(), session, schema, OutputType.Xml).Single();

            // The unanswered Note still appears, as an empty element. DisableFormatting gives a
            // single-line string to compare.
            Assert.Equal("<Order><Customer>Ada</Customer><Note></Note></Order>", System.Xml.Linq.XDocument.Load(file.FileName).Root.ToString(System.Xml.Linq.SaveOptions.DisableFormatting));
        }

        [Fact]
        public void QuotesCsvValueHoldingQuotes()
        {
            var session = Run.Start(TemplateFormatType.Csv, "{{Name}}", PlaceholderType.Mustache);
            Run.Question(session, 1).Value = "say \"hi\"";
            var template = new TextDocument(new MemoryStream(Encoding.UTF8.GetBytes("{{Name}},1")));
            template.IsolatePlaceholders();

            var file = Run.Generate(new TextGeneration(), session, template, OutputType.Csv).Single();

            // The value contains quotes, so it is wrapped in quotes and each inner quote is
            // doubled: say "hi" becomes "say ""hi""". The ",1" from the template is unchanged.
            Assert.Equal("\"say \"\"hi\"\"\",1", File.ReadAllText(file.FileName));
        }

        [Fact]
        public void WritesXmlDateTimeAndNamespacedAttribute()
        {
            var session = Run.Start(TemplateFormatType.Xsd, @"Order\Due", PlaceholderType.Xml);
            // The answer is text in the current culture. The expected xs:dateTime output
            // 2024-03-01T14:05:06 shows that generation converts it to the schema's format
            // whatever the culture is.
            Run.Question(session, 1).Value = new System.DateTime(2024, 3, 1, 14, 5, 6).ToString(System.Globalization.CultureInfo.CurrentCulture);
            var schema = System.Xml.Schema.XmlSchema.Read(new StringReader(
                "<xs:schema xmlns:xs='http://www.w3.org/2001/XMLSchema'><xs:import namespace='http://www.w3.org/XML/1998/namespace'/><xs:element name='Order'><xs:complexType>" +
                "<xs:sequence><xs:element name='Due' type='xs:dateTime'/></xs:sequence><xs:attribute ref='xml:lang'/></xs:complexType></xs:element></xs:schema>"), null);

            var file = Run.Generate(new XmlGeneration(), session, schema, OutputType.Xml).Single();

            // The unanswered xml:lang attribute, taken from the imported XML namespace, is still
            // written, with an empty value.
            Assert.Equal("<Order xml:lang=\"\"><Due>2024-03-01T14:05:06</Due></Order>", System.Xml.Linq.XDocument.Load(file.FileName).Root.ToString(System.Xml.Linq.SaveOptions.DisableFormatting));
        }

        [Fact]
        public void FillsWordPlaceholderAndRepeatsTableRow()
        {
            var session = Run.Start(TemplateFormatType.WordDocx, "{{Name}}", PlaceholderType.Mustache);
            Run.Question(session, 1).Value = "Ada";
            // Adds a repeated instance to the page's only section, so question 2 then has the
            // instances 0 and 1 answered below.
            session.Pages[0].Children.OfType<Cybevex.QAWizard.Section>().Single().AddRepeatedInstance(1);
            Run.Question(session, 2, 0).Value = "Pen";
            Run.Question(session, 2, 1).Value = "Ink";
            var template = new Aspose.Words.Document(Templates.Docx());

            var file = Run.Generate(new DocGeneration(), session, template, OutputType.Docx).Single();

            using (var docx = WordprocessingDocument.Open(file.FileName, false))
            {
                var body = docx.MainDocumentPart.Document.Body;
                Assert.Equal("Dear Ada", body.Elements<W.Paragraph>().First().InnerText);
                // One table row per section instance, in order, with the {{#Items}} and {{/Items}}
                // markers gone from the row text.
                Assert.Equal(new[] { "Pen", "Ink" }, body.Descendants<W.TableRow>().Select(r => r.InnerText).ToArray());
            }
        }

        [Fact]
        public void PlacesContentInLayoutDocument()
        {
            var session = Run.Start(TemplateFormatType.WordDocx, "{{Name}}", PlaceholderType.Mustache);
            Run.Question(session, 1).Value = "Ada";
            var layout = Run.Start(TemplateFormatType.WordDocx, "{{Name}}", PlaceholderType.Mustache);
            // Both sessions use Run.DocumentGuid, so the layout gets its own ProjectGuid and the
            // mock can return a different document for each.
            layout.ProjectGuid = System.Guid.NewGuid();
            layout.WizardModel.ContentPlaceholder = new PlaceholderReference { Name = "{{Content}}", Type = PlaceholderType.Mustache };
            session.WizardModel.LayoutWizard = layout.WizardModel;
            session.LayoutFragment = layout;
            var layoutDocx = new MemoryStream();
            // The layout body is a "Head" paragraph followed by the {{Content}} placeholder that
            // takes the main document.
            using (var doc = WordprocessingDocument.Create(layoutDocx, WordprocessingDocumentType.Document))
            {
                doc.AddMainDocumentPart().Document = new W.Document(new W.Body(new W.Paragraph(new W.Run(new W.Text("Head"))), new W.Paragraph(new W.Run(new W.Text("{{Content}}")))));
            }
            var store = new Moq.Mock<IProjectBinaryStore>();
            // Returns uses a factory, so each request gets a new Document over a fresh copy of the
            // bytes instead of sharing one stream.
            store.Setup(s => s.GetDocumentObjectAsync(layout.ProjectGuid, Run.DocumentGuid, Moq.It.IsAny<string>())).Returns(() => System.Threading.Tasks.Task.FromResult<object>(new Aspose.Words.Document(new MemoryStream(layoutDocx.ToArray()))));
            store.Setup(s => s.GetDocumentObjectAsync(session.ProjectGuid, Run.DocumentGuid, Moq.It.IsAny<string>())).Returns(() => System.Threading.Tasks.Task.FromResult<object>(new Aspose.Words.Document(Templates.Docx())));

            // Binds the mock as the project store for this test. The finally block binds Run.Store
            // back even if an assertion fails.
            new StoreKernel(store.Object).Load();
            try
            {
                // The template is null because both documents come from the mocked store.
                var file = Run.Generate(new DocGeneration(), session, null, OutputType.Docx).Single();

                using (var docx = WordprocessingDocument.Open(file.FileName, false))
                {
                    var paragraphs = docx.MainDocumentPart.Document.Body.Elements<W.Paragraph>().Select(p => p.InnerText).ToArray();
                    // The layout's own paragraph comes first, and the filled letter appears among
                    // the paragraphs after it.
                    Assert.Equal("Head", paragraphs.First());
                    Assert.Contains("Dear Ada", paragraphs);
                }
            }
            finally
            {
                new StoreKernel(Run.Store).Load();
            }
        }

        [Fact]
        public void BlanksTemplateThatIsOnlyThePlaceholder()
        {
            var session = Run.Start(TemplateFormatType.Txt, "{{Name}}", PlaceholderType.Mustache);
            // Name is left unanswered, so the only placeholder is replaced by nothing and the file
            // is empty.
            var template = new TextDocument(new MemoryStream(Encoding.UTF8.GetBytes("{{Name}}")));
            template.IsolatePlaceholders();

            var file = Run.Generate(new TextGeneration(), session, template, OutputType.Txt).Single();

            Assert.Equal("", File.ReadAllText(file.FileName));
        }

        /// <summary>
        /// Binds only the project store, so loading it swaps that one binding.
        /// </summary>
        private class StoreKernel : Cybevex.QAWizard.Design.BasicIocKernel
        {
            private readonly IProjectBinaryStore m_Store;

            public StoreKernel(IProjectBinaryStore store)
            {
                m_Store = store;
            }

            public override void Load()
            {
                BindSingleton(typeof(IProjectBinaryStore), m_Store);
            }
        }
    }
}
