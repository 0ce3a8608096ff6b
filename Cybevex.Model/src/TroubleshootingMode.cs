/*
 * Wraps a TroubleshootingType flags value, fixed at construction, and reads each troubleshooting
 * option from its bits.
 */
using System;

namespace Cybevex.Model
{
    /// <summary>
    /// The troubleshooting settings of a published project group, read from its
    /// <see cref="TroubleshootingType"/> flags.
    /// </summary>
    [Serializable]
    public class TroubleshootingMode
    {
        public TroubleshootingMode(TroubleshootingType type)
        {
            Type = type;
        }

        public TroubleshootingType Type { get; private set; }

        public bool HasTroubleshooting
        {
            get { return Type != TroubleshootingType.NoTroubleshooting; }
        }

        public bool FullMessages
        {
            // True only when every bit of FullMessages is set in Type.
            get { return (Type & TroubleshootingType.FullMessages) == TroubleshootingType.FullMessages; }
        }

        public bool ShowVariables
        {
            // The hide flag inverts the option: a set HideVariables bit turns it off, and with
            // NoTroubleshooting it is false whatever the other bits are.
            get { return HasTroubleshooting && (Type & TroubleshootingType.HideVariables) == 0; }
        }

        public bool ShowDatasourceData
        {
            get { return HasTroubleshooting && (Type & TroubleshootingType.HideDatasourceData) == 0; }
        }
    }
}
