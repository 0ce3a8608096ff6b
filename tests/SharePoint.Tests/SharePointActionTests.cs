/*
 * Runs the SharePoint action through the extension registry against a local HTTP listener and
 * checks what arrives. RunAsync builds the inputs for one document and starts the action. One test
 * serves a single request and compares its method, path and body; the other passes a file URI as
 * the library and expects failure.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Cybevex.Extension.BuiltinTests;
using Cybevex.Model;
using Cybevex.QAWizard;
using Xunit;
using ActionResultType = Cybevex.QAWizard.Design.ActionResultType;

namespace Cybevex.Connector.SharePoint.Tests
{
    public class SharePointActionTests
    {
        static SharePointActionTests()
        {
            // Loads the connector's extensions once, before any test, so that GetAction can find
            // the action by its id.
            TestSetup.LoadProduceExtensions("Cybevex.Connector.SharePoint");
        }

        /// <summary>
        /// Passes the inputs as alternating id and value pairs: the library, the folder Reports,
        /// then three sign-in values.
        /// </summary>
        private static Task<ActionResult> RunAsync(string documentLibrary, Document document)
        {
            // Root url, folder and sign-in come from the action's inputs (the global defaults
            // are looked up only for inputs that are not given).
            var properties = ActionRun.Properties(new DocumentCollection { document },
                "F6E59A85-25EC-4F28-81BD-8CE2976D940D", documentLibrary, "C61C2E0A-8527-4842-A081-4E33825E4831", "Reports",
                "381B11BA-DE3A-47C5-A044-425FB7D1DB49", "ann", "0A583FFA-801A-4C90-B4EC-DB1AAEB2C04F", "secret", "E37A4117-B445-4940-8301-57E21CB40C53", "corp");
            return ExtensionService.ExtensionService.GetAction(new SharePointAction().ExtensionIdentity.Id).RunAsync(properties);
        }

        [Fact]
        public async Task EachDocumentIsPutIntoTheLibrary()
        {
            string url;
            using (var listener = TestSetup.Listen(out url))
            {
                string received = null;
                // GetContext blocks until a request arrives, so the single request is served on
                // another task while the action runs.
                var serving = Task.Run(() =>
                {
                    var context = listener.GetContext();
                    received = context.Request.HttpMethod + " " + context.Request.Url.AbsolutePath + " " + new StreamReader(context.Request.InputStream).ReadToEnd();
                    // Closing the response ends the request, so the action's upload can finish.
                    context.Response.Close();
                });

                var result = await RunAsync(url + "Shared Documents", ActionRun.Document("Q3 report", ".txt", Encoding.UTF8.GetBytes("figures")));
                await serving;

                Assert.Equal(ActionResultType.Success, result.Result);
                // The path is library, folder, then name plus extension, with spaces escaped as
                // %20.
                Assert.Equal("PUT /Shared%20Documents/Reports/Q3%20report.txt figures", received);
            }
        }

        [Fact]
        public async Task ALocalLibraryIsRefused()
        {
            var result = await RunAsync("file:///tmp/library", ActionRun.Document("report", ".txt", Encoding.UTF8.GetBytes("x")));

            Assert.Equal(ActionResultType.Fail, result.Result);
        }
    }
}
