/*
 * Enumerates the ways a connector can authenticate.
 */
namespace Cybevex.Extension.Datasource
{
    public enum AuthenticationMode
    {
        None = 0,
        /// <summary>
        /// Value 1 is skipped, so Windows is 3 and AccessToken is 4.
        /// </summary>
        UserNameAndPassword = 2,
        Windows,
        AccessToken
    }
}
