/*
 * Three default value kinds with fixed values: None 0, Index 1 and Value 2.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum DefaultValueType
    {
        None = 0,
        Index = 1,
        Value = 2
    }
}
