/*
 * Five placeholder colours numbered 0 to 4; an unset value is Green.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public enum PlaceholderColour
    {
        Green = 0,
        Blue = 1,
        Orange = 2,
        Purple = 3,
        Cyan = 4,
    }
}
