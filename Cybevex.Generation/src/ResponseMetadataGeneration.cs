/*
 * Walks a wizard session's pages and layout tree and writes answer values into response metadata
 * fields for the session's run. When there is no workflow, or the workflow's next state is finish,
 * it then finishes the run's metadata. UpdateResponseMetadataFields drives the walk.
 * UpdateLayoutResponseMetadata recurses through containers and handles qualifying questions, and
 * UpdateProjectFragmentResponseMetadata follows fragment outputs back to the question that feeds
 * them. Every write goes through UpdateFieldValue: an active answer with a null value writes an
 * empty string, and an inactive question writes null.
 */
using Cybevex.Controller;
using Cybevex.Model;
using Cybevex.QAWizard;
using System;
using System.Collections.Generic;
using System.Linq;
using Design = Cybevex.QAWizard.Design;
using QuestionType = Cybevex.QAWizard.Design.QuestionType;

namespace Cybevex.Generation
{
    public class ResponseMetadataGeneration
    {
        public void UpdateResponseMetadataFields(WizardSession wizardSession)
        {
            foreach (var page in wizardSession.Children)
            {
                /// Check the page isn't a repeatable page
                /// Repeated pages will have the metadata updated from their containing page.
                if (page == null || !page.PageModel.IsRepeated)
                {
                    foreach (var child in page.Children)
                    {
                        UpdateLayoutResponseMetadata(child, wizardSession.Variables.RunId);
                    }

                    // Fragment pages map their fragment outputs after all the page's children have
                    // been written.
                    if (page is FragmentPage fragmentPage)
                    {
                        UpdateProjectFragmentResponseMetadata(
                            wizardSession.Variables.RunId,
                            fragmentPage.ProjectFragment,
                            ((Design.FragmentPage)fragmentPage.PageModel).Outputs);
                    }
                }
            }

            // Finishing runs only after every page has been written; with a workflow it waits
            // until the next state is the finish state.
            if (!wizardSession.WizardModel.Workflow.HasWorkflow || (wizardSession.WizardModel.Workflow.HasWorkflow && wizardSession.Workflow.IsNextStateFinish()))
            {
                ResponseMetadataController.FinishResponseMetadata(wizardSession.Variables.RunId);
            }

        }

        /// <summary>
        /// A section marked as repeated is skipped together with its whole subtree; other
        /// containers are walked depth first.
        /// </summary>
        private void UpdateLayoutResponseMetadata(ILayoutNode iLayoutnode, Guid runId)
        {
            /// Check the section isn't a repeatable section
            /// Repeated sections will have the metadata updated from their containing section.
            if (!(iLayoutnode is Section section) || !section.SectionModel.IsRepeated)
            {
                if (iLayoutnode is IContainer container)
                {
                    foreach (var child in container.Children)
                    {
                        UpdateLayoutResponseMetadata(child, runId);
                    }

                    // A sub-fragment is also a container, so its children are written first and
                    // its outputs are mapped afterwards.
                    if (iLayoutnode is SubFragmentNode subFragment)
                    {
                        UpdateProjectFragmentResponseMetadata(
                            runId,
                            subFragment.ProjectFragment,
                            subFragment.SubFragmentNodeModel.Outputs);
                    }
                }
                else if (iLayoutnode is Question question &&
                    (question.QuestionModel.QuestionTypeID == QuestionType.QuestionTypeEnum.GroupLogic ||
                    question.QuestionModel.QuestionTypeID == QuestionType.QuestionTypeEnum.Datasource ||
                    question.QuestionModel.QuestionTypeID == QuestionType.QuestionTypeEnum.Geolocation))
                {
                    // Only group logic, data source and geolocation questions write here, and each
                    // answer sets its own fields from its own output value.
                    foreach (var answer in question.Answers)
                    {
                        if (answer.AnswerModel.HasResponseMetadataFields)
                        {
                            foreach (var field in answer.AnswerModel.ResponseMetadataFields)
                            {
                                // An inactive question passes null for every field of every
                                // answer, in place of a value.
                                if (question.IsActive)
                                {
                                    var resultValue = answer.OutputValue(true);
                                    UpdateFieldValue(
                                        field.ResponseMetadataFieldGuid,
                                        runId,
                                        resultValue == null ? string.Empty : resultValue.ToString());
                                }
                                else
                                {
                                    UpdateFieldValue(
                                        field.ResponseMetadataFieldGuid,
                                        runId,
                                        null);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// For each output, ChaseOutput returns the routing option and, through out, the fragment
        /// that holds it. Outputs with no routing option are skipped, and the question is looked up
        /// in that found fragment, not in the starting one.
        /// </summary>
        private void UpdateProjectFragmentResponseMetadata(Guid runId, WizardFragment fragment, List<Design.FragmentOutput> outputs)
        {
            RoutingOption routingOption;
            WizardFragment foundFragment = null;
            foreach (var output in outputs)
            {
                routingOption = fragment.ChaseOutput(output.OutputGuid, out foundFragment);
                if (routingOption != null)
                {
                    foreach (var field in output.ResponseMetadataFields)
                    {
                        var question = foundFragment.FindQuestion(routingOption.QuestionGuid);
                        if (question != null)
                        {
                            if (question.IsActive)
                            {
                                // The answer is the one the routing option names, if it names one
                                // and it is found; otherwise it is the first answer. For example,
                                // an empty AnswerGuid on a question with three answers uses
                                // Answers[0], and a question with no answers writes nothing.
                                Answer answer = null;
                                if (routingOption.AnswerGuid != Guid.Empty)
                                {
                                    answer = question.FindAnswer(routingOption.AnswerGuid);
                                }

                                if (answer == null && question.Answers.Count > 0)
                                {
                                    answer = question.Answers[0];
                                }

                                if (answer != null)
                                {
                                    var resultValue = answer.OutputValue(true);
                                    UpdateFieldValue(field.ResponseMetadataFieldGuid, runId, resultValue == null ? string.Empty : resultValue.ToString());
                                }
                            }
                            else
                            {
                                UpdateFieldValue(field.ResponseMetadataFieldGuid, runId, null);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Thin wrapper so every write in this class goes through one call to
        /// ResponseMetadataController.
        /// </summary>
        private void UpdateFieldValue(Guid fieldGuid, Guid runId, string value)
        {
            ResponseMetadataController.UpdateFieldValue(fieldGuid, runId, value);
        }
    }
}
