using System;
using System.Threading.Tasks;

namespace Cybevex.Extension.IdentityExtension
{
    /// <summary>
    /// Provides base implementation for a forms based identity extension
    /// </summary>
    public abstract class FormsIdentityExtension : IdentityExtension
    {
        /// <summary>
        /// Generate a re-direct to an authentication screen or something similar
        /// </summary>
        public override Task<ResponseDetails> ProcessUnauthenticatedResponseAsync()
        {
            return Task.FromResult(new ResponseDetails());
        }

        /// <summary>
        /// Ensure the user name and password are valid
        /// </summary>
        public virtual async Task<bool> ValidateUserAsync(string username, string password)
        {
            // The default calls ValidateAndGetUserAsync, which by default calls back here, so a
            // subclass must override at least one of the two.
            return (await ValidateAndGetUserAsync(username, password) != Guid.Empty);
        }

        /// <summary>
        /// Ensure the user name and password are valid and returns the user GUID
        /// </summary>
        public virtual async Task<Guid> ValidateAndGetUserAsync(string username, string password)
        {
            // The user lookup uses the formatted name, so FormatUserName must match how users are
            // stored.
            if (await ValidateUserAsync(username, password))
            {
                var user = Cybevex.Controller.UserController.FindUserByUsername(FormatUserName(username));
                if (user == null)
                {
                    // Passing validation with no stored user is an error rather than a failure
                    // result.
                    throw new Exception("Validated forms user can not be found");
                }

                return user.UserGuid;
            }

            // Guid.Empty means the credentials were rejected.
            return Guid.Empty;
        }

        /// <summary>
        /// Apply formatting to the user name
        /// </summary>
        public virtual string FormatUserName(string username)
        {
            // By default the name is returned unchanged.
            return username;
        }
    }
}
