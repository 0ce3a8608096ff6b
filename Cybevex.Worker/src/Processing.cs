/*
 * Runs one wizard job: a Processing instance holds the wizard session, job and log identifiers and
 * generation flags, and GenerateDocumentAsync either stops at a failed workflow check, records a
 * parallel workflow step, or hands the wizard to Worker.ProcessJobViaWizardAsync. RunTaskImmediate
 * awaits that path, while RunTaskParallel starts it without waiting. RunActionsAsync finds an
 * action-button question and runs its Submit actions. It then generates with GenType set to
 * RunActionButton, runs the DocumentGeneration and Finish stages, and combines the action outcomes
 * into one result. It stores the question's actions in the shared Actions property, which
 * BuildResults also reads.
 */
using Cybevex.Common;
using Cybevex.Controller;
using Cybevex.Data.Service;
using Cybevex.Generation;
using Cybevex.Model;
using Cybevex.Model.Api;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;
using Action = Cybevex.QAWizard.Action;
using RunActionButtonQuestion = Cybevex.QAWizard.RunActionButtonQuestion;

namespace Cybevex.Worker
{
  /// <summary>
  /// Represents a submission or generation job
  /// </summary>
  public class Processing
  {
    public WizardSession Wizard { get; set; }
    public Guid JobGuid { get; set; }
    public Guid LogGuid { get; set; }
    public GenerationType GenType { get; set; }
    public bool RunProviders { get; set; }
    public bool SerializeWizard { get; set; }
    public bool ValidateWorkflow { get; set; }
    public List<Action> Actions { get; set; }
    /// <summary>
    /// Copied into GenerationOptions just before generation, so logging is on unless a caller turns
    /// it off.
    /// </summary>
    public bool LogGeneration { get; set; } = true;
    /// <summary>
    /// Only RunActionsAsync reads this property; GenerateDocumentAsync uses the location it is
    /// passed.
    /// </summary>
    public (decimal? longitude, decimal? latitude) Location { get; set; }

    public async Task RunTaskImmediate((decimal? longitude, decimal? latitude) location)
    {
      await GenerateDocumentAsync(location);
    }

    public void RunTaskParallel((decimal? longitude, decimal? latitude) location)
    {
      // The tuple is a value type, so the lambda captures its own copy of the argument.
      var locationCopy = location;
      // The returned task is not awaited, so the caller returns before generation ends and never
      // sees its exceptions.
      Task.Run(async () => await GenerateDocumentAsync(locationCopy));
    }

    public async Task GenerateDocumentAsync((decimal? longitude, decimal? latitude) location)
    {
      var worker = new Worker();
      var options = new GenerationOptions();

      // The in-progress answer file is deleted only for Completion generation; every other
      // generation type keeps it.
      if (Wizard.InProgressAnswerFileGuid != Guid.Empty)
      {
        // Clear file 
        if (GenType == GenerationType.Completion)
        {
          AnswerFileController.Delete(Wizard.InProgressAnswerFileGuid);
        }
      }

      if (Wizard.Workflow.WorkflowModel.HasWorkflow)
      {
        // A failed check queues the job as FailedWorkflowValidation and returns without
        // generating. If a task exists, the task also records the error and the current answers.
        if (ValidateWorkflow && !Wizard.Workflow.IsValid(Wizard))
        {
          JobController.Queue(JobGuid, Wizard.UserGuid, Wizard.ProjectGroupGuid, LogGuid, JobStatus.FailedWorkflowValidation);
          if (Wizard.Workflow.TaskListStateGuid != Guid.Empty)
          {
            var taskStateService = new TaskListStateService();
            var tenantKey = BusinessUnitController.GetBusinessUnit(Wizard.BusinessUnitGuid).TenantKey;
            var task = taskStateService.GetTaskListState(Wizard.Workflow.TaskListStateGuid, tenantKey);
            // The prefix is added on each failure, so repeated failures stack it in front of the
            // existing comment.
            task.Comment = "WORKFLOW TRANSITION ERROR " + task.Comment;
            task.DateUpdatedUtc = DateTime.UtcNow;
            var format = Generation.WorkflowGeneration.FindAnswerFileFormat(task.StateGuid, task.TaskListStateId);
            // The answers are serialized in the answer file format found for the task's state.
            task.AnswerFileXml = Wizard.WizardToXml(format).ToString();
            taskStateService.Update(task, tenantKey);
          }

          return;
        }

        //If we're in a parallel section, and we've selected something outside the parallel section I need to look to see if we're the last task
        if (Wizard.Workflow.CurrentState.WorkflowStateModel.ParallelSectionGuid != Guid.Empty
          && Wizard.Workflow.NextSelectedState != null
          && Wizard.Workflow.NextSelectedState.WorkflowStateModel.ParallelSectionGuid !=
            Wizard.Workflow.CurrentState.WorkflowStateModel.ParallelSectionGuid
          && !Wizard.Workflow.WorkflowModel.IsEnteringParallel(Wizard.Workflow.CurrentState.WorkflowStateModel,
          Wizard.Workflow.NextSelectedState.WorkflowStateModel))
        {
          // This block runs only when the current state is in a parallel section, the selected
          // next state is outside that section, and the move does not enter another parallel
          // section.
          var taskStateService = new TaskListStateService();
          // A transition from the current state to the selected state must exist; the transition's
          // PriorityExit flag decides between ending the other branches and waiting for them.
          if (Wizard.Workflow.CurrentState.Transitions.Find(t => t.StateId == Wizard.Workflow.NextSelectedState.Id).StateTransitionModel.PriorityExit)
          {
            var tenantKey = BusinessUnitController.GetTenantKey(Wizard.BusinessUnitGuid);
            // A priority exit aborts every other active task in the parallel section and clears
            // its recurrences, then generation continues below.
            foreach (var state in taskStateService.ActiveParallelStates(Wizard.Workflow.TaskListStateGuid))
            {
              if (state.TaskListStateId != Wizard.Workflow.TaskListStateGuid)
              {
                taskStateService.AbortTask(state.TaskListStateId, tenantKey);
                WorkflowEscalationService.ClearWorkflowRecurrences(state.TaskListStateId, false);
              }
            }
          }
          else if (taskStateService.ActiveParallelStates(Wizard.Workflow.TaskListStateGuid).Count != 1)
          {
            // If other branches are still active, this task only records a workflow step and
            // returns without generating. For example, with three branches this branch sees a
            // count of 3 and stops here. Once it is the only branch left, the count is 1 and it
            // goes on to generation.
            JobController.Queue(JobGuid, Wizard.UserGuid, Wizard.ProjectGroupGuid, LogGuid, JobStatus.WorkflowStep);
            Generation.WorkflowGeneration.UpdateTask(Wizard, DateTime.UtcNow);
            worker.StoreWizard(true, JobGuid, Wizard);
            JobController.UpdateStatus(JobGuid, JobStatus.WorkflowStep);
            ProjectLogController.Complete(LogGuid, Wizard.Messages, false, true, longitude: location.longitude, latitude: location.latitude, runId: Wizard.Variables.RunId);
            return;
          }
        }
      }

      options.LogGeneration = LogGeneration;
      options.RunProviders = RunProviders;
      // All flags that shape generation reach the worker through the options object and the
      // arguments passed here.
      await worker.ProcessJobViaWizardAsync(LogGuid, JobGuid, Wizard, options, GenType, false, SerializeWizard, location, Actions, Wizard.Messages);
    }

    /// <summary>
    /// Run all associated actions and return the result
    /// </summary>
    /// <param name="fragmentGuid"></param>
    /// <param name="objectId"></param>
    /// <param name="repeatPath"></param>
    /// <param name="logGuid"></param>
    /// <returns></returns>
    public async Task<RunActionButtonResult> RunActionsAsync(Guid fragmentGuid, Guid objectId, string repeatPath, Guid logGuid, bool serialiseResults)
    {
      RunActionButtonQuestion question;
      // A CurrentPageIndex of -1 means there is no current page, so the whole wizard is searched
      // by objectId alone.
      if (Wizard.CurrentPageIndex > -1)
      {
        var page = Wizard.Pages[Wizard.CurrentPageIndex];
        // The cast throws if the question found is not a RunActionButtonQuestion.
        question = (RunActionButtonQuestion)page.FindQuestionDeep(fragmentGuid, objectId, null);
      }
      else
      {
        question = (RunActionButtonQuestion)Wizard.FindQuestion(objectId, null);
      }

      if (question.LayoutRepeatParent != null)
      {
        var fragment = question.WizardFragment;
        // A path such as "0,2" splits into ["0","2"], which selects the button instance in that
        // repeat row.
        var repeatIndexes = repeatPath.Split(',');
        question = (RunActionButtonQuestion)fragment.GetRepeatPathNode(question, repeatIndexes);
      }

      var businessUnit = BusinessUnitController.GetBusinessUnit(Wizard.BusinessUnitGuid);
      var businessUnitId = businessUnit.IdentifyBusinessUnit;

      var taskGuid = Guid.Empty;
      var stateName = string.Empty;
      int answerFileId = -1;
      // The link carries either a task guid and state name, or an answer file id; the id stays -1
      // when neither case applies.
      if (Wizard.Workflow != null && Wizard.Workflow.TaskListStateGuid != Guid.Empty)
      {
        taskGuid = Wizard.Workflow.TaskListStateGuid;
        stateName = Wizard.Workflow.CurrentState.StateNameFormatted;
      }
      else if (Wizard.InProgressAnswerFileGuid != Guid.Empty)
      {
        var file = AnswerFileController.GetAnswerFile(Wizard.InProgressAnswerFileGuid, businessUnit.TenantKey);
        answerFileId = file.AnswerFileId;
      }

      var projectLink = new ProjectLink(GlobalOptionsController.GetProduceUrl(Wizard.BusinessUnitGuid, false, true), businessUnitId,
            Wizard.ProjectGroupGuid, Wizard.WizardModel.Name,
              taskGuid, stateName, answerFileId);

      // The question's actions replace Actions, so generation and BuildResults work on this
      // button's actions.
      Actions = question.Actions;
      await ActionRunner.ExecuteStageAsync(Actions, SubmissionStage.Submit, JobGuid, Wizard, null, projectLink);

      // Produce document if reqiured for actions
      GenType = GenerationType.RunActionButton;
      // Generation runs between the Submit and DocumentGeneration stages and uses the Location
      // property.
      await RunTaskImmediate(Location);

      await ActionRunner.ExecuteStageAsync(Actions, SubmissionStage.DocumentGeneration, JobGuid, Wizard, null, projectLink);
      await ActionRunner.ExecuteStageAsync(Actions, SubmissionStage.Finish, JobGuid, Wizard, null, projectLink);

      var actionButtonResult = new RunActionButtonResult();
      actionButtonResult.Result = ActionButtonResult(Actions);

      // When results are serialized, they go back to the caller as XML plus the fragment
      // properties; otherwise the result is stored on the question.
      if (serialiseResults)
      {
        actionButtonResult.XmlResult = BuildResults(actionButtonResult);
        actionButtonResult.Properties = question.WizardFragment.Properties.Select(prop => new KeyValuePair<string, string>(prop.Name, prop.Value)).ToList();
      }
      else
      {
        question.ActionResult = actionButtonResult.Result;
      }

      JobController.UpdateStatus(JobGuid, (actionButtonResult.Result == ActionResultType.Fail ? JobStatus.RunActionButtonFail : JobStatus.RunActionButton));

      return actionButtonResult;
    }

    /// <summary>
    /// Walks the actions depth-first and returns Fail at the first failure, at any depth. A Warning
    /// is kept unless a later Fail appears, and an empty list gives Success. For example, [Success,
    /// Warning, child Fail] gives Fail.
    /// </summary>
    private ActionResultType ActionButtonResult(List<Action> actions)
    {
      ActionResultType result = ActionResultType.Success;
      foreach (var action in actions)
      {
        // An action with no Result does not change the outcome, but its children are still
        // checked.
        if (action.Result != null)
        {
          if (action.Result.Result == ActionResultType.Fail)
          {
            return ActionResultType.Fail;
          }
          else if (action.Result.Result == ActionResultType.Warning)
          {
            result = ActionResultType.Warning;
          }
        }
        
        if (action.Children != null && action.Children.Count > 0)
        {
          var childResult = ActionButtonResult(action.Children);

          if (childResult == ActionResultType.Fail)
          {
            return childResult;
          }
          else if (childResult == ActionResultType.Warning)
          {
            result = ActionResultType.Warning;
          }
        }
      }

      return result;
    }

    /// <summary>
    /// Collects the data results of each action in Actions under one root element.
    /// </summary>
    public XElement BuildResults(RunActionButtonResult actionButtonResult)
    {
      var root = new XElement("ActionButtonResult");
      foreach (var action in Actions)
      {
        foreach (var element in action.SerializeDataResults())
        {
          root.Add(element);
        }
      }

      // The overall result is written as the enum's integer value.
      root.Add(new XAttribute("ActionResult", (int)actionButtonResult.Result));

      return root;
    }
  }
}
