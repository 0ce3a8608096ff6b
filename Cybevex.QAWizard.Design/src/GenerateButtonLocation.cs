using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Zero is the default, so an unset or missing value imports as bottom middle.
    /// </summary>
    [Serializable]
    /// <summary>
    /// Where to display the generate buttons.
    /// </summary>
    public enum GenerateButtonLocation
    {
        BottomMiddle_Default = 0,
        TopRight = 1,
        Both = 2
    }
}
