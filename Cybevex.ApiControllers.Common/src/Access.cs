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
        Delete = 4,

        /// <summary>
        /// The controllers' own check kinds. Each has its own value, since the controllers
        /// tell them apart (e.g. creation from update).
        /// </summary>
        Read, Create, Update, Write, Edit, View, Add, Remove, Change,
        ViewGroup, ModifyGroup, UpdateGroup, DeleteGroup, ViewRole, ModifyRole, UpdateRole, DeleteRole
    }
}
