/*
 * Reasons a password fails validation, numbered implicitly from None as 0, the default.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum PasswordValidationError
    {
        None,
        MinimumLength,
        ComplexPassword,
        PasswordHistory,
        DisallowCommonPwd
    }
}
