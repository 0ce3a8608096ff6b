using System;

namespace Cybevex.Model
{
    /// <summary>
    /// A lower number means more severe: Errored is 1, Warning 2 and Information 3.
    /// </summary>
    [Serializable]
    public enum EventLevel
    {
        Information = 3,
        Warning = 2,
        Errored = 1
    }
}
