using System.Web;
using System.Web.Mvc;
using Cybevex.Controller;
using Talrarix.MvcControllers;
using Cybevex.Produce.Resources;

namespace Cybevex.Produce
{
    /// <summary>
    /// Redirects a user to the HomeController if they don't come in on a GET request.
    /// </summary>
    public class HttpGetOrRedirectAttribute : ActionFilterAttribute
    {
        /// <summary>
        /// Called by the MVC framework before the action method executes.
        /// </summary>
        /// <param name="filterContext">The filter contexts.</param>
        public override void OnActionExecuting(ActionExecutingContext filterContext)
        {
            // The method is compared case-sensitively against uppercase "GET".
            if (filterContext.HttpContext.Request.HttpMethod == "GET")
            {
                base.OnActionExecuting(filterContext);
            }
            else
            {
                // The message is parked in session so the default page can show it after the
                // redirect.
                filterContext.HttpContext.Session["RedirectError"] = Strings.SessionExpiredMessage;
                // Any non-GET request, including HEAD, is redirected instead of reaching the
                // action.
                filterContext.Result = new RedirectResult(ApplicationSettings.DefaultPageURL());
            }
        }
    }
}
