/*
 * Runs built-in actions end to end through the extension service. The static constructor loads the
 * ActionBuiltin extensions once via TestSetup, and Action looks each action up by its id. Each
 * test then builds run properties with ActionRun, runs the action, and checks its result type, its
 * outputs or documents, and the messages left on the form or in the failure group. The REST test
 * answers its request from a loopback HttpListener on a task started before the run. The SQL
 * Server test reads the connection string that TestSetup wrote for the in-process database.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Cybevex.Extension.Action;
using Cybevex.Extension.BuiltinTests;
using Cybevex.Model;
using Cybevex.QAWizard;
using ActionResultType = Cybevex.QAWizard.Design.ActionResultType;
using Xunit;

namespace Cybevex.Extension.ActionBuiltin.Tests
{
    public class ActionTests
    {
        /// <summary>
        /// A static constructor runs once, before the first test of this class, so the database
        /// thread and the extension registry are set up a single time and every test shares them.
        /// </summary>
        static ActionTests()
        {
            TestSetup.LoadProduceExtensions("Cybevex.Extension.ActionBuiltin");
        }

        private static ActionConnector Action(string id)
        {
            // Each id string is parsed as a Guid, so upper- and lower-case ids below are equally
            // valid; a malformed id throws FormatException before any lookup.
            return ExtensionService.ExtensionService.GetAction(new Guid(id));
        }

        private const string LogMessage = "442632fa-2710-4bac-affb-73bc5e77cb17", MessageInput = "b5b140a9-528b-4a2b-bd1a-c54dc80a4f19", LevelInput = "0a25a299-12d5-4e20-ba8f-7526e38bddd6";
        private const string Rest = "AA5FE814-5274-4142-8B84-BAFEB479357F", UrlInput = "334C4333-A30A-4FD3-AB4C-8B4D990C8B45", MethodInput = "67D6500A-91EF-4327-A1C1-632A046824E8";

        [Fact]
        public async Task LogMessageActionAddsItsMessageToTheForm()
        {
            // After the document collection (null here) the arguments alternate input id and
            // value; the text "warn" is expected to arrive as MessageLevel.Warning on the new form
            // message.
            var properties = ActionRun.Properties(null, MessageInput, "Order saved", LevelInput, "warn");

            var result = await Action(LogMessage).RunAsync(properties);

            Assert.Equal(ActionResultType.Success, result.Result);
            var message = properties.Context.Wizard.Messages.Single(m => m.Description == "Order saved");
            Assert.Equal(MessageLevel.Warning, message.Severity);
        }

        [Fact]
        public async Task LogMessageActionWithoutAMessageFails()
        {
            // Only the level input is given, so the action has no message text and must report
            // failure rather than log an empty message.
            var properties = ActionRun.Properties(null, LevelInput, "Error");

            var result = await Action(LogMessage).RunAsync(properties);

            Assert.Equal(ActionResultType.Fail, result.Result);
            Assert.Contains("No message supplied", properties.ActionFailedMessageGroup.Single().Description);
        }

        [Fact]
        public async Task RestActionPostsTheJsonDocumentAndKeepsTheReply()
        {
            string url;
            using (var listener = TestSetup.Listen(out url))
            {
                // The server task starts before the action runs because GetContext blocks until
                // the request arrives. It answers with the method, content type and body it
                // received, so the single Response output shows how the action built its request.
                var serving = Task.Run(() =>
                {
                    var context = listener.GetContext();
                    var reply = Encoding.UTF8.GetBytes(context.Request.HttpMethod + " " + context.Request.ContentType + " " + new StreamReader(context.Request.InputStream).ReadToEnd());
                    context.Response.OutputStream.Write(reply, 0, reply.Length);
                    context.Response.Close();
                });
                var json = ActionRun.Document("order", ".json", Encoding.UTF8.GetBytes("{\"qty\":2}"));

                // No method input is given, so the expected reply shows the action sending POST,
                // with a JSON content type matching the ".json" document it posts.
                var result = await Action(Rest).RunAsync(ActionRun.Properties(new DocumentCollection { json }, UrlInput, url + "orders"));
                // Awaiting the server task after the run surfaces any exception thrown while
                // answering.
                await serving;

                Assert.Equal(ActionResultType.Success, result.Result);
                Assert.Equal("POST application/json; charset=utf-8 {\"qty\":2}", result.Outputs.Single(o => o.Name == "Response").Value);
            }
        }

        [Fact]
        public async Task RestActionRejectsAMethodItDoesNotSend()
        {
            // The test only checks that a DELETE method value makes the run fail, with the method
            // named in the failure message.
            var properties = ActionRun.Properties(null, UrlInput, "http://127.0.0.1/", MethodInput, "DELETE");

            var result = await Action(Rest).RunAsync(properties);

            Assert.Equal(ActionResultType.Fail, result.Result);
            Assert.Contains("Invalid HTTP Method \"DELETE\"", properties.ActionFailedMessageGroup.Single().Description);
        }

        [Fact]
        public async Task PdfStitchActionJoinsThePdfDocumentsIntoOne()
        {
            // Builds a PDF with the given number of blank pages and wraps its bytes as a run
            // document, so the result can be checked by page count: 1 page from A plus 2 from B
            // gives 3.
            Func<string, int, Document> pdf = (name, pages) =>
            {
                var document = new Aspose.Pdf.Document();
                for (int i = 0; i < pages; i++) document.Pages.Add();
                var stream = new MemoryStream();
                document.Save(stream);
                return ActionRun.Document(name, ".pdf", stream.ToArray());
            };

            var result = await Action("9D0D80ED-BAF0-4C3B-AD95-6C7D680BEF9B").RunAsync(ActionRun.Properties(new DocumentCollection { pdf("A", 1), pdf("B", 2) }));

            Assert.Equal(ActionResultType.Success, result.Result);
            var stitched = result.Documents.Single();
            // The stitched result's full name is its display name joined to its extension.
            Assert.Equal("StitchedPdf.pdf", stitched.DisplayName + stitched.Extension);
            Assert.Equal(3, new Aspose.Pdf.Document(stitched.Document).Pages.Count);
        }

        [Fact]
        public async Task PdfStitchActionTurnsAWordDocumentIntoPages()
        {
            var pdf = new MemoryStream();
            var document = new Aspose.Pdf.Document();
            document.Pages.Add();
            document.Save(pdf);
            var docx = new MemoryStream();
            var word = new Aspose.Words.Document();
            var builder = new Aspose.Words.DocumentBuilder(word);
            for (int line = 1; line <= 60; line++)
            {
                builder.Write("Line " + line);
                builder.InsertBreak(Aspose.Words.BreakType.ParagraphBreak);
            }
            word.Save(docx, Aspose.Words.SaveFormat.Docx);
            // The collection mixes a PDF and a .docx, so the action has to turn the Word file into
            // pages before joining it after the PDF.
            var documents = new DocumentCollection { ActionRun.Document("A", ".pdf", pdf.ToArray()), ActionRun.Document("Letter", ".docx", docx.ToArray()) };

            var result = await Action("9D0D80ED-BAF0-4C3B-AD95-6C7D680BEF9B").RunAsync(ActionRun.Properties(documents));

            Assert.Equal(ActionResultType.Success, result.Result);
            // The letter's 60 lines fill two pages after the PDF's one.
            Assert.Equal(3, new Aspose.Pdf.Document(result.Documents.Single().Document).Pages.Count);
        }

        [Fact]
        public void DownloadPageMessageActionWritesItsMessage()
        {
            var writer = new StringWriter();
            // Both values go to the action's inputs by id; the expected span shows the first as
            // the text and the second as its font size.
            var properties = ActionRun.Properties(null, "B8BC1B2B-50C4-4DD4-B902-E6C18EB53318", "Thank you", "FEF0DC97-6284-4FDB-B207-7814B5794FAD", "12pt");

            // WriteHtml is synchronous and writes into the given writer; the empty failure group
            // afterwards shows the inputs were accepted.
            Action("AF6B7A2C-7DED-449B-B706-13B60DE5BE86").WriteHtml(properties, writer);

            Assert.Contains("<span style=\"font-size:12pt;\">Thank you</span>", writer.ToString());
            Assert.Empty(properties.ActionFailedMessageGroup);
        }

        [Fact]
        public async Task ProjectPropertyActionSetsKnownPropertiesAndReportsOthers()
        {
            // Both values go under the same input id, each in the form name=>value. The wizard
            // holds only "Status", so lower-case "status" matching it shows names are compared
            // without regard to case, while "Colour" has no match.
            var properties = ActionRun.Properties(null, "83F25F9C-F369-4187-88DF-481ABAE0496B", "status=>Approved", "83F25F9C-F369-4187-88DF-481ABAE0496B", "Colour=>Red");
            var wizard = properties.Context.Wizard;
            wizard.Properties.Add(new Cybevex.QAWizard.ProjectProperty(new Cybevex.QAWizard.Design.ProjectProperty { Name = "Status", InitialValue = "Draft" }, wizard));

            var result = await Action("74F5A0D8-0599-43B2-9D3C-22FAB5790E2D").RunAsync(properties);

            // One missing property fails the whole run, yet the known one is still changed from
            // "Draft" to "Approved": a failed entry does not undo one that was applied.
            Assert.Equal(ActionResultType.Fail, result.Result);
            Assert.Equal("Approved", wizard.Properties.Single().Value);
            Assert.Contains("Project property 'Colour' not found", properties.ActionFailedMessageGroup.Single().Description);
        }

        [Fact]
        public async Task SqlServerActionRunsItsProcedureOnTheConfiguredServer()
        {
            // The connection string comes from the appsettings.json that TestSetup wrote, pointing
            // at the in-process database on the port it picked.
            var connection = Microsoft.Practices.ServiceLocation.ServiceLocator.Current.GetInstance<Microsoft.Extensions.Configuration.IConfigurationRoot>()["ConnectionStrings:DefaultConnection"];
            var properties = ActionRun.Properties(null, "CBD95F32-3C0D-4DBB-A9AE-27365CF1484F", "spSaveOrder", "B9C2C419-2395-4EA2-9511-43E38CC7A46A", connection);

            var result = await Action("A2A5A7BF-D138-462A-B3BC-1E1378B5FAD3").RunAsync(properties);

            Assert.Equal(ActionResultType.Success, result.Result);
        }
    }
}
