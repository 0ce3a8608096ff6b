using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Caching;
using System.Threading.Tasks;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;
using Moq;
using Action = Cybevex.QAWizard.Action;

namespace Cybevex.Generation.Tests
{
    /// <summary>
    /// Joins the services generation looks up through the service locator, as Produce's service
    /// module does: templates come from memory instead of the project store, and the form engine's
    /// data service is answered in memory instead of by SQL Server.
    /// </summary>
    internal class TestKernel : BasicIocKernel
    {
        public override void Load()
        {
            var dataService = new Mock<IDataService>();
            dataService.Setup(d => d.GetDefaultGroup(It.IsAny<Guid>())).Returns(new KeyValuePair<int, Guid>(1, Guid.Empty));
            BindSingleton(typeof(IDataService), dataService.Object);
            BindSingleton(typeof(IXmlTransform), new Mock<IXmlTransform>().Object);
            BindSingleton(typeof(IConfigurationRoot), new ConfigurationBuilder().Build());
            Bind(typeof(IPlatformIO), typeof(Cybevex.Common.Web.PlatformIO));
            BindSingleton(typeof(IProjectBinaryStore), Run.Store);
        }
    }

    internal class MemoryStore : IProjectBinaryStore
    {
        public object Template { get; set; }

        public Task<object> GetDocumentObjectAsync(Guid projectGuid, Guid documentGuid, string version)
        {
            return Task.FromResult(Template);
        }
    }

    internal static class Run
    {
        public static readonly MemoryStore Store = new MemoryStore();
        public static readonly Guid DocumentGuid = new Guid("a1000000-0000-0000-0000-000000000001");

        static Run()
        {
            var locator = new BasicIocLocator(new TestKernel());
            ServiceLocator.SetLocatorProvider(() => locator);

            // The licence and the escape option are read through the controllers' caches; the unit
            // has no licence (the type a missing licence file gives), so no stamp is added.
            var keep = new CacheItemPolicy { AbsoluteExpiration = DateTimeOffset.MaxValue };
            MemoryCache.Default.Set(Guid.Empty + "LicenseV10", new Cybevex.Model.License(), keep);
            MemoryCache.Default.Set(Guid.Empty + "ESCAPE_EXCEL_FORMULA", "", keep);
        }

        /// <summary>
        /// A form with one text question "Name" (placeholder <paramref name="placeholder"/>) and a
        /// repeated section "Lines" (placeholder {{#Items}}) holding a text question "Item"
        /// ({{Item}}), and one template document of the given format.
        /// </summary>
        public static WizardSession Start(TemplateFormatType format, string placeholder, PlaceholderType type)
        {
            string xtf = $@"<Cybevex_TemplateFile version=""2.5.0"">
  <HeaderInfo><TemplateGuid>a0000000-0000-0000-0000-000000000001</TemplateGuid><Name>Letter</Name><TemplateTypeId>1</TemplateTypeId></HeaderInfo>
  <BinaryInfo><TemplateBinary DocumentGuid=""{DocumentGuid}"" DocumentName=""Letter"" FormatType=""{(int)format}"" /></BinaryInfo>
  <WizardInfo>
    <BookmarkGroup ID=""1"" Guid=""b0000000-0000-0000-0000-000000000001"" Name=""Customer"">
      <Question ID=""1"" Guid=""c0000000-0000-0000-0000-000000000001"" Text=""Name"" TypeId=""7"">
        <Answer ID=""1"" Guid=""d0000000-0000-0000-0000-000000000001"" Name=""Name""><Bookmark Name=""{placeholder}"" TypeId=""{(int)type}"" /></Answer>
      </Question>
      <Question ID=""2"" Guid=""c0000000-0000-0000-0000-000000000002"" Text=""Item"" TypeId=""7"">
        <Answer ID=""2"" Guid=""d0000000-0000-0000-0000-000000000002"" Name=""Item""><Bookmark Name=""{{{{Item}}}}"" TypeId=""1"" /></Answer>
      </Question>
      <Layout>
        <Control Guid=""c0000000-0000-0000-0000-000000000001"" />
        <Section Guid=""e0000000-0000-0000-0000-000000000001"" Title=""Lines"" Repeated=""True"" Maximum=""5"">
          <RepeatPlaceholder Name=""{{{{#Items}}}}"" TypeId=""1"" />
          <Column Guid=""f0000000-0000-0000-0000-000000000001"" Title=""Item""><Layout><Control Guid=""c0000000-0000-0000-0000-000000000002"" /></Layout></Column>
        </Section>
      </Layout>
    </BookmarkGroup>
  </WizardInfo>
</Cybevex_TemplateFile>";
            var design = new Cybevex.QAWizard.Design.WizardController(Guid.Empty).CreateFromXTF(xtf, false);
#pragma warning disable 618
            return new WizardSession(design, new WizardLoadProperties());
#pragma warning restore 618
        }

        public static Cybevex.QAWizard.Question Question(WizardSession session, int id, int instance = 0)
        {
            return session.Questions.Where(q => q.ID == id).ElementAt(instance);
        }

        /// <summary>
        /// Generates the session's document with the generator ProjectGeneration picks for the
        /// format, as ProjectGeneration calls it for a document that is not repeated.
        /// </summary>
        public static List<GeneratedFile> Generate(IFileGeneration generator, WizardSession session, object template, OutputType output)
        {
            Store.Template = template;
            var outputs = new Dictionary<Guid, GroupOutputCollection> { { Guid.Empty, new GroupOutputCollection { new GroupOutput { OutputType = output } } } };
            using (generator)
            {
                return generator.GenerateFilesAsync(session, session.Documents[0], outputs, false, "Letter", Guid.NewGuid(), new List<Action>(),
                    false, GenerationType.Completion, new Dictionary<Guid, List<GeneratedFile>>(), new Dictionary<Guid, List<GeneratedFile>>(), true).Result;
            }
        }
    }
}
