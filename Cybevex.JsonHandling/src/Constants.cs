/*
 * Shared path markers for array segments, scalar text nodes and the root.
 */
namespace Cybevex.JsonHandling
{
    public static class Constants
    {
        public const string ArrayIndicator = "[]";
        public const string TextNode = "text()";

        public const string RootObject = "$";
    }
}
