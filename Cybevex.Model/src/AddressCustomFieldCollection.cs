/*
 * Keys custom field values by AddressCustomFieldId as text. Adding a second item with the same id,
 * such as two fields both left at 0, throws ArgumentException.
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class AddressCustomFieldCollection : KeyedCollection<string, AddressCustomField>
    {
        protected override string GetKeyForItem(AddressCustomField item)
        {
            return item.AddressCustomFieldId.ToString();
        }
    }
}
