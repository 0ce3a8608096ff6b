/*
 * Keyed collection of group outputs whose key is a new random Guid on each call, so items are
 * reached by index or enumeration.
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class GroupOutputCollection : KeyedCollection<Guid, GroupOutput>
    {
        protected override Guid GetKeyForItem(GroupOutput item)
        {
            return Guid.NewGuid();
        }
    }
}
