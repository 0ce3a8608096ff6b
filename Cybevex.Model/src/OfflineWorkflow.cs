using System;

namespace Cybevex.Model
{
    /// <summary>
    /// The workflow step of a form that a device answers offline (WorkflowViewModel.OfflineWorkflow).
    /// </summary>
    [Serializable]
    public class OfflineWorkflow
    {
    }
}
