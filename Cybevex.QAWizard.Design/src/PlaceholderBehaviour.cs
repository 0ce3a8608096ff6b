/*
 * Placeholder behaviours numbered 0 to 4; an unset value means Default.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public enum PlaceholderBehaviour
    {
        Default = 0,
        SetStyle = 1,
        InsertTagValue = 2,
        InsertCheckbox = 3,
        InsertDisplayText = 4,
    }
}
