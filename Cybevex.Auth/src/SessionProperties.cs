/*
 * Signs a user in through the OWIN cookie middleware and manages the related cookies and
 * configuration values. The SignIn overloads funnel into the ClaimsIdentity overload:
 * GetClaimsIdentity loads the user, turns role flags into claims, and stamps a UTC Timestamp
 * claim. SignIn issues the non-persistent cookie, writes theme and localisation cookies, expires
 * temporary cookies, and, when licensed, records the login for analytics using that same
 * Timestamp. ClearState and ClearSessionCookie undo the cookie side. Cookie names and the timeout
 * come from the configuration root resolved through the service locator.
 */
namespace Cybevex.Auth
{
    using Cybevex.Common.Web;
    using Cybevex.Model;
    using Microsoft.Owin.Security;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Web;
    using Cybevex.DataObjects;
    using Cybevex.Controller;
    using System.Security.Claims;
    using Microsoft.Practices.ServiceLocation;
    using Microsoft.Extensions.Configuration;
    using System.Globalization;

    /// <summary>
    /// Session cookie support
    /// </summary>
    public static class SessionProperties
    {
        /// <summary>
        /// Set the user state
        /// </summary>
        /// <param name="userInfo">The current user information</param>
        /// <param name="allowLogout">True if the user is able to manually log out.</param>
        [Obsolete("Use SignIn(Model.User, bool) instead")]
        public static void SetState(Model.User userInfo, bool allowLogout)
        {
            // Passes an empty apiUrl, so it behaves the same as the two-argument SignIn.
            SignIn(userInfo, allowLogout, "");
        }

        /// <summary>
        /// Sign in the user
        /// </summary>
        /// <param name="userInfo">The current user information</param>
        /// <param name="allowLogout">True if the user is able to manually log out.</param>
        public static void SignIn(Model.User userInfo, bool allowLogout)
        {
            SignIn(userInfo, allowLogout, "");
        }

        /// <summary>
        /// Sign in the user
        /// </summary>
        /// <param name="userInfo">The current user information</param>
        /// <param name="allowLogout">True if the user is able to manually log out.</param>
        /// <param name="apiUrl">URL of the Public REST endpoint</param>
        public static void SignIn(Model.User userInfo, bool allowLogout, string apiUrl)
        {
            // The authentication type is passed explicitly, so this matches the three-argument
            // GetClaimsIdentity overload's default.
            ClaimsIdentity ci = GetClaimsIdentity(userInfo.UserId, userInfo.CurrentAnswerFileId, "ApplicationCookie", allowLogout);
            SignIn(userInfo, ci, apiUrl);

            //Clear any Geolocation Cookies
            string[] delCookies = { userInfo.UserGuid + "_locationAccuracy" , userInfo.UserGuid + "_latitude", userInfo.UserGuid + "_longitude" };

            // Geolocation cookie names are prefixed with the user's guid. A browser cookie is
            // removed by sending one with the same name and an expiry in the past. Only cookies
            // the request actually carried are expired.
            foreach (string cookie in delCookies)
            {
                if (HttpContext.Current.Request.Cookies[cookie] != null)
                {
                    HttpCookie delCookie = new HttpCookie(cookie);
                    delCookie.HttpOnly = true;
                    delCookie.Expires = DateTime.Now.AddDays(-1d);
                    HttpContext.Current.Response.Cookies.Add(delCookie);
                }
            }
        }

        /// <summary>
        /// Sign in the user
        /// </summary>
        /// <param name="userInfo">The current user information</param>
        /// <param name="identity">The user identity</param>
        /// <param name="apiUrl">URL of the Public REST endpoint</param>
        public static void SignIn(Model.User userInfo, ClaimsIdentity identity, string apiUrl)
        {
            HttpContext currentContext = HttpContext.Current;

            // IsPersistent = false makes this a browser-session cookie rather than one stored
            // across browser restarts. AllowRefresh lets the middleware renew it while the user
            // stays active.
            currentContext.GetOwinContext().Authentication.SignIn(new AuthenticationProperties { AllowRefresh = true, IsPersistent = false }, new ClaimsIdentity[] { identity });

            // Indexing Response.Cookies by a name creates that cookie if it is absent, so these
            // four cookies are always written, whether or not the request had them.
            currentContext.Response.Cookies["MyTheme"].Value = userInfo.SelectedTheme;
            currentContext.Response.Cookies["MyTheme"].HttpOnly = true;

            // Culture, language and timezone are passed through LocalisationHelper together with
            // the business unit, so the stored value can differ from the user's own setting.
            currentContext.Response.Cookies["Culture"].Value = LocalisationHelper.GetCulture(userInfo.Culture, userInfo.BusinessUnitGuid);
            currentContext.Response.Cookies["Culture"].HttpOnly = true;

            currentContext.Response.Cookies["Language"].Value = LocalisationHelper.GetLanguage(userInfo.Language, userInfo.BusinessUnitGuid);
            currentContext.Response.Cookies["Language"].HttpOnly = true;

            currentContext.Response.Cookies["Timezone"].Value = LocalisationHelper.GetTimeZone(userInfo.Timezone, userInfo.BusinessUnitGuid);
            currentContext.Response.Cookies["Timezone"].HttpOnly = true;

            // TempId and TempToken are expired only when the request sent them, so nothing is
            // added to the response otherwise.
            if (currentContext.Request.Cookies["TempId"] != null)
            {
                currentContext.Response.Cookies["TempId"].HttpOnly = true;
                currentContext.Response.Cookies["TempId"].Expires = DateTime.UtcNow.AddDays(-1d);
            }

            if (currentContext.Request.Cookies["TempToken"] != null)
            {
                currentContext.Response.Cookies["TempToken"].HttpOnly = true;
                currentContext.Response.Cookies["TempToken"].Expires = DateTime.UtcNow.AddDays(-1d);
            }

            // The login is recorded only for business units licensed for the Analytics module.
            if(LicenseController.HasModule(userInfo.BusinessUnitGuid, CybevexModule.Analytics))
            {
                try
                {
                    // Reads the Timestamp claim that GetClaimsIdentity writes in invariant
                    // "yyyy-MM-dd HH:mm:ss.fff" form. An identity built elsewhere without that
                    // claim makes First throw. That exception, and any from RecordLogin, is logged
                    // and swallowed. The OWIN sign-in and cookies above have already been issued,
                    // so they are not undone.
                    DateTime timestamp = DateTime.Parse(identity.Claims.First(a => a.Type == "Timestamp").Value, CultureInfo.InvariantCulture);
                    AnalyticsController.RecordLogin(userInfo.UserGuid, AnalyticsHelper.GetDeviceLogWeb(HttpContext.Current, userInfo.BusinessUnitGuid, apiUrl), timestamp);
                }
                catch (Exception ex)
                {
                    EventLogController.LogException("Analytics device log error", ex);
                }
            }
        }

        /// <summary>
        /// Clear the cookie values.
        /// </summary>
        public static void ClearState()
        {
            // Expires the authentication cookie and TempId. Each is expired only when present in
            // the request, using the same past-expiry technique as SignIn.
            HttpRequest request = HttpContext.Current.Request;
            HttpResponse response = HttpContext.Current.Response;

            // The name is computed from configuration on every call. If the prefix changes,
            // cookies issued under the old name are not matched here.
            string cookieName = CookieName();
            if (request.Cookies[cookieName] != null)
            {
                response.Cookies[cookieName].HttpOnly = true;
                response.Cookies[cookieName].Expires = DateTime.UtcNow.AddDays(-1d);
            }
            if (request.Cookies["TempId"] != null)
            {
                response.Cookies["TempId"].HttpOnly = true;
                response.Cookies["TempId"].Expires = DateTime.UtcNow.AddDays(-1d);
            }
        }

        /// <summary>
        /// Clears any session cookies created by the portal
        /// </summary>
        public static void ClearSessionCookie()
        {
            // Session can be null when session state is disabled for the handler, hence the check
            // before Abandon.
            if (HttpContext.Current.Session != null)
            {
                HttpContext.Current.Session.Abandon();
            }

            // Overwrites the session id cookie with an empty value so the browser no longer sends
            // the old id.
            if (HttpContext.Current.Request.Cookies["ASP.NET_SessionId"] != null)
            {
                HttpCookie sessionCookie = new HttpCookie("ASP.NET_SessionId", string.Empty);
                sessionCookie.HttpOnly = true;
                HttpContext.Current.Response.Cookies.Add(sessionCookie);
            }
        }

        /// <summary>
        /// Returns the configured prefix, or null when the key is missing. Concatenating null with
        /// a string gives just the suffix, so the names below fall back to "Auth", "AuthC1" and
        /// "WAuth".
        /// </summary>
        public static string CookiePrefix()
        {
            return ServiceLocator.Current.GetInstance<IConfigurationRoot>()["authentication:settings:cookiePrefix"];
        }

        /// <summary>
        /// Get the current timeout value
        /// </summary>
        /// <returns>Timeout, default 30 minutes</returns>
        public static TimeSpan Timeout()
        {
            // The value is read from configuration on each call and is never cached.
            string timeoutText = ServiceLocator.Current.GetInstance<IConfigurationRoot>()["authentication:settings:timeout"];

            if (string.IsNullOrEmpty(timeoutText))
            {
                // A missing or empty setting yields the documented 30-minute default.
                return TimeSpan.FromMinutes(30);
            }

            // The setting is a whole number of minutes: "45" gives 45 minutes. A non-numeric value
            // makes int.Parse throw a FormatException instead of falling back to the default.
            return TimeSpan.FromMinutes(int.Parse(timeoutText));
        }

        /// <summary>
        /// Name of the cookie
        /// </summary>
        public static string CookieName()
        {
            // With the prefix "app_" this gives "app_Auth". ClearState expires the cookie by this
            // name.
            return CookiePrefix() + "Auth";
        }

        public static string CookieNameChunk1()
        {
            // Same prefix with the "AuthC1" suffix, e.g. "app_AuthC1" for the prefix "app_".
            return CookiePrefix() + "AuthC1";
        }

        public static string WinCookieName()
        {
            // Same prefix with the "WAuth" suffix, e.g. "app_WAuth".
            return CookiePrefix() + "WAuth";
        }

        /// <summary>
        /// Create a claims identity with answer session info
        /// </summary>
        public static ClaimsIdentity GetClaimsIdentity(int userId, int? answerFileId, bool allowLogout)
        {
            // Supplies "ApplicationCookie" as the authentication type, the same type the cookie
            // SignIn overload uses.
            return GetClaimsIdentity(userId, answerFileId, "ApplicationCookie", allowLogout);
        }

        /// <summary>
        /// Create a claims identity with answer session info
        /// </summary>
        public static ClaimsIdentity GetClaimsIdentity(int userId, int? answerFileId, string authenticationType, bool allowLogout)
        {
            // Set to true if any of the user's roles has IsAdmin. It is emitted once as an IsAdmin
            // claim after all roles are read.
            bool isAdmin = false;
            var userInfo = new Cybevex.DataObjects.User("", "");
            List<string> claimsStrings = new List<string>();
            
            // Fills the object from the user id. The UserId claim below uses the loaded ID, not
            // the userId argument.
            userInfo.Load(userId, DataMemberBase.IDTypeEnum.typeUserID);

            // Permissions are the union over all of the user's roles. The Contains checks keep
            // each permission name to a single entry, so a user with two designer roles gets one
            // Design claim.
            foreach (DataObjects.Role ri in userInfo.Roles())
            {
                // A single admin role is enough. Later roles never reset the flag.
                if (ri.IsAdmin)
                {
                    isAdmin = true;
                }

                if (ri.CanDesignProjects && !claimsStrings.Contains(Permissions.Design.ToString()))
                {
                    claimsStrings.Add(Permissions.Design.ToString());
                }
                if (ri.CanManageDataSources && !claimsStrings.Contains(Permissions.Datasources.ToString()))
                {
                    claimsStrings.Add(Permissions.Datasources.ToString());
                }
                if (ri.CanManageGroups && !claimsStrings.Contains(Permissions.Groups.ToString()))
                {
                    claimsStrings.Add(Permissions.Groups.ToString());
                }
                // ContentLibrary is granted only when the business unit is licensed for the
                // Standard module. Having the role flag alone is not enough.
                if (ri.CanManageContent && LicenseController.HasModule(userInfo.BusinessUnitGuid, CybevexModule.Standard) && !claimsStrings.Contains(Permissions.ContentLibrary.ToString()))
                {
                    claimsStrings.Add(Permissions.ContentLibrary.ToString());
                }
                if (ri.CanManageSecurity && !claimsStrings.Contains(Permissions.Security.ToString()))
                {
                    claimsStrings.Add(Permissions.Security.ToString());
                }
                if (ri.CanManageUsers && !claimsStrings.Contains(Permissions.User.ToString()))
                {
                    claimsStrings.Add(Permissions.User.ToString());
                }
                if (ri.CanPublishProjects && !claimsStrings.Contains(Permissions.Publish.ToString()))
                {
                    claimsStrings.Add(Permissions.Publish.ToString());
                }
                if (ri.CanChangeSettings && !claimsStrings.Contains(Permissions.Settings.ToString()))
                {
                    claimsStrings.Add(Permissions.Settings.ToString());
                }
                if (ri.CanMaintainLicensing && !claimsStrings.Contains(Permissions.Licensing.ToString()))
                {
                    claimsStrings.Add(Permissions.Licensing.ToString());
                }
                if (ri.CanManageConsole && !claimsStrings.Contains(Permissions.Console.ToString()))
                {
                    claimsStrings.Add(Permissions.Console.ToString());
                }
                if (ri.CanApproveContent && !claimsStrings.Contains(Permissions.Approver.ToString()))
                {
                    claimsStrings.Add(Permissions.Approver.ToString());
                }
                // Workflow also requires the WorkflowTaskManagement licence module as
                // well as the role flag.
                if (ri.CanManageWorkflowTasks && LicenseController.HasModule(userInfo.BusinessUnitGuid, CybevexModule.WorkflowTaskManagement) && !claimsStrings.Contains(Permissions.Workflow.ToString()))
                {
                    claimsStrings.Add(Permissions.Workflow.ToString());
                }
            }

            // Every identity gets these five claims. The nameidentifier claim carries the user
            // guid, not the numeric id.
            List<Claim> claims = new List<Claim>();
            claims.Add(new Claim("BusinessUnit", userInfo.BusinessUnitGuid.ToString(), "http://www.w3.org/2001/XMLSchema#string", "Talrarix"));
            claims.Add(new Claim("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/nameidentifier", userInfo.UserGuid.ToString(), "http://www.w3.org/2001/XMLSchema#string", "Talrarix"));
            claims.Add(new Claim("UserId", userInfo.ID.ToString(), "http://www.w3.org/2001/XMLSchema#string", "Talrarix"));
            claims.Add(new Claim("http://schemas.microsoft.com/accesscontrolservice/2010/07/claims/identityprovider", "Talrarix", "http://www.w3.org/2001/XMLSchema#string", "Talrarix"));
            // Milliseconds are kept, and the invariant format matches the parse in SignIn, so the
            // value round-trips exactly.
            claims.Add(new Claim("Timestamp", DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture), "http://www.w3.org/2001/XMLSchema#string", "Talrarix"));   

            // The answer file claim is added only when an id is supplied. A null id leaves no
            // CurrentAnswerFileID claim at all.
            if (answerFileId != null)
            {
                claims.Add(new Claim("CurrentAnswerFileID", answerFileId.ToString(), "http://www.w3.org/2001/XMLSchema#string", "Talrarix"));
            }

            // NoLogout appears only when logout is disallowed. Its absence means the user may log
            // out.
            if (!allowLogout)
            {
                claims.Add(new Claim("NoLogout", "true", "http://www.w3.org/2001/XMLSchema#string", "Talrarix"));
            }

            // HasRole claims keep the order in which permissions were first granted. Roles
            // granting Design and Publish, then Design and User, give Design, Publish, User.
            foreach (string claim in claimsStrings)
            {
                claims.Add(new Claim("HasRole", claim, "http://www.w3.org/2001/XMLSchema#string", "Talrarix"));
            }

            if (isAdmin)
            {
                claims.Add(new Claim("IsAdmin", "true", "http://www.w3.org/2001/XMLSchema#string", "Talrarix"));
            }

            // IsGuest and IsTemporaryUser come from the loaded user record, not from its roles.
            if (userInfo.IsGuest)
            {
                claims.Add(new Claim("IsGuest", "true", "http://www.w3.org/2001/XMLSchema#string", "Talrarix"));
            }

            if (userInfo.IsTemporaryUser)
            {
                claims.Add(new Claim("IsTemporaryUser", "true", "http://www.w3.org/2001/XMLSchema#string", "Talrarix"));
            }

            // Each claim's issuer is set explicitly. The identity is labelled with the given
            // authentication type, which the cookie middleware matches against its own type.
            return new ClaimsIdentity(claims, authenticationType);
        }
    }
}
