using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Data.Entity.Infrastructure;
using System.Data.Entity.SqlServer;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using Cybevex.Data.Service;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;
using Xunit;

namespace CybevexDataService.Tests
{
    public class CatalogTests
    {
        // The model is built for SQL Server 2008 without asking a server for its version, so no
        // database is reached.
        private class OfflineConfiguration : DbConfiguration
        {
            public OfflineConfiguration()
            {
                SetProviderServices(SqlProviderServices.ProviderInvariantName, SqlProviderServices.Instance);
                SetManifestTokenResolver(new Resolver());
            }

            private class Resolver : IManifestTokenResolver
            {
                public string ResolveManifestToken(System.Data.Common.DbConnection connection) { return "2008"; }
            }
        }

        private class ConfigLocator : ServiceLocatorImplBase
        {
            private readonly IConfigurationRoot m_Config = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string>
                { { "ConnectionStrings:DefaultConnection", "Data Source=127.0.0.1;Initial Catalog=Cybevex;User ID=u;Password=p" } }).Build();
            protected override object DoGetInstance(Type serviceType, string key) { return m_Config; }
            protected override IEnumerable<object> DoGetAllInstances(Type serviceType) { return new object[] { m_Config }; }
        }

        [Fact]
        public void CatalogMapsOntoTheExistingTables()
        {
            DbConfiguration.SetConfiguration(new OfflineConfiguration());
            ServiceLocator.SetLocatorProvider(() => new ConfigLocator());

            var edmx = new StringWriter();
            using (var catalog = new CybevexCatalog())
            using (var writer = XmlWriter.Create(edmx))
            {
                EdmxWriter.WriteEdmx(catalog, writer);
            }

            XNamespace store = "http://schemas.microsoft.com/ado/2009/11/edm/ssdl";
            var sets = XDocument.Parse(edmx.ToString()).Descendants(store + "EntitySet").ToDictionary(e => (string)e.Attribute("Table") ?? (string)e.Attribute("Name"), e => e);
            Assert.Contains("ActionList", sets.Keys);
            Assert.Contains("ActionListState", sets.Keys);
            Assert.Contains("User_Group_Subscription", sets.Keys);
            Assert.Contains("vwUserAi", sets.Keys);

            // A state belongs to its task list through the ActionListId column.
            var stateTable = XDocument.Parse(edmx.ToString()).Descendants(store + "EntityType").First(t => (string)t.Attribute("Name") == "TaskListState");
            Assert.Contains(stateTable.Elements(store + "Property"), p => (string)p.Attribute("Name") == "ActionListId");

            // A group's subscriptions are told apart by their user: one row a user and group.
            var subscription = XDocument.Parse(edmx.ToString()).Descendants(store + "EntityType").First(t => (string)t.Attribute("Name") == "UserGroupSubscriptionAi");
            Assert.Equal(new[] { "GroupGuid", "UserGuid" }, subscription.Element(store + "Key").Elements(store + "PropertyRef").Select(p => (string)p.Attribute("Name")).OrderBy(n => n));
        }
    }
}
