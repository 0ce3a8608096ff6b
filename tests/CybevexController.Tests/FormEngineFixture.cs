using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;
using Moq;
using Xunit;

// The fixtures share the service locator and the SQL stand-in, and Mono's runtime crashed now and then while
// test classes loaded types side by side: the classes run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Cybevex.Controller.Tests
{
    /// <summary>
    /// Joins the engine's services as Produce does (through the service locator), with the
    /// data service answered in memory instead of by SQL Server.
    /// </summary>
    internal class TestKernel : BasicIocKernel
    {
        public override void Load()
        {
            var dataService = new Mock<IDataService>();
            dataService.Setup(d => d.GetDefaultGroup(It.IsAny<Guid>())).Returns(new System.Collections.Generic.KeyValuePair<int, Guid>(1, Guid.Empty));
            BindSingleton(typeof(IDataService), dataService.Object);
            Bind(typeof(IXmlTransform), typeof(StylesheetTransform));
            // The controllers' data layer reaches the SQL Server stand-in (an empty database), run in this process.
            BindSingleton(typeof(IConfigurationRoot), new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string>
            {
                { "ConnectionStrings:DefaultConnection", "Server=127.0.0.1," + StartSqlStandIn() + ";Database=Cybevex;User Id=sa;Password=x;" }
            }).Build());
        }

        /// <summary>Starts the SQL Server stand-in (an empty database) in this process on a free port; the port.</summary>
        internal static int StartSqlStandIn()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            new Thread(() => SqlServer.Program.Main(new[] { port.ToString() })) { IsBackground = true }.Start();
            Thread.Sleep(300);
            return port;
        }
    }

    /// <summary>
    /// Produce's transform for the stylesheets the upgrade package embeds; one it lacks leaves the
    /// definition as it is.
    /// </summary>
    internal class StylesheetTransform : IXmlTransform
    {
        private Talrarix.XmlHandling.XmlTransform m_Transform;

        public void LoadTemplate(Stream xsltStream)
        {
            if (xsltStream != null)
            {
                m_Transform = new Talrarix.XmlHandling.XmlTransform();
                m_Transform.LoadTemplate(xsltStream);
            }
        }

        public void Transform(ref System.Xml.Linq.XDocument xmlDom)
        {
            m_Transform?.Transform(ref xmlDom);
        }
    }

    internal static class FormEngine
    {
        static FormEngine()
        {
            var locator = new BasicIocLocator(new TestKernel());
            ServiceLocator.SetLocatorProvider(() => locator);
        }

        /// <summary>Joins the services (the static constructor does it) for tests that use no form.</summary>
        public static void Join()
        {
        }

        public static string Xtf(string name = "TestForm.xtf")
        {
            using (var reader = new StreamReader(typeof(FormEngine).Assembly.GetManifestResourceStream(name)))
            {
                return reader.ReadToEnd();
            }
        }

        public static Cybevex.QAWizard.Design.Wizard LoadDesign(string xtf = null)
        {
            return new Cybevex.QAWizard.Design.WizardController(Guid.Empty).CreateFromXTF(xtf ?? Xtf(), false);
        }

#pragma warning disable 618
        public static WizardSession Start(string xtf = null)
        {
            return new WizardSession(LoadDesign(xtf), new WizardLoadProperties());
        }
#pragma warning restore 618

        public static Cybevex.QAWizard.Question Question(WizardSession session, int id)
        {
            return session.Questions.First(q => q.ID == id);
        }
    }
}
