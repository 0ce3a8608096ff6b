/*
 * Checks a username and password against the user records of the requested business unit,
 * returning the user's GUID on success and Guid.Empty on any failure.
 */
using System;
using System.Threading.Tasks;
using Cybevex.Extension.IdentityExtension;
using Cybevex.Controller;

namespace Cybevex.Extension.IdentityBuiltin
{
    public class TalrarixFormsIdentity : FormsIdentityExtension
    {
        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity()
        {
            Id = new System.Guid("A827690A-C4FE-4812-B862-19B4BBBDFAEC"),
            Name = "Forms"
        };

        public override bool EnablePasswordReset
        {
            get
            {
                return true;
            }
        }

        public override Task<Guid> ValidateAndGetUserAsync(string username, string password)
        {
            var user = UserController.FindUserByUsername(RequestedBusinessUnit(), username);

            // Rejects users that are missing, disabled or still locked, or whose id is not
            // positive, before the password is checked; a lock time at or before now no longer
            // blocks sign-in.
            if (user == null
                || user.IsDisabled || (user.LockedUntilUtc != null && user.LockedUntilUtc > DateTime.UtcNow)
                || user.UserId <= 0)
            {
                return Task.FromResult(Guid.Empty);
            }

            return Task.FromResult(UserController.ConfirmPasswordMatch(user, password) ? user.UserGuid : Guid.Empty);
        }
    }
}
