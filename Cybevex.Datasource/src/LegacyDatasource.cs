/*
 * Adapts an obsolete DatasourceProvider subclass to the newer DatasourceConnector API.
 * Construction creates the provider, gathers its settings from the LegacyDatasources configuration
 * section keyed by its type and assembly name, and initializes it with those settings. Each async
 * connector method then calls the matching synchronous provider method and wraps its result in a
 * completed Task. Authentication objects are unpacked into username, password and a Windows flag,
 * and object types are copied into the connector's own type.
 */
using Cybevex.Controller;
using Cybevex.Extension.Datasource;
using Cybevex.Model;
using Cybevex.QAWizard;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.Threading.Tasks;

namespace Cybevex.Datasource
{
    [Obsolete("Datasource providers are now obsolete. Please migrate to the new extension")]
    public class LegacyDatasource<T> : DatasourceConnector where T : DatasourceProvider
    {
        /// <summary>
        /// Created once in the constructor and shared by every forwarding call for this connector's
        /// lifetime.
        /// </summary>
        private T m_Provider;

        /// <summary>
        /// Requires that configuration provide a Name entry for the provider; otherwise
        /// construction logs the error and throws, leaving no usable instance.
        /// </summary>
        public LegacyDatasource()
        {
            m_Provider = Activator.CreateInstance<T>();
            NameValueCollection parameters = new NameValueCollection(StringComparer.Ordinal);

            IConfigurationRoot configuration = ServiceLocator.Current.GetInstance<IConfigurationRoot>();

            string strFullName = m_Provider.GetType().AssemblyQualifiedName;
            // Keeps the text before the second comma of the assembly-qualified name, i.e. the type
            // name and assembly name, dropping the version, culture and public key token parts.
            string cleanedProviderName = strFullName.Substring(0, strFullName.IndexOf(",", strFullName.IndexOf(",") + 1));
            string name = "";

            var section = configuration.GetSection("LegacyDatasources:" + cleanedProviderName);
            //Do manual check since AppSettings.config can't have spaces in keys
            for (int i=0;i<2;i++)
            {
                // The second pass reads the same key with spaces removed; if both spellings exist,
                // their entries are all added, and a later Name value overrides an earlier one.
                if(i==1)
                {
                    section = configuration.GetSection("LegacyDatasources:" + cleanedProviderName.Replace(" ", ""));
                }

                foreach (var child in section.GetChildren())
                {
                    if (child.Key.Equals("Name", StringComparison.OrdinalIgnoreCase))
                    {
                        name = child.Value;
                    }

                    // The collection uses ordinal, case-sensitive keys, so a repeated key gets an
                    // extra value appended instead of being replaced, while Name itself is matched
                    // case-insensitively.
                    parameters.Add(child.Key, child.Value);
                }
            }

            // Catches both a missing section and a Name entry with an empty value.
            if (string.IsNullOrEmpty(name))
            {
                Exception ex = new Exception("Name attribute not provided for legacy data provider '" + cleanedProviderName + "'. Check appSettings file");
                EventLogController.LogException("Legacy Data Source Error", ex);
                throw ex;
            }

            m_Provider.Initialize(name, parameters);
        }

        public override bool IsLicensed(Guid businessUnitGuid)
        {
            // The license check runs only when the provider names a module; ModuleId is called
            // again there, not cached.
            return string.IsNullOrEmpty(m_Provider.ModuleId()) || LicenseController.HasModule(businessUnitGuid, m_Provider.ModuleId());
        }

        /// <summary>
        /// Filter fields come from the provider's key fields, with no filter criteria passed and
        /// the properties argument unused.
        /// </summary>
        public override Task<DataTable> GetAvailableFilterFieldsAsync(string connectionString, Query query, Authentication auth, DatasourceProperties properties)
        {
            // The provider call runs synchronously before Task.FromResult, so its exceptions are
            // thrown directly to the caller instead of being stored in the returned task.
            return Task.FromResult(m_Provider.GetAvailableKeyFields(connectionString, query.DataObjectQuery, query.ObjectType, null, auth.Username, auth.Password, auth.Mode == AuthenticationMode.Windows));
        }

        public override Task<DataTable> GetDataAsync(string connectionString, Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            return Task.FromResult(m_Provider.GetData(connectionString, query.DataObjectQuery, query.ObjectType, criteria, auth.Username, auth.Password, auth.Mode == AuthenticationMode.Windows));
        }

        public override Task<IDataReader> GetDataReaderAsync(string connectionString, Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            return Task.FromResult(m_Provider.GetDataReader(connectionString, query.DataObjectQuery, query.ObjectType, criteria, auth.Username, auth.Password, auth.Mode == AuthenticationMode.Windows));
        }

        public override Task<DataTable> GetSchemaAsync(string connectionString, Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            return Task.FromResult(m_Provider.GetSchema(connectionString, query.DataObjectQuery, query.ObjectType, criteria, auth.Username, auth.Password, auth.Mode == AuthenticationMode.Windows));
        }

        public override ExtensionIdentity ExtensionIdentity
        {
            get
            {
                // The Id packs the name's hash code and length into a Guid whose other bytes are
                // zero; a provider named "Sql" gets 3 as the second field, and two providers with
                // the same name get the same Id.
                return new ExtensionIdentity() { Id = new Guid(m_Provider.Name.GetHashCode(), (short)m_Provider.Name.Length, 0, 0, 0, 0, 0, 0, 0, 0, 0), Name = m_Provider.Name };
            }
            // Assignments are ignored, so the identity is always derived from the provider name.
            protected set
            {
            }
        }

        public override Task<string[]> ObjectListAsync(string connectionString, string prefixText, Guid objectType, Authentication auth, DatasourceProperties properties)
        {
            return Task.FromResult(m_Provider.ObjectList(connectionString, objectType, auth.Username, auth.Password, auth.Mode == AuthenticationMode.Windows, prefixText));
        }

        /// <summary>
        /// Copies Id, Name, Multiline and CanCache from each provider object type, preserving order
        /// and count.
        /// </summary>
        public override ObjectType[] ObjectTypes()
        {
            DatasourceProvider.ObjectType[] objects = m_Provider.ObjectTypes();
            List<ObjectType> result = new List<ObjectType>(objects.Length);

            foreach(DatasourceProvider.ObjectType extObj in objects)
            {
                result.Add(new ObjectType(extObj.Id, extObj.Name, extObj.Multiline, extObj.CanCache));
            }

            return result.ToArray();
        }

        public override Task<bool> TestConnectionAsync(string connectionString, Authentication auth, DatasourceProperties properties)
        {
            return Task.FromResult(m_Provider.TestConnection(connectionString, auth.Username, auth.Password, auth.Mode == AuthenticationMode.Windows));
        }

        public override bool HasChildTableFields()
        {
            return m_Provider.HasChildTableFields();
        }

        public override List<ComparisonType> SupportedFilterComparisons(Guid objectType)
        {
            return m_Provider.SuppportedFilterComparisions(objectType);
        }

        public override List<ComparisonType> SupportedHierarchicalFilterComparisons(Guid objectType)
        {
            return m_Provider.SupportedHierarchicalFilterComparisons(objectType);
        }
    }
}
