/*
 * Moves a wizard-driven workflow from its current state to one or more next states. Along the way
 * it writes task-list state records, runs transition actions, generates documents, sends
 * notification emails and schedules escalations. SubmitAsync works out whether the move enters a
 * parallel section, leaves one, or stays at the same level, then calls ExecuteTransitionAsync once
 * for each target state. ExecuteTransitionAsync runs the transition's actions in the stages
 * Submit, DocumentGeneration, WorkflowAssignment and Finish. Between those stages it resolves the
 * assignee, creates or updates TaskListState rows, and hands off to SendTransitionEmail and
 * CreateEscalations. The WizardSession is shared mutable state throughout:
 * Workflow.TaskListStateGuid, Comment, PendingWorkflows, TemporaryUserSave.AccessCode and the
 * session user are written by one step and read by later ones.
 */
using Cybevex.Common;
using Cybevex.Common.Web;
using Cybevex.Controller;
using Cybevex.Data.Service;
using Cybevex.Generation.Resources;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using System.Xml.Linq;
using StateTransition = Cybevex.QAWizard.StateTransition;
using AnswerExpressionBuilder = Cybevex.QAWizard.AnswerExpressionBuilder;
using GeneralFunctions = Cybevex.Common.Web.GeneralFunctions;
using Escalation = Cybevex.QAWizard.Escalation;

namespace Cybevex.Generation
{
    /// <summary>
    /// Has no fields of its own; all state travels through the WizardSession argument and through
    /// data services created inside each call.
    /// </summary>
    public class WorkflowGeneration
    {
        /// <summary>
        /// Entry point for a submit. It compares the parallel section of the current state with
        /// that of the selected next state. If they differ, IsEnteringParallel decides whether the
        /// move goes into a parallel section or back out to a serial one. jobGuid is the generation
        /// job whose documents are deleted and regenerated per transition.
        /// </summary>
        public async Task SubmitAsync(WizardSession wizardResponses, Guid jobGuid)
        {
            // When both flags stay false, the two states share a parallel section, and the final
            // else performs a single ordinary transition.
            bool isMovingToParallelLevel = false;
            bool isMovingToSerialLevel = false;

            if (wizardResponses.Workflow.NextSelectedState.WorkflowStateModel.ParallelSectionGuid != wizardResponses.Workflow.CurrentState.WorkflowStateModel.ParallelSectionGuid)
            {
                // Moving between parallel levels
                if (wizardResponses.Workflow.WorkflowModel.IsEnteringParallel(wizardResponses.Workflow.CurrentState.WorkflowStateModel, wizardResponses.Workflow.NextSelectedState.WorkflowStateModel))
                {
                    //Moving into check parallel section
                    isMovingToParallelLevel = true;
                }
                else
                {
                    //Moving into check serial section
                    isMovingToSerialLevel = true;
                }
            }

            // The tenant key is fetched once and passed to every transition, which hands it to the
            // task-list state service writes.
            var tenantKey = Controller.BusinessUnitController.GetTenantKey(wizardResponses.BusinessUnitGuid);

            if (isMovingToParallelLevel)
            {
                // Only the first branch gets isFirstTransition = true. So the outgoing task is
                // completed through UpdateTask, and response metadata is refreshed, just once.
                // Later branches only re-read that task.
                var firstLoop = true;
                // Every available next state in the same parallel section as the selected one is
                // entered, so one submit fans out into all branches. Example: if the next states
                // are A and B in section X plus C outside it, selecting A runs A and then B, but
                // never C.
                foreach (QAWizard.WorkflowState state in wizardResponses.Workflow.AvailableNextStates)
                {
                    if (state.WorkflowStateModel.ParallelSectionGuid == wizardResponses.Workflow.NextSelectedState.WorkflowStateModel.ParallelSectionGuid)
                    {
                        //delete temp files
                        foreach (Model.Document doc in Controller.DocumentController.GetDocumentsByJobId(jobGuid, wizardResponses.UserGuid))
                        {
                            DocumentController.Delete(wizardResponses.UserGuid, doc.DocumentId);
                        }

                        // Each branch uses the default comment of its own transition, with
                        // references evaluated. That text is written to the shared session
                        // Comment, which ExecuteTransitionAsync stores on the new task state.
                        var transition = wizardResponses.Workflow.CurrentState.Transitions.Find(t => t.StateId == state.Id);
                        wizardResponses.Workflow.Comment = AnswerExpressionBuilder.EvaluateValidReferences(transition.StateTransitionModel.DefaultComment, wizardResponses, null, false);
                        await ExecuteTransitionAsync(wizardResponses, state, jobGuid, tenantKey, firstLoop);
                        firstLoop = false;
                    }
                }
            }
            else if (isMovingToSerialLevel)
            {
                // Leaving a parallel section: the workflow advances only when this branch is the
                // last one still active, or when its transition is a priority exit.
                var service = new TaskListStateService();
                // A count of exactly 1 means the current branch is the only active parallel state
                // left in the task list, so the join completes here.
                if (service.ActiveParallelStates(wizardResponses.Workflow.TaskListStateGuid).Count() == 1)
                {
                    // This is the last parallel flow in the level
                    await ExecuteTransitionAsync(wizardResponses, wizardResponses.Workflow.NextSelectedState, jobGuid, tenantKey, true);
                }
                else
                {
                    StateTransition transition = wizardResponses.Workflow.CurrentState.Transitions.Find(t => t.StateId == wizardResponses.Workflow.NextSelectedState.Id);
                    // PriorityExit lets one branch leave the section while siblings are still
                    // active. Without it nothing runs: no new task state, email or escalation is
                    // produced for this submit.
                    if (transition.StateTransitionModel.PriorityExit)
                    {
                        await ExecuteTransitionAsync(wizardResponses, wizardResponses.Workflow.NextSelectedState, jobGuid, tenantKey, true);
                    }
                }
            }
            else
            {
                // Same-level move: exactly one transition to the selected state, treated as the
                // first.
                await ExecuteTransitionAsync(wizardResponses, wizardResponses.Workflow.NextSelectedState, jobGuid, tenantKey, true);
            }
        }

        /// <summary>
        /// Returns null when the state has DueType None, or when the referenced answer is null or
        /// an empty string. A question reference, when set, takes priority over DueAfter. Example:
        /// with DueAfter 3 and WorkingDays false, a submit at 10:00 UTC on Monday yields Thursday
        /// 10:00 UTC; with WorkingDays true it uses the AddWorkingDays extension instead of
        /// AddDays.
        /// </summary>
        private static DateTime? CalculateStateDueDate(WizardSession wizardResponses, QAWizard.Design.WorkflowState stateModel)
        {
            DateTime? dueDate = null;

            if (stateModel.DueType != WorkflowStateDueType.None)
            {
                if (stateModel.DueDateQuestionReference != Guid.Empty)
                {
                    var value = wizardResponses.GetWorkflowQuestionReferenceValue(stateModel.DueDateQuestionReference, stateModel.DueDateAnswerReference, null);
                    // value as string is null for non-string values, so only an actual empty
                    // string is skipped here; other objects go straight to conversion.
                    if (value != null && !string.Equals(value as string, string.Empty))
                    {
                        // Convert.ToDateTime parses strings with the current culture, and
                        // ToUniversalTime treats an Unspecified result as local time before
                        // shifting it to UTC.
                        dueDate = Convert.ToDateTime(value).ToUniversalTime();
                    }
                }
                else
                {
                    if (stateModel.WorkingDays)
                    {
                        dueDate = DateTime.UtcNow.AddWorkingDays(stateModel.DueAfter);
                    }
                    else
                    {
                        dueDate = DateTime.UtcNow.AddDays(stateModel.DueAfter);
                    }
                }
            }

            return dueDate;
        }

        /// <summary>
        /// Builds the final subject or body text. Inputs are HTML-encoded when isHtml is true,
        /// question references in the template are evaluated, and then constants such as the link,
        /// comment, project name, assignee and access code are substituted. SendTransitionEmail
        /// collects wiz.PendingWorkflows after each call to this method.
        /// </summary>
        private string PrepareEmailString(string emailString, ProjectLink projectLink, string comments, string projectName, string stateName, string assigneeFullName, string accessCode, WizardSession wiz, Guid taskListStateId, bool isHtml)
        {
            var emailSubject = emailString;

            // An empty comment is replaced by the localized None resource, so the comment
            // placeholder never renders blank.
            if (string.IsNullOrEmpty(comments))
            {
                comments = Strings.None;
            }
            if (isHtml)
            {
                // Encoding happens before the newline replacement, so the inserted br tags are not
                // themselves encoded. Only exact Environment.NewLine sequences become line breaks.
                comments = WebUtility.HtmlEncode(comments);
                comments = comments.Replace(Environment.NewLine, "<br/>");
                projectName = WebUtility.HtmlEncode(projectName);
                stateName = WebUtility.HtmlEncode(stateName);
                assigneeFullName = WebUtility.HtmlEncode(assigneeFullName);
            }

            // References are evaluated on the template before ReplaceConstants inserts the comment
            // and names, so text inserted by the next call is not passed through
            // EvaluateValidReferences here.
            emailSubject = AnswerExpressionBuilder.EvaluateValidReferences(emailSubject, wiz, null, false);
            emailSubject = AnswerExpressionBuilder.ReplaceConstants(emailSubject, projectLink, comments, projectName, assigneeFullName, accessCode, wiz);

            return emailSubject;
        }

        /// <summary>
        /// Creates and saves an empty task list owned by userGuid. ExecuteTransitionAsync reads
        /// TaskListId from the returned object after Update has run.
        /// </summary>
        public static Model.TaskList CreateNewTaskList(Guid userGuid, Guid projectGroupGuid)
        {
            var service = new TaskListService();
            Model.TaskList taskList = new Model.TaskList
            {
                CreatorGuid = userGuid,
                DateCreatedUtc = DateTime.UtcNow,
                ProjectGroupGuid = projectGroupGuid
            };

            service.Update(taskList);
            return taskList;
        }

        /// <summary>
        /// Records the workflow's current state as an already completed task state assigned to the
        /// submitting user. It stores a minimal answer file and has PreviousTaskListStateId =
        /// Guid.Empty; FindAnswerFileFormat uses that empty predecessor to recognise the head of a
        /// task list.
        /// </summary>
        public static Model.TaskListState CreateStartState(WizardSession wizardResponses, Guid taskListId, byte[] tenantKey, DateTime creationDateUtc)
        {
            var service = new TaskListStateService();
            Model.TaskListState newTaskState = new Model.TaskListState
            {
                TaskListId = taskListId,
                AssignedGuid = wizardResponses.UserGuid,
                AssignedType = (int)Model.TaskListStateAssignedType.User,
                Comment = "",
                DateCreatedUtc = creationDateUtc,
                DateUpdatedUtc = creationDateUtc,
                PreviousTaskListStateId = Guid.Empty,
                StateGuid = wizardResponses.Workflow.CurrentState.Id,
                StateName = GetStateNameFormatted(wizardResponses, GetTranslationDefault(wizardResponses, wizardResponses.Workflow.CurrentState.WorkflowStateModel.Id, Guid.Empty, "Name", wizardResponses.Workflow.CurrentState.WorkflowStateModel.Name)),
                AnswerFileXml = wizardResponses.WizardToString(AnswerFileFormat.Minimal),
                IsComplete = true,
                DateDueUtc = CalculateStateDueDate(wizardResponses, wizardResponses.Workflow.CurrentState.WorkflowStateModel),
                RunID = wizardResponses.Variables.RunId
            };

            service.Update(newTaskState, tenantKey);
            return newTaskState;
        }

        /// <summary>
        /// Unlike CreateStartState, the caller supplies the state id and the row is saved with
        /// CreateWithID. It starts incomplete, with no due date and no answer XML. DateUpdatedUtc
        /// is the current time, not dateCreatedUtc.
        /// </summary>
        public static Model.TaskListState CreateStateWithTaskListID(Guid taskListId, Guid taskListStateId, Guid previousTaskListStateId, Guid userGuid, Guid currentStateGuid, string stateName, DateTime dateCreatedUtc, byte[] tenantKey, string comment, Guid runID)
        {
            var service = new TaskListStateService();
            Model.TaskListState newTaskState = new Model.TaskListState
            {
                TaskListStateId = taskListStateId,
                TaskListId = taskListId,
                AssignedGuid = userGuid,
                AssignedType = (int)Model.TaskListStateAssignedType.User,
                Comment = comment,
                DateCreatedUtc = dateCreatedUtc,
                DateUpdatedUtc = DateTime.UtcNow,
                PreviousTaskListStateId = previousTaskListStateId,
                StateGuid = currentStateGuid,
                StateName = stateName,
                IsComplete = false,
                RunID = runID
            };

            service.CreateWithID(newTaskState, tenantKey);
            return newTaskState;
        }

        /// <summary>
        /// For each escalation on the target state whose conditions pass, it works out when the
        /// escalation fires, optionally saves a recurrence pattern, and stores a WorkflowEscalation
        /// with its evaluated inputs. Exceptions are caught per escalation and turned into error
        /// messages, so one failure neither stops the others nor aborts the transition.
        /// </summary>
        public static void CreateEscalations(WizardSession wizardResponses, TaskListState taskState, QAWizard.WorkflowState workflowState, byte[] tenantKey, string assigneeFullName)
        {
            if (workflowState.Escalations.Count > 0)
            {
                string nextStateName = GetStateNameFormatted(wizardResponses, GetTranslationDefault(wizardResponses, workflowState.WorkflowStateModel.Id, Guid.Empty, "Name", workflowState.WorkflowStateModel.Name));

                // When the caller passes no name, a user assignee's full name or a group's name is
                // looked up. A group that is not found in the business unit leaves the name null.
                if (assigneeFullName == null)
                {
                    if (taskState.AssignedType == (int)Model.TaskListStateAssignedType.User)
                    {
                        assigneeFullName = UserController.GetUser(taskState.AssignedGuid).AddressDetails.FullName;
                    }
                    else if (taskState.AssignedType == (int)Model.TaskListStateAssignedType.Group)
                    {
                        var groupService = new GroupService();
                        var group = groupService.GetGroups(wizardResponses.BusinessUnitGuid).FirstOrDefault(g => g.GroupGuid == taskState.AssignedGuid);

                        if (group != null)
                        {
                            assigneeFullName = group.Name;
                        }
                    }
                }

                var escalationService = new WorkflowEscalationService();
                // The link is built once and shared by every escalation's input values.
                ProjectLink link = GetLink(wizardResponses, taskState, nextStateName);
                foreach (Escalation escal in workflowState.Escalations)
                {
                    try
                    {
                        if (escal.Conditions != null)
                        {
                            // Conditions are bound to the session before CheckCondition evaluates
                            // them; an escalation without conditions always proceeds.
                            escal.Conditions.SetParents(wizardResponses, false);
                        }

                        if (escal.Conditions == null || escal.Conditions.CheckCondition(false))
                        {
                            // The default fire time is now. Any InitialisationType other than
                            // Days, Mins or Hours leaves it unchanged, so such an escalation is
                            // due immediately.
                            var timing = DateTime.UtcNow;
                            if (escal.EscalationModel.ExpiryDateQuestionReference != Guid.Empty)
                            {
                                var value = wizardResponses.GetWorkflowQuestionReferenceValue(escal.EscalationModel.ExpiryDateQuestionReference, escal.EscalationModel.ExpiryDateAnswerReference, null);
                                // A null answer keeps the fire time at now. Unlike the due-date
                                // path, empty strings are not filtered out, and a value that
                                // cannot be converted throws into the catch below.
                                if (value != null)
                                {
                                    timing = Convert.ToDateTime(value).ToUniversalTime();
                                }
                            }
                            else
                            {
                                // Example: InitialisationType Mins with ExpireAfter 90 gives now
                                // plus 1 hour 30 minutes; Hours with 2 gives now plus 2 hours.
                                switch (escal.EscalationModel.InitialisationType)
                                {
                                    case EscalationInitialisationType.Days:
                                        if (escal.EscalationModel.WorkingDays)
                                        {
                                            timing = DateTime.UtcNow.AddWorkingDays(escal.EscalationModel.ExpireAfter);
                                        }
                                        else
                                        {
                                            timing = DateTime.UtcNow.AddDays(escal.EscalationModel.ExpireAfter);
                                        }
                                        break;

                                    case EscalationInitialisationType.Mins:
                                        timing = DateTime.UtcNow.AddMinutes(escal.EscalationModel.ExpireAfter);
                                        break;

                                    case EscalationInitialisationType.Hours:
                                        timing = DateTime.UtcNow.AddHours(escal.EscalationModel.ExpireAfter);
                                        break;
                                }
                            }

                            // The recurrence pattern object held by the escalation model is
                            // changed in place and then saved through RecurrencePatternController.
                            RecurrencePattern recur = escal.EscalationModel.Recurrence;
                            if (recur != null && escal.EscalationModel.Recurs)
                            {
                                var convertToUtc = false;
                                // The recurrence begins at the escalation's first fire time, so
                                // the end date below is measured from that point.
                                recur.StartDateUtc = timing;
                                // A positive RepeatDays takes precedence over a date question. If
                                // neither applies, RepeatUntilUtc keeps whatever value the pattern
                                // already had.
                                if (recur.RepeatDays > 0)
                                {
                                    if (recur.WorkingDays)
                                    {
                                        recur.RepeatUntilUtc = recur.StartDateUtc.AddWorkingDays(recur.RepeatDays);
                                    }
                                    else
                                    {
                                        recur.RepeatUntilUtc = recur.StartDateUtc.AddDays(recur.RepeatDays);
                                    }
                                }
                                else if (recur.RecurDateQuestionReference != Guid.Empty)
                                {
                                    var value = wizardResponses.GetWorkflowQuestionReferenceValue(recur.RecurDateQuestionReference, recur.RecurDateAnswerReference, null);
                                    if (value != null)
                                    {
                                        // At Version2014 compatibility the answer is converted to
                                        // UTC as it is stored. Older sessions store the raw value
                                        // and convert only a copy, for the comparison below.
                                        if (wizardResponses.IsCompatible(CompatibilityLevel.Version2014))
                                        {
                                            recur.RepeatUntilUtc = Convert.ToDateTime(value).ToUniversalTime();
                                        }
                                        else
                                        {
                                            convertToUtc = true;
                                            recur.RepeatUntilUtc = Convert.ToDateTime(value);
                                        }
                                    }
                                    else
                                    {
                                        // A missing answer means the recurrence has no end.
                                        recur.RepeatUntilUtc = DateTime.MaxValue;
                                    }
                                }

                                // today holds the end bound used for the comparison. The MinValue
                                // and MaxValue sentinels are left unconverted.
                                var today = recur.RepeatUntilUtc;
                                if (convertToUtc && today != DateTime.MinValue && today != DateTime.MaxValue)
                                {
                                    today = recur.RepeatUntilUtc.ToUniversalTime();
                                }

                                // An end that falls before the start skips this escalation
                                // completely; nothing is saved for it. Example: a start in 5 days
                                // with an end in 2 days is skipped. An end of MinValue is treated
                                // as no end and does not skip.
                                if (recur.StartDateUtc > today && today != DateTime.MinValue)
                                {
                                    continue;
                                }

                                // A new pattern id is issued only when the pattern has none, so an
                                // existing pattern is updated rather than duplicated.
                                if (recur.RecurrencePatternId == Guid.Empty && escal.EscalationModel.Recurs)
                                {
                                    recur.RecurrencePatternId = Guid.NewGuid();
                                }

                                TimeZoneInfo addressTimeZone = null;
                                TimeZoneInfo businessUnitTimeZone = null;
                                // Fills both time zones through ref parameters. Only the address
                                // time zone is written to the pattern.
                                UserController.GetUserTimezone(wizardResponses.UserGuid, ref addressTimeZone, ref businessUnitTimeZone);
                                recur.Timezone = addressTimeZone.Id;
                                RecurrencePatternController.Update(recur);
                            }

                            Model.WorkflowEscalation workflowEscalation = new Model.WorkflowEscalation();
                            // Links the escalation to the recurrence pattern held by the model,
                            // which was assigned an id above when it recurs.
                            workflowEscalation.RecurrenceId = recur.RecurrencePatternId;
                            workflowEscalation.ActionListStateId = taskState.TaskListStateId;
                            workflowEscalation.EscalateOnUtc = timing;
                            workflowEscalation.EscalationTypeId = escal.EscalationModel.Type.RoutingTypeId;

                            // The id returned by Update is the key under which every escalation
                            // input property is inserted.
                            Guid workflowEscalationId = escalationService.Update(workflowEscalation);

                            // Each input is stored once with a null language, then once more for
                            // every regional translation of that input. Before each re-evaluation,
                            // FixedValue is overwritten with the translated text, so after the
                            // loop routingOpt keeps the last translation.
                            foreach (RoutingOption routingOpt in escal.EscalationModel.EscalationInputs)
                            {
                                string value = GeneralFunctions.RoutingOptionValueToString(AnswerExpressionBuilder.RoutingOptionValue(routingOpt, wizardResponses, null, null, link, null, wizardResponses.WizardModel.Name, nextStateName, assigneeFullName, null, wizardResponses.TemporaryUserSave.AccessCode, taskState.TaskListStateId));
                                RoutingElementTypeController.InsertEscalationProperty(workflowEscalationId, routingOpt.ElementTypeId, value, null);

                                var regionalInputs = wizardResponses.WizardModel.LanguageTranslations.Where(t => t.Description == "EscalationInput" && t.ControlGuid == routingOpt.RoutingOptionGuid);
                                foreach (var regional in regionalInputs)
                                {
                                    routingOpt.FixedValue = regional.Translations["EscalationInputValue"];
                                    value = GeneralFunctions.RoutingOptionValueToString(AnswerExpressionBuilder.RoutingOptionValue(routingOpt, wizardResponses, null, null, link, null, wizardResponses.WizardModel.Name, nextStateName, assigneeFullName, null, wizardResponses.TemporaryUserSave.AccessCode, taskState.TaskListStateId));
                                    RoutingElementTypeController.InsertEscalationProperty(workflowEscalationId, routingOpt.ElementTypeId, value, regional.Lang);
                                }
                            }

                            // Evaluating inputs can queue pending workflows on the session. They
                            // are saved after each escalation and the list is reset, so no item is
                            // saved twice.
                            foreach (PendingWorkflow pendingWorkflow in wizardResponses.PendingWorkflows)
                            {
                                PendingWorkflowController.Update(pendingWorkflow);
                            }

                            wizardResponses.PendingWorkflows = new List<PendingWorkflow>();
                        }
                    }
                    catch (Exception ex)
                    {
                        wizardResponses.AddMessage(new Message(escal.EscalationModel.Name + " Escalation failed: " + ex.Message, MessageLevel.Error));
                    }
                }
            }
        }

        /// <summary>
        /// State names may contain question references, which are evaluated against the session.
        /// </summary>
        private static string GetStateNameFormatted(WizardSession wizard, string workflowStateName)
        {
            return AnswerExpressionBuilder.EvaluateValidReferences(workflowStateName, wizard, null, false);
        }

        /// <summary>
        /// Builds the link placed in emails and escalations. It combines the produce URL, the
        /// business unit's portal identifier, the project group, the default-language project name,
        /// and the task state's id and state name. newTaskState must not be null.
        /// </summary>
        private static ProjectLink GetLink(WizardSession wizardResponses, Model.TaskListState newTaskState, string nextStateName)
        {
            var businessUnit = BusinessUnitController.GetBusinessUnit(wizardResponses.WizardSession.BusinessUnitGuid);
            var portalId = businessUnit.IdentifyBusinessUnit;

            return new ProjectLink(
                GlobalOptionsController.GetProduceUrl(wizardResponses.BusinessUnitGuid, false, true),
                portalId,
                wizardResponses.ProjectGroupGuid,
                GetTranslationDefault(wizardResponses, wizardResponses.WizardModel.ProjectGuid, Guid.Empty, "Name", wizardResponses.WizardModel.Name),
                newTaskState.TaskListStateId, nextStateName, null);
        }

        /// <summary>
        /// Performs one transition into state. It prepares actions and runs the Submit stage,
        /// resolves the assignee, and completes the outgoing task or creates the task list and its
        /// start state. It then generates documents if needed, creates the new task state, and
        /// sends the email and escalations, with the remaining action stages run between these
        /// steps. isFirstTransition separates the first branch of a fan-out from later ones.
        /// </summary>
        private async Task ExecuteTransitionAsync(WizardSession wizardResponses, QAWizard.WorkflowState state, Guid jobGuid, byte[] tenantkey, bool isFirstTransition)
        {
            Guid assignedGuid = Guid.Empty;
            Model.TaskListStateAssignedType assignedType = Model.TaskListStateAssignedType.User;
            string stateNameFormatted = GetStateNameFormatted(wizardResponses, GetTranslationDefault(wizardResponses, state.WorkflowStateModel.Id, Guid.Empty, "Name", state.WorkflowStateModel.Name));
            string projectName = GetTranslationDefault(wizardResponses, wizardResponses.WizardModel.ProjectGuid, Guid.Empty, "Name", wizardResponses.WizardModel.Name);
            string accessCode = string.Empty;
            bool isTemporaryUser = false;
            string emailTo = null;

            // The transition from the current state that leads to this target state.
            StateTransition trans = wizardResponses.Workflow.CurrentState.Transitions.Find(t => t.StateId == state.Id);

            bool createDocuments = false;
            // Documents are generated when the transition lists downloadable documents, or when
            // any qualifying action runs at a stage after Submit.
            createDocuments = !string.IsNullOrEmpty(trans.StateTransitionModel.DownloadableDocuments);

            foreach (Cybevex.QAWizard.Action act in trans.Actions)
            {
                // Repeat source and parents must be set before CheckCondition and
                // SetupRepeatedAction use the session.
                act.SetActionRepeatSource(wizardResponses);
                act.SetParents(wizardResponses);
                if (!createDocuments)
                {
                    // An action qualifies when it uses no custom documents or has at least one,
                    // and it is repeated or its conditions pass. Once createDocuments is true the
                    // check is skipped, but every action still gets SetupRepeatedAction.
                    if ((!act.ActionModel.HasCustomDocuments || act.ActionModel.CustomDocuments.Count > 0) &&
                        (act.ActionModel.IsRepeated || act.Conditions.CheckCondition(true)))
                    {
                        if (act.ActionModel.SubmissionStage != SubmissionStage.Submit)
                        {
                            createDocuments = true;
                        }
                    }
                }

                act.SetupRepeatedAction();
            }
            // The Submit stage runs before the assignee is chosen, so its effects on the session
            // are visible to GetNextSelectedUser and GetNextSelectedGroup.
            await ActionRunner.ExecuteStageAsync(trans.Actions, SubmissionStage.Submit, jobGuid, wizardResponses, trans, null);

            // Metadata is refreshed once per submit, not once per parallel branch.
            if (isFirstTransition)
            {
                ResponseMetadataGeneration responseMetadata = new ResponseMetadataGeneration();
                responseMetadata.UpdateResponseMetadataFields(wizardResponses);
            }

            // A user chosen at runtime wins over a group. Only when neither is chosen does the
            // transition's SendToType decide the assignee.
            var userGuid = wizardResponses.Workflow.GetNextSelectedUser(wizardResponses, trans);
            var groupGuid = wizardResponses.Workflow.GetNextSelectedGroup(wizardResponses, trans);
            var taskListService = new TaskListStateService();

            if (userGuid == Guid.Empty && groupGuid == Guid.Empty)
            {
                if (trans.StateTransitionModel.SendToType == StateTransitionSendToType.Specified)
                {
                    var taskListService2 = new TaskListService();
                    switch (trans.StateTransitionModel.SendTo)
                    {
                        case StateTransitionSendTo.Creator:
                            // Scans all task lists for the one containing the current task state
                            // and takes its creator. Guid.Empty results if none matches.
                            assignedGuid = taskListService2.All().Where(al => al.TaskListState.Any(s => s.TaskListStateId == wizardResponses.Workflow.TaskListStateGuid)).Select(al => al.CreatorGuid).FirstOrDefault();
                            assignedType = TaskListStateAssignedType.User;
                            break;

                        case StateTransitionSendTo.Previous:
                            // Reassigns to whoever held the task before the current one. This
                            // requires the current task to have a PreviousTaskListStateId.
                            var currentTask = taskListService.GetTaskListStateNoXml(wizardResponses.Workflow.TaskListStateGuid);
                            var previousTask = taskListService.GetTaskListStateNoXml(currentTask.PreviousTaskListStateId.Value);
                            assignedGuid = previousTask.AssignedGuid;
                            assignedType = (TaskListStateAssignedType)previousTask.AssignedType;
                            break;

                        case StateTransitionSendTo.User:
                            assignedGuid = trans.StateTransitionModel.SendToUser;
                            assignedType = TaskListStateAssignedType.User;
                            break;

                        case StateTransitionSendTo.Group:
                            assignedGuid = trans.StateTransitionModel.SendToGroup;
                            assignedType = TaskListStateAssignedType.Group;
                            break;

                        case StateTransitionSendTo.CurrentUser:
                            assignedGuid = wizardResponses.UserGuid;
                            assignedType = TaskListStateAssignedType.User;
                            break;
                    }
                }
                else if (trans.StateTransitionModel.SendToType == StateTransitionSendToType.QuestionReference &&
                    trans.StateTransitionModel.SendTo == StateTransitionSendTo.Temporary)
                {
                    // Marked as temporary even when the email is invalid, so SendTransitionEmail
                    // never replaces emailTo with a profile address. An invalid email leaves
                    // assignedGuid as Guid.Empty and only adds a warning.
                    isTemporaryUser = true;

                    var value = wizardResponses.GetWorkflowQuestionReferenceValue(trans.StateTransitionModel.QuestionGuid, trans.StateTransitionModel.AnswerGuid, null);
                    if (value != null && !string.Equals(value.ToString(), string.Empty))
                    {
                        emailTo = value.ToString();
                        var name = "";
                        var nameValue = wizardResponses.GetWorkflowQuestionReferenceValue(trans.StateTransitionModel.TemporaryRecipientNameQuestion, trans.StateTransitionModel.TemporaryRecipientNameAnswer, null);
                        if (nameValue != null)
                        {
                            name = nameValue.ToString();
                        }

                        // A temporary user is created for the referenced email and optional name,
                        // and becomes the assignee.
                        assignedGuid = DataObjects.User.CreateTemporaryUser(emailTo, name, wizardResponses.BusinessUnitGuid).UserGuid;
                    }
                    else
                    {
                        wizardResponses.AddMessage(new Message("Invalid temporary user email", MessageLevel.Warning, "Workflow Error"));
                    }
                }
            }
            else if (userGuid != Guid.Empty)
            {
                assignedGuid = userGuid;
                assignedType = TaskListStateAssignedType.User;
            }
            else if (groupGuid != Guid.Empty)
            {
                assignedGuid = groupGuid;
                assignedType = TaskListStateAssignedType.Group;
            }

            Model.TaskListState newTaskState = null;
            var creationDateUtc = DateTime.UtcNow;
            Guid taskListId;
            Guid previousTaskListStateId;
            // No task state yet means this submit starts the workflow, so a task list and its
            // completed start state are created first.
            if (wizardResponses.Workflow.TaskListStateGuid == Guid.Empty)
            {
                // New task
                var creator = Controller.UserController.GetUser(wizardResponses.UserGuid);
                // A guest who is not yet a temporary user, on a wizard that defines a
                // temporary-save email, is switched to a new temporary user. This happens first,
                // so the task list and start state are owned by that user.
                if (creator.IsGuest &&
                    !creator.IsTemporaryUser &&
                    !string.IsNullOrEmpty(wizardResponses.TemporaryUserSave.Model.EmailTo))
                {
                    var emailTo2 = AnswerExpressionBuilder.EvaluateValidReferences(wizardResponses.TemporaryUserSave.Model.EmailTo, wizardResponses, null, false);
                    var recipientName = AnswerExpressionBuilder.EvaluateValidReferences(wizardResponses.TemporaryUserSave.Model.RecipientName, wizardResponses, null, false);
                    var tempUser = DataObjects.User.CreateTemporaryUser(emailTo2, recipientName, wizardResponses.BusinessUnitGuid);
                    wizardResponses.SetUser(tempUser.ID, tempUser.UserGuid);
                }

                // The start state becomes both the session's current task state and the
                // predecessor of the state created below.
                taskListId = CreateNewTaskList(wizardResponses.UserGuid, wizardResponses.ProjectGroupGuid).TaskListId;
                var result = CreateStartState(wizardResponses, taskListId, tenantkey, creationDateUtc);

                wizardResponses.Workflow.TaskListStateGuid = result.TaskListStateId;
                previousTaskListStateId = result.TaskListStateId;
            }
            else
            {
                // Only the first branch locks, saves and completes the outgoing task; later
                // branches read the row it already updated.
                if (isFirstTransition)
                {
                    newTaskState = UpdateTask(wizardResponses, creationDateUtc);
                }
                else
                {
                    newTaskState = taskListService.GetTaskListStateNoXml(wizardResponses.Workflow.TaskListStateGuid);
                }
                // Keeps the outgoing task's own predecessor on the session before the new state is
                // chained onto the outgoing task.
                wizardResponses.Workflow.PreviousTaskListStateGuid = newTaskState.PreviousTaskListStateId ?? Guid.Empty;
                taskListId = newTaskState.TaskListId;
                previousTaskListStateId = newTaskState.TaskListStateId;
                newTaskState.PreviousTaskListStateId = previousTaskListStateId;
            }

            // Adds 10 ms, so the new state's DateCreatedUtc is strictly later than the timestamp
            // just written to the start state or the updated task.
            creationDateUtc = creationDateUtc.AddMilliseconds(10);

            if (createDocuments)
            {
                // Documents are generated with the group's output settings and saved under jobGuid
                // for the session user.
                var groupOutput = GroupOutputController.GetGroupOutput(wizardResponses.ProjectGroupGuid);
                var projectGroup = ProjectGroupController.GetProjectGroup(wizardResponses.ProjectGroupGuid, false, null);

                var generator = new ProjectGeneration();
                var files = await generator.GenerateAsync(wizardResponses, groupOutput, GenerationType.Workflow, projectGroup.UpdateDocumentFields, wizardResponses.DocumentDisplayNames(true), jobGuid, trans.Actions);
                await DocumentController.SaveDocumentsAsync(files, jobGuid, wizardResponses.UserGuid, true);
            }

            // The DocumentGeneration stage runs after the documents are saved, whether or not any
            // were generated.
            await ActionRunner.ExecuteStageAsync(trans.Actions, SubmissionStage.DocumentGeneration, jobGuid, wizardResponses, trans, null);

            // A new task state is created only if none already follows the current task state for
            // this target. When one exists, newTaskState keeps the value set above and drives the
            // link, email and escalations.
            var workflowComplete = taskListService.All().FirstOrDefault(x => x.PreviousTaskListStateId == wizardResponses.Workflow.TaskListStateGuid && x.StateGuid == state.Id);
            if (workflowComplete == null || wizardResponses.Workflow.TaskListStateGuid == Guid.Empty)
            {
                newTaskState = new Model.TaskListState
                {
                    TaskListId = taskListId,
                    AssignedByGuid = wizardResponses.UserGuid,
                    AssignedGuid = assignedGuid,
                    AssignedType = (int)assignedType,
                    Comment = wizardResponses.Workflow.Comment,
                    DateCreatedUtc = creationDateUtc,
                    PreviousTaskListStateId = previousTaskListStateId,
                    StateGuid = state.Id,
                    StateName = stateNameFormatted,
                    AllowCancellation = state.WorkflowStateModel.AllowCancellation,
                    AllowReassign = trans.StateTransitionModel.AllowReassign,
                    RestrictToGroupGuid = trans.StateTransitionModel.SendToRestrictGroup,
                    DateDueUtc = CalculateStateDueDate(wizardResponses, state.WorkflowStateModel),
                    RunID = wizardResponses.Variables.RunId,
                    AnswerFileXml = wizardResponses.WizardToTransitionXml(state)?.ToString(SaveOptions.DisableFormatting),
                    StartPageGuid = trans.StateTransitionModel.StartPageGuid
                };
                // DateUpdatedUtc is set only when there is transition answer XML to store.
                if (newTaskState.AnswerFileXml != null)
                {
                    newTaskState.DateUpdatedUtc = creationDateUtc;
                }
                taskListService.Update(newTaskState, tenantkey);
                // Records the id of the created state so callers can find where the workflow
                // moved.
                wizardResponses.Workflow.NextTaskListStateGuid = newTaskState.TaskListStateId;
            }

            // The link starts with default-language names; for a user with a language, the names
            // are replaced below with translations.
            ProjectLink newTaskLink = GetLink(wizardResponses, newTaskState, stateNameFormatted);
            Model.User assignedUser = null;
            string assigneeFullName = null;
            CultureInfo assignedUserCultureInfo = null;
            // Group assignees keep default-language names and a null full name here;
            // SendTransitionEmail and CreateEscalations look up the group name themselves.
            if (assignedType == Model.TaskListStateAssignedType.User)
            {
                assignedUser = UserController.GetUser(assignedGuid);
                assigneeFullName = assignedUser.AddressDetails.FullName;
                if (assignedUser.IsTemporaryUser)
                {
                    try
                    {
                        // Temporary users need an access code. The error sentinel, or any
                        // exception from generation, adds a warning and is rethrown, which ends
                        // the transition before the WorkflowAssignment stage, email, escalations
                        // and the Finish stage run.
                        accessCode = GenerateAccessCode(assignedGuid, wizardResponses);
                        wizardResponses.TemporaryUserSave.AccessCode = accessCode;
                        if (accessCode.Equals("ERROR_BAD_ACCESS_CODE"))
                        {
                            wizardResponses.TemporaryUserSave.AccessCode = string.Empty;
                            throw new Exception("Invalid access code");
                        }
                    }
                    catch (Exception)
                    {
                        wizardResponses.AddMessage(new Message("Invalid access code", MessageLevel.Warning, "Workflow Error"));
                        throw;
                    }
                }

                // Translation applies only when the wizard has translations and the user has a
                // language. The project and state names on the link are replaced with the
                // user's-language versions.
                if (wizardResponses.WizardModel.LanguageTranslations.Count > 0 &&
                    !string.IsNullOrEmpty(assignedUser.Language))
                {
                    assignedUserCultureInfo = new CultureInfo(assignedUser.Language);
                    projectName = GetTranslation(wizardResponses, wizardResponses.WizardModel.ProjectGuid, Guid.Empty, "Name", projectName, assignedUserCultureInfo);
                    newTaskLink.ProjectName = projectName;

                    stateNameFormatted = GetStateNameFormatted(
                        wizardResponses,
                        GetTranslation(wizardResponses, state.WorkflowStateModel.Id, Guid.Empty, "Name", stateNameFormatted, assignedUserCultureInfo));
                    newTaskLink.StateName = stateNameFormatted;
                }
            }

            // WorkflowAssignment actions receive the link of the newly created task.
            await ActionRunner.ExecuteStageAsync(trans.Actions, SubmissionStage.WorkflowAssignment, jobGuid, wizardResponses, trans, newTaskLink);

            // The email is sent before escalations are created, so its pending workflows are
            // already handled when CreateEscalations saves the session's list.
            if (trans.StateTransitionModel.SendEmail)
            {
                SendTransitionEmail(wizardResponses, assignedType, isTemporaryUser, assignedUser, emailTo, assignedGuid, assigneeFullName, trans, assignedUserCultureInfo, newTaskLink, newTaskState, projectName, stateNameFormatted, accessCode);
            }

            CreateEscalations(wizardResponses, newTaskState, state, tenantkey, assigneeFullName);
            // Called with the current task state's id, which for a new workflow is the start
            // state.
            WorkflowEscalationService.ClearWorkflowRecurrences(wizardResponses.Workflow.TaskListStateGuid, true);

            // Finish actions run last, after email and escalations.
            await ActionRunner.ExecuteStageAsync(trans.Actions, SubmissionStage.Finish, jobGuid, wizardResponses, trans, newTaskLink);
        }

        /// <summary>
        /// Locks the current task for this user, stores the answer file in the format from
        /// FindAnswerFileFormat, stamps dateUpdated and marks the task complete. It fetches its own
        /// tenant key rather than taking one as an argument.
        /// </summary>
        public static Model.TaskListState UpdateTask(WizardSession wizardResponses, DateTime dateUpdated)
        {
            var service = new TaskListStateService();
            var tenantKey = Controller.BusinessUnitController.GetTenantKey(wizardResponses.BusinessUnitGuid);

            Model.TaskListState updateTask = service.GetTaskListStateNoXml(wizardResponses.Workflow.TaskListStateGuid);
            var answerFileFormat = FindAnswerFileFormat(updateTask.StateGuid, updateTask.TaskListStateId);
            updateTask.LockedByUserGuid = wizardResponses.UserGuid;
            updateTask.AnswerFileXml = wizardResponses.WizardToString(answerFileFormat);
            updateTask.DateUpdatedUtc = dateUpdated;
            updateTask.IsComplete = true;
            service.Update(updateTask, tenantKey);
            return updateTask;
        }

        /// <summary>
        /// Returns Minimal only for the fixed start state when the task state heads its list, that
        /// is, when it has PreviousTaskListStateId = Guid.Empty. Every other case gets Standard.
        /// </summary>
        public static AnswerFileFormat FindAnswerFileFormat(Guid stateGuid, Guid taskListStateGuid)
        {
            var answerFileFormat = AnswerFileFormat.Standard;
            if (stateGuid == StartWorkflowState.FixedId)
            {
                var service = new TaskListStateService();
                var task = service.All().Where(als => als.TaskListStateId == taskListStateGuid && als.PreviousTaskListStateId == Guid.Empty).Any();
                if (task)
                {
                    answerFileFormat = AnswerFileFormat.Minimal;
                }
            }

            return answerFileFormat;
        }

        /// <summary>
        /// Returns whatever InsertIntoAccessCode produces for the user when given no candidate
        /// code, as the Auto mode of GenerateAccessCode does.
        /// </summary>
        public static string GenerateRecoveryAccessCode(Guid userGuid)
        {
            string accessCode = string.Empty;
            return UserController.InsertIntoAccessCode(userGuid, accessCode);
        }

        /// <summary>
        /// In Auto mode the code comes straight from InsertIntoAccessCode. In QuestionReference
        /// mode a candidate is read from the configured answer's output value, or from the
        /// question's value when no answer is set, and then passed to InsertIntoAccessCode. Any
        /// other mode returns string.Empty without calling it. ExecuteTransitionAsync treats the
        /// returned ERROR_BAD_ACCESS_CODE as a failure.
        /// </summary>
        public static string GenerateAccessCode(Guid userGuid, WizardSession wizard)
        {
            string accessCode = string.Empty;

            if (wizard.WizardModel.TemporaryUserSaveSettings.AccessCodeGeneration
                            == Model.AccessCodeGeneration.Auto)
            {
                accessCode = UserController.InsertIntoAccessCode(userGuid, accessCode);
            }
            else if (wizard.WizardModel.TemporaryUserSaveSettings.AccessCodeGeneration
                            == Model.AccessCodeGeneration.QuestionReference)
            {
                var questionGen = wizard.FindQuestion(wizard.WizardModel.TemporaryUserSaveSettings.AccessCodeGenerationQuestion, null);
                if (wizard.WizardModel.TemporaryUserSaveSettings.AccessCodeGenerationAnswer != Guid.Empty)
                {
                    var specificAnswer = questionGen.FindAnswer(wizard.WizardModel.TemporaryUserSaveSettings.AccessCodeGenerationAnswer);
                    var value = specificAnswer.OutputValue(false);
                    if (value != null)
                    {
                        accessCode = value.ToString();
                    }
                }
                else if(questionGen.Value != null)
                {
                    accessCode = questionGen.Value.ToString();
                }

                accessCode = UserController.InsertIntoAccessCode(userGuid, accessCode);
            }

            return accessCode;
        }

        /// <summary>
        /// A translation entry with a null Lang is the default-language override. currentValue is
        /// returned when there is no entry or it lacks propertyName.
        /// </summary>
        private static string GetTranslationDefault(WizardSession wizardSession, Guid controlGuid, Guid parentGuid, string propertyName, string currentValue)
        {
            if (wizardSession.WizardModel.LanguageTranslations.Count > 0)
            {
                var regionalStateNameTranslations = wizardSession.WizardModel.LanguageTranslations.FirstOrDefault(t => t.Lang == null && t.ControlGuid == controlGuid && t.ParentGuid == parentGuid);

                if (regionalStateNameTranslations != null &&
                    regionalStateNameTranslations.Translations.ContainsKey(propertyName))
                {
                    return regionalStateNameTranslations.Translations[propertyName];
                }
            }

            return currentValue;
        }

        /// <summary>
        /// Looks up translations in two passes: the neutral language first, then the specific
        /// culture, which overrides it. Example: for fr-CA, an fr entry is applied and then
        /// replaced by an fr-CA entry if one has the property. For neutral fr, only the first pass
        /// runs.
        /// </summary>
        private static string GetTranslation(WizardSession wizardSession, Guid controlGuid, Guid parentGuid, string propertyName, string currentValue, CultureInfo cultureInfo)
        {
            LanguageTranslation stateTranslation = null;
            stateTranslation = wizardSession.WizardModel.LanguageTranslations.FirstOrDefault(t => t.Lang == cultureInfo.TwoLetterISOLanguageName && t.ControlGuid == controlGuid && t.ParentGuid == parentGuid);
            if (stateTranslation != null &&
                stateTranslation.Translations.ContainsKey(propertyName))
            {
                currentValue = stateTranslation.Translations[propertyName];
            }

            if (!cultureInfo.IsNeutralCulture)
            {
                stateTranslation = wizardSession.WizardModel.LanguageTranslations.FirstOrDefault(t => t.Lang == cultureInfo.Name && t.ControlGuid == controlGuid && t.ParentGuid == parentGuid);
                if (stateTranslation != null &&
                    stateTranslation.Translations.ContainsKey(propertyName))
                {
                    currentValue = stateTranslation.Translations[propertyName];
                }
            }
            return currentValue;
        }

        /// <summary>
        /// Resolves the recipients, translates and substitutes the subject and body, and sends
        /// either one email or one per group member. Pending workflows created by substitution are
        /// saved only when an email is actually attempted. Failures become session messages rather
        /// than exceptions.
        /// </summary>
        private void SendTransitionEmail(
            WizardSession wizard,
            Model.TaskListStateAssignedType assignedType,
            bool isTemporaryUser,
            Model.User assignedUser,
            string emailTo,
            Guid assignedGuid,
            string assigneeFullName,
            StateTransition trans,
            CultureInfo assignedUserCultureInfo,
            Common.ProjectLink newTaskLink,
            Model.TaskListState newTaskState,
            string projectName,
            string stateNameFormatted,
            string accessCode)
        {
            // Stays null unless the group emails members individually. That null-or-list choice
            // picks the send path below.
            var emailGroupAddressList = null as List<(Guid, string)>;
            var emailSubject = trans.StateTransitionModel.EmailSubject;
            var emailText = trans.StateTransitionModel.EmailText;
            // Subject and body translations are keyed by the target state with the current state
            // as parent, so the same target can have different texts from different origins.
            if (wizard.WizardModel.LanguageTranslations.Count > 0 &&
                assignedUser != null &&
                !string.IsNullOrEmpty(assignedUser.Language))
            {
                emailText = GetTranslation(wizard, trans.StateId, wizard.Workflow.CurrentState.Id, "EmailText", emailText, assignedUserCultureInfo);
                emailSubject = GetTranslation(wizard, trans.StateId, wizard.Workflow.CurrentState.Id, "EmailSubject", emailSubject, assignedUserCultureInfo);
            }

            var isGroup = false;
            // A regular user's profile email is used only within the same business unit. A
            // temporary user keeps the emailTo read from the question.
            if (assignedType == TaskListStateAssignedType.User && !isTemporaryUser)
            {
                if (assignedUser.BusinessUnitGuid == wizard.BusinessUnitGuid)
                {
                    emailTo = assignedUser.AddressDetails.Email;
                }
                else
                {
                    wizard.AddMessage(new Message("Assigned user not found", MessageLevel.Warning, "Workflow Error"));
                }
            }
            else if (assignedType == TaskListStateAssignedType.Group)
            {
                isGroup = true;
                var groupService = new GroupService();
                var group = groupService.GetGroups(wizard.BusinessUnitGuid).FirstOrDefault(g => g.GroupGuid == assignedGuid);

                if (group != null)
                {
                    assigneeFullName = group.Name;
                    var groupEmailAddress = AddressController.GetAddress(group.AddressId);
                    // A group with no address, or one set to email individual members, sends to
                    // each member. Otherwise the group's own address is used.
                    if (groupEmailAddress == null || groupEmailAddress.EmailIndividualMembers)
                    {
                        emailGroupAddressList = GroupController.GetGroupEmailAddressList(group.GroupGuid);
                    }
                    else
                    {
                        emailTo = groupEmailAddress.EmailAddress;
                    }
                }
            }

            var from = GlobalOptionsController.GetFromEmailAddress(wizard.BusinessUnitGuid, false);
            var fromName = GlobalOptionsController.GetSystemName(wizard.BusinessUnitGuid, false);

            // Pending workflows created while substituting the subject and the body are captured
            // separately and cleared from the session, so CreateEscalations does not save them as
            // well.
            var emailSubstituted = PrepareEmailString(emailSubject, newTaskLink, newTaskState.Comment, projectName, stateNameFormatted, assigneeFullName, accessCode, wizard, newTaskState.TaskListStateId, false);
            var pendingsubject = wizard.PendingWorkflows;
            wizard.PendingWorkflows = new List<PendingWorkflow>();

            var emailHtmlSubstituted = PrepareEmailString(emailText, newTaskLink, newTaskState.Comment, projectName, stateNameFormatted, assigneeFullName, accessCode, wizard, newTaskState.TaskListStateId, true);
            var pendingbody = wizard.PendingWorkflows;
            wizard.PendingWorkflows = new List<PendingWorkflow>();

            // With no choice links in either text, all members get one shared email with
            // comma-joined addresses instead of separate emails.
            if (emailGroupAddressList != null)
            {
                if (pendingsubject.Count == 0 && pendingbody.Count == 0)
                {
                    emailTo = string.Join(",", emailGroupAddressList.Select(e => e.Item2));
                    emailGroupAddressList = null;
                }
            }
            else if (isGroup)
            {
                // A group mailbox cannot carry per-user choice links, so the email is abandoned
                // and its pending workflows are never saved.
                if (pendingsubject.Count > 0 || pendingbody.Count > 0)
                {
                    wizard.AddMessage(new Message("No workflow notification email sent: Emails with choice links need to go to individual users. See the \"Email Individual Group Members\" field on the group", MessageLevel.Warning, "Workflow Error"));
                    return;
                }
            }

            // Single-recipient path: pending workflows are saved before sending, and any failure
            // is reported as a message.
            if (!string.IsNullOrEmpty(emailTo))
            {
                try
                {
                    foreach (var p in pendingsubject)
                    {
                        PendingWorkflowController.Update(p);
                    }

                    foreach (var p in pendingbody)
                    {
                        PendingWorkflowController.Update(p);
                    }

                    // Email to indiv
                    EmailHelper.SendEmail("Workflow", wizard.ProjectLog, emailSubstituted, emailTo, from, fromName, emailHtmlSubstituted, wizard.BusinessUnitGuid, wizard.ProjectGuid);
                }
                catch (Exception ex)
                {
                    wizard.AddMessage(new ActionFailedMessage("Notification Email", "Error occurred sending email: " + ex.Message, "Workflow Error"));
                }
            }
            else if (emailGroupAddressList != null)
            {
                var emailssubjectToSubstitute = emailSubstituted;
                var emailsbodyToSubstitute = emailHtmlSubstituted;

                // Email to each group member
                foreach (var emailAddress in emailGroupAddressList)
                {
                    try
                    {
                        // Each member gets fresh pending-workflow ids. The previous id in the text
                        // is replaced by the new one, and the item is saved with that member's
                        // user guid. Example: id X becomes Y for the first member and Y becomes Z
                        // for the second, so each email carries the id saved for its recipient.
                        foreach (var p in pendingsubject)
                        {
                            var newGuid = Guid.NewGuid();
                            emailssubjectToSubstitute = emailssubjectToSubstitute.Replace(p.PendingWorkflowTransitionId.ToString(), newGuid.ToString());
                            p.PendingWorkflowTransitionId = newGuid;
                            p.UserGuid = emailAddress.Item1;
                            PendingWorkflowController.Update(p);
                        }

                        foreach (var p in pendingbody)
                        {
                            var newGuid = Guid.NewGuid();
                            emailsbodyToSubstitute = emailsbodyToSubstitute.Replace(p.PendingWorkflowTransitionId.ToString(), newGuid.ToString());
                            p.PendingWorkflowTransitionId = newGuid;
                            p.UserGuid = emailAddress.Item1;
                            PendingWorkflowController.Update(p);
                        }

                        EmailHelper.SendEmail("Workflow", wizard.ProjectLog, emailssubjectToSubstitute, emailAddress.Item2, from, fromName, emailsbodyToSubstitute, wizard.BusinessUnitGuid, wizard.ProjectGuid);
                    }
                    catch (Exception ex)
                    {
                        wizard.AddMessage(new ActionFailedMessage("Notification Email", "Error occurred sending email: " + ex.Message, "Workflow Error"));
                    }
                }
            }
            else
            {
                // Reached when there is no recipient address and no member list, such as a group
                // that was not found or a user from another business unit.
                wizard.AddMessage(new Message("No workflow notification email sent: No email defined against user/group profile", MessageLevel.Info, "Workflow Error"));
            }
        }
    }
}
