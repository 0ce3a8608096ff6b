using Talrarix.MvcControllers;
using System.Web;
using System.Web.Mvc;

namespace Cybevex.Produce
{
    /// <summary>
    /// Redirects a user to a login page if they are logged in twice
    /// </summary>
    public class DuplicateLoginCheckAttribute : ActionFilterAttribute
    {
        /// <summary>
        /// Called by the MVC framework before the action method executes.
        /// </summary>
        /// <param name="filterContext">The filter contexts.</param>
        public override void OnActionExecuting(ActionExecutingContext filterContext)
        {
            // Setting Result short-circuits the action, so nothing after this filter runs for a
            // duplicate login.
            if (LogonTracking.IsDuplicate())
                filterContext.Result = new RedirectResult("~/Account/LogOff?dup=1");
        }
    }
}
