using System;

namespace Cybevex.Model
{
    /// <summary>
    /// A lower number means more severe: Errored is 1, Warning 2, Information 3 and Debug 4.
    /// </summary>
    [Serializable]
    public enum EventLevel
    {
        Information = 3,
        Warning = 2,
        Errored = 1,
        Debug = 4
    }
}
