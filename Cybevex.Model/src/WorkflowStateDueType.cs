/*
 * Due types for a workflow state: None, which is 0 and the default, then Days and
 * QuestionReference.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum WorkflowStateDueType
    {
        None = 0,
        Days = 1,
        QuestionReference = 2
    }
}
