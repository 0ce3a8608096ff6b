using System.Web;
using System.Web.Mvc;
using Cybevex.Controller;
using Talrarix.MvcControllers;
using Cybevex.Produce.Resources;

namespace Cybevex.Produce
{
    /// <summary>
    /// Redirects a user to the HomeController if they don't come in on a POST request.
    /// Exceptions apply if they are an error redirect.
    /// </summary>
    public class HttpPostOrRedirectAttribute : ActionFilterAttribute
    {
        /// <summary>
        /// Called by the MVC framework before the action method executes.
        /// </summary>
        /// <param name="filterContext">The filter contexts.</param>
        public override void OnActionExecuting(ActionExecutingContext filterContext)
        {
            // The method is compared case-sensitively against uppercase "POST".
            if (filterContext.HttpContext.Request.HttpMethod == "POST")
            {
                base.OnActionExecuting(filterContext);
            }
            else
            {
                // Every non-POST request gets the session-expired message, since it is stored
                // before the redirect.
                filterContext.HttpContext.Session["RedirectError"] = Strings.SessionExpiredMessage;
                // Setting Result stops the action from running.
                filterContext.Result = new RedirectResult(ApplicationSettings.DefaultPageURL());
            }
        }
    }
}
