/*
 * Four clause kinds with fixed values; AllOf, valued 0, is the default.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum ClauseType
    {
        AllOf = 0,
        AnyOf = 1,
        Comparison = 2,
        Basic = 3 // Function of AllOf
    }
}
