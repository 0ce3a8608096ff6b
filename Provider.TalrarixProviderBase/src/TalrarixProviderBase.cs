/*
 * Provider base that hands registration of connector settings types and their element types to
 * static controllers, and keeps the first non-empty module id passed to a type registration. The
 * two-argument overload registers with a null module id.
 */
using System;
using System.Configuration.Provider;
using System.ComponentModel;
using Cybevex.Controller;

namespace Provider.TalrarixProviderBase
{
    /// <summary>
    /// Base for TalrarixProvider
    /// </summary>
    [Obsolete]
    public abstract class TalrarixProviderBase : ProviderBase
    {
        /// <summary>
        /// Set by type registration only while it is null or empty, so the first non-empty module
        /// id wins.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public string RegisteredModuleId { get; set; }

        /// <summary>
        /// Registers a provider type
        /// </summary>
        public void RegisterConnectorSettingsType(Guid id, string description)
        {
            // Null module id: this overload never sets RegisteredModuleId to a non-empty value.
            RegisterConnectorSettingsType(id, description, null);
        }

        /// <summary>
        /// Registers a provider type
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public void RegisterConnectorSettingsType(Guid id, string description, string moduleId)
        {
            ConnectorSettingsTypeController.RegisterConnectorSettingsType(id, description, moduleId);
            // Registering with "A" then "B" leaves "A", because the check runs after each
            // registration and skips once the property is non-empty.
            if (String.IsNullOrEmpty(RegisteredModuleId))
                RegisteredModuleId = moduleId;
        }

        /// <summary>
        /// Registers a provider setting type
        /// </summary>
        public void RegisterConnectorSettingsElementType(Guid connectorSettingsElementTypeId, Guid connectorSettingsTypeId, string description, bool obfuscateDisplay, int sortOrder, string elementValue)
        {
            // The final argument is always false; callers of this method cannot change it.
            ConnectorSettingsElementTypeController.RegisterConnectorSettingsElementType(connectorSettingsElementTypeId, connectorSettingsTypeId, description, obfuscateDisplay, sortOrder, elementValue, false);
        }
    }
}
