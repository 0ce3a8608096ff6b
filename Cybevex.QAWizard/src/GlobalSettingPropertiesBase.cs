/*
 * Reads typed values from a business unit's global settings. Each lookup first calls
 * LoadSettingsElementTypes. That method fetches the settings collection through the data service
 * and keeps it until the business unit or settings id changes. The lookup then scans for the
 * element type matching the id and converts its text with TryConvertValue. Derived property
 * classes share this cache and converter.
 */
using System;
using System.ComponentModel;
using Cybevex.Model;
using Microsoft.Practices.ServiceLocation;

namespace Cybevex.QAWizard
{
    [Serializable]
    public abstract class GlobalSettingPropertiesBase
    {
        /// <summary>
        /// Cached settings; only the two key fields are marked NonSerialized.
        /// </summary>
        private ConnectorSettingsElementTypeCollection m_GlobalSettings;
        [NonSerialized]
        private Guid m_LoadedBusinessUnitGuid;
        [NonSerialized]
        private Guid m_LoadedGlobalSettingsId;

        /// <summary>
        /// Clearing the collection forces the next lookup to reload from the data service.
        /// </summary>
        protected virtual void ClearCache()
        {
            m_GlobalSettings = null;
        }

        /// <summary>
        /// A missing or empty setting yields fallbackValue. A value that is present but will not
        /// convert throws InvalidCastException: for int, "" gives the fallback while "abc" throws.
        /// </summary>
        public T GetGlobalSettingsValue<T>(Guid businessUnitGuid, Guid id, T fallbackValue)
        {
            LoadSettingsElementTypes(businessUnitGuid, id);

            foreach (var setting in m_GlobalSettings)
            {
                if (setting.ConnectorSettingsElementTypeId == id)
                {
                    if (String.IsNullOrEmpty(setting.ElementValue))
                    {
                        return fallbackValue;
                    }
                    T result;
                    if (TryConvertValue(setting.ElementValue, out result))
                    {
                        return result;
                    }
                    throw CreateInvalidCastException(setting);
                }
            }

            return fallbackValue;
        }

        /// <summary>
        /// Returns true with fallbackValue when the setting is missing or empty; returns false only
        /// when a present value fails to convert.
        /// </summary>
        public bool TryGetGlobalSettingsValue<T>(Guid businessUnitGuid, Guid id, T fallbackValue, out T value)
        {
            LoadSettingsElementTypes(businessUnitGuid, id);

            foreach (var setting in m_GlobalSettings)
            {
                if (setting.ConnectorSettingsElementTypeId == id)
                {
                    if (String.IsNullOrEmpty(setting.ElementValue))
                    {
                        value = fallbackValue;
                        return true;
                    }
                    return TryConvertValue(setting.ElementValue, out value);
                }
            }
            value = fallbackValue;
            return true;
        }


        /// <summary>
        /// Handles string, bool, int, DateTime and Guid; any other T returns false with default(T).
        /// </summary>
        protected bool TryConvertValue<T>(string value, out T convertedValue)
        {
            if (typeof(T) == typeof(string))
            {
                // A string is passed through unchanged, null included.
                convertedValue = (T)(object)value;
                return true;
            }

            if (typeof(T) == typeof(bool))
            {
                // Matching ignores case: "YES" or "T" gives true, "No" gives false, and "2" fails.
                if ("true".Equals(value, StringComparison.OrdinalIgnoreCase)
                    || "t".Equals(value, StringComparison.OrdinalIgnoreCase)
                    || "1".Equals(value, StringComparison.OrdinalIgnoreCase)
                    || "y".Equals(value, StringComparison.OrdinalIgnoreCase)
                    || "yes".Equals(value, StringComparison.OrdinalIgnoreCase))
                {
                    convertedValue = (T)(object)true;
                    return true;
                }

                if ("false".Equals(value, StringComparison.OrdinalIgnoreCase)
                    || "f".Equals(value, StringComparison.OrdinalIgnoreCase)
                    || "0".Equals(value, StringComparison.OrdinalIgnoreCase)
                    || "n".Equals(value, StringComparison.OrdinalIgnoreCase)
                    || "no".Equals(value, StringComparison.OrdinalIgnoreCase))
                {
                    convertedValue = (T)(object)false;
                    return true;
                }

                convertedValue = default(T);
                return false;
            }

            if (typeof(T) == typeof(int))
            {
                int i;
                // int and DateTime parsing use the current culture.
                if (int.TryParse(value, out i))
                {
                    convertedValue = (T)(object)i;
                    return true;
                }
                convertedValue = default(T);
                return false;
            }

            if (typeof(T) == typeof(DateTime))
            {
                DateTime d;
                if (DateTime.TryParse(value, out d))
                {
                    convertedValue = (T)(object)d;
                    return true;
                }
                convertedValue = default(T);
                return false;
            }

            if (typeof(T) == typeof(Guid))
            {
                Guid g;
                if (Guid.TryParse(value, out g))
                {
                    convertedValue = (T)(object)g;
                    return true;
                }
                convertedValue = default(T);
                return false;
            }

            convertedValue = default(T);
            return false;
        }

        private void LoadSettingsElementTypes(Guid businessUnitGuid, Guid globalSettingsId)
        {
            // Reloads when nothing is cached or either key differs, so alternating between two ids
            // reloads on every call.
            if (m_GlobalSettings == null || m_LoadedBusinessUnitGuid != businessUnitGuid || m_LoadedGlobalSettingsId != globalSettingsId)
            {
                var dataService = ServiceLocator.Current.GetInstance<Design.IDataService>();
                // The tenant key for the business unit is fetched from the same data service and
                // passed with the request.
                m_GlobalSettings = dataService.GetGlobalSettingsByAttribute(businessUnitGuid, globalSettingsId, dataService.GetTenantKey(businessUnitGuid));
                m_LoadedBusinessUnitGuid = businessUnitGuid;
                m_LoadedGlobalSettingsId = globalSettingsId;
            }
        }

        private Exception CreateInvalidCastException(ConnectorSettingsElementType setting)
        {
            // The message names the setting's description, and Data["id"] carries its element type
            // id.
            var exception = new InvalidCastException($"Invalid {setting.Description} value. Check settings in Manage.");
            exception.Data.Add("id", setting.ConnectorSettingsElementTypeId);
            return exception;
        }
    }
}
