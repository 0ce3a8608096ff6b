/*
 * Four completion states with fixed values, from Started 0, the default, to Completed 3.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum CompletionState
    {
        Started = 0,
        Abandoned = 1,
        WorkflowStateCompleted = 2,
        Completed = 3
    }
}
