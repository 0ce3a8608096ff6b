using System;
using System.Security.Claims;
using System.Threading.Tasks;
using System.Web;
using Cybevex.Auth;
using Cybevex.Controller;
using Microsoft.IdentityModel.Protocols;
using Microsoft.Owin.Security;
using Microsoft.Owin.Security.Notifications;
using Microsoft.Owin.Security.OpenIdConnect;

namespace Talrarix.MvcControllers.Middleware
{
    /// <summary>
    /// The OpenID Connect sign-in steps the web programs hook: where the provider sends the user back,
    /// and which Cybevex user a validated token stands for.
    /// </summary>
    public static class OpenIdConnectNotifications
    {
        /// <summary>
        /// The provider returns to this program's root. An Ajax request is not redirected: it keeps its
        /// 401 for the page's script.
        /// </summary>
        public static Task RedirectToIdentityProvider(RedirectToIdentityProviderNotification<OpenIdConnectMessage, OpenIdConnectAuthenticationOptions> notification)
        {
            var request = notification.Request;
            string root = request.Scheme + "://" + request.Host + request.PathBase + "/";
            notification.ProtocolMessage.RedirectUri = root;
            notification.ProtocolMessage.PostLogoutRedirectUri = root;

            if (string.Equals(request.Headers["X-Requested-With"], "XMLHttpRequest", StringComparison.OrdinalIgnoreCase))
            {
                notification.HandleResponse();
            }

            return Task.FromResult(0);
        }

        /// <summary>
        /// Signs in the Cybevex user whose user name is the token's preferred_username, e-mail, upn or name
        /// (in the business unit of the request), with the same claims as a forms sign-in. A token naming
        /// no enabled user signs nobody in.
        /// </summary>
        public static Task SecurityTokenValidated(SecurityTokenValidatedNotification<OpenIdConnectMessage, OpenIdConnectAuthenticationOptions> notification)
        {
            ClaimsIdentity external = notification.AuthenticationTicket.Identity;
            string userName = (external.FindFirst("preferred_username") ?? external.FindFirst(ClaimTypes.Email)
                ?? external.FindFirst(ClaimTypes.Upn) ?? external.FindFirst(ClaimTypes.Name))?.Value;

            Guid businessUnit = BusinessUnitController.IdentifyBusinessUnit(HttpContext.Current.Request.Url.Host)?.BusinessUnitGuid
                ?? GlobalOptionsController.GetDefaultTenant(false);
            var user = string.IsNullOrEmpty(userName) ? null : UserController.FindUserByUsername(businessUnit, userName);
            if (user == null || user.IsDisabled)
            {
                notification.HandleResponse();
                notification.Response.StatusCode = 403;
                return Task.FromResult(0);
            }

            ClaimsIdentity identity = SessionProperties.GetClaimsIdentity(user.UserId, null, notification.Options.SignInAsAuthenticationType, true);
            notification.AuthenticationTicket = new AuthenticationTicket(identity, notification.AuthenticationTicket.Properties);
            return Task.FromResult(0);
        }
    }
}
