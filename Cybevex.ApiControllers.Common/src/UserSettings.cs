/*
 * Static helpers over the current claims principal: ids, role checks, login and guest state, and
 * the business unit's tenant key.
 */
using Cybevex.Controller;
using Cybevex.Model;
using System;
using System.Security.Claims;

namespace Cybevex.ApiControllers.Common
{
    public class UserSettings
    {
        private UserSettings()
        { }

        public static Guid BusinessUnit
        {
            get
            {
                // Throws if no BusinessUnit claim exists, since FindFirst then returns null.
                return new Guid(ClaimsPrincipal.Current.FindFirst("BusinessUnit").Value);
            }
        }

        public static Guid UserGuid
        {
            get
            {
                return new Guid(ClaimsPrincipal.Current.FindFirst(System.Security.Claims.ClaimTypes.NameIdentifier).Value);
            }
        }

        public static bool HasAccess(Permissions area)
        {
            // Matches the enum's name text, not its number, and ignores HasRole claims from other
            // issuers.
            return ClaimsPrincipal.Current.HasClaim(c => c.Issuer == "Talrarix" && c.Type == "HasRole" && c.Value == area.ToString());
        }
        
        public static bool IsLoggedIn
        {
            get
            {
                // Only a BusinessUnit claim issued by "Talrarix" counts as being logged in.
                return ClaimsPrincipal.Current.HasClaim(c => c.Issuer == "Talrarix" && c.Type == "BusinessUnit");
            }
        }
        
        public static bool IsGuest
        {
            get
            {
                // Any IsGuest claim, from any issuer and with any value, marks the user as guest.
                return ClaimsPrincipal.Current.HasClaim(c => c.Type == "IsGuest");
            }
        }

        public static byte[] TenantKey
        {
            get
            {
                // Throws like BusinessUnit when the claim is absent.
                return BusinessUnitController.GetTenantKey(BusinessUnit);
            }
        }
    }
}
