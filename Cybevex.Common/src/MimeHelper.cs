using System.Web;

namespace Cybevex.Common
{
    public static class MimeHelper
    {
        /// <summary>
        /// The MIME type for a file extension, with or without its dot, from ASP.NET's own
        /// table; an unknown or empty extension gives "application/octet-stream".
        /// </summary>
        public static string GetMimeType(string extension)
        {
            return MimeMapping.GetMimeMapping("file." + (extension ?? string.Empty).TrimStart('.'));
        }
    }
}
