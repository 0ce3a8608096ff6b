/*
 * Adapts an older StateProvider implementation of type T so it can run as a StateExtension. The
 * constructor creates one provider instance, collects its settings from the "LegacyStates"
 * configuration section and initializes it, and every later override forwards the wizard's user,
 * session and answer file to that same instance. A web control built by the provider becomes the
 * extension's HTML output.
 */
using System;
using System.Collections.Specialized;
using System.IO;
using Cybevex.Extension.State;
using Cybevex.QAWizard;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;

namespace Cybevex.State
{
    [Obsolete("State providers are now obsolete. Please migrate to the new extension")]
    public class LegacyState<T> : StateExtension where T : StateProvider
    {
        /// <summary>
        /// Created once per LegacyState in the constructor and used by every override below.
        /// </summary>
        private readonly T m_Provider;

        public LegacyState()
        {
            // T must have a public parameterless constructor, or this call throws.
            m_Provider = Activator.CreateInstance<T>();

            // Initialise with contents of the configuration file section
            var configVals = new NameValueCollection(StringComparer.Ordinal);

            var config = ServiceLocator.Current.GetInstance<IConfigurationRoot>();

            var assemblyName = m_Provider.GetType().AssemblyQualifiedName;
            assemblyName = assemblyName.Substring(0, assemblyName.IndexOf(",", assemblyName.IndexOf(",") + 1));
            // A fresh random name is passed to Initialize on every construction.
            var dynamicName = Guid.NewGuid().ToString();

            var section = config.GetSection("LegacyStates:" + assemblyName);
            // Note the assembly name is truncated when written as part of the configuration
            for (var nameTries = 0; nameTries < 2; nameTries++)
            {
                if (nameTries == 1)
                {
                    // The second pass tries the key with all spaces removed, e.g.
                    // "MyNs.MyProvider,MyAssembly".
                    section = config.GetSection("LegacyStates:" + assemblyName.Replace(" ", ""));
                }
                // Both passes add to the same collection, so settings found under either key form
                // reach the provider.
                foreach (var configSetting in section.GetChildren())
                {
                    // NameValueCollection.Add keeps duplicate keys, so a key present in both
                    // sections ends up holding both values.
                    configVals.Add(configSetting.Key, configSetting.Value);
                }
            }
            m_Provider.Initialize(dynamicName, configVals);
        }

        public override ExtensionIdentity ExtensionIdentity
        {
            get
            {
                // The identity is rebuilt on each read from the provider type's short name.
                var name = typeof(T).Name;
                var extensionId = new ExtensionIdentity()
                {
                    Id = new Guid(name.GetHashCode(), (short)name.Length, 0, 0, 0, 0, 0, 0, 0, 0, 0),
                    Name = name
                };
                return extensionId;
            }
            // Assignments are ignored, so the identity always reflects T.
            protected set { }
        }

        public override void WriteHtml(StateProperties properties, TextWriter writer)
        {
            var ctrl = m_Provider.CustomUI(properties.Context.UserGuid, properties.Context.Wizard);
            var content = ctrl.Controls;

            // The HtmlTextWriter wraps the caller's writer so the control renders straight into
            // it.
            using (var tw = new System.Web.UI.HtmlTextWriter(writer))
            {
                ctrl.RenderControl(tw);
            }
        }

        public override bool RequiresAnswerFile
        {
            get { return m_Provider.RequiresAnswerFile; }
        }

        public override void AnswerFileSaving(StateProperties properties)
        {
            m_Provider.AnswerFileSaving(properties.Context.UserGuid, properties.GetAnswerFile(false), properties.Context.Wizard);
        }

        public override void ChangingPage(StateProperties properties, PageChangeArguments direction)
        {
            string answerFile = null;
            // The answer file is fetched only when the provider asks for it; otherwise it receives
            // null.
            if (m_Provider.RequiresAnswerFile)
            {
                answerFile = properties.GetAnswerFile();
            }

            m_Provider.ChangingPage(properties.Context.UserGuid, answerFile, properties.Context.Wizard, direction);
        }

        public override bool UseStandardSave(StateProperties properties)
        {
            return m_Provider.UseStandardSave(properties.Context.Wizard);
        }
    }
}
