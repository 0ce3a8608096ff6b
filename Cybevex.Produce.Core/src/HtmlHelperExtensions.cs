using System.Linq;
using System.Web.Mvc;
using System.Web.Routing;
using System.Net;

namespace Cybevex.Produce
{
    /// <summary>
    /// Extension Methods for producing MVC HTML strings.
    /// </summary>
    public static class HtmlHelperExtensions
    {
        /// <summary>
        /// Return the string from a value provider for a key.
        /// </summary>
        /// <param name="provider">The value provider.</param>
        /// <param name="key">The key to get the value for.</param>
        /// <returns>The attempted value for the key.</returns>
        public static string GetString(this IValueProvider provider, string key)
        {
            // GetValue returns null for a missing key, so the null check keeps absent keys from
            // throwing.
            var result = provider.GetValue(key);
            return result == null ? null : result.AttemptedValue;
        }

        /// <summary>
        /// Returns an error string based on a validation message.
        /// </summary>
        /// <param name="help">The help instance.</param>
        /// <param name="value">The error message to be shown.</param>
        /// <param name="focusId">The id of the element to focus - focus the parent if not specified.</param>
        /// <param name="selfFocus">Determines if the focus element is the parent of this element.</param>
        /// <returns>An HTML string for the validation.</returns>
        public static MvcHtmlString DisplayValidation(this HtmlHelper help, string value, string focusId = null, bool selfFocus = false)
        {
            // Empty or null messages render nothing; callers get null rather than an empty span.
            if (!string.IsNullOrEmpty(value))
            {
                string id = "";
                string focus = "";
                if (!string.IsNullOrEmpty(focusId))
                {
                    // With selfFocus the span itself takes the focus id and tabindex 0 so it can
                    // receive focus.
                    if (selfFocus)
                    {
                        id = " id=\"" + focusId + "\" tabindex=\"0\"";
                    }
                    else
                    {
                        // Otherwise the span gets a prefixed id, e.g. focusId "name" gives
                        // "error_name", so it does not clash with the focused element.
                        id = " id=\"error_" + focusId + "\"";
                    }

                    focus = " data-focus=\"" + focusId + "\"";
                }

                // Only the message is HTML encoded; focusId goes into attributes as given, so it
                // must not contain quotes.
                return new MvcHtmlString(string.Format("<span class=\"wrn\"{1}{2}> {0}</span>", WebUtility.HtmlEncode(value), id, focus));
            }

            return null;
        }
    }

}
