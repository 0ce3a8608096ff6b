/*
 * A [Flags] set on powers of two, so Insert|Repeat is 5, while Unknown is 0 and sets no bit.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    [Flags]
    public enum PlaceholderPurpose
    {
        Unknown = 0,
        Insert = 1,
        Range = 2,
        Repeat = 4
    }
}
