/*
 * Message severities numbered from 1, so the default 0 matches no member, and Fatal sits at 7
 * rather than next to Error.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum MessageLevel
    {
        Error = 1,
        Warning = 2,
        Info = 3,
        AttemptError = 4,
        AttemptWarning = 5,
        AttemptInfo = 6,
        Fatal = 7
    }
}
