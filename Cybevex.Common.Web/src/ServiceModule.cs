/*
 * Registers which concrete class the BasicIocKernel container supplies for each service interface,
 * mostly Talrarix types, when Load is called.
 */
using Cybevex.QAWizard.Design;
using Cybevex.QAWizard;
using Talrarix.Encryption;

namespace Cybevex.Common.Web
{
    public class ServiceModule : BasicIocKernel
    {
        public override void Load()
        {
            Bind(typeof(IDataService), typeof(TalrarixDataService));
            Bind(typeof(IDataSource), typeof(TalrarixDataSource));
            Bind(typeof(ICustomQuestionService), typeof(TalrarixCustomQuestionService));
            Bind(typeof(Cybevex.Model.IXmlTransform), typeof(Talrarix.XmlHandling.XmlTransform));
            // File-system access goes through the local PlatformIO wrapper.
            Bind(typeof(Cybevex.Model.IPlatformIO), typeof(PlatformIO));
            Bind(typeof(Cybevex.Model.IDataProtect), typeof(SecurityDataProtect));
        }
    }

}
