/*
 * Outcomes an extension reports from ProcessRequestAsync; Continue is the default.
 */
namespace Cybevex.Extension.IdentityExtension
{
    public enum RequestAction
    {
        Continue,
        Handled,
        Redirect,
        Unauthorized
    }
}
