/*
 * Keyed by PermissionGuid alone, so adding one permission for two roles to one collection throws
 * ArgumentException.
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class RolePermissionCollection : KeyedCollection<Guid, RolePermission>
    {
        protected override Guid GetKeyForItem(RolePermission item)
        {
            return item.PermissionGuid;
        }
    }
}
