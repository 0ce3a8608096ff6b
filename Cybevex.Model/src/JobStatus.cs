using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum JobStatus
    {
        /// <summary>
        /// Zero default means a job that was never queued.
        /// </summary>
        None,
        Queued,
        Started,
        Paused,
        Cancelled,
        Completed,
        Failed,
        Previewed,
        WorkflowStep,
        FailedWorkflowValidation,
        RunActionButtonFail,
        RunActionButton,
        Notified = 12,
        /// <summary>
        /// Success states the client API reports as "succeeded" besides Completed.
        /// </summary>
        OutcomeSucceeded = 20,
        UploadSucceeded = 21
    }
}
