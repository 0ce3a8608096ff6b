/*
 * Outcomes an extension reports for an unauthenticated response; Continue is the default.
 */
namespace Cybevex.Extension.IdentityExtension
{
    public enum ResponseAction
    {
        Continue,
        Redirect,
        Unauthorized
    }
}
