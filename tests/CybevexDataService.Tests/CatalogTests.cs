/*
 * Tests the Entity Framework catalog and TaskListStateService without a real database. A
 * DbConfiguration fixes the provider manifest so the model builds offline, and a service locator
 * gives a connection string for a local SQL Server process started on a free port. A command
 * interceptor answers reads with a row built from a TaskListState and records writes instead of
 * running them. One test locks a task already locked by another user and saves, expecting no
 * writes; the other writes the model as EDMX and checks table names, a column and a composite key
 * in its storage schema.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.Entity;
using System.Data.Entity.Infrastructure;
using System.Data.Entity.Infrastructure.Interception;
using System.Data.Entity.SqlServer;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml;
using System.Xml.Linq;
using Cybevex.Data.Service;
using Cybevex.Model;
using Talrarix.Encryption;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;
using Xunit;

namespace CybevexDataService.Tests
{
    public class CatalogTests
    {
        // The SQL Server stand-in (an empty database), for the tests that open a connection.
        private static readonly int StandInPort = StartStandIn();

        private static int StartStandIn()
        {
            // The probe listener only finds a free port and is stopped at once, so the server
            // started next can bind that port.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            new Thread(() => SqlServer.Program.Main(new[] { port.ToString() })) { IsBackground = true }.Start();
            Thread.Sleep(300);
            return port;
        }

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
                /// <summary>
                /// Returning "2008" every time keeps EF from opening a connection to ask the server
                /// for its version.
                /// </summary>
                public string ResolveManifestToken(System.Data.Common.DbConnection connection) { return "2008"; }
            }
        }

        private class ConfigLocator : ServiceLocatorImplBase
        {
            /// <summary>
            /// The connection string points at the local server on StandInPort; DoGetInstance and
            /// DoGetAllInstances hand back this one configuration for every type and key.
            /// </summary>
            private readonly IConfigurationRoot m_Config = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string>
                { { "ConnectionStrings:DefaultConnection", "Data Source=127.0.0.1," + StandInPort + ";Initial Catalog=Cybevex;User ID=sa;Password=x" } }).Build();
            protected override object DoGetInstance(Type serviceType, string key) { return m_Config; }
            protected override IEnumerable<object> DoGetAllInstances(Type serviceType) { return new object[] { m_Config }; }
        }

        // Answers each query for task list states with one row, the given state, and records each write.
        private class StateRows : IDbCommandInterceptor
        {
            public TaskListState State;
            public List<string> Writes = new List<string>();

            public void ReaderExecuting(DbCommand command, DbCommandInterceptionContext<DbDataReader> context)
            {
                var table = new DataTable();
                // Aliases are read only from the SELECT list, the text before the first FROM, as
                // "AS [Name]" pairs; ActionListId becomes TaskListId and ActionListStateId becomes
                // TaskListStateId, so each alias names a TaskListState property.
                foreach (Match alias in Regex.Matches(command.CommandText.Substring(0, command.CommandText.IndexOf("FROM")), @"AS \[(\w+)\]"))
                {
                    // An alias with no property of that name gives null here, and the next line
                    // then throws.
                    PropertyInfo property = typeof(TaskListState).GetProperty(alias.Groups[1].Value.Replace("ActionList", "TaskList"));
                    // Nullable types are unwrapped because a DataColumn cannot hold Nullable<T>;
                    // null values are turned into DBNull when the row is added.
                    table.Columns.Add(property.Name, Nullable.GetUnderlyingType(property.PropertyType) ?? property.PropertyType);
                }
                table.Rows.Add(table.Columns.Cast<DataColumn>().Select(c => typeof(TaskListState).GetProperty(c.ColumnName).GetValue(State) ?? DBNull.Value).ToArray());
                // Setting Result in the Executing callback suppresses the real command, so the
                // read never reaches the server.
                context.Result = table.CreateDataReader();
            }

            public void NonQueryExecuting(DbCommand command, DbCommandInterceptionContext<int> context)
            {
                // The SQL is kept and one affected row is reported without running it, which is
                // the count EF looks for after a single-row update.
                Writes.Add(command.CommandText);
                context.Result = 1;
            }

            public void NonQueryExecuted(DbCommand command, DbCommandInterceptionContext<int> context) { }
            public void ReaderExecuted(DbCommand command, DbCommandInterceptionContext<DbDataReader> context) { }
            public void ScalarExecuting(DbCommand command, DbCommandInterceptionContext<object> context) { }
            public void ScalarExecuted(DbCommand command, DbCommandInterceptionContext<object> context) { }
        }

        [Fact]
        public void ATaskLockedByAnotherUserStaysAsStoredWhenTheServiceSaves()
        {
            // The offline configuration and locator are set before the service creates its
            // context, so the model and connection string come from them.
            DbConfiguration.SetConfiguration(new OfflineConfiguration());
            ServiceLocator.SetLocatorProvider(() => new ConfigLocator());
            // The stored state is locked by one random user, and its answer file is encrypted with
            // the key "tenant".
            var rows = new StateRows { State = new TaskListState { TaskListStateId = Guid.NewGuid(), LockedByUserGuid = Guid.NewGuid(), StateName = "Review", EncryptedAnswerFileXml = Security.Encrypt("<AnswerFile />", "tenant") } };
            DbInterception.Add(rows);
            try
            {
                // The lock is held by someone else, so taking it changes nothing, and a save
                // afterwards has nothing of this state to write (its answers stay encrypted).
                var service = new TaskListStateService();
                // A second, different user asks for the same task, so the lock is already held by
                // someone else.
                service.LockTask(rows.State.TaskListStateId, Guid.NewGuid(), Security.AppEncrypt("tenant"));
                service.Save();
            }
            finally
            {
                // The interceptor is removed in finally so it stops answering commands for other
                // tests even when the calls throw.
                DbInterception.Remove(rows);
            }

            Assert.Empty(rows.Writes);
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
                // WriteEdmx builds the model through the offline configuration, so writing it
                // opens no connection.
                EdmxWriter.WriteEdmx(catalog, writer);
            }

            XNamespace store = "http://schemas.microsoft.com/ado/2009/11/edm/ssdl";
            // Storage entity sets are keyed by their Table attribute, or by Name when it is
            // absent, so tables are found under their database names; a repeated key would make
            // ToDictionary throw.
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
            // The key's property names are sorted, so the check holds whatever order the key lists
            // them in.
            Assert.Equal(new[] { "GroupGuid", "UserGuid" }, subscription.Element(store + "Key").Elements(store + "PropertyRef").Select(p => (string)p.Attribute("Name")).OrderBy(n => n));
        }
    }
}
