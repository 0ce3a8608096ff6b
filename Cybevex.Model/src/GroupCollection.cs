/*
 * Indexes groups by GroupGuid; adding two groups with one Guid throws ArgumentException.
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class GroupCollection : KeyedCollection<Guid, Group>
    {
        protected override Guid GetKeyForItem(Group item)
        {
            return item.GroupGuid;
        }
    }
}
