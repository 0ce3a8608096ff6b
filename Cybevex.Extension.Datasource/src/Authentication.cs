/*
 * Holds credentials, an access token and the chosen AuthenticationMode, all passed together to
 * connector calls.
 */
namespace Cybevex.Extension.Datasource
{
    public class Authentication
	{
        public string Username { get; set; }

        public string Password { get; set; }

        public string Token { get; set; }

        public AuthenticationMode Mode { get; set; }
    }
}
