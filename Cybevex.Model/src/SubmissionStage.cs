/*
 * Submission stages valued 1 to 3, with Finish listed last but valued 0, making it the default.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum SubmissionStage
    {
        Submit = 1,
        DocumentGeneration = 2,
        WorkflowAssignment = 3,
        Finish = 0
    }
}
