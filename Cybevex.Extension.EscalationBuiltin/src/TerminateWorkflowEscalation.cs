/*
 * Aborts each state that TaskListStateService reports as an active parallel state of the current
 * workflow state, and it takes no inputs. Each abort uses the business unit's tenant key. Any
 * exception is returned as a faulted task, and aborts made before it are not undone here.
 */
using Cybevex.Data.Service;
using Cybevex.Extension.Escalation;
using Cybevex.QAWizard;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Cybevex.Extension.EscalationBuiltin
{
    public class TerminateWorkflowEscalation : EscalationExtension
    {

        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity
        {
            Id = new Guid("7d17ea13-fa90-47c1-a930-f44c4869aa76"),
            Name = "Terminate Workflow"
        };

        public override List<AvailableInput> GetAvailableInputs()
        {
            return new List<AvailableInput>();
        }

        /// <summary>
        /// Recurring runs are not reported as supported.
        /// </summary>
        public override bool SupportsRecurring()
        {
            return false;
        }

        public override Task RunAsync(EscalationProperties properties)
        {
            try
            {
                var taskListStateService = new TaskListStateService();
                var currentState = taskListStateService.ActiveParallelStates(properties.Context.CurrentStateGuid);
                foreach (var state in currentState)
                {
                    // The tenant key is looked up again for every state aborted.
                    taskListStateService.AbortTask(state.TaskListStateId, Controller.BusinessUnitController.GetTenantKey(properties.Context.BusinessUnitGuid));
                }
            }
            catch (Exception ex)
            {
                return Task.FromException(ex);
            }
            return Task.FromResult(0);
        }
    }
}
