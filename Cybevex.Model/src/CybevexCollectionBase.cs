/*
 * Abstract keyed-collection base: unless a subclass overrides GetKeyForItem, every item gets
 * default(TKey) as its key.
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public abstract class CybevexCollectionBase<TKey, T> : KeyedCollection<TKey, T>
    {
        protected override TKey GetKeyForItem(T item)
        {
            return default(TKey);
        }
    }
}
