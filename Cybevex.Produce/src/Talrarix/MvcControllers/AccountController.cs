using System;
using System.Threading.Tasks;
using System.Web;
using System.Web.Mvc;
using Cybevex.Auth;
using Cybevex.Controller;
using Cybevex.Extension.IdentityExtension;

namespace Talrarix.MvcControllers
{
    /// <summary>
    /// Sign-in and sign-out pages of the web programs. Forms sign-in checks the user name and password
    /// with the forms identity extension; SAML sign-in is answered by the SAML identity extension (see
    /// Middleware.CustomAuthMiddleware) before a request reaches this controller.
    /// </summary>
    public class AccountController : Controller
    {
        [HttpGet]
        [AllowAnonymous]
        public ActionResult Login(string returnUrl)
        {
            return View();
        }

        [HttpPost]
        [AllowAnonymous]
        [ValidateAntiForgeryToken]
        public async Task<ActionResult> Login(string userName, string password, string returnUrl)
        {
            FormsIdentityExtension forms = Cybevex.ExtensionService.ExtensionService.ActiveFormsIdentityExtension();
            Guid userGuid = Guid.Empty;
            if (forms != null && !string.IsNullOrEmpty(userName))
            {
                userGuid = await forms.ValidateAndGetUserAsync(userName, password ?? string.Empty);
            }

            string ipAddress = Request.UserHostAddress;
            if (userGuid == Guid.Empty)
            {
                await AuditController.LogEvent(Guid.Empty, userName ?? string.Empty, "Login Failed - " + AuditLogger.AppName, string.Empty, ipAddress);
                ViewBag.Error = "The user name or password is incorrect.";
                return View();
            }

            var user = UserController.GetUser(userGuid);
            SessionProperties.SignIn(user, true, ApplicationSettings.LocationApiUrl);
            await AuditController.LogEvent(userGuid, user.Username, "Login - " + AuditLogger.AppName, string.Empty, ipAddress);

            return Redirect(Url.IsLocalUrl(returnUrl) ? returnUrl : ApplicationSettings.DefaultPageURL());
        }

        /// <summary>A temporary user's sign-in: any earlier sign-in ends first.</summary>
        [HttpGet]
        [AllowAnonymous]
        public ActionResult TempLogin(string returnUrl)
        {
            SignOut();
            return View("Login");
        }

        [AllowAnonymous]
        public ActionResult LogOff(string returnUrl)
        {
            SignOut();
            return Redirect(Url.IsLocalUrl(returnUrl) ? returnUrl : ApplicationSettings.DefaultPageURL());
        }

        /// <summary>Reached only when no SAML sign-in is set up for the business unit.</summary>
        [AllowAnonymous]
        public ActionResult SamlLogin(string returnUrl)
        {
            return RedirectToAction("Login", new { returnUrl });
        }

        /// <summary>Reached only when no SAML sign-in is set up for the business unit.</summary>
        [AllowAnonymous]
        public ActionResult SamlAuthenticate()
        {
            return RedirectToAction("Login");
        }

        /// <summary>Asks the identity extension to sign the user in (401 starts its sign-in).</summary>
        [AllowAnonymous]
        public ActionResult Challenge()
        {
            return new HttpUnauthorizedResult();
        }

        /// <summary>Where the identity provider returns after signing out.</summary>
        [AllowAnonymous]
        public ActionResult LoggedOff()
        {
            return RedirectToAction("Login");
        }

        private void SignOut()
        {
            SessionProperties.ClearState();
            SessionProperties.ClearSessionCookie();
            HttpContext.GetOwinContext().Authentication.SignOut();
        }
    }
}
