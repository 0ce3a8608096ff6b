/*
 * Indexes data services by DataServiceGuid; a duplicate Guid on add throws ArgumentException.
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class DataServiceCollection : KeyedCollection<Guid, DataService>
    {
        protected override Guid GetKeyForItem(DataService item)
        {
            return item.DataServiceGuid;
        }
    }
}
