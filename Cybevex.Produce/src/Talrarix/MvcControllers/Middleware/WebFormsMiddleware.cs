using System.Threading;
using System.Threading.Tasks;
using System.Web;
using Microsoft.Owin;

namespace Talrarix.MvcControllers.Middleware
{
    /// <summary>
    /// Runs last: gives the user the OWIN sign-in found to the ASP.NET request and thread, so Web Forms
    /// pages, web services and code reading ClaimsPrincipal.Current see the same user as MVC.
    /// </summary>
    public class WebFormsMiddleware : OwinMiddleware
    {
        public WebFormsMiddleware(OwinMiddleware next) : base(next)
        {
        }

        public override Task Invoke(IOwinContext context)
        {
            var user = context.Request.User;
            HttpContextBase httpContext = context.Get<HttpContextBase>(typeof(HttpContextBase).FullName);
            if (user != null && httpContext != null)
            {
                httpContext.User = user;
                Thread.CurrentPrincipal = user;
            }

            return Next.Invoke(context);
        }
    }
}
