/*
 * Implements a question whose only validation is the single rule held by its model.
 * CheckValidityQuestion wraps that rule in a new Validations collection on each call and passes it
 * to ValidateRules with the current value. The optional-showing state is always false.
 */
using System;
using Cybevex.QAWizard.Design;
using Cybevex.QAWizard.Resources;
using Question = Cybevex.QAWizard.Design.Question;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// The parameterless constructor is used by Clone, which copies state through the base Clone
    /// only.
    /// </summary>
    [Serializable]
    public sealed class ValidationQuestion : Question
    {

        #region Constructor

        public ValidationQuestion() { }
       
        public ValidationQuestion(Design.Question questionModel, WizardFragment wizardFragment, RepeatRow layoutRepeatParent, IContainer layoutParent)
            : base(questionModel, wizardFragment, layoutRepeatParent, layoutParent)
        {
        }

        #endregion

        #region Overrides

        public override ILayoutNode Clone(WizardFragment wizardFragment, IContainer layoutParent, RepeatRow layoutRepeatParent, Action<ILayoutNode> addFunction)
        {
            ValidationQuestion newQuestion = new ValidationQuestion();
            Clone(newQuestion, wizardFragment, layoutParent, layoutRepeatParent, addFunction);

            return newQuestion;
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Gets the model representing this control from local datasource.
        /// </summary>
        public Design.ValidationQuestion ValidationQuestionModel
        {
            // The model is cast to Design.ValidationQuestion, so a model of another type throws
            // here.
            get { return (Design.ValidationQuestion)QuestionModel; }
        }

        #endregion

        #region Overrides

        internal override bool CheckValidityQuestion()
        {
            // A new collection is built on each call, so later changes to the model's rule are
            // picked up on the next validation.
            Validations rules = new Validations();
            rules.Add(ValidationQuestionModel.ValidationRule);

            //get current value
            object value = Value;

            return ValidateRules(value, rules, Strings.Value);
        }

        public override bool IsOptionalShowing
        {
            // Always false, whatever the model says.
            get { return false; }
        }

        #endregion

    }
}
