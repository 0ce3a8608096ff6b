/*
 * Holds the result of a login attempt, with user details, token, login time and server version.
 */
using System;

namespace Talrarix.Model
{
    public class LoginResponse
    {
        public Guid UserGuid { get; set; }
        public string UserName { get; set; }
        /// <summary>
        /// Derived rather than stored: a response whose UserGuid is left as Guid.Empty reports
        /// failure.
        /// </summary>
        public bool IsSuccessful { get { return UserGuid != Guid.Empty; } }
        public bool IsUnauthorised { get; set; }
        public bool LicenceKeyNotFound { get; set; }
        public string ProduceVersion { get; set; }
        public string AuthorizationToken { get; set; }
        public DateTime LoginTimeUtc { get; set; }
    }
}
