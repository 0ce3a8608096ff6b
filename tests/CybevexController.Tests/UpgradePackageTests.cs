/*
 * Checks UpgradePackage.UpgradeXtf on template XML in two ways. The client variant, applied to the
 * form from FormEngine.Xtf, must drop server-only nodes yet keep the name, six answers and one
 * Conditions element. The string overload, given a lookup that marks every data object as a merge
 * source, must give each template binary the first such question as its repeat source.
 */
using System;
using System.Linq;
using System.Xml.Linq;
using Cybevex.Model;
using Cybevex.Upgrade.Packaging;
using Xunit;

namespace Cybevex.Controller.Tests
{
    public class UpgradePackageTests
    {
        [Fact]
        public void LeavesOutServerOnlyNodesForClients()
        {
            var xtf = XDocument.Parse(FormEngine.Xtf());

            // With true, the test expects the server-only nodes gone; ref lets the method hand
            // back the changed document.
            UpgradePackage.UpgradeXtf(ref xtf, true);

            Assert.Null(xtf.Root.Element("HeaderInfo").Element("ContentBookmark"));
            Assert.Null(xtf.Root.Element("MetadataInfo"));
            Assert.Empty(xtf.Descendants("ResponseMetadataField"));
            Assert.Equal("Order form", (string)xtf.Root.Element("HeaderInfo").Element("Name"));
            Assert.Equal(6, xtf.Descendants("Answer").Count());
            Assert.Single(xtf.Descendants("Conditions"));
        }

        [Fact]
        public void LinksEachTemplateOnceWhenTwoQuestionsReadMergeSources()
        {
            FormEngine.Join();
            // Both questions have TypeId 14 and the lookup below marks every data object as a
            // merge source, so two questions compete for the two templates.
            var xtf = "<Cybevex_TemplateFile version=\"2.4.3\"><WizardInfo>" +
                "<Question Guid=\"c0000000-0000-0000-0000-000000000001\" TypeId=\"14\" DataObjectGuid=\"e0000000-0000-0000-0000-000000000001\" />" +
                "<Question Guid=\"c0000000-0000-0000-0000-000000000002\" TypeId=\"14\" DataObjectGuid=\"e0000000-0000-0000-0000-000000000002\" />" +
                "</WizardInfo><BinaryInfo><TemplateBinary DocumentGuid=\"f0000000-0000-0000-0000-000000000001\" />" +
                "<TemplateBinary DocumentGuid=\"f0000000-0000-0000-0000-000000000002\" /></BinaryInfo></Cybevex_TemplateFile>";

            var upgraded = XDocument.Parse(UpgradePackage.UpgradeXtf(xtf, guid => new DataObject { DataObjectGuid = guid, MergeSource = true }));

            Assert.All(upgraded.Descendants("TemplateBinary"), template =>
            {
                Assert.Equal("1", (string)template.Attribute("RepeatSourceType"));
                // Each template points at the first question's Guid and never at the second's, so
                // each link is made once.
                Assert.Equal("c0000000-0000-0000-0000-000000000001", (string)template.Attribute("RepeatSourceGuid"));
            });
        }
    }
}
