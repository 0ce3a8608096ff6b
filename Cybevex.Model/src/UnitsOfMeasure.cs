/*
 * Units run 0 to 5 by position; Automatic is -1.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum UnitsOfMeasure
    {
        Inches,
        Centimeters,
        Millimeters,
        Points,
        Picas,
        Pixels,
        Automatic = -1
    }
}
