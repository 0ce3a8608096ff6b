/*
 * Issues API session tokens for admin and client callers. Forms posts a username and password to
 * the active forms identity extension, while Account and CookieToSession start from the user
 * already known to UserSettings. Each of these three paths checks the business unit's license,
 * app-seat access and the disabled flag, then stores a new UserSession whose crypto GUID becomes
 * the returned AuthorizationToken. Token echoes the token already on the request, and the SAML
 * redirect endpoints send the browser to the SAML login with a return URL that points back at
 * CookieToSession.
 */
using Talrarix.Model.Apis;
using Cybevex.Common.Web;
using Cybevex.Controller;
using Cybevex.DataObjects;
using Cybevex.Extension.IdentityExtension;
using Cybevex.ExtensionService;
using Cybevex.Model;
using Cybevex.Model.Apis;
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using LoginResult = Cybevex.Model.Apis.LoginResult;

namespace Cybevex.ApiControllers.Common
{
    /// <summary>
    /// Login
    /// </summary>
    [RoutePrefix("api/v1")]
    public class AdminClientLoginController : ApiController
    {
        /// <summary>
        /// Returns true for any request without a Requester header or with a value other than the
        /// three app names. For app requesters all three checks must pass: the system group exists,
        /// its member count is within the license's app allowance, and the user belongs to the
        /// group.
        /// </summary>
        private bool HasAppAccess(HttpRequestMessage request, Guid businessUnitGuid, int userId)
        {
            if (request.Headers.Contains("Requester"))
            {
                // Only the first Requester value is considered, and the comparison below is exact
                // and case-sensitive.
                var requester = (request.Headers.GetValues("Requester")).FirstOrDefault();
                if (requester == "WinApp" || requester == "iPadApp" || requester == "AndroidApp")
                {
                    // The group is found by the IsSystemGroup flag plus an ordinal name match, so
                    // a renamed or non-system group with this name does not count.
                    var mobileGroup = Cybevex.Controller.GroupController.GetGroups(businessUnitGuid).FirstOrDefault(g => g.IsSystemGroup && g.Name.Equals("Mobile App Users", StringComparison.Ordinal));
                    if (mobileGroup == null)
                    {
                        return false;
                    }

                    var license = LicenseController.GetLicense(businessUnitGuid);
                    // The comparison is strictly greater-than: with NumAppUsersAllowed = 10, a
                    // count of 10 passes and 11 denies every app login for the unit.
                    if (UserController.GetUsersCount(businessUnitGuid, mobileGroup.GroupId, string.Empty, string.Empty, string.Empty, 1) > license.NumAppUsersAllowed)
                    {
                        return false;
                    }

                    var user = new Cybevex.DataObjects.User(string.Empty, string.Empty);
                    user.Load(userId, DataMemberBase.IDTypeEnum.typeUserID);

                    // Membership is tested against the string form of the group id, since that is
                    // what UserGroups is searched with.
                    if (!user.UserGroups.Contains(mobileGroup.GroupId.ToString()))
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Loads the user by numeric id and returns true as soon as any role has CanDesignProjects;
        /// a user with no roles gets false.
        /// </summary>
        private bool HasDesignAccess(int userId)
        {
            var user = new Cybevex.DataObjects.User(string.Empty, string.Empty);
            user.Load(userId, DataMemberBase.IDTypeEnum.typeUserID);

            foreach (Cybevex.DataObjects.Role role in user.Roles())
            {
                if (role.CanDesignProjects)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Login given the username and password using Forms Authentication	
        /// </summary>
        [HttpPost]
        [Route("admin/login/forms")]
        [Route("client/login/forms")]
        public async System.Threading.Tasks.Task<IHttpActionResult> Forms(Login login)
        {
            // A missing forms extension yields 405 before the body is even looked at, so forms
            // login being unavailable takes precedence over a bad request.
            FormsIdentityExtension formsExtension = ExtensionService.ExtensionService.ActiveFormsIdentityExtension();

            if (formsExtension == null)
            {
                return StatusCode(HttpStatusCode.MethodNotAllowed);
            }

            if (login == null)
            {
                return StatusCode(HttpStatusCode.BadRequest);
            }

            if (string.IsNullOrWhiteSpace(login.UserName))
            {
                return ErrorHelper.CreateBadArgument(this, "Null value", "username");
            }

            if (string.IsNullOrWhiteSpace(login.Password))
            {
                return ErrorHelper.CreateBadArgument(this, "Null value", "password");
            }

            // Guid.Empty is the failure signal from validation and leads to the 401 in the else
            // branch.
            Guid userGuid = await formsExtension.ValidateAndGetUserAsync(login.UserName, login.Password);
            if (userGuid != Guid.Empty)
            {
                var validatedUser = UserController.GetUser(userGuid);

                // Check order matters: license, then app access, then disabled. A disabled user in
                // an unlicensed unit therefore sees "Unlicensed". Each failure throws a 403
                // carrying a text body rather than returning a result.
                if (!LicenseController.GetLicense(validatedUser.BusinessUnitGuid).IsValid)
                {
                    throw new HttpResponseException(
                        new HttpResponseMessage(HttpStatusCode.Forbidden) { Content = new StringContent("Unlicensed") }
                    );
                }

                if (!HasAppAccess(Request, validatedUser.BusinessUnitGuid, validatedUser.UserId))
                {
                    throw new HttpResponseException(
                        new HttpResponseMessage(HttpStatusCode.Forbidden) { Content = new StringContent("Not licensed") }
                    );
                }

                if (validatedUser.IsDisabled)
                {
                    throw new HttpResponseException(
                        new HttpResponseMessage(HttpStatusCode.Forbidden) { Content = new StringContent("Account is disabled") }
                    );
                }

                // The session GUID is the bearer token handed back, so it comes from the crypto
                // generator rather than Guid.NewGuid.
                var session = new UserSession()
                {
                    SessionGuid = GeneralFunctions.GenerateCryptoGuid(),
                    UserGuid = validatedUser.UserGuid,
                    ModifiedDateUtc = DateTime.UtcNow
                };

                // Expiry is only set when hours are supplied, e.g. ModifiedDateUtc 10:00 UTC with
                // 24 hours gives an expiry of 10:00 UTC the next day; otherwise ExpiryDateUtc
                // keeps its default.
                if (login.TokenExpiryHours != null)
                {
                    session.ExpiryDateUtc = session.ModifiedDateUtc.AddHours(login.TokenExpiryHours.Value);
                }

                // The session is stored before the token is returned to the caller.
                UserSessionController.Update(session);

                var result = new LoginResult
                {
                    AuthorizationToken = session.SessionGuid.ToString(),
                    UserGuid = validatedUser.UserGuid,
                    UserName = validatedUser.Username,
                    ProduceVersion = EnvironmentSettings.Version
                };

                return Ok(result);
            }
            else
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
        }

        /// <summary>
        /// Gets the account for the current user
        /// </summary>
        [HttpGet]
        [HttpPost]
        [Route("admin/login/account")]
        [Route("client/login/account")]
        public IHttpActionResult Account(int? tokenExpiryHours = null)
        {
            // Works only for a logged-in, non-guest user. Anyone else gets 405 here, not 401.
            if (UserSettings.IsLoggedIn && !UserSettings.IsGuest)
            {
                var user = UserController.GetUser(UserSettings.UserGuid);

                if (!LicenseController.GetLicense(user.BusinessUnitGuid).IsValid)
                {
                    throw new HttpResponseException(
                        new HttpResponseMessage(HttpStatusCode.Forbidden) { Content = new StringContent("Unlicensed") }
                    );
                }

                // Unlike Forms, an app-access failure here returns a bare 403 with no message
                // body.
                if (!HasAppAccess(Request, user.BusinessUnitGuid, user.UserId))
                {
                    return StatusCode(HttpStatusCode.Forbidden);
                }

                if (user.IsDisabled)
                {
                    throw new HttpResponseException(
                        new HttpResponseMessage(HttpStatusCode.Forbidden) { Content = new StringContent("Account is disabled") }
                    );
                }

                var session = new UserSession()
                {
                    SessionGuid = GeneralFunctions.GenerateCryptoGuid(),
                    UserGuid = user.UserGuid,
                    ModifiedDateUtc = DateTime.UtcNow
                };

                if (tokenExpiryHours != null)
                {
                    session.ExpiryDateUtc = session.ModifiedDateUtc.AddHours(tokenExpiryHours.Value);
                }

                UserSessionController.Update(session);

                var result = new LoginResult
                {
                    AuthorizationToken = session.SessionGuid.ToString(),
                    UserGuid = user.UserGuid,
                    UserName = user.Username,
                    ProduceVersion = EnvironmentSettings.Version
                };

                return Ok(result);
            }
            else
            {
                return StatusCode(HttpStatusCode.MethodNotAllowed);
            }
        }

        /// <summary>
        /// Gets the account details for the current user
        /// </summary>
        [HttpGet]
        [HttpPost]
        [Route("admin/login/token")]
        [Route("client/login/token")]
        public IHttpActionResult Token()
        {
            // Returns the caller's existing token rather than creating a session, and performs
            // only the app-access check, not the license or disabled checks.
            var result = new LoginResult();

            var user = UserController.GetUser(UserSettings.UserGuid);

            // HttpHeaders.GetValues throws when the header is absent, so this depends on the
            // request carrying Authorization-Token.
            result.AuthorizationToken = Request.Headers.GetValues("Authorization-Token").First();
            result.UserGuid = user.UserGuid;
            result.UserName = user.Username;
            result.ProduceVersion = EnvironmentSettings.Version;

            // The result is built first but discarded if app access fails.
            if (!HasAppAccess(Request, user.BusinessUnitGuid, user.UserId))
            {
                return StatusCode(HttpStatusCode.Forbidden);
            }

            return Ok(result);
        }

        /// <summary>
        /// Redirect to SAML login
        /// </summary>
        [HttpGet]
        [HttpPost]
        [Route("admin/login/samlredirect")]
        public IHttpActionResult SamlRedirectAdmin()
        {
            // The name matches the Name on CookieToSession's admin route, so the SAML flow returns
            // to the admin cookietosession endpoint.
            return SamlRedirectInternal("AdminApiCookieToSession");
        }

        /// <summary>
        /// Redirect to SAML login
        /// </summary>
        [HttpGet]
        [HttpPost]
        [Route("client/login/samlredirect")]
        public IHttpActionResult SamlRedirectClient()
        {
            // Matches the client route name on CookieToSession, sending the SAML flow back to the
            // client endpoint.
            return SamlRedirectInternal("ClientApiCookieToSession");
        }

        /// <summary>
        /// Resolves the business unit from the current request; when SAML is not enabled for it,
        /// the caller gets 405.
        /// </summary>
        private IHttpActionResult SamlRedirectInternal(string cookieActionName)
        {
            var businessUnit = BusinessUnitController.GetBusinessUnit(BusinessUnitLogic.DetermineBusinessUnit());
            if (businessUnit.SamlEnabled)
            {
                // Url.Route yields a relative path, which is then resolved against the request URI
                // into the absolute return URL, e.g. one ending in
                // api/v1/client/login/cookietosession for the client route.
                var returnUrlRoute = Url.Route(cookieActionName, null);
                var formsLogin = Url.Route("Default", new { controller = "Account", action = "SAMLLogin" });

                var returnUrl = new Uri(Request.RequestUri, returnUrlRoute).AbsoluteUri;

                // The SAML login is reached through the default MVC route to Account/SAMLLogin,
                // with the business unit GUID and return URL appended as query parameters.
                return Redirect(new Uri(Request.RequestUri, formsLogin + "?BusinessUnitGuid=" + businessUnit.BusinessUnitGuid.ToString() + "&ReturnURL=" + returnUrl));
            }
            return StatusCode(HttpStatusCode.MethodNotAllowed);
        }

        /// <summary>
        /// Creates a session token for the user already signed in by cookie
        /// </summary>
        [HttpGet]
        [HttpPost]
        [Route("admin/login/cookietosession", Name = "AdminApiCookieToSession")]
        [Route("client/login/cookietosession", Name = "ClientApiCookieToSession")]
        public IHttpActionResult CookieToSession(bool design = false, int? tokenExpiryHours = null)
        {
            // The user comes from the cookie-based sign-in exposed through UserSettings;
            // Guid.Empty means nobody is signed in and yields 401.
            var userGuid = UserSettings.UserGuid;

            if (userGuid != Guid.Empty)
            {
                var user = UserController.GetUser(userGuid);

                if (!LicenseController.GetLicense(user.BusinessUnitGuid).IsValid)
                {
                    throw new HttpResponseException(
                        new HttpResponseMessage(HttpStatusCode.Forbidden) { Content = new StringContent("Unlicensed") }
                    );
                }

                // The design-role check runs only when design=true, and it runs before the
                // app-access and disabled checks.
                if (design && !HasDesignAccess(user.UserId))
                {
                    throw new HttpResponseException(
                        new HttpResponseMessage(HttpStatusCode.Forbidden) { Content = new StringContent("Account is forbidden") }
                    );
                }

                // As in Account, an app-access failure is a plain 403 rather than a thrown
                // response with text.
                if (!HasAppAccess(Request, user.BusinessUnitGuid, user.UserId))
                {
                    return StatusCode(HttpStatusCode.Forbidden);
                }

                if (user.IsDisabled)
                {
                    throw new HttpResponseException(
                        new HttpResponseMessage(HttpStatusCode.Forbidden) { Content = new StringContent("Account is disabled") }
                    );
                }

                // The session is keyed to the GUID from UserSettings, which is also echoed in the
                // result below.
                var session = new UserSession()
                {
                    SessionGuid = GeneralFunctions.GenerateCryptoGuid(),
                    UserGuid = userGuid,
                    ModifiedDateUtc = DateTime.UtcNow
                };

                if (tokenExpiryHours != null)
                {
                    session.ExpiryDateUtc = session.ModifiedDateUtc.AddHours(tokenExpiryHours.Value);
                }

                UserSessionController.Update(session);

                var result = new LoginResult
                {
                    AuthorizationToken = session.SessionGuid.ToString(),
                    UserGuid = userGuid,
                    UserName = user.Username,
                    ProduceVersion = EnvironmentSettings.Version
                };

                return Ok(result);
            }
            else
            {
                return StatusCode(HttpStatusCode.Unauthorized);
            }
        }
    }
}
