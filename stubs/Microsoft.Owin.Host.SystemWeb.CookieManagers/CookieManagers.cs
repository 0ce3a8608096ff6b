// Stand-in for Microsoft.Owin.Host.SystemWeb's SystemWebCookieManager and SystemWebChunkingCookieManager
// (Katana 3.1+): OWIN middleware reads and writes its cookies through System.Web's own request and response
// cookie collections, so they do not get lost beside cookies that ASP.NET itself writes. The chunking
// manager splits a long value over several cookies: "<name>" holds "chunks:<count>" and "<name>C1".."<name>Cn"
// hold the parts.
using System;
using System.Text;
using System.Web;
using Microsoft.Owin;
using Microsoft.Owin.Infrastructure;

namespace Microsoft.Owin.Host.SystemWeb
{
    public class SystemWebCookieManager : ICookieManager
    {
        public string GetRequestCookie(IOwinContext context, string key)
        {
            HttpCookie cookie = GetHttpContext(context).Request.Cookies[key];
            return cookie == null ? null : cookie.Value;
        }

        public void AppendResponseCookie(IOwinContext context, string key, string value, CookieOptions options)
        {
            GetHttpContext(context).Response.AppendCookie(CreateCookie(key, value, options));
        }

        public void DeleteCookie(IOwinContext context, string key, CookieOptions options)
        {
            HttpCookie cookie = CreateCookie(key, string.Empty, options);
            cookie.Expires = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
            GetHttpContext(context).Response.AppendCookie(cookie);
        }

        internal static HttpContextBase GetHttpContext(IOwinContext context)
        {
            var httpContext = context.Get<HttpContextBase>(typeof(HttpContextBase).FullName);
            if (httpContext == null)
            {
                throw new InvalidOperationException("The request is not served through System.Web (no HttpContextBase in the OWIN environment).");
            }

            return httpContext;
        }

        internal static HttpCookie CreateCookie(string key, string value, CookieOptions options)
        {
            options = options ?? new CookieOptions();
            var cookie = new HttpCookie(key, value)
            {
                Path = options.Path ?? "/",
                Secure = options.Secure,
                HttpOnly = options.HttpOnly
            };
            if (!string.IsNullOrEmpty(options.Domain))
            {
                cookie.Domain = options.Domain;
            }

            if (options.Expires.HasValue)
            {
                cookie.Expires = options.Expires.Value;
            }

            return cookie;
        }
    }

    public class SystemWebChunkingCookieManager : ICookieManager
    {
        private const string ChunkPrefix = "chunks:";

        public SystemWebChunkingCookieManager()
        {
            ChunkSize = 4050;
        }

        /// <summary>Largest value one cookie holds; null writes every value whole.</summary>
        public int? ChunkSize { get; set; }

        public string GetRequestCookie(IOwinContext context, string key)
        {
            HttpCookieCollection cookies = SystemWebCookieManager.GetHttpContext(context).Request.Cookies;
            HttpCookie cookie = cookies[key];
            if (cookie == null || cookie.Value == null || !cookie.Value.StartsWith(ChunkPrefix, StringComparison.Ordinal))
            {
                return cookie == null ? null : cookie.Value;
            }

            int count;
            if (!int.TryParse(cookie.Value.Substring(ChunkPrefix.Length), out count) || count <= 0)
            {
                return cookie.Value;
            }

            var value = new StringBuilder();
            for (int i = 1; i <= count; i++)
            {
                HttpCookie chunk = cookies[key + "C" + i];
                // Returning null here differs from Katana's chunking manager, which throws when
                // ThrowForPartialCookies is set and otherwise returns the raw "chunks:" count
                // value.
                if (chunk == null)
                {
                    // A missing part leaves the value unreadable; the caller then treats it as absent.
                    return null;
                }

                value.Append(chunk.Value);
            }

            return value.ToString();
        }

        public void AppendResponseCookie(IOwinContext context, string key, string value, CookieOptions options)
        {
            HttpResponseBase response = SystemWebCookieManager.GetHttpContext(context).Response;
            value = value ?? string.Empty;
            if (!ChunkSize.HasValue || value.Length <= ChunkSize.Value)
            {
                response.AppendCookie(SystemWebCookieManager.CreateCookie(key, value, options));
                return;
            }

            // Parts are cut by value length alone; Katana's chunking manager sizes each part
            // against the whole Set-Cookie header, including the name and options.
            int count = (value.Length + ChunkSize.Value - 1) / ChunkSize.Value;
            response.AppendCookie(SystemWebCookieManager.CreateCookie(key, ChunkPrefix + count, options));
            for (int i = 1; i <= count; i++)
            {
                int start = (i - 1) * ChunkSize.Value;
                string part = value.Substring(start, Math.Min(ChunkSize.Value, value.Length - start));
                response.AppendCookie(SystemWebCookieManager.CreateCookie(key + "C" + i, part, options));
            }
        }

        public void DeleteCookie(IOwinContext context, string key, CookieOptions options)
        {
            HttpContextBase httpContext = SystemWebCookieManager.GetHttpContext(context);
            var expired = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
            HttpCookie current = httpContext.Request.Cookies[key];
            int count = 0;
            if (current != null && current.Value != null && current.Value.StartsWith(ChunkPrefix, StringComparison.Ordinal))
            {
                int.TryParse(current.Value.Substring(ChunkPrefix.Length), out count);
            }

            for (int i = 0; i <= count; i++)
            {
                HttpCookie cookie = SystemWebCookieManager.CreateCookie(i == 0 ? key : key + "C" + i, string.Empty, options);
                cookie.Expires = expired;
                httpContext.Response.AppendCookie(cookie);
            }
        }
    }
}
