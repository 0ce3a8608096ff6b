/*
 * Turns a design-time layout model into the runtime node that stands for it in the wizard's layout
 * tree. Create first tries the model as a Design.Question and, if that works, switches on its
 * QuestionTypeID to build the matching question class. Any other model is tested in turn against
 * Section, Column, TabGroup, TabPage and FragmentReference, and anything left over throws. Every
 * constructor gets the same three arguments: the top-level fragment, the repeat row and the
 * immediate parent. That way each new node is tied to the same place in the tree that its model
 * holds.
 */
using System;
using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Factory methods for creating runtime elements of a model
    /// </summary>
    internal class LayoutNodeFactory
    {
        /// <summary>
        /// Create a new instance of the supplied model
        /// </summary>
        /// <param name="model">The actual model to create the instance for</param>
        /// <param name="wizardFragment">The top level fragment this node belongs to</param>
        /// <param name="layoutRepeatParent">The repeat row this node belongs to</param>
        /// <param name="layoutParent">The immediate parent layout node for this node</param>
        /// <returns>A runtime object</returns>
        /// <exception cref="NotSupportedException">Thrown if model does not have a runtime representation</exception>
        internal static ILayoutNode Create(Design.ILayoutNode model, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent)
        {
            // The `as` cast gives null for non-question models and also for a null model, so a
            // null argument falls past every `is` test below and ends at the
            // NotSupportedException.
            var questionModel = model as Cybevex.QAWizard.Design.Question;
            if (questionModel != null)
            {
                // QuestionTypeID is cast straight to the enum without a range check. An id with no
                // matching case, including a number the enum doesn't define, goes to the default
                // branch rather than failing.
                switch ((QuestionType.QuestionTypeEnum)questionModel.QuestionTypeID)
                {
                    case QuestionType.QuestionTypeEnum.AddressPrompt:
                        return new AddressQuestion(questionModel, wizardFragment, layoutRepeatParent, layoutParent);
                    // AutoLogic, GroupLogic, SimpleLogic and Variable each get their own class
                    // here, even though they may render nothing. Every question model still gets a
                    // runtime node.
                    case QuestionType.QuestionTypeEnum.AutoLogic:
                        return new AutoLogicQuestion(questionModel, wizardFragment, layoutRepeatParent, layoutParent);
                    case QuestionType.QuestionTypeEnum.Barcode:
                        return new BarcodeQuestion(questionModel, wizardFragment, layoutRepeatParent, layoutParent);
                    case QuestionType.QuestionTypeEnum.Chart:
                        return new ChartQuestion(questionModel, wizardFragment, layoutRepeatParent, layoutParent);
                    case QuestionType.QuestionTypeEnum.ContentLibrary:
                        return new ContentLibraryQuestion(questionModel, wizardFragment, layoutRepeatParent, layoutParent);
                    case QuestionType.QuestionTypeEnum.Datasource:
                        return new DatasourceQuestion(questionModel, wizardFragment, layoutRepeatParent, layoutParent);
                    case QuestionType.QuestionTypeEnum.GroupLogic:
                        return new GroupLogicQuestion(questionModel, wizardFragment, layoutRepeatParent, layoutParent);
                    case QuestionType.QuestionTypeEnum.Label:
                        return new LabelQuestion(questionModel, wizardFragment, layoutRepeatParent, layoutParent);
                    case QuestionType.QuestionTypeEnum.SimpleLogic:
                        return new SimpleLogicQuestion(questionModel, wizardFragment, layoutRepeatParent, layoutParent);
                    case QuestionType.QuestionTypeEnum.UserPrompt:
                        return new UserPromptQuestion(questionModel, wizardFragment, layoutRepeatParent, layoutParent);
                    case QuestionType.QuestionTypeEnum.Variable:
                        return new VariableQuestion(questionModel, wizardFragment, layoutRepeatParent, layoutParent);
                    case QuestionType.QuestionTypeEnum.RichText:
                        return new RichTextQuestion(questionModel, wizardFragment, layoutRepeatParent, layoutParent);
                    case QuestionType.QuestionTypeEnum.Ink:
                        return new InkQuestion(questionModel, wizardFragment, layoutRepeatParent, layoutParent);
                    case QuestionType.QuestionTypeEnum.Validator:
                        return new ValidationQuestion(questionModel, wizardFragment, layoutRepeatParent, layoutParent);
                    // CustomQuestionInput reads this question's WizardFragment and
                    // LayoutRepeatParent each time it refreshes its value, so the fragment and
                    // repeat row passed here are the ones its input expressions are evaluated
                    // against.
                    case QuestionType.QuestionTypeEnum.Custom:
                        return new CustomQuestion(questionModel, wizardFragment, layoutRepeatParent, layoutParent);
                    case QuestionType.QuestionTypeEnum.Geolocation:
                        return new GeolocationQuestion(questionModel, wizardFragment, layoutRepeatParent, layoutParent);
                    case QuestionType.QuestionTypeEnum.Numeric:
                        return new NumericQuestion(questionModel, wizardFragment, layoutRepeatParent, layoutParent);
                    case QuestionType.QuestionTypeEnum.Button:
                        return new ButtonQuestion(questionModel, wizardFragment, layoutRepeatParent, layoutParent);
                    case QuestionType.QuestionTypeEnum.Summary:
                        return new SummaryQuestion(questionModel, wizardFragment, layoutRepeatParent, layoutParent);
                    case QuestionType.QuestionTypeEnum.RunActionButton:
                        return new RunActionButtonQuestion(questionModel, wizardFragment, layoutRepeatParent, layoutParent);

                    // Adding a new QuestionTypeEnum member without adding a case here gives the
                    // generic Question behaviour silently, with no error.
                    default:
                        return new Question(questionModel, wizardFragment, layoutRepeatParent, layoutParent);
                }
            }
            else if (model is Design.Section)
            {
                // Non-question models are matched by an is-test followed by a cast, in this fixed
                // order, and the first type that matches decides the node.
                return new Section((Design.Section)model, wizardFragment, layoutRepeatParent, layoutParent);
            }
            else if (model is Design.Column)
            {
                return new Column((Design.Column)model, wizardFragment, layoutRepeatParent, layoutParent);
            }
            else if (model is Design.TabGroup)
            {
                return new TabGroup((Design.TabGroup)model, wizardFragment, layoutRepeatParent, layoutParent);
            }
            else if (model is Design.TabPage)
            {
                return new TabPage((Design.TabPage)model, wizardFragment, layoutRepeatParent, layoutParent);
            }
            else if (model is FragmentReference)
            {
                // A fragment reference becomes a SubFragmentNode. Unlike the container models
                // above, its model type is matched without the Design prefix.
                return new SubFragmentNode((FragmentReference)model, wizardFragment, layoutRepeatParent, layoutParent);
            }

            // Reached for a null model or for any model type not listed above. The exception has
            // no message, so the caller cannot tell which model was rejected.
            throw new System.NotSupportedException();
        }
    }
}
