/*
 * Routing source kinds, explicitly numbered 0 to 5; DataQuestion is 0 and so the default.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum RoutingSourceType
    {
        DataQuestion = 0,
        AnswerValue = 1,
        FixedValue = 2,
        Input = 3,
        Output = 4,
        Repeater = 5
    }
}
