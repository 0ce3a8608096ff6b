/*
 * Indexes permissions by PermissionGuid; a duplicate Guid on add throws ArgumentException.
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class PermissionCollection : KeyedCollection<Guid, Permission>
    {
        protected override Guid GetKeyForItem(Permission item)
        {
            return item.PermissionGuid;
        }
    }
}
