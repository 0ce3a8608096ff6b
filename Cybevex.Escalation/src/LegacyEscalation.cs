/*
 * Wraps an EscalationProvider subclass so it can run as an EscalationExtension. The constructor
 * creates the provider, gathers its settings from the "LegacyEscalations" configuration section
 * keyed by its type name, and initializes it. Identity, recurring support, execution and licensing
 * are all forwarded to that provider instance.
 */
using Cybevex.Controller;
using Cybevex.Extension.Escalation;
using Cybevex.QAWizard;
using Cybevex.Model;
using Cybevex.Escalation;
using System;
using System.Threading.Tasks;
using System.Collections.Specialized;
using System.Configuration.Provider;
using Microsoft.Practices.ServiceLocation;
using Microsoft.Extensions.Configuration;

namespace Cybevex.Escalation
{
    [Obsolete("Escalation providers are now obsolete. Please migrate to the new extension")]
    public class LegacyEscalation<T> : EscalationExtension where T : EscalationProvider
    {
        private T m_Provider;

        public LegacyEscalation()
        {
            m_Provider = (T)Activator.CreateInstance(typeof(T));

            NameValueCollection providerConfig = new NameValueCollection(StringComparer.Ordinal);

            var settings = ServiceLocator.Current.GetInstance<IConfigurationRoot>();

            string assemblyQualifiedName = m_Provider.GetType().AssemblyQualifiedName;
            // Cuts the assembly-qualified name at its second comma, e.g. "Ns.MyProvider,
            // MyAssembly, Version=..." becomes "Ns.MyProvider, MyAssembly".
            string typeName = assemblyQualifiedName.Substring(0, assemblyQualifiedName.IndexOf(",", assemblyQualifiedName.IndexOf(",") + 1));

            // Each wrapper instance initializes its provider under a fresh random name.
            string name = Guid.NewGuid().ToString();

            IConfigurationSection legacyEscalationsSection = settings.GetSection("LegacyEscalations:" + typeName);
            // The second pass reads the same key with spaces removed, so settings written either
            // way are found; a key present in both sections is added twice and the collection
            // holds both values.
            for (int i = 0; i < 2; i++)
            {
                if (i == 1) { legacyEscalationsSection = settings.GetSection("LegacyEscalations:" + typeName.Replace(" ", "")); }
                foreach (IConfigurationSection keyValue in legacyEscalationsSection.GetChildren())
                {
                    providerConfig.Add(keyValue.Key, keyValue.Value);
                }
            }

            m_Provider.Initialize(name, providerConfig);
        }

        public override ExtensionIdentity ExtensionIdentity
        {
            get
            {
                // Built on every read from the provider's type ID, with the ID's string form as
                // the name.
                var id = this.m_Provider.EscalationTypeID();
                return new ExtensionIdentity()
                {
                    Id = id,
                    Name = id.ToString()
                };
            }
            // Assignments are discarded, so the identity always reflects the provider.
            protected set
            {
            }
        }

        public override Task RunAsync(EscalationProperties properties)
        {
            // Run executes synchronously, so its exceptions surface here, and the returned task is
            // already complete.
            m_Provider.Run(properties);
            return Task.FromResult(0);
        }

        public override bool SupportsRecurring()
        {
            return m_Provider.SupportsRecurring();
        }

        public override bool IsLicensed(Guid businessUnitGuid)
        {
            // A provider with no registered module counts as licensed everywhere; otherwise the
            // business unit must have that module.
            return string.IsNullOrEmpty(m_Provider.RegisteredModuleId)
                || LicenseController.HasModule(businessUnitGuid, m_Provider.RegisteredModuleId);
        }
    }
}
