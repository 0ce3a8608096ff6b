using System.Threading.Tasks;
using Microsoft.Owin;

namespace Talrarix.MvcControllers.Middleware
{
    /// <summary>
    /// Behind a proxy or load balancer, takes the client's scheme and host from X-Forwarded-Proto and
    /// X-Forwarded-Host (the first value of each), so later steps build addresses the client can use.
    /// </summary>
    public class ForwardedHeadersMiddleware : OwinMiddleware
    {
        public ForwardedHeadersMiddleware(OwinMiddleware next) : base(next)
        {
        }

        public override Task Invoke(IOwinContext context)
        {
            string proto = context.Request.Headers.GetCommaSeparatedValues("X-Forwarded-Proto")?[0];
            if (!string.IsNullOrEmpty(proto))
            {
                context.Request.Scheme = proto.Trim();
            }

            string host = context.Request.Headers.GetCommaSeparatedValues("X-Forwarded-Host")?[0];
            if (!string.IsNullOrEmpty(host))
            {
                context.Request.Host = new HostString(host.Trim());
            }

            return Next.Invoke(context);
        }
    }
}
