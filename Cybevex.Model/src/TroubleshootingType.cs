/*
 * A [Flags] set of options on powers of two, where FullMessages|HideVariables is 5 and
 * NoTroubleshooting is 0, setting no bit.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    [Flags]
    public enum TroubleshootingType
    {
        NoTroubleshooting = 0,
        FullMessages = 1,
        HalfMessages = 2,
        HideVariables = 4,
        HideDatasourceData = 8
    }
}
