/*
 * Ends the caller's session, reached through either the admin or the client logoff route.
 */
using Cybevex.Controller;
using System.Web.Http;

namespace Cybevex.ApiControllers.Common
{
    [RoutePrefix("api/v1")]
    public class AdminClientLogoffController : ApiController
    {
        /// <summary>
        /// Logoff user
        /// </summary>
        [HttpPost, Route("admin/logoff"), Route("client/logoff")]
        public IHttpActionResult Logoff()
        {
            // An absent or unparsable token gives Guid.Empty, which is still passed to Delete.
            UserSessionController.Delete(BearerTokenAuthorizeAttribute.GetSessionGuid(Request));
            return Ok();
        }
    }
}
