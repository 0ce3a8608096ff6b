using System;
using System.IO;
using System.Linq;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Microsoft.Practices.ServiceLocation;
using Moq;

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
