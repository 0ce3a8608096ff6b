/*
 * Element data types in which only etypeNone is explicit; the rest follow implicitly as 1 to 5.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum ElementTypeEnum
    {
        etypeNone = 0,
        etypeNumber,
        etypeBoolean,
        etypeDate,
        etypeString,
        etypeFloat
    }
}
