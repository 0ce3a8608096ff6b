/*
 * Keeps custom fields in insertion order and indexes them by the string form of each field's Id.
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class CustomFieldCollection : KeyedCollection<String, CustomField>
    {
        protected override String GetKeyForItem(CustomField item)
        {
            return item.Id.ToString();
        }
    }
}
