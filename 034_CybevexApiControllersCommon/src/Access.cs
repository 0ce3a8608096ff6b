namespace Cybevex.ApiControllers.Common
{
    /// <summary>
    /// HTTP access type
    /// </summary>
    public enum Access
    {
        /// <summary>
        /// Get
        /// </summary>
        Get = 1,

        /// <summary>
        /// Patch
        /// </summary>
        Patch = 2,

        /// <summary>
        /// Post
        /// </summary>
        Post = 3,

        /// <summary>
        /// Delete
        /// </summary>
        Delete = 4
    }
}
