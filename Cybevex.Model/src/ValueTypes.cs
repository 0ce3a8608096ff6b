/*
 * Value kinds with explicit codes 0 to 3, Any being the zero default.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum ValueTypes
    {
        Any = 0,
        Boolean = 1,
        Enum = 2,
        Document = 3
    }
}
