/*
 * Reads a user's Guid from the principal's identity name; a non-Guid name throws.
 */
using System;
using System.Security.Principal;

namespace Cybevex.ApiControllers.Common
{
    public static class GenericExtensions
    {
        public static Guid UserGuid(this IPrincipal user)
        {
            return new Guid(user.Identity.Name);
        }
    }
}
