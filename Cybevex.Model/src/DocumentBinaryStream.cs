using System;
using System.IO;

namespace Cybevex.Model
{
    /// <summary>
    /// A stored project binary read as a stream rather than a byte array.
    /// </summary>
    public class DocumentBinaryStream
    {
        public Guid DocumentGuid { get; set; }
        public TemplateFormatType FormatType { get; set; }
        public Stream DocumentStream { get; set; }
    }
}
