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
            TestSetup.LoadProduceExtensions("Cybevex.Connector.SharePoint");
        }

        private static Task<ActionResult> RunAsync(string documentLibrary, Document document)
        {
            var properties = ActionRun.Properties(new DocumentCollection { document });
            properties.Context.Wizard.Metadata.Add(new MetaData { ID = "#sharepoint_documentlibrary", Value = documentLibrary });
            return ExtensionService.ExtensionService.GetAction(new SharePointAction().ExtensionIdentity.Id).RunAsync(properties);
        }

        [Fact]
        public async Task EachDocumentIsPutIntoTheLibrary()
        {
            string url;
            using (var listener = TestSetup.Listen(out url))
            {
                string received = null;
                var serving = Task.Run(() =>
                {
                    var context = listener.GetContext();
                    received = context.Request.HttpMethod + " " + context.Request.Url.AbsolutePath + " " + new StreamReader(context.Request.InputStream).ReadToEnd();
                    context.Response.Close();
                });

                var result = await RunAsync(url + "Shared Documents", ActionRun.Document("Q3 report", ".txt", Encoding.UTF8.GetBytes("figures")));
                await serving;

                Assert.Equal(ActionResultType.Success, result.Result);
                Assert.Equal("PUT /Shared%20Documents/Q3+report.txt figures", received);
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
