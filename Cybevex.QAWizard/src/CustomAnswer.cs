using System;
using Cybevex.QAWizard.Design;
using Cybevex.Common.Extensions;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Outputs one attribute of the custom question, chosen by the model's OutputTypeId.
    /// </summary>
    [Serializable()]
    public sealed class CustomAnswer : Answer
    {
        /// <summary>
        /// Initializes a new instance of <see cref="CustomAnswer" /> class.
        /// </summary>
        public CustomAnswer()
        {
        }

        /// <summary>
        /// Initializes a new instance of <see cref="CustomAnswer" /> class.
        /// </summary>
        /// <param name="answerModel"><see cref="Design.Answer" /> used to initialize the answer.</param>
        /// <param name="parentQuestion"><see cref="Question" /> that the answer belongs to.</param>
        public CustomAnswer(Cybevex.QAWizard.Design.Answer answerModel, Question parentQuestion)
            : base(answerModel, parentQuestion)
        {
        }

        /// <summary>
        /// Gets the custom answer model.
        /// </summary>
        public new Cybevex.QAWizard.Design.CustomAnswer CustomAnswerModel
        {
            get
            {
                return (Cybevex.QAWizard.Design.CustomAnswer)AnswerModel;
            }
        }

        /// <summary>
        /// Gets the custom question.
        /// </summary>
        public new CustomQuestion CustomQuestion
        {
            get
            {
                return (CustomQuestion)base.Question;
            }
        }

        /// <summary>
        /// Gets value to be used when output.
        /// </summary>
        /// <param name="formatOutput">Flag to indicate if data should be formatted.</param>
        /// <returns>Value to be used when output.</returns>
        public override object OutputValue(bool formatOutput)
        {
            // Under 11.5 compatibility an inactive answer outputs null.
            if (this.Question.WizardFragment.IsCompatible(CompatibilityLevel.Version2001) && !IsActive)
            {
                return null;
            }

            // A missing attribute key gives null instead of throwing.
            if (this.CustomQuestion.Attributes.ContainsKey(CustomAnswerModel.OutputTypeId))
            {
                return this.CustomQuestion.Attributes[CustomAnswerModel.OutputTypeId];
            }
            else
            {
                return null;
            }
        }

        internal override Answer Clone(RepeatRow layoutRepeatParent, Question parentQuestion)
        {
            CustomAnswer answer = new CustomAnswer();
            Clone(answer, layoutRepeatParent, parentQuestion);
            return answer;
        }

    }
}
