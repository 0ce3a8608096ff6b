namespace Talrarix.Messages
{
    /// <summary>
    /// Handles how to insert the sync item.
    /// </summary>
    public enum SyncItemInsertionMode
    {
        /// <summary>
        /// The item gets inserted at the top of the recently added list.
        /// </summary>
        Insert,

        /// <summary>
        /// The item gets appended into the existing list.
        /// </summary>
        Append,

        /// <summary>
        /// The item gets inserted at the end of it's type.
        /// </summary>
        AppendEndOfType
    }

    /// <summary>
    /// Indicates the direction of movement between pages.
    /// </summary>
    public enum MoveDirection
    {
        /// <summary>
        /// Indicates Forward movements should be performed.
        /// </summary>
        Forward,

        /// <summary>
        /// Indicates Backward movements should be performed.
        /// </summary>
        Backward,
    }

    /// <summary>
    /// Indicates How the movement between
    /// the pages should take place.
    /// </summary>
    public enum MoveType
    {
        /// <summary>
        /// Indicates that the move is relative to the current page.
        /// </summary>
        Relative,

        /// <summary>
        /// Indicates that the move is to an absolute position.
        /// </summary>
        Absolute,
    }
}
