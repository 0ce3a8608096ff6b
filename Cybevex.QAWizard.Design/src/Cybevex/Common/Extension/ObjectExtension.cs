namespace Cybevex.Common.Extension
{
    /// <summary>
    /// Null test in extension form, as the design controller writes it.
    /// </summary>
    public static class ObjectExtension
    {
        public static bool IsNotNull(this object value)
        {
            return value != null;
        }
    }
}
