/*
 * Indexes format types by the enum name of FormatTypeId, so lookups use keys such as "Pdf", not
 * ".pdf".
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class FormatTypeCollection : KeyedCollection<String, FormatType>
    {
        protected override String GetKeyForItem(FormatType item)
        {
            return item.FormatTypeId.ToString();
        }
    }
}
