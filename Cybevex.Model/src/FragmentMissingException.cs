using System;

namespace Cybevex.Model
{
    /// <summary>
    /// Raised when a project refers to a fragment project that cannot be found.
    /// </summary>
    [Serializable]
    public class FragmentMissingException : Exception
    {
    }
}
