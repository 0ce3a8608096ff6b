/*
 * Tenant kinds numbered 0 to 4, with None as the zero default.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum TenantType
    {
        None = 0,
        Demo = 1,
        Partner = 2,
        Monthly = 3,
        Yearly = 4
    }
}
