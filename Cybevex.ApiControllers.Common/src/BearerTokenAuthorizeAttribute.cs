using Cybevex.Auth;
using Cybevex.Controller;
using Cybevex.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Security.Claims;
using System.Threading;
using System.Web;
using System.Web.Http;
using System.Web.Http.Controllers;

namespace Cybevex.ApiControllers.Common
{
    /// <summary>
    /// Bearer token Authorize attribute
    /// </summary>
    ///
    /// <remarks>
    /// The default AuthorizeAttribute class returns Unauthorized when a user is already logged in and doesn't have access.
    /// Instead of just redirecting the user we want to return an error that can be displayed in the administration UI
    /// </remarks>
    public class BearerTokenAuthorizeAttribute : AuthorizeAttribute
    {
        public override void OnAuthorization(HttpActionContext actionContext)
        {
            //Check token
            //Check Authorization-Token header. If missing, check Authorization, remove Bearer token for universal support
            if (UserSettings.IsLoggedIn && !UserSettings.IsGuest)
            {
                return;
            }

            string token = string.Empty;
            IEnumerable<string> headerValues;
            if (actionContext.Request.Headers.TryGetValues("Authorization-Token", out headerValues))
            {
                // The custom header holds a bare session id; adding the prefix lets both headers
                // share the parsing below.
                token = headerValues.FirstOrDefault();
                if (!string.IsNullOrEmpty(token)) token = "Bearer " + token;
            }

            // The standard Authorization header is read only when the custom header is absent or
            // empty.
            if (string.IsNullOrEmpty(token) && actionContext.Request.Headers.TryGetValues("Authorization", out headerValues))
            {
                token = headerValues.FirstOrDefault();
            }

            if (string.IsNullOrEmpty(token) || !token.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase))
            {
                actionContext.Response = new HttpResponseMessage(HttpStatusCode.Unauthorized) { Content = new StringContent("Missing Authorization-Token") };
                // Missing or malformed tokens get 401 with a Bearer challenge; a well-formed token
                // with no user or licence gets 403 instead.
                actionContext.Response.Headers.Add("WWW-Authenticate", "Bearer");
                return;
            }

            // Drops the seven characters of "Bearer ", leaving only the session id text.
            token = token.Substring(7);
            Guid sessionId;
            if (!Guid.TryParse(token, out sessionId))
            {
                actionContext.Response = new HttpResponseMessage(HttpStatusCode.Unauthorized) { Content = new StringContent("Invalid Authorization-Token") };
                actionContext.Response.Headers.Add("WWW-Authenticate", "Bearer");
                return;
            }

            //If so, read into UserSession
            UserSession currentSession = UserSessionController.GetUserSession(sessionId);

            //Check user exists
            if (currentSession.UserGuid == Guid.Empty)
            {
                // A session whose UserGuid is empty is treated as having no user and is refused.
                actionContext.Response = new HttpResponseMessage(HttpStatusCode.Forbidden) { Content = new StringContent("Unauthorized User") };
                return;
            }

            //Check is user business unit is licensed
            User currentUser = UserController.GetUser(currentSession.UserGuid);
            // Licence validity is checked for the user's business unit on every request that
            // reaches this point.
            if (!LicenseController.GetLicense(currentUser.BusinessUnitGuid).IsValid)
            {
                actionContext.Response = new HttpResponseMessage(HttpStatusCode.Forbidden) { Content = new StringContent("Unlicensed") };
                return;
            }

            //Otherwise set the Thread and HttpContext Principal
            ClaimsPrincipal principal = new ClaimsPrincipal(SessionProperties.GetClaimsIdentity(currentUser.UserId, 
                currentSession.AnswerFileId, "", false));
            // Both are set so code that reads either Thread.CurrentPrincipal or
            // HttpContext.Current.User sees the same user.
            Thread.CurrentPrincipal = principal;
            HttpContext.Current.User = principal;
        }

        
        /// <summary>
        /// Applies the same header rules as OnAuthorization, but returns Guid.Empty instead of an
        /// error when no valid token is found.
        /// </summary>
        public static Guid GetSessionGuid(HttpRequestMessage request)
        {
            //Check token
            //Check Authorization-Token header. If missing, check Authorization, remove Bearer token for universal support
            string token = string.Empty;
            IEnumerable<string> headerValues;
            if (request.Headers.TryGetValues("Authorization-Token", out headerValues))
            {
                token = headerValues.FirstOrDefault();
                if (!string.IsNullOrEmpty(token)) token = "Bearer " + token;
            }

            if (string.IsNullOrEmpty(token) && request.Headers.TryGetValues("Authorization", out headerValues))
            {
                token = headerValues.FirstOrDefault();
            }

            if (string.IsNullOrEmpty(token) || !token.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase))
            {
                return Guid.Empty;
            }

            token = token.Substring(7);
            Guid sessionId;
            if (Guid.TryParse(token, out sessionId))
            {
                return sessionId;
            }
            return Guid.Empty;
        }
    }
}
