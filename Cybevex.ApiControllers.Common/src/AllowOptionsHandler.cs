/*
 * Passes every request down the pipeline and replaces a 405 reply to an OPTIONS request with an
 * empty 200 OK.
 */
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace Cybevex.ApiControllers.Common
{
    public class AllowOptionsHandler : DelegatingHandler
    {
        protected async override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            HttpResponseMessage response = await base.SendAsync(request, cancellationToken);

            if (request.Method == HttpMethod.Options && response.StatusCode == System.Net.HttpStatusCode.MethodNotAllowed)
            {
                // The 405 reply's content and headers are dropped; all other responses pass
                // through unchanged.
                response = new HttpResponseMessage(System.Net.HttpStatusCode.OK);
            }

            return response;
        }
    }
}
