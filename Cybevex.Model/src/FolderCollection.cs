/*
 * Keys folders by FolderGuid, so each guid can be held only once.
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class FolderCollection : KeyedCollection<Guid, Folder>
    {
        protected override Guid GetKeyForItem(Folder item)
        {
            return item.FolderGuid;
        }
    }
}
