/*
 * Defines the base class for data source connectors. Subclasses supply the identity, the object
 * types and the async schema, data, listing and connection-test calls, most of which take a
 * connection string, an Authentication and DatasourceProperties. The base class fills in defaults
 * for capability flags, filter comparisons, authentication modes and licensing. It also derives
 * the global setting identity from ExtensionIdentity unless a subclass has set one.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using Cybevex.Controller;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.Extension;

namespace Cybevex.Extension.Datasource
{
    public abstract class DatasourceConnector : ExtensionBase
    {
        /// <summary>
        /// Backing store for GlobalSettingIdentity; it stays null until a subclass assigns it
        /// through the protected setter.
        /// </summary>
        private GlobalSettingIdentity m_GlobalSettingIdentity;

        public abstract ExtensionIdentity ExtensionIdentity { get; protected set; }

        public abstract Task<DataTable> GetSchemaAsync(string connectionString, 
            Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties);

        public abstract Task<DataTable> GetDataAsync(string connectionString,
            Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties);

        public abstract Task<IDataReader> GetDataReaderAsync(string connectionString, Query query, 
            DataFilter criteria, Authentication auth, DatasourceProperties properties);

        public abstract Task<DataTable> GetAvailableFilterFieldsAsync(string connectionString,
            Query query, Authentication auth, DatasourceProperties properties);

        public abstract ObjectType[] ObjectTypes();

        public abstract Task<string[]> ObjectListAsync(string connectionString, string prefixText,
        Guid objectType, Authentication auth, DatasourceProperties properties);

        public abstract Task<bool> TestConnectionAsync(string connectionString,
            Authentication auth, DatasourceProperties properties);

        public override GlobalSettingIdentity GlobalSettingIdentity 
        { 
            get 
            {
                // With nothing assigned, each read builds a new identity from ExtensionIdentity's
                // Id and Name and does not store it, so two reads return distinct objects and
                // later changes to ExtensionIdentity show through.
                if (m_GlobalSettingIdentity == null)
                {
                    ExtensionIdentity ident = ExtensionIdentity;

                    return new GlobalSettingIdentity() { Id = ident.Id, Name = ident.Name };
                }
                else
                {
                    return m_GlobalSettingIdentity;
                }
            } 
            protected set 
            {
                m_GlobalSettingIdentity = value; 
            } 
        }

        /// <summary>
        /// By default no links are reported for any data object, and a fresh empty list is returned
        /// on each call.
        /// </summary>
        public virtual List<LinkType> GetLinkList(Guid dataObject)
        {
            return new List<LinkType>();
        }

        public void LogEvent(string message, EventLevel level)
        {
            EventLogController.Log(message, level);
        }

        /// <summary>
        /// Both filter comparison defaults ignore objectType and return all twelve comparisons from
        /// GetAllComparisonTypes.
        /// </summary>
        public virtual List<ComparisonType> SupportedFilterComparisons(Guid objectType)
        {
            return GetAllComparisonTypes();
        }

        public virtual List<ComparisonType> SupportedHierarchicalFilterComparisons(Guid objectType)
        {
            return GetAllComparisonTypes();
        }

        /// <summary>
        /// AccessToken is left out by default, so a connector that accepts tokens must override
        /// this method to offer it.
        /// </summary>
        public virtual List<AuthenticationMode> SupportedAuthenticationModes()
        {
            return new List<AuthenticationMode>()
            {
                AuthenticationMode.None,
                AuthenticationMode.UserNameAndPassword,
                AuthenticationMode.Windows
            };
        }

        public virtual bool IsLicensed(Guid businessUnitGuid)
        {
            string moduleId = ExtensionIdentity.ModuleId;

            // A null or empty ModuleId counts as licensed for any business unit; otherwise
            // LicenseController decides whether that business unit holds the module.
            if (string.IsNullOrEmpty(moduleId))
            {
                return true;
            }
            else
            {
                return LicenseController.HasModule(businessUnitGuid, moduleId);
            }
        }

        /// <summary>
        /// These capability defaults report no child table fields, allow connection attributes, and
        /// allow neither schema nor default data; subclasses override them to change this.
        /// </summary>
        public virtual bool HasChildTableFields()
        {
            return false;
        }

        public virtual bool AllowConnectionAttributes()
        {
            return true;
        }

        public virtual bool AllowSchema()
        {
            return false;
        }

        public virtual bool AllowDefaultData()
        {
            return false;
        }

        /// <summary>
        /// A new list is built on each call, so a caller can change its copy without affecting
        /// other callers.
        /// </summary>
        private List<ComparisonType> GetAllComparisonTypes()
        {
            return new List<ComparisonType>()
            {
                ComparisonType.Equals,
                ComparisonType.LessThan,
                ComparisonType.GreaterThan,
                ComparisonType.NotEqualTo,
                ComparisonType.ContainedIn,
                ComparisonType.NotContainedIn,
                ComparisonType.LessThanOrEquals,
                ComparisonType.GreaterThanOrEquals,
                ComparisonType.BeginsWith,
                ComparisonType.EndsWith,
                ComparisonType.Contains,
                ComparisonType.NotContain
            };
        }
    }
}
