// Stand-in for Aspose.Cells.License. It reads the stream it is given and unlocks nothing.
using System.IO;

namespace Aspose.Cells
{
    public class License
    {
        public void SetLicense(Stream stream)
        {
            stream.CopyTo(Stream.Null);
        }
    }
}
