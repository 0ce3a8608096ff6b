/*
 * Keys documents by DocumentId text followed directly by Extension. The same id with ".pdf" and
 * ".docx" gives two distinct keys.
 */
using System;
using System.Collections.ObjectModel;

namespace Cybevex.Model
{
    [Serializable]
    public class DocumentCollection : KeyedCollection<string, Document>
    {
        protected override string GetKeyForItem(Document item)
        {
            return item.DocumentId.ToString() + item.Extension;
        }
    }
}
