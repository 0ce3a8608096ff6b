using System.Net.Http;
using System.Web;

namespace Cybevex.ApiControllers.Common
{
    public static class HttpRequestMessageExtensions
    {
        /// <summary>
        /// The caller's address as the web host saw it; null when the request did not come
        /// through the web host.
        /// </summary>
        public static string GetClientIpAddress(this HttpRequestMessage request)
        {
            object context;
            if (request.Properties.TryGetValue("MS_HttpContext", out context) && context is HttpContextBase)
            {
                return ((HttpContextBase)context).Request.UserHostAddress;
            }
            return null;
        }
    }
}
