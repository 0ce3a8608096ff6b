/*
 * Escalation timing kinds whose units are not in size order: Days 0, Mins 2 and Hours 3.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum EscalationInitialisationType
    {
        Days = 0,
        QuestionReference = 1,
        Mins = 2,
        Hours = 3
    }
}
