/*
 * Validation rule kinds numbered implicitly, with Compare as 0, the default.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum ValidationRuleType
    {
        Compare,
        FieldLength,
        RegularExpression,
        Mandatory
    }
}
