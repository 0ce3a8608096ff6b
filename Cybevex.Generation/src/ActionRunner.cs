/*
 * Runs wizard actions through ExtensionService.RunActionAsync, sharing one ActionProperties per
 * pass and setting its Action before each call. An exception from one action becomes an error
 * message on the wizard, and the remaining actions still run. The first ExecuteStageAsync loads
 * the job's documents in template order and builds a project link. The second takes an explicit
 * action list and task link and flushes the wizard's pending workflows after each successful
 * action. ExecuteRunForAllAsync runs the run-for-all routing types that no wizard action already
 * covers.
 */
using Cybevex.Common;
using Cybevex.Controller;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using System.Collections.Generic;
using System.Threading.Tasks;
using StateTransition = Cybevex.QAWizard.StateTransition;

namespace Cybevex.Generation
{
    public static class ActionRunner
    {
        public async static Task ExecuteStageAsync(SubmissionStage stage, System.Guid jobGuid, WizardSession wizard)
        {
            // The first pass calls SetupRepeatedAction on every action of this stage before any
            // action runs. It also records whether any action matched, so documents, business unit
            // and link are loaded only when there is work.
            bool actionsToRun = false;
            foreach (var action in wizard.Actions)
            {
                if (action.ActionModel.SubmissionStage == stage)
                {
                    actionsToRun = true;
                    action.SetupRepeatedAction();
                }
            }

            if (actionsToRun)
            {
                // The documents are loaded once per pass and reordered to match the wizard's
                // document templates, so every action receives them in that order.
                var generatedDocs = OrderGeneratedDocs(wizard.WizardModel.Documents, DocumentController.GetDocumentsByJobId(jobGuid, wizard.UserGuid, true));
                var bu = BusinessUnitController.GetBusinessUnit(wizard.BusinessUnitGuid);
                var localProjectLink = new ProjectLink(
                    GlobalOptionsController.GetProduceUrl(wizard.BusinessUnitGuid, false, true),
                    bu.IdentifyBusinessUnit,
                    wizard.ProjectGroupGuid,
                    wizard.WizardModel.Name, null, null, null);
                // Every action of the stage gets this same instance; only its Action property is
                // replaced before each run.
                var properties = new ActionProperties(wizard.BusinessUnitGuid, wizard.UserGuid, jobGuid, generatedDocs, wizard, localProjectLink);

                foreach (var action in wizard.Actions)
                {
                    if (action.ActionModel.SubmissionStage == stage)
                    {
                        try
                        {
                            properties.Action = action;
                            await ExtensionService.ExtensionService.RunActionAsync(action.ActionModel.Type.RoutingTypeId, properties);
                        }
                        catch (System.Exception ex)
                        {
                            // The exception is caught so that one failing action does not stop the
                            // actions after it in the loop.
                            wizard.AddMessage(new Message(action.ActionModel.Name + " Failure: " + ex.Message, MessageLevel.Error));
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Order the generated documents to match the order in the project documents
        /// </summary>
        private static DocumentCollection OrderGeneratedDocs(IList<QAWizard.Design.DocumentTemplate> projectDocuments, DocumentCollection generatedDocuments)
        {
            // Both loops walk backwards and insert each match at the front, so the result follows
            // template order and keeps the original order within a template. With templates [A,B]
            // and generated [b1,a1,x,a2], B gives [b1] and A then gives [a1,a2,b1]. The unmatched
            // x is appended last. Matched entries are removed from the collection that was passed
            // in.
            if (projectDocuments.Count > 0 && generatedDocuments.Count > 0)
            {
                var reorderedDocs = new DocumentCollection();

                for (var i = projectDocuments.Count - 1; i >= 0; i--)
                {
                    for (var j = generatedDocuments.Count - 1; j >= 0; j--)
                    {
                        if (projectDocuments[i].DocumentGuid == generatedDocuments[j].ProjectDocumentGuid)
                        {
                            reorderedDocs.Insert(0, generatedDocuments[j]);
                            generatedDocuments.RemoveAt(j);
                        }
                    }
                }

                foreach (var doc in generatedDocuments)
                {
                    reorderedDocs.Add(doc);
                }

                return reorderedDocs;
            }

            // If either list is empty, the collection is returned unchanged.
            return generatedDocuments;
        }

        /// <summary>
        /// The properties are built lazily at the first matching action, so no documents are
        /// fetched when no action has this stage. The documents are not reordered here, and trans
        /// is put on the context only when it is non-null.
        /// </summary>
        public async static Task ExecuteStageAsync(System.Collections.Generic.List<QAWizard.Action> actions, SubmissionStage stage, System.Guid jobGuid, WizardSession wizard, StateTransition trans, ProjectLink newTaskLink)
        {
            ActionProperties properties = null;
            foreach (var action in actions)
            {
                if (action.ActionModel.SubmissionStage == stage)
                {
                    if (properties == null)
                    {
                        properties = new ActionProperties(wizard.BusinessUnitGuid, wizard.UserGuid, jobGuid, DocumentController.GetDocumentsByJobId(jobGuid, wizard.UserGuid, true), wizard, newTaskLink);
                        if (trans != null)
                        {
                            properties.Context.CurrentTransition = trans;
                        }
                    }

                    try
                    {
                        properties.Action = action;
                        await ExtensionService.ExtensionService.RunActionAsync(action.ActionModel.Type.RoutingTypeId, properties);

                        // After each successful action, every pending workflow is saved and the
                        // list is replaced with an empty one so the next action does not resave
                        // it. If an action throws, its pending workflows stay queued for the next
                        // successful action.
                        foreach (var transition in wizard.PendingWorkflows)
                        {
                            PendingWorkflowController.Update(transition);
                        }
                        wizard.PendingWorkflows = new List<PendingWorkflow>();
                    }
                    catch (System.Exception ex)
                    {
                        wizard.AddMessage(new Message(action.ActionModel.Name + " Failure: " + ex.Message, MessageLevel.Error));
                    }
                }
            }
        }

        public async static System.Threading.Tasks.Task ExecuteRunForAllAsync(System.Guid jobGuid, WizardSession wizard)
        {
            // These routing types run for every wizard, independently of the wizard's configured
            // actions and stages.
            var actionNotPerformed = RoutingTypeController.GetActionsRunForAll();

            if (actionNotPerformed.Count > 0)
            {
                var generatedDocs = DocumentController.GetDocumentsByJobId(jobGuid, wizard.UserGuid, true);
                var bu = BusinessUnitController.GetBusinessUnit(wizard.BusinessUnitGuid);
                var localProjectLink = new ProjectLink(
                    GlobalOptionsController.GetProduceUrl(wizard.BusinessUnitGuid, false, true),
                    bu.IdentifyBusinessUnit,
                    wizard.ProjectGroupGuid,
                    wizard.WizardModel.Name, null, null, null);
                var properties = new ActionProperties(wizard.BusinessUnitGuid, wizard.UserGuid, jobGuid, generatedDocs, wizard, localProjectLink);

                foreach (var action in actionNotPerformed)
                {
                    var actionTypeId = action.RoutingTypeId;
                    // A routing type is skipped when a wizard action already uses the same
                    // RoutingTypeId, because that action runs it in its own stage.
                    if (wizard.Actions.Find(r => r.ActionModel.Type.RoutingTypeId == actionTypeId) == null)
                    {
                        // A design action model is built with the routing type and its description
                        // as the name, then wrapped with the wizard model. This gives the
                        // extension an Action to read, as configured actions do.
                        var actionModel = new QAWizard.Design.Action();
                        actionModel.Type = action;
                        actionModel.Name = action.Description;
                        properties.Action = new QAWizard.Action(actionModel, wizard.WizardModel);
                        try
                        {
                            await ExtensionService.ExtensionService.RunActionAsync(actionTypeId, properties);
                        }
                        catch (System.Exception ex)
                        {
                            wizard.AddMessage(new Message(action.Description + " Failure: " + ex.Message, MessageLevel.Error));
                        }
                    }
                }
            }
        }
    }
}
