/*
 * Button sizes with explicit values; Medium is 0, so default(ButtonSize) is Medium.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum ButtonSize
    {
        Medium = 0,
        Small = 1,
        Wide = 2,
        Large = 3
    };
}
