/*
 * Indexes data objects by DataObjectGuid; adding a second item with the same Guid throws
 * ArgumentException.
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class DataObjectCollection : KeyedCollection<Guid, DataObject>
    {
        protected override Guid GetKeyForItem(DataObject item)
        {
            return item.DataObjectGuid;
        }
    }
}
