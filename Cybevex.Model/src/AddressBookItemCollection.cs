/*
 * Keys address book items by AddressId as decimal text, so two items with the same id cannot both
 * be held.
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class AddressBookItemCollection : KeyedCollection<string, AddressBookItem>
    {
        protected override string GetKeyForItem(AddressBookItem item)
        {
            return item.AddressId.ToString();
        }
    }
}
