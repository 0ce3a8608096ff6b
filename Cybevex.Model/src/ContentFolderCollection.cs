/*
 * Keys folders by FolderGuid, so each guid, Guid.Empty included, can appear only once.
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class ContentFolderCollection : KeyedCollection<Guid, ContentFolder>
    {
        protected override Guid GetKeyForItem(ContentFolder item)
        {
            return item.FolderGuid;
        }
    }
}
