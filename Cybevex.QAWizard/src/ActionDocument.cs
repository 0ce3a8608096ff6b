/*
 * Holds one document stream with its extension and display name; every new instance gets a fresh
 * random DocumentId.
 */
using System;
using System.IO;

namespace Cybevex.QAWizard
{
    [Serializable]
    public class ActionDocument
    {
        public Guid DocumentId { get; set; } = Guid.NewGuid();

        public string Extension { get; set; }
        public string DisplayName { get; set; }
        public Guid ActionDocumentGuid { get; set; }
        public Stream Document { get; set; }
    }
}
