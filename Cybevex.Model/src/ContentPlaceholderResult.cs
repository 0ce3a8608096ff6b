/*
 * Struct pairing a content item Guid with a PlaceholderReference list, which is null in a default
 * instance.
 */
using System;
using System.Collections.Generic;

namespace Cybevex.Model
{
    [Serializable]
    public struct ContentPlaceholderResult
    {
        public Guid ContentItemGuid;
        public List<PlaceholderReference> Placeholders;
    }
}
