using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Microsoft.Extensions.Configuration;
using Cybevex.QAWizard.Design;
using Microsoft.Practices.ServiceLocation;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Cybevex.Extension.BuiltinTests
{
    /// <summary>
    /// Shared by the built-in extensions' tests. Loads the extensions the way Produce starts: the
    /// Extensions entries of Produce's appsettings.json (those of the assembly under test), bound as
    /// IConfigurationRoot in the locator Produce builds (021's ServiceModule), with the database
    /// connection on the SQL Server stand-in run in-process.
    /// </summary>
    internal static class TestSetup
    {
        public static void LoadProduceExtensions(string assemblyName)
        {
            int port = FreePort();
            new Thread(() => SqlServer.Program.Main(new[] { port.ToString() })) { IsBackground = true }.Start();
            Thread.Sleep(300);

            var root = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            while (!Directory.Exists(Path.Combine(root.FullName, "Cybevex.Produce"))) root = root.Parent;
            var produce = new ConfigurationBuilder().AddJsonFile(Path.Combine(root.FullName, "Cybevex.Produce", "src", "appsettings.json")).Build();
            var entries = produce.GetSection("Extensions").GetChildren().Where(e => e.Value.EndsWith(", " + assemblyName))
                .Select(e => "\"" + e.Key + "\": \"" + e.Value + "\"");
            var folder = TempFolder();
            File.WriteAllText(Path.Combine(folder, "appsettings.json"),
                "{ \"ConnectionStrings\": { \"DefaultConnection\": \"Server=127.0.0.1," + port + ";Database=Cybevex;User Id=sa;Password=x;\" },\n" +
                "  \"Extensions\": { " + string.Join(", ", entries) + " } }");
            var module = new Cybevex.Common.Web.ServiceModule();
            module.BindSingleton(typeof(IConfigurationRoot), new ConfigurationBuilder().SetBasePath(folder).AddJsonFile("appsettings.json").Build());
            var locator = new BasicIocLocator(module);
            ServiceLocator.SetLocatorProvider(() => locator);
            ExtensionService.ExtensionService.ClearExtensions();
            ExtensionService.ExtensionService.LoadExtensions();
            ExtensionService.ExtensionService.RegisterExtensions();
        }

        /// <summary>An HTTP listener on a free loopback port; url is its root, ending in "/".</summary>
        public static HttpListener Listen(out string url)
        {
            url = "http://127.0.0.1:" + FreePort() + "/";
            var listener = new HttpListener();
            listener.Prefixes.Add(url);
            listener.Start();
            return listener;
        }

        private static int FreePort()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        public static string TempFolder()
        {
            var folder = Path.Combine(Path.GetTempPath(), "BuiltinTests" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return folder;
        }
    }
}
