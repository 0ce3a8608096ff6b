using System.Linq;
using System.Xml.Linq;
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

            UpgradePackage.UpgradeXtf(ref xtf, true);

            Assert.Null(xtf.Root.Element("HeaderInfo").Element("ContentBookmark"));
            Assert.Null(xtf.Root.Element("MetadataInfo"));
            Assert.Empty(xtf.Descendants("ResponseMetadataField"));
            Assert.Equal("Order form", (string)xtf.Root.Element("HeaderInfo").Element("Name"));
            Assert.Equal(6, xtf.Descendants("Answer").Count());
            Assert.Single(xtf.Descendants("Conditions"));
        }
    }
}
