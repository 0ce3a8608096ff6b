/*
 * Provider categories numbered 0 to 5, where All is the zero default.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum ProviderType
    {
        All = 0,
        Delivery = 1,
        Submission = 2,
        State = 3,
        Action = 4,
        Escalation = 5
    }

}
