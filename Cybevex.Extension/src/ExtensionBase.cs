/*
 * Subclasses must supply a GlobalSettingIdentity and may override GetAvailableGlobalSettings,
 * whose default returns a new empty list on each call.
 */
using System.Collections.Generic;

namespace Cybevex.Extension
{
    public abstract class ExtensionBase
    {
        public abstract GlobalSettingIdentity GlobalSettingIdentity { get; protected set; }

        public virtual List<GlobalSetting> GetAvailableGlobalSettings()
        {
            return new List<GlobalSetting>();
        }
    }
}
