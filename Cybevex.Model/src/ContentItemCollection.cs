/*
 * Keys content items by ContentItemGuid and adds a check by name.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;

namespace Cybevex.Model
{
    [Serializable]
    public class ContentItemCollection : KeyedCollection<Guid, ContentItem>
    {
        protected override Guid GetKeyForItem(ContentItem item)
        {
            return item.ContentItemGuid;
        }

        /// <summary>
        /// This string overload sits beside the inherited Contains by Guid key. It matches Name
        /// ordinally, ignoring case, and returns false for an empty collection.
        /// </summary>
        public bool Contains(string name)
        {
            return Items.Any(ci => string.Compare(ci.Name, name, StringComparison.OrdinalIgnoreCase) == 0);
        }

    }
}
