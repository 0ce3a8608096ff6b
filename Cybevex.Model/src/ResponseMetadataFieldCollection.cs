using System;
using System.Collections.ObjectModel;
using System.Linq;

namespace Cybevex.Model
{
    /// <summary>
    /// Keyed by ResponseMetadataFieldGuid, so Contains(guid) tells whether a field exists.
    /// </summary>
    [Serializable]
    public class ResponseMetadataFieldCollection : KeyedCollection<Guid, ResponseMetadataField>
    {
        protected override Guid GetKeyForItem(ResponseMetadataField item)
        {
            return item.ResponseMetadataFieldGuid;
        }

        /// <summary>
        /// Names are unique regardless of case, so the match ignores case; null when none matches.
        /// </summary>
        public ResponseMetadataField FindResponseMetadataFieldByName(string name)
        {
            return Items.FirstOrDefault(f => string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase));
        }
    }
}
