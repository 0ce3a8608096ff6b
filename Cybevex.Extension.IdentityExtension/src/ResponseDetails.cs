/*
 * Result of ProcessUnauthenticatedResponseAsync: the action, plus an optional redirect URL and
 * login identity.
 */
using System.Security.Claims;

namespace Cybevex.Extension.IdentityExtension
{
    public class ResponseDetails
    {
        public ResponseAction ResponseAction { get; set; }
        public string RedirectUrl { get; set; }
        public ClaimsIdentity LoginIdentity { get; set; }
    }
}
