/*
 * Metadata element record plus a collection indexed by MetadataGuid; adding a second element with
 * the same MetadataGuid throws, because KeyedCollection keys must be unique.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public class MetadataElement
    {
        public Guid MetadataGuid { get; set; }
        public string Name { get; set; }
        public int ElementTypeId { get; set; }
        public string FixedValue { get; set; }
        public Guid AnswerGuid { get; set; }
    }

    [Serializable]
    public class MetadataElementCollection : System.Collections.ObjectModel.KeyedCollection<Guid, MetadataElement>
    {
        protected override Guid GetKeyForItem(MetadataElement item)
        {
            return item.MetadataGuid;
        }
    }
}
