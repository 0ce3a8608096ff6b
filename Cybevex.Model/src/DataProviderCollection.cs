/*
 * Keys providers by ProviderName with a case-sensitive comparison, so names that differ only in
 * case are separate keys.
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class DataProviderCollection : KeyedCollection<string, DataProvider>
    {
        protected override string GetKeyForItem(DataProvider item)
        {
            return item.ProviderName;
        }
    }
}
