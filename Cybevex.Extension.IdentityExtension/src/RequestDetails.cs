/*
 * Result of ProcessRequestAsync: the action, plus an optional redirect URL and login identity.
 */
using System.Security.Claims;

namespace Cybevex.Extension.IdentityExtension
{
    public class RequestDetails
    {
        public RequestAction RequestAction { get; set; }
        public string RedirectUrl { get; set; }
        public ClaimsIdentity LoginIdentity { get; set; }
    }
}
