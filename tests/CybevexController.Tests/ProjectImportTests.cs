/*
 * Runs a project import in a separate application domain against a relay that answers the user's
 * project list with one existing project. It checks that an import whose name matches that project
 * except for letter case is refused as already existing. ImportRunner is a MarshalByRefObject, so
 * its Import runs inside the new domain with its own service locator and connection string, and
 * only the ImportResults cross back.
 */
using System;
using System.Collections.Generic;
using Cybevex.Model;
using Cybevex.QAWizard.Design;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;
using Xunit;

namespace Cybevex.Controller.Tests
{
    public class ProjectImportTests
    {
        [Fact]
        public void NameClashWithoutOverwriteNamesTheExistingProject()
        {
            // The data layer keeps the first connection string it reads, so the import runs in a domain of its own.
            var domain = AppDomain.CreateDomain("Import", null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                // CreateInstanceAndUnwrap returns a proxy, so the Import call below executes in
                // the new domain and not in the test's own.
                var runner = (ImportRunner)domain.CreateInstanceAndUnwrap(typeof(ImportRunner).Assembly.FullName, typeof(ImportRunner).FullName);

                var results = runner.Import("leave request", "Leave Request");

                Assert.Equal(ImportFailure.ProjectAlreadyExists, results.FailureType);
                // The expected parameters are the string "False" and the name as the project list
                // returned it, not the spelling that was imported.
                Assert.Equal(new[] { "False", "Leave Request" }, results.FailureMsgParameters);
            }
            finally
            {
                // Unloading the domain discards its static state, including the service locator
                // set inside it.
                AppDomain.Unload(domain);
            }
        }
    }

    /// <summary>
    /// Imports through the controllers with the data layer on the SQL Server stand-in, except that the user's project
    /// list is answered with one project of the given name.
    /// </summary>
    public class ImportRunner : MarshalByRefObject
    {
        private class ConnectionKernel : BasicIocKernel
        {
            /// <summary>
            /// The relay's port, which must be set before Load builds the connection string from
            /// it.
            /// </summary>
            public int Port;

            public override void Load()
            {
                BindSingleton(typeof(IConfigurationRoot), new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string>
                {
                    { "ConnectionStrings:DefaultConnection", "Server=127.0.0.1," + Port + ";Database=Cybevex;User Id=sa;Password=x;" }
                }).Build());
            }
        }

        public ImportResults Import(string importedName, string existingName)
        {
            // The row carries all fourteen columns, each matched by one value; only Project_Name
            // is filled and the other thirteen are sent as NULL.
            int relay = SqlRelay.Start(TestKernel.StartSqlStandIn(), "spProject_ProjectList", new[] { "Business_Unit_Guid", "Project_Name", "Template_Id", "Template_Guid",
                "Template_Type_Id", "Supplier_Guid", "Modified_Date", "Username", "Modified_By", "FeatureFlags", "FolderGuid", "Import_Date", "LockedBy",
                "Template_Version" }, new object[] { null, existingName, null, null, null, null, null, null, null, null, null, null, null, null });
            var locator = new BasicIocLocator(new ConnectionKernel { Port = relay });
            // SetLocatorProvider replaces a static provider, so this change reaches only the
            // domain the runner lives in.
            ServiceLocator.SetLocatorProvider(() => locator);

            var settings = new ImportSettings
            {
                UserGuid = Guid.NewGuid(),
                ProjectNames = new List<ImportSettings.ProjectDetail> { new ImportSettings.ProjectDetail { Name = importedName } }
            };
            // The import gets an empty package and an audit callback that does nothing, so the
            // outcome depends only on the name clash.
            return ProjectImportHelper.Import(settings, new byte[0], auditLog => { }, "");
        }
    }
}
