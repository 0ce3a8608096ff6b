using System.IO;

namespace Cybevex.Dal
{
    /// <summary>
    /// The in-memory stream that binary columns (documents, assets, answer files) are read into
    /// before they are handed on: readable, writable and seekable.
    /// </summary>
    public class SlicedMemoryStream : MemoryStream
    {
    }
}
