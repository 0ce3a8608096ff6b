namespace Talrarix.Model.Apis
{
    /// <summary>
    /// User name and password posted to log in.
    /// </summary>
    public class Login
    {
        public string UserName { get; set; }
        public string Password { get; set; }
        /// <summary>
        /// Hours until the session token expires (optional).
        /// </summary>
        public int? TokenExpiryHours { get; set; }
    }
}
