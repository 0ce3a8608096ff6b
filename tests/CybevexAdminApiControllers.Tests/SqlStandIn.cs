using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Cybevex.QAWizard.Design;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;

namespace Cybevex.AdminApiControllers.Tests
{
    /// <summary>
    /// The data layer reaches the SQL Server stand-in (an empty database) in this process; its packet dump shows
    /// what was sent.
    /// </summary>
    internal class SqlStandIn : BasicIocKernel
    {
        private static readonly StringWriter Dump = new StringWriter();

        static SqlStandIn()
        {
            var locator = new BasicIocLocator(new SqlStandIn());
            ServiceLocator.SetLocatorProvider(() => locator);
        }

        public override void Load()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            Console.SetOut(TextWriter.Synchronized(Dump));
            new Thread(() => SqlServer.Program.Main(new[] { port.ToString(), "-v" })) { IsBackground = true }.Start();
            Thread.Sleep(300);
            BindSingleton(typeof(IConfigurationRoot), new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string>
            {
                { "ConnectionStrings:DefaultConnection", "Server=127.0.0.1," + port + ";Database=Cybevex;User Id=sa;Password=x;" }
            }).Build());
        }

        /// <summary>Starts from an empty dump.</summary>
        public static void Clear()
        {
            Dump.GetStringBuilder().Clear();
        }

        /// <summary>Whether a call that reached the stand-in named the procedure (as SqlClient sends it, UTF-16).</summary>
        public static bool Received(string procedure)
        {
            return Dump.ToString().Contains(BitConverter.ToString(Encoding.Unicode.GetBytes(procedure)));
        }
    }
}
