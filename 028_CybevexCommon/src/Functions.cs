using System.Net;

namespace Cybevex.Common
{
    /// <summary>
    /// Shared helper functions.
    /// </summary>
    public static class Functions
    {
        public static string HtmlEncode(string value)
        {
            return WebUtility.HtmlEncode(value);
        }
    }
}
