/*
 * Base class for identity extensions that sit in the web request pipeline. Subclasses supply an
 * ExtensionIdentity and an unauthenticated-response handler, and may override the request,
 * password-reset and activity hooks. The protected helpers read and write the current ASP.NET
 * request through HttpContext.Current, so they only work while a request is being handled.
 * RequestedBusinessUnit resolves a business unit first from a numeric cookie or query value, then
 * from the request host. DetermineBusinessUnit falls back to the default tenant when neither
 * matches.
 */
using Cybevex.Controller;
using System;
using System.Threading.Tasks;
using System.Web;

namespace Cybevex.Extension.IdentityExtension
{
    /// <summary>
    /// Provides base implementation of an identity extension
    /// </summary>
    public abstract class IdentityExtension : ExtensionBase
    {
        private GlobalSettingIdentity m_GlobalSettingIdentity;

        /// <summary>
        /// Supplied by each subclass; GlobalSettingIdentity copies its Id and Name when no
        /// administrator setting has been assigned.
        /// </summary>
        public abstract ExtensionIdentity ExtensionIdentity { get; protected set; }

        /// <summary>
        /// Handle a re-direct to the identity provider
        /// </summary>
        public abstract Task<ResponseDetails> ProcessUnauthenticatedResponseAsync();

        /// <summary>
        /// Stores the configured label and description from the Administrator
        /// Will default to the ExtensionIdentity Name if not configured
        /// </summary>
        public override GlobalSettingIdentity GlobalSettingIdentity
        {
            get
            {
                // The fallback is built again on every read and never stored, so a later change to
                // ExtensionIdentity shows through until a setting is assigned.
                if (m_GlobalSettingIdentity == null)
                {
                    var extensionIdentity = ExtensionIdentity;
                    return new GlobalSettingIdentity { Id = extensionIdentity.Id, Name = extensionIdentity.Name };
                }

                return m_GlobalSettingIdentity;
            }
            protected set { m_GlobalSettingIdentity = value; }
        }

        /// <summary>
        /// Whether this extension supports Password Change/Reset
        /// </summary>
        public virtual bool EnablePasswordReset
        {
            // Off by default; an extension must override this to offer password change or reset.
            get { return false; }
        }

        /// <summary>
        /// Whether this extension is configured and enabled
        /// </summary>
        public virtual bool IsActive
        {
            get { return true; }
        }

        /// <summary>
        /// These helpers need a live request, because HttpContext.Current is null outside one.
        /// </summary>
        protected Uri GetRequestUrl()
        {
            return HttpContext.Current.Request.Url;
        }

        protected string GetQueryStringValue(string name)
        {
            return HttpContext.Current.Request.QueryString[name];
        }

        protected string GetHeaderValue(string name)
        {
            return HttpContext.Current.Request.Headers[name];
        }

        protected string GetFormValue(string name)
        {
            return HttpContext.Current.Request.Form[name];
        }

        protected string GetCookieValue(string name)
        {
            // An absent cookie yields null rather than throwing, so callers can test the result
            // with IsNullOrEmpty.
            return HttpContext.Current.Request.Cookies[name]?.Value;
        }

        protected void SetResponseCookieValue(string name, string value)
        {
            // The cookie covers the whole site and is hidden from script, and it is marked Secure
            // only when the current request arrived over https.
            var responseCookie = new HttpCookie(name, value);
            responseCookie.Path = "/";
            responseCookie.HttpOnly = true;
            if (string.Equals(HttpContext.Current.Request.Url.Scheme, "https", StringComparison.OrdinalIgnoreCase))
            {
                responseCookie.Secure = true;
            }
            HttpContext.Current.Response.Cookies.Add(responseCookie);
        }

        protected string UrlEncode(string value)
        {
            return HttpUtility.UrlEncode(value);
        }

        /// <summary>
        /// Process the request
        /// </summary>
        public virtual Task<RequestDetails> ProcessRequestAsync()
        {
            // The default result has RequestAction Continue, the enum's first value, and a null
            // redirect URL and identity.
            return Task.FromResult(new RequestDetails());
        }

        public Guid RequestedBusinessUnit()
        {
            // Zero means no unit was requested; for example, a cookie "12" gives 12, while a query
            // value "abc" leaves 0 and falls through to the host lookup.
            int requestedBU = 0;
            // The cookie takes priority over the query string; a non-numeric value leaves 0.
            if (!string.IsNullOrEmpty(GetCookieValue("IxBUIdentifier")))
            {
                int.TryParse(GetCookieValue("IxBUIdentifier"), out requestedBU);
            }
            else if (!string.IsNullOrEmpty(GetQueryStringValue("buIdentifier")))
            {
                int.TryParse(GetQueryStringValue("buIdentifier"), out requestedBU);
            }

            Model.BusinessUnit businessUnit;
            // Zero or negative values skip the id lookup, and an id with no matching unit also
            // falls through to the host match.
            if (requestedBU > 0)
            {
                businessUnit = BusinessUnitController.IdentifyBusinessUnit(requestedBU);
                if (businessUnit != null)
                {
                    return businessUnit.BusinessUnitGuid;
                }
            }

            // The unit is matched by the host name of the request URL.
            businessUnit = BusinessUnitController.IdentifyBusinessUnit(GetRequestUrl().Host);
            if (businessUnit != null)
            {
                return businessUnit.BusinessUnitGuid;
            }

            // Guid.Empty signals that nothing matched, and DetermineBusinessUnit tests for exactly
            // this value.
            return Guid.Empty;
        }

        public Guid DetermineBusinessUnit()
        {
            Guid businessUnitGuid = RequestedBusinessUnit();

            if (businessUnitGuid == Guid.Empty)
            {
                return GlobalOptionsController.GetDefaultTenant(false);
            }

            return businessUnitGuid;
        }
    }
}
