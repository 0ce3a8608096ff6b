namespace Cybevex.Extension.CustomQuestion
{
    /// <summary>
    /// The kind of value for <c>AvailableInput</c>
    /// </summary>
    public enum ValueTypes
    {
        /// <summary>
        /// The Any.
        /// </summary>
        Any,
        /// <summary>
        /// The Boolean.
        /// </summary>
        Boolean,
        /// <summary>
        /// The Enum
        /// </summary>
        Enum
    }
}
