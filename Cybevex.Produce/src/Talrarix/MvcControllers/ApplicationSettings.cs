using System;
using System.Web;
using System.Web.Mvc;
using Cybevex.Controller;
using Cybevex.Model;
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;

namespace Talrarix.MvcControllers
{
    /// <summary>
    /// Settings and navigation results of the web program for the current request.
    /// </summary>
    public static class ApplicationSettings
    {
        private static string Setting(string key)
        {
            return ServiceLocator.Current.GetInstance<IConfigurationRoot>()["AppSettings:" + key];
        }

        /// <summary>
        /// True when the request asks for the mode: a value other than empty, "0" or "false".
        /// </summary>
        private static bool RequestFlag(string name)
        {
            string value = HttpContext.Current?.Request[name];
            return !string.IsNullOrEmpty(value) && value != "0" && !string.Equals(value, "false", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>Forms shown inside a portal page ("portal" in the query).</summary>
        public static bool PortalMode
        {
            get { return RequestFlag("portal"); }
        }

        /// <summary>Portal forms that save rather than finish ("portalsave").</summary>
        public static bool PortalSaveMode
        {
            get { return RequestFlag("portalsave"); }
        }

        /// <summary>A single form on its own, without the home page ("wizardmode").</summary>
        public static bool WizardMode
        {
            get { return RequestFlag("wizardmode"); }
        }

        /// <summary>
        /// The program's address with a trailing slash: the business unit's configured Produce URL, else
        /// the address of this request's application.
        /// </summary>
        public static string ProduceUrl
        {
            get
            {
                Guid businessUnit = UserSettings.IsLoggedIn ? UserSettings.BusinessUnit : GlobalOptionsController.GetDefaultTenant(false);
                string url = GlobalOptionsController.GetProduceUrl(businessUnit, false);
                if (string.IsNullOrEmpty(url))
                {
                    HttpRequest request = HttpContext.Current.Request;
                    url = request.Url.GetLeftPart(UriPartial.Authority) + VirtualPathUtility.AppendTrailingSlash(request.ApplicationPath);
                }

                return url;
            }
        }

        /// <summary>The connection string of the database.</summary>
        public static string Conn
        {
            get { return DbUtils.Conn(); }
        }

        /// <summary>The address of the IP location service used for usage tracking.</summary>
        public static string LocationApiUrl
        {
            get { return Setting("LocationApiUrl") ?? string.Empty; }
        }

        /// <summary>Whether forms may time out (AppSettings:AllowTimeout, default true).</summary>
        public static bool AllowTimeout
        {
            get { return !bool.TryParse(Setting("AllowTimeout"), out bool value) || value; }
        }

        /// <summary>A themed "action failed" text; empty gives the standard message.</summary>
        public static string ThemeActionFailed
        {
            get { return Setting("ThemeActionFailed"); }
        }

        public static License LicenseV10(Guid businessUnitGuid)
        {
            return LicenseController.GetLicense(businessUnitGuid);
        }

        /// <summary>The home page: the portal page in portal mode, else the site root.</summary>
        public static string DefaultPageURL()
        {
            return VirtualPathUtility.ToAbsolute(PortalMode ? "~/Home/Portal" : "~/");
        }

        public static void RedirectToDefault()
        {
            HttpContext.Current.Response.Redirect(DefaultPageURL(), false);
        }

        public static ActionResult HomePageActionResult()
        {
            return new RedirectResult(DefaultPageURL());
        }

        /// <summary>
        /// A script that sends the browser (or the page that loaded this by Ajax) to the url, after
        /// showing the message when there is one.
        /// </summary>
        public static ActionResult RedirectScript(string url, string message)
        {
            string script = "<script type=\"text/javascript\">";
            if (!string.IsNullOrEmpty(message))
            {
                script += "alert('" + HttpUtility.JavaScriptStringEncode(message) + "');";
            }

            script += "window.location='" + HttpUtility.JavaScriptStringEncode(url) + "';</script>";
            return new ContentResult { Content = script, ContentType = "text/html" };
        }

        /// <summary>Back to the home page, after showing the message when there is one.</summary>
        public static ActionResult HomePageResultScript(string url, string message = "")
        {
            return RedirectScript(url, message);
        }

        /// <summary>Shows the message, then logs the user off.</summary>
        public static ActionResult LogOffResultScript(string message)
        {
            return RedirectScript(VirtualPathUtility.ToAbsolute("~/Account/LogOff"), message);
        }
    }
}
