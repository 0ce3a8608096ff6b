using System.Web;
using System.Web.Mvc;
using Talrarix.MvcControllers;

namespace Cybevex.Produce
{
    /// <summary>
    /// Redirects a user to a login page if they are logged in under an ad hoc limited user account
    /// </summary>
    public class AdHocLoginCheckAttribute : ActionFilterAttribute
    {
        /// <summary>
        /// Called by the MVC framework before the action method executes.
        /// </summary>
        /// <param name="filterContext">The filter contexts.</param>

        public override void OnActionExecuting(ActionExecutingContext filterContext)
        {
            //Only redirect temporary and guest users
            if (UserSettings.IsTemporaryUser || UserSettings.IsGuest)
            {
                // Only a request that names an answer file is checked; without the parameter,
                // temporary and guest users pass through.
                if (!string.IsNullOrEmpty(filterContext.HttpContext.Request.QueryString["AnswerFileId"]))
                {
                    // int.Parse throws on a non-numeric or overflowing value, so a malformed
                    // AnswerFileId fails the request instead of redirecting.
                    int answerFileId = int.Parse(filterContext.HttpContext.Request.QueryString["AnswerFileId"]);

                    // A user with no current answer file is treated the same as one asking for
                    // another user's file.
                    if (!UserSettings.CurrentAnswerFileId.HasValue || UserSettings.CurrentAnswerFileId != answerFileId)
                    {
                        string url = string.Format("{0}Account/TempLogin?lo=1", ApplicationSettings.ProduceUrl);

                        // The redirect is returned as a script result rather than a
                        // RedirectResult, and replaces the action.
                        filterContext.Result = ApplicationSettings.RedirectScript(url, string.Empty);
                    }
                }
            }
        }
    }
}
