/*
 * Builds a denormalized project result table for the wizard's project and writes it as JSON to a
 * new GUID-named file in the temp folder. It returns a GeneratedFile that refers to that file.
 * When the workflow moves to a non-finish state, that state's name is passed into the result along
 * with the moved flag.
 */
using Cybevex.Common;
using Cybevex.Controller;
using Cybevex.Model;
using Cybevex.QAWizard;
using System;
using System.Data;
using System.IO;
using System.Threading.Tasks;
using SchemaType = Cybevex.Controller.SchemaType;

namespace Cybevex.Generation
{
    internal static class ProjectResultsGeneration
    {
        public async static Task<GeneratedFile> Generate(WizardFragment wizardResponses, QAWizard.DocumentTemplate doc, string displayName, System.Guid jobGuid, bool downloadable)
        {
            string tempPath = GeneralFunctions.GetTempFolder();
            string filename = tempPath + Guid.NewGuid().ToString() + ".json";

            string workflowState = null;
            // The workflow counts as moved only when the wizard model has a workflow and the next
            // selected state is not the finish state.
            var movedWorkflow = wizardResponses.WizardSession.WizardModel.Workflow.HasWorkflow && !wizardResponses.WizardSession.Workflow.IsNextStateFinish();

            if (movedWorkflow)
            {
                workflowState = wizardResponses.WizardSession.Workflow.NextSelectedState.StateNameFormatted;
                if (String.IsNullOrEmpty(workflowState))
                {
                    // When the formatted state name is empty, the state model's name is evaluated
                    // as an answer expression against the responses.
                    workflowState = AnswerExpressionBuilder.EvaluateValidReferences(wizardResponses.WizardSession.Workflow.NextSelectedState.WorkflowStateModel.Name, wizardResponses, null, false);
                }
            }

            var dt = await ProjectResults.GetProjectResultAsync(
                ProjectController.GetProject(wizardResponses.ProjectGuid),
                wizardResponses.WizardSession.BusinessUnitGuid,
                UserController.GetUser(wizardResponses.WizardSession.UserGuid).Username,
                DateTime.UtcNow,
                true,
                movedWorkflow,
                workflowState,
                wizardResponses.WizardSession.WizardToString(),
                SchemaType.Denormalized);

            var json = await ProjectResults.GetJsonResult(wizardResponses.ProjectGuid, wizardResponses.WizardModel.Name, dt);
            // The JSON file is left in the temp folder so that the returned GeneratedFile can
            // point at it by path.
            File.WriteAllText(filename, json.ToString());

            return new GeneratedFile(displayName, filename, new Guid(), doc.DocumentTemplateModel.HasPlaceholders, null, false, downloadable);
        }
    }
}
