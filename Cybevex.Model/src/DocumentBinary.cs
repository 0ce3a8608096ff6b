/*
 * Serializable holder for a document's bytes, its Guid, a Length that is set separately from the
 * array, a format type and an optional template edit Guid.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public class DocumentBinary
    {
        public byte[] Document { get; set; }
        public Guid DocumentGuid { get; set; }
        public int Length { get; set; }
        public TemplateFormatType FormatType { get; set; }
        public Guid? TemplateEditGuid { get; set; }
    }
}
