/*
 * License kinds with explicit values: the four error-like states are negative, Invalid is 0 and so
 * the default, and the remaining kinds run from 1 to 6.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum LicenseType
    {
        NotAuthorised = -4,
        InvalidNewSiteOnly = -3,
        TenancyKeyInvalid = -2,
        Expired = -1,
        Invalid = 0,
        Standard = 1,
        Transactional = 2,
        Demo = 3,
        Test = 4,
        UL2018Plus = 5,
        AdvTrial15Day = 6
    }
}
