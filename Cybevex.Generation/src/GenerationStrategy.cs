/*
 * Runs one wizard submission through to its result. When a workflow step leaves a parallel section
 * and this is the last branch still open, it first merges the answer files of every branch into
 * one session. It then either just submits the workflow to its next state or, at the finish state
 * or in a preview, runs providers, generates and saves documents, and records or removes the
 * workflow's task-list history. IsGenerating stays true on the incoming session for the whole run.
 * The first call also starts an hourly static timer that deletes leftover job folders and old temp
 * files.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlTypes;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Talrarix.XmlHandling;
using Cybevex.Common;
using Cybevex.Controller;
using Cybevex.Data.Service;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using System.Threading;
using System.Threading.Tasks;
using Action = Cybevex.QAWizard.Action;
using AnswerExpressionBuilder = Cybevex.QAWizard.AnswerExpressionBuilder;
using GeneralFunctions = Cybevex.QAWizard.GeneralFunctions;

namespace Cybevex.Generation
{
    public class GenerationStrategy
    {
        /// <summary>
        /// Kept in a static field so the single shared timer stays referenced and keeps firing for
        /// the life of the process.
        /// </summary>
        static Timer m_CleanupTimer;
        static readonly object m_TimerLock = new object();

        /// <summary>
        /// Returns ProcessResults. IsComplete is set false only on the workflow-submit path, and
        /// IsSuccess is true there or when at least one document was generated. Documents is filled
        /// only on the generation path. A non-null actions list takes precedence. A null list falls
        /// back to completeWizard.Actions when providers run, or to an empty list when they don't.
        /// </summary>
        public async static Task<ProcessResults> ProcessAsync(WizardSession wizardResponses, GenerationType genType,
            Dictionary<Guid, string> displayNames, Guid jobGuid, GenerationOptions options, List<Action> actions)
        {
            // Starts as the incoming session and is replaced only by the merged session built
            // below. The Submit stage and metadata update still use wizardResponses, while
            // generation and history use this.
            WizardSession completeWizard;
            SetupCleanupTimer();

            ProcessResults results = new ProcessResults();

            wizardResponses.IsGenerating = true;
            completeWizard = wizardResponses;

            try
            {
                // Non-preview workflow moving to a state in a different parallel section without
                // entering a parallel section, so the step leaves or switches a parallel section.
                if (genType != GenerationType.Preview && wizardResponses.Workflow.WorkflowModel.HasWorkflow && wizardResponses.Workflow.NextSelectedState.WorkflowStateModel.ParallelSectionGuid !=
                    wizardResponses.Workflow.CurrentState.WorkflowStateModel.ParallelSectionGuid &&
                    !wizardResponses.Workflow.WorkflowModel.IsEnteringParallel(wizardResponses.Workflow.CurrentState.WorkflowStateModel, wizardResponses.Workflow.NextSelectedState.WorkflowStateModel))
                {
                    var taskService = new TaskListStateService();
                    // Merging happens only when exactly one parallel state is still active,
                    // meaning this submission is the last open branch.
                    if (taskService.ActiveParallelStates(wizardResponses.Workflow.TaskListStateGuid).Count() == 1)
                    {
                        var thisSubmission = taskService.GetTaskListStateNoXml(wizardResponses.Workflow.TaskListStateGuid);

                        // If no states were completed after this session was launched, there are
                        // no newer branch answers to fold in and the session is used as it is.
                        int completedSinceThis = taskService.GetNumStatesCompletedAfterDate(thisSubmission.TaskListId, wizardResponses.CurrentLaunchTimeUtc);
                        if (completedSinceThis > 0)
                        {
                            var tenantKey = BusinessUnitController.GetTenantKey(wizardResponses.BusinessUnitGuid);
                            // This branch's editable answers are saved first so that
                            // GetAnswerFileList below includes them alongside the other branches.
                            thisSubmission.AnswerFileXml = wizardResponses.WizardToString(AnswerFileFormat.EditableOnly);
                            thisSubmission.DateUpdatedUtc = DateTime.UtcNow;
                            taskService.Update(thisSubmission, tenantKey);

                            var answerFileList = taskService.GetAnswerFileList(thisSubmission.TaskListId, tenantKey);

                            var projectService = new TaskListService();
                            // Single throws unless exactly one task list has this id.
                            var taskList = projectService.All().Single(x => x.TaskListId == thisSubmission.TaskListId);

                            var firstLaunchTimeUtc = taskList.DateCreatedUtc;
                            
                            var templateGroup = ProjectGroupController.GetProjectGroup(wizardResponses.ProjectGroupGuid, false, null);
                            // With MatchProjectVersion, the FirstLaunchTimeUtc attribute in the
                            // first answer file's HeaderInfo/TemplateInfo replaces the task list's
                            // creation time. Any missing element or unparsable value is swallowed,
                            // and the creation time is kept.
                            if (templateGroup.MatchProjectVersion)
                            {
                                try
                                {
                                    var doc = XDocument.Parse(answerFileList[0]);
                                    DateTime firstLaunchTimeMatchVersion = Convert.ToDateTime(doc.Root.Element("HeaderInfo").Element("TemplateInfo").Attribute("FirstLaunchTimeUtc").Value);
                                    firstLaunchTimeUtc = firstLaunchTimeMatchVersion.ToUniversalTime();
                                }
                                catch
                                {

                                }
                            }

                            var loadProps = new WizardLoadProperties(wizardResponses);
                            loadProps.AnswerFiles = answerFileList;
                            loadProps.TenantKey = tenantKey;
                            loadProps.PublishedBy = firstLaunchTimeUtc;

                            var completeWizardCollated = new WizardSession(loadProps);
                            var availableStates = completeWizardCollated.Workflow.AvailableNextStates;
                            // With a single candidate, or candidates all in the same parallel
                            // section, the first one is preselected on both the merged and the
                            // original session so the two agree.
                            if (availableStates.Count == 1 || completeWizardCollated.Workflow.AllAvailableStatesSameParallel())
                            {
                                completeWizardCollated.Workflow.NextSelectedState = availableStates[0];
                                wizardResponses.Workflow.NextSelectedState = availableStates[0];
                            }
                            
                            completeWizard = completeWizardCollated;
                        }
                    }
                }

                // Preview runs always take the generation path, even inside a
                // workflow; a workflow that is not at its finish state is only submitted and
                // reports IsComplete false.
                if (genType != GenerationType.Preview && completeWizard.Workflow.WorkflowModel.HasWorkflow &&
                    !completeWizard.Workflow.IsNextStateFinish())
                {
                    // A workflow not yet at its finish state is only advanced, and no documents
                    // are produced.
                    results.IsComplete = false;
                    var generate = new WorkflowGeneration();
                    await generate.SubmitAsync(completeWizard, jobGuid);
                    results.IsSuccess = true;
                }
                else
                {
                    // When options is null, providers run by default; Preview runs
                    // never run them.
                    if (genType != GenerationType.Preview && (options == null || options.RunProviders))
                    {
                        // Submit-stage actions run against the original session, before any
                        // generation.
                        await ActionRunner.ExecuteStageAsync(SubmissionStage.Submit, jobGuid, wizardResponses);
                    }

                    if (genType != GenerationType.Preview)
                    {
                        //UPDATE VARIABLES BEFORE GENERATION, VARIABLES ARE LOST AFTER
                        var generatorClient = new ResponseMetadataGeneration();
                        generatorClient.UpdateResponseMetadataFields(wizardResponses);
                    }

                    List<Action> actionList;
                    // Example: actions null and options.RunProviders false gives an empty list, so
                    // generation runs no actions. Actions passed in are used whatever the options
                    // say.
                    if (actions == null) actionList = (options == null || options.RunProviders) ? completeWizard.Actions : new List<Action>();
                    else actionList = actions;

                    var outputGroup = GroupOutputController.GetGroupOutput(completeWizard.ProjectGroupGuid);
                    var group = ProjectGroupController.GetProjectGroup(completeWizard.ProjectGroupGuid,
                        false, null);
                    var genClient = new ProjectGeneration();
                    // Whether document fields get updated comes from the project group's
                    // UpdateDocumentFields setting.
                    var generatedDocuments = await genClient.GenerateAsync(completeWizard,
                        outputGroup, genType, group.UpdateDocumentFields, displayNames, jobGuid, actionList);
                    if (genType != GenerationType.Preview)
                    {
                        // Previews skip finalising, so the session stays as it was before
                        // generation.
                        genClient.FinaliseWizard(completeWizard);
                    }

                    results.Documents = generatedDocuments;
                    
                    // An empty document list leaves IsSuccess false and saves nothing.
                    if (generatedDocuments.Count > 0)
                    {
                        results.IsSuccess = true;

                        await DocumentController.SaveDocumentsAsync(
                            generatedDocuments, jobGuid, completeWizard.UserGuid, true);
                    }

                    if (genType != GenerationType.Preview && (options == null || options.RunProviders))
                    {
                        // Runs after the documents are saved, against the merged session rather
                        // than the original.
                        await ActionRunner.ExecuteStageAsync(SubmissionStage.DocumentGeneration, jobGuid, completeWizard);
                    }

                    // Reached only after a non-preview run at the finish state. Workflow history
                    // is either archived or deleted below.
                    if (genType != GenerationType.Preview && completeWizard.Workflow.WorkflowModel.HasWorkflow)
                    {
                        //Finishing and completed workflow
                        var taskListStateService = new TaskListStateService();

                        Guid taskListId = Guid.Empty;

                        // Recurrences are cleared for the current state in both branches below.
                        WorkflowEscalationService.ClearWorkflowRecurrences(completeWizard.Workflow.TaskListStateGuid, false);

                        if (GlobalOptionsController.GetKeepWorkflowHistory(completeWizard.BusinessUnitGuid, false))
                        {
                            var tenantKey = BusinessUnitController.GetTenantKey(completeWizard.BusinessUnitGuid);
                            DateTime dateTimeStart = DateTime.UtcNow;

                            var taskListState =
                                taskListStateService.GetTaskListStateNoXml(completeWizard.Workflow.TaskListStateGuid);

                            // No stored state means the session was never saved as a task-list
                            // state. A new task list and an already completed start state are
                            // created for it.
                            if (taskListState == null)
                            {
                                //New submission
                                taskListId = WorkflowGeneration.CreateNewTaskList(completeWizard.UserGuid, completeWizard.ProjectGroupGuid).TaskListId;

                                //Create already completed start state
                                WorkflowGeneration.CreateStartState(completeWizard, taskListId, tenantKey, dateTimeStart);
                                // Puts the completed state 10 ms after the start state created
                                // with the same timestamp, so ordering by DateCreatedUtc keeps the
                                // start state first.
                                dateTimeStart = dateTimeStart.AddMilliseconds(10);
                            }
                            else
                            {
                                //Update

                                completeWizard.Workflow.PreviousTaskListStateGuid = taskListState.PreviousTaskListStateId == null
                                ? Guid.Empty
                                : taskListState.PreviousTaskListStateId.Value;

                                AnswerFileFormat answerFileSaveType = AnswerFileFormat.EditableOnly;
                                // A start state that is the only state in its task list keeps the
                                // full answer file. Every other archived state keeps only editable
                                // answers.
                                if (taskListState.StateGuid == StartWorkflowState.FixedId)
                                {
                                    var taskService = new TaskListStateService();
                                    if (
                                        taskListStateService.All().Where(als => als.TaskListId == taskListState.TaskListId)
                                            .Count() == 1)
                                    {
                                        answerFileSaveType = AnswerFileFormat.Full;
                                    }
                                }

                                taskListId = taskListState.TaskListId;

                                //Archive state - completed
                                taskListState.IsComplete = true;
                                taskListState.DateUpdatedUtc = DateTime.UtcNow;
                                taskListState.AnswerFileXml = completeWizard.WizardToString(answerFileSaveType);
                                taskListStateService.Update(taskListState, tenantKey);
                            }

                            // The next state's name may contain answer references, which are
                            // resolved against the session before being stored.
                            string nextStateName = AnswerExpressionBuilder.EvaluateValidReferences(
                                completeWizard.Workflow.NextSelectedState.WorkflowStateModel.Name, completeWizard, null, false);

                            //Add new completed state
                            var completedState = new TaskListState()
                            {
                                TaskListId = taskListId,
                                AssignedByGuid = completeWizard.UserGuid,
                                AssignedGuid = Guid.Empty,
                                AssignedType = -1,
                                Comment = "",
                                DateCreatedUtc = dateTimeStart,
                                PreviousTaskListStateId = completeWizard.Workflow.TaskListStateGuid,
                                StateGuid = completeWizard.Workflow.NextSelectedState.Id,
                                StateName = nextStateName,
                                AllowReassign = false,
                                RestrictToGroupGuid = Guid.Empty,
                                IsComplete = true
                            };

                            // Update is also used to add this new row. Nothing is committed until
                            // Save.
                            taskListStateService.Update(completedState, tenantKey);

                            taskListStateService.Save();
                        }
                        else
                        {
                            // A self-join on TaskListId, filtered to the current state, gives
                            // every state of the same task list, the current one included.
                            var allStates =
                                taskListStateService.All().Cast<TaskListState>();
                            var currentSubmission =
                                taskListStateService.All().Cast<TaskListState>().Join(
                                    allStates, s => s.TaskListId, other => other.TaskListId,
                                    (s, other) => new
                                    {
                                        s,
                                        other
                                    }).Where(pair =>
                                                pair.s.TaskListStateId ==
                                                completeWizard.Workflow.TaskListStateGuid).Select(
                                                    pair => pair.other);

                            // The previous-state link is read before the rows are deleted below.
                            var state = currentSubmission.FirstOrDefault(s => s.TaskListStateId == completeWizard.Workflow.TaskListStateGuid);
                            if (state != null)
                            {
                                completeWizard.Workflow.PreviousTaskListStateGuid = state.PreviousTaskListStateId ==
                                            null
                                                ? Guid.Empty
                                                : state.PreviousTaskListStateId.Value;
                            }

                            var userService = new UserService();
                            // Every state row of the task list is removed. Assignees that are
                            // temporary users are deleted along with them. All rows share one
                            // TaskListId, so taskListId ends as that id.
                            foreach (var taskListState in currentSubmission)
                            {
                                var user = userService.GetUser(taskListState.AssignedGuid);
                                if (user != null && user.IsTemporaryUser)
                                {
                                    UserController.Delete(user.UserGuid);
                                }

                                taskListId = taskListState.TaskListId;
                                taskListStateService.Delete(taskListState);
                            }

                            var projectService = new TaskListService();
                            // taskListId stays Guid.Empty when no state rows matched.
                            var taskLists = projectService.All().Where(al => al.TaskListId == taskListId);
                            var taskList = taskLists.FirstOrDefault();

                            if (taskList != null)
                            {
                                projectService.Delete(taskList);
                            }

                            taskListStateService.Save();
                            projectService.Save();
                        }
                    }

                    genClient = null;
                }
            }
            finally
            {
                // Runs even when generation throws, so the incoming session is never left flagged
                // as generating.
                wizardResponses.IsGenerating = false;
            }
            return results;
        }

        /// <summary>
        /// The check is repeated inside the lock so that concurrent first calls create only one
        /// timer.
        /// </summary>
        private static void SetupCleanupTimer()
        {
            if (m_CleanupTimer == null)
            {
                lock (m_TimerLock)
                {
                    if (m_CleanupTimer == null)
                    {
                        //Cleanup files that have failed to be deleted, once an hour
                        m_CleanupTimer = new Timer(DoCleanup, null, 1000 * 3600, 1000 * 3600);
                    }
                }
            }
        }

        /// <summary>
        /// Called on a timer thread. Every exception is swallowed, so a failed pass only waits for
        /// the next tick.
        /// </summary>
        private static void DoCleanup(object state)
        {
            try
            {
                string parentTempPath = GlobalOptionsController.GetTempDocFolder(false);
                if (!string.IsNullOrEmpty(parentTempPath))
                {
                    var cleanupJobs = DocumentController.GetCleanupJobs();
                    // Each job folder is deleted in its own try, so one locked folder doesn't stop
                    // the rest.
                    foreach (var cleanupPath in cleanupJobs)
                    {
                        try
                        {
                            // A job's folder is the temp document folder joined with a backslash
                            // and the job value's string form, and it is deleted recursively.
                            if (Directory.Exists(parentTempPath + @"\" + cleanupPath.ToString()))
                            {
                                Directory.Delete(parentTempPath + @"\" + cleanupPath.ToString(), true);
                            }
                        }
                        catch { }
                    }
                }

                // Runs even when no temp document folder is configured.
                DatabaseController.CleanUp();

                DirectoryInfo di = new DirectoryInfo(GeneralFunctions.GetTempFolder());
                // Example: with cleanup hours of 24, any file created more than 24 hours before
                // the local now is deleted. Local time is used to match FileInfo.CreationTime.
                var outOfDateFiles = DateTime.Now.AddHours(-GlobalOptionsController.GetCleanupHours(false));

                foreach (var file in di.GetFiles())
                {
                    if (file.CreationTime < outOfDateFiles)
                    {
                        file.Delete();
                    }
                }
            }
            catch { }
        }
    }
}
