using System;
using System.Linq;
using System.Security.Claims;
using System.Threading.Tasks;
using System.Web;
using Cybevex.Auth;
using Cybevex.Controller;
using Cybevex.Extension.IdentityExtension;
using Microsoft.Owin;

namespace Talrarix.MvcControllers.Middleware
{
    /// <summary>
    /// Hands each request to the active identity extension (SAML, Windows, forms...): the extension may
    /// answer the request itself, redirect it, refuse it or name the user to sign in. A request that ends
    /// unauthenticated with 401 is given to the extension's unauthenticated handling (e.g. the SAML
    /// login redirect); with the forms extension the 401 stays for the cookie middleware's login page.
    /// When the active extension cannot be determined, the request goes on with the cookie sign-in only.
    /// </summary>
    public class CustomAuthMiddleware : OwinMiddleware
    {
        public CustomAuthMiddleware(OwinMiddleware next) : base(next)
        {
        }

        public override async Task Invoke(IOwinContext context)
        {
            IdentityExtension extension;
            try
            {
                extension = Cybevex.ExtensionService.ExtensionService.ActiveIdentityExtension();
            }
            catch (Exception ex)
            {
                // An extension that cannot tell whether it is active (e.g. no default tenant is set up
                // yet) takes no part; the request goes on to the cookie sign-in and the error is logged.
                EventLogController.Log("Identity extension error: " + ex.Message, Cybevex.Model.EventLevel.Errored);
                extension = null;
            }

            if (extension == null)
            {
                await Next.Invoke(context);
                return;
            }

            RequestDetails request = await extension.ProcessRequestAsync();
            if (request.LoginIdentity != null)
            {
                SignIn(request.LoginIdentity);
            }

            switch (request.RequestAction)
            {
                case RequestAction.Handled:
                    return;
                case RequestAction.Redirect:
                    context.Response.Redirect(Resolve(request.RedirectUrl));
                    return;
                case RequestAction.Unauthorized:
                    context.Response.StatusCode = 401;
                    return;
            }

            if (request.LoginIdentity != null && !string.IsNullOrEmpty(request.RedirectUrl))
            {
                context.Response.Redirect(Resolve(request.RedirectUrl));
                return;
            }

            context.Response.OnSendingHeaders(state =>
            {
                if (context.Response.StatusCode != 401 || (context.Authentication.User?.Identity?.IsAuthenticated ?? false))
                {
                    return;
                }

                ResponseDetails response = extension.ProcessUnauthenticatedResponseAsync().GetAwaiter().GetResult();
                if (response.LoginIdentity != null)
                {
                    SignIn(response.LoginIdentity);
                }

                if (response.ResponseAction == ResponseAction.Redirect)
                {
                    context.Response.Redirect(Resolve(response.RedirectUrl));
                }
            }, null);

            await Next.Invoke(context);
        }

        private static string Resolve(string url)
        {
            return url != null && url.StartsWith("~", StringComparison.Ordinal) ? VirtualPathUtility.ToAbsolute(url) : url;
        }

        /// <summary>Signs in the user the identity names (its NameIdentifier claim).</summary>
        private static void SignIn(ClaimsIdentity identity)
        {
            string userGuid = identity.FindFirst(ClaimTypes.NameIdentifier)?.Value;
            var user = UserController.GetUser(new Guid(userGuid));
            SessionProperties.SignIn(user, identity, ApplicationSettings.LocationApiUrl);
        }
    }
}
