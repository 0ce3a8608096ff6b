/*
 * Modes number 0 to 5; Standard is the zero default.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum WizardDisplayMode
    {
        Standard,
        Wizard,
        Portal,
        PortalSave,
        External = 4,
        InPageLookup = 5
    }
}
