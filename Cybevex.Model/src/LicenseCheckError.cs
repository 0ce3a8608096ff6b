/*
 * Outcomes of a license check, numbered implicitly; None is 0 and therefore the default.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum LicenseCheckError
    {
        None,
        LicenseExpired,
        AnonymousProjectLicensesExceedsLimit,
        InternalProjectLicensesExceedsLimit
    }
}
