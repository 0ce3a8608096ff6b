/*
 * Indexes routing options by RoutingOptionGuid as a string, so lookups need the default lowercase,
 * hyphenated form of Guid.ToString().
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class RoutingOptionCollection : KeyedCollection<String, RoutingOption>
    {
        protected override String GetKeyForItem(RoutingOption item)
        {
            return item.RoutingOptionGuid.ToString();
        }
    }
}
