/*
 * Keys links by GroupGuid alone, so within one collection a group can be linked to only one
 * folder.
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class FolderGroupCollection : KeyedCollection<Guid, FolderGroup>
    {
        protected override Guid GetKeyForItem(FolderGroup item)
        {
            return item.GroupGuid;
        }
    }
}
