/*
 * Gives every test in this assembly one in-process SQL server program on a free loopback port,
 * plus a service locator whose only service is the current IConfigurationRoot. The server thread
 * and the locator are set up once, when the static Port field is first initialized. Each
 * UseConfiguration call writes a fresh appsettings.json, loads it into m_Configuration and clears
 * ExtensionService's extensions, so later lookups go through the new configuration. Because this
 * state is static, the assembly attribute turns off parallel test runs.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Cybevex.ExtensionService.Tests
{
    /// <summary>
    /// Builds the configuration the way Produce's Global.asax does (appsettings.json through
    /// ConfigurationBuilder, bound as IConfigurationRoot in the service locator), with the
    /// connection string pointing at the SQL Server stand-in (stubs/SqlServer) run in this process.
    /// </summary>
    internal static class TestSetup
    {
        /// <summary>
        /// Initialized when TestSetup is first touched, so the server and the locator exist before
        /// UseConfiguration first reads Port.
        /// </summary>
        private static readonly int Port = StartSqlStandIn();
        /// <summary>
        /// Replaced on every UseConfiguration call. ConfigLocator reads it on each request, so
        /// every later resolution returns the newest configuration.
        /// </summary>
        private static IConfigurationRoot m_Configuration;

        private static int StartSqlStandIn()
        {
            // Port 0 lets the OS pick a free port. The listener is stopped right away so the
            // server thread can bind that port itself.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            // A background thread does not keep the test process alive once the tests end. The
            // server receives the port as its only argument.
            new Thread(() => SqlServer.Program.Main(new[] { port.ToString() })) { IsBackground = true }.Start();
            // A fixed 300 ms pause gives the server thread time to start listening before the
            // first test connects.
            Thread.Sleep(300);
            // The provider builds a new ConfigLocator per call, but every one of them reads the
            // same static m_Configuration.
            ServiceLocator.SetLocatorProvider(() => new ConfigLocator());
            return port;
        }

        /// <summary>Writes appsettings.json listing the given extension types and loads it.</summary>
        public static void UseExtensions(params string[] extensionTypes)
        {
            UseConfiguration("", extensionTypes);
        }

        /// <summary>As UseExtensions, with more top-level JSON members (ending in a comma).</summary>
        public static void UseConfiguration(string moreJson, params string[] extensionTypes)
        {
            // The "N" format gives a Guid with no hyphens, so each call gets its own folder and
            // never reads an earlier file. The folders are not deleted here.
            var folder = Path.Combine(Path.GetTempPath(), "ExtServiceTests" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            var entries = new List<string>();
            for (int i = 0; i < extensionTypes.Length; i++)
            {
                // Keys are numbered by position. Two types "A" and "B" give "E0": "A", "E1": "B".
                entries.Add("\"E" + i + "\": \"" + extensionTypes[i] + "\"");
            }
            // moreJson goes directly after the opening brace. For example,
            // UseConfiguration("\"X\": 1,", "T") writes { "X": 1, "ConnectionStrings": {...},
            // "Extensions": { "E0": "T" } }.
            File.WriteAllText(Path.Combine(folder, "appsettings.json"),
                "{ " + moreJson + " \"ConnectionStrings\": { \"DefaultConnection\": \"Server=127.0.0.1," + Port + ";Database=Cybevex;User Id=sa;Password=x;\" },\n" +
                "  \"Extensions\": { " + string.Join(", ", entries) + " } }");
            // With optional false, a missing file throws while the configuration is built. The
            // file is read once and not watched.
            m_Configuration = new ConfigurationBuilder().SetBasePath(folder).AddJsonFile("appsettings.json", optional: false, reloadOnChange: false).Build();
            // This runs after m_Configuration is replaced, so the extensions are cleared only once
            // the locator already returns the new root.
            ExtensionService.ClearExtensions();
        }

        public static string Name<T>()
        {
            var name = typeof(T).AssemblyQualifiedName;
            // Cuts at the second comma, keeping the type and assembly name. "N.T, Asm, Version=…,
            // Culture=…, PublicKeyToken=…" becomes "N.T, Asm".
            return name.Substring(0, name.IndexOf(",", name.IndexOf(",") + 1));
        }

        private class ConfigLocator : ServiceLocatorImplBase
        {
            protected override object DoGetInstance(Type serviceType, string key)
            {
                if (serviceType == typeof(IConfigurationRoot)) return m_Configuration;
                // Any other service type throws, with its full name as the message.
                throw new InvalidOperationException(serviceType.FullName);
            }

            protected override IEnumerable<object> DoGetAllInstances(Type serviceType)
            {
                // Because this is an iterator, the exception for an unknown type is raised only
                // when the result is enumerated, not when the method is called.
                yield return DoGetInstance(serviceType, null);
            }
        }
    }
}
