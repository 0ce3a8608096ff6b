/*
 * Thirteen comparison operators with fixed values 0 to 12, where None is 0 and therefore the
 * default; the values are explicit, so stored integers keep their meaning if members move.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum ComparisonType
    {
        None = 0,
        Equals = 1,
        BeginsWith = 2,
        EndsWith = 3,
        Contains = 4,
        GreaterThan = 5,
        GreaterThanOrEquals = 6,
        LessThan = 7,
        LessThanOrEquals = 8,
        NotEqualTo = 9,
        NotContain = 10,
        ContainedIn = 11,
        NotContainedIn = 12
    };
}
